Imports System.Collections.Generic
Imports System.Web
Imports ITSC.Core.Data
Imports ITSC.Core.Data.Mappers
Imports ITSC.Core.DomainModel
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports GARROLIX.Events.Seminars.WCF.Contracts
Imports GARROLIX.Events.DataMappers
Imports GARROLIX.Events.Persistence
Imports GARROLIX.Events.Data
Imports System.Data
Imports System.Data.SqlClient


Namespace Seminars.Services

    '''<summary>
    ''' SeminarEventService implements WCF Contracts with HTTP, XML and JSON endpoints.
    ''' </summary>
    Public Class SeminarEventService
        Implements ISeminarEventService
        ''' <summary>
        ''' Set once in Init. SaveEvent and DeleteEvent go through it, while every read goes through
        ''' dao and MapperFactory.
        ''' </summary>
        Private m_persister As SeminarEventDTOPersister = Nothing
        Private m_mapperFactory As IDataMapperFactory
        Private dao As DBDao = New DaoEvents()

        Private ReadOnly Property SeminarEventDTOPersister() As SeminarEventDTOPersister
            Get
                Return m_persister
            End Get
        End Property

        Public ReadOnly Property MapperFactory() As IDataMapperFactory
            Get
                Return m_mapperFactory
            End Get

        End Property

        ''' <summary>
        ''' Routes through Init, which sets both the persister and the mapper factory that the query
        ''' methods rely on.
        ''' </summary>
        Public Sub New()
            Init(New SeminarEventDTOPersister)
        End Sub

        Private Sub Init(ByVal persister As SeminarEventDTOPersister)
            m_persister = persister
            m_mapperFactory = New EventsMapperFactory()
        End Sub


        ' POST
        Public Function SaveEvent(ByVal entity As SeminarEventDTO) As Integer Implements ISeminarEventService.SaveEvent
            Return m_persister.Save(entity)
        End Function

        'Get the event DTO.
        Public Function GetDTO(ByVal uniqueID As Integer) As SeminarEventDTO

            ' Reads the base events table rather than vw_events and maps a single DTO without
            ' going through MapSeminarEvent.
            Dim cmd = dao.GetDbCommand("SELECT * FROM [Seminars].[events] AS events WHERE eventID=@uniqueID;")
            cmd.Parameters.Add(dao.CreateParameter("@uniqueID", uniqueID))
            Return dao.GetSingle(Of SeminarEventDTO)(cmd, MapperFactory)
        End Function


        ' returns an Event with all associated data (e.g. files)
        Public Function GetEvent(ByVal eventID As Integer) As SeminarEvent Implements ISeminarEventService.GetEvent
            Dim cmd = dao.GetDbCommand("SELECT * FROM [Seminars].[vw_events] AS events WHERE eventID=@uniqueID;")
            cmd.Parameters.Add(dao.CreateParameter("@uniqueID", eventID))
            ' The view can return several rows for one event, one per attached file.
            ' MapSeminarEvent folds them into one SeminarEvent, so the list holds at most one
            ' entry here.
            Dim events As IList(Of SeminarEvent) = MapSeminarEvent(cmd)
            If events.Count > 0 Then
                Return events(0)
            Else
                ' No matching row gives Nothing rather than an exception.
                Return Nothing
            End If


        End Function


        Public Function GetByDate(ByVal startDate As DateTime, ByVal endDate As DateTime) As IList(Of SeminarEvent) Implements ISeminarEventService.GetByDate
            ' Both bounds are inclusive and cast to date, so time parts of the arguments are
            ' dropped. Only active events are returned, in start order.
            Dim cmd = dao.GetDbCommand( _
                  "SELECT * FROM [Seminars].[vw_events] WHERE startDate BETWEEN CAST(@startDate AS date) AND CAST(@endDate AS date) AND isActive=1 ORDER BY startDate;")

            cmd.Parameters.Add(dao.CreateParameter("@startDate", startDate, DbType.Date))
            cmd.Parameters.Add(dao.CreateParameter("@endDate", endDate, DbType.Date))

            Return MapSeminarEvent(cmd)
        End Function

        Public Function GetByTerm(ByVal term_code As String) As IList(Of SeminarEvent) Implements ISeminarEventService.GetByTerm
            ' An event counts for a term when its start date lies within that term's begin and end
            ' dates.
            Dim cmd As IDbCommand = dao.GetDbCommand( _
                  "SELECT vevents.* FROM [Seminars].[vw_events] AS vevents INNER JOIN InfoAccess.STDNT_TERM_CODES AS term_codes
	                ON vevents.startDate BETWEEN term_codes.TERM_BEGIN_DATE AND term_codes.TERM_END_DATE
                    WHERE isActive=1 AND term_codes.term=@term ORDER BY startDate;")
            cmd.Parameters.Add(dao.CreateParameter("@term", term_code, 4, False))
            Return MapSeminarEvent(cmd)
        End Function

        Public Function GetTermByDate(ByVal objDate As DateTime) As IList(Of SeminarEvent) Implements ISeminarEventService.GetTermByDate
            ' Finds the term whose dates contain objDate and returns every active event starting
            ' in it. Results are ordered by seminar_sort and then startDate, not by date alone.
            Dim cmd As IDbCommand = dao.GetDbCommand( _
                  "SELECT vevents.* FROM [Seminars].[vw_events] AS vevents INNER JOIN InfoAccess.STDNT_TERM_CODES AS term_codes
	                ON vevents.startDate BETWEEN term_codes.TERM_BEGIN_DATE AND term_codes.TERM_END_DATE
                    WHERE isActive=1 AND CAST(@dtDate AS date) BETWEEN term_codes.TERM_BEGIN_DATE AND term_codes.TERM_END_DATE ORDER BY seminar_sort, startDate;")
            cmd.Parameters.Add(dao.CreateParameter("@dtDate", objDate, DbType.Date))
            Return MapSeminarEvent(cmd)
        End Function

        Public Function GetBySeminar(ByVal seminarID As Int16, ByVal startDate As DateTime, ByVal endDate As DateTime) As IList(Of SeminarEvent) Implements ISeminarEventService.GetBySeminar
            ' Unlike GetByDate, there is no isActive filter, so inactive events of the seminar are
            ' included.
            Dim cmd = dao.GetDbCommand( _
                  "SELECT * FROM [Seminars].[vw_events] WHERE startDate BETWEEN CAST(@startDate AS date) AND CAST(@endDate AS date) AND seminarID=@seminarID ORDER BY startDate;")
            cmd.Parameters.Add(dao.CreateParameter("@startDate", startDate, DbType.Date))
            cmd.Parameters.Add(dao.CreateParameter("@endDate", endDate, DbType.Date))
            cmd.Parameters.Add(dao.CreateParameter("@seminarID", seminarID))
            Return MapSeminarEvent(cmd)
        End Function

        Public Function GetBySeminarByTerm(ByVal slug As String, ByVal objDate As DateTime) As IList(Of SeminarEvent)
            ' Picks the term containing objDate and returns that term's events for the seminar
            ' with the given slug. No isActive or isCancelled filter applies.
            Dim cmd As IDbCommand = dao.GetDbCommand( _
                  "SELECT vevents.* FROM [Seminars].[vw_events] AS vevents INNER JOIN InfoAccess.STDNT_TERM_CODES AS term_codes
	                ON vevents.startDate BETWEEN term_codes.TERM_BEGIN_DATE AND term_codes.TERM_END_DATE
					INNER JOIN Seminars.seminars AS sem on vevents.seminarID = sem.seminarID
                    WHERE sem.slug = @slug AND CAST(@dtDate AS date) BETWEEN term_codes.TERM_BEGIN_DATE AND term_codes.TERM_END_DATE ORDER BY startDate;")
            cmd.Parameters.Add(dao.CreateParameter("@dtDate", objDate, DbType.Date))
            cmd.Parameters.Add(dao.CreateParameter("@slug", slug, 15, False))
            Return MapSeminarEvent(cmd)
        End Function

        Public Function GetBySeminarByTerm(slug As String, term_code As String) As IList(Of SeminarEvent)
            ' Same as the overload above, but the term is chosen by its code instead of by a date
            ' inside it.
            Dim cmd As IDbCommand = dao.GetDbCommand( _
                  "SELECT vevents.* FROM [Seminars].[vw_events] AS vevents INNER JOIN InfoAccess.STDNT_TERM_CODES AS term_codes
	                ON vevents.startDate BETWEEN term_codes.TERM_BEGIN_DATE AND term_codes.TERM_END_DATE
					INNER JOIN Seminars.seminars AS sem on vevents.seminarID = sem.seminarID
                    WHERE sem.slug = @slug AND term_codes.TERM=@term ORDER BY startDate;")
            cmd.Parameters.Add(dao.CreateParameter("@term", term_code, 10, False))
            cmd.Parameters.Add(dao.CreateParameter("@slug", slug, 15, False))
            Return MapSeminarEvent(cmd)
        End Function


        Public Function GetTodayEvents(ByVal startDate As Date, ByVal count As Short) As IList(Of TodayDrabezoEvent)
            ' count is written into the SQL text as the TOP limit, and this query filters on
            ' isCancelled rather than isActive. The limit counts rows, while MapSeminarEvent folds
            ' rows that share an eventID. So an event with several file rows uses up several of
            ' them, and fewer than count events can come back.
            Dim cmd = dao.GetDbCommand(
                           "SELECT TOP " & count & " * FROM [Seminars].[vw_events] WHERE startDate >= CAST(@startDate AS date) AND isCancelled=0 ORDER BY startDate;")

            cmd.Parameters.Add(dao.CreateParameter("@startDate", startDate, DbType.Date))
            ' Wrapped so that callers such as EventService.GetByCount receive TodayDrabezoEvent
            ' items.
            Return New TodayDrabezoEventCollection(MapSeminarEvent(cmd))
        End Function


        'NOT WCF Contract
        Public Function GetNextEvent(ByVal slug As String, ByVal specified_date As Date) As SeminarEvent
            ' Start dates are compared as dates only, so an event earlier on specified_date itself
            ' still qualifies. The earliest non-cancelled one of the slug's seminar wins.
            Dim cmd As IDbCommand = dao.GetDbCommand( _
                                      "SELECT TOP 1 vevents.* FROM [Seminars].[vw_events] AS vevents 
					INNER JOIN Seminars.seminars AS sem on vevents.seminarID = sem.seminarID
                    WHERE sem.slug = @slug AND CAST(startDate AS date) >= CAST(@specified_date AS date) AND isCancelled=0 ORDER BY startDate;")
            cmd.Parameters.Add(dao.CreateParameter("@slug", slug, 15, False))
            cmd.Parameters.Add(dao.CreateParameter("@specified_date", specified_date, DbType.Date))
            Dim events As IList(Of SeminarEvent) = MapSeminarEvent(cmd)
            If events.Count > 0 Then
                Return events(0)
            Else
                Return Nothing
            End If
        End Function


        ''' <summary>
        ''' Turns vw_events rows into events with their files attached. Each row carries event
        ''' columns plus optional file metadata columns, and rows sharing an eventID become one
        ''' SeminarEvent. Results keep the order in which each eventID first appears, so the query's
        ''' ORDER BY still holds.
        ''' </summary>
        Private Function MapSeminarEvent(ByVal command As IDbCommand) As IList(Of SeminarEvent)
            Dim results As New List(Of SeminarEvent)
            Dim eventMapper = MapperFactory.GetMapper(GetType(SeminarEvent))
            Dim fileMetaMapper = MapperFactory.GetMapper(GetType(SeminarEventFileMetadataDTO))

            ' Opened only if needed, and closed in the Finally below even if it was already open
            ' on entry or reading fails. Callers therefore hand over a command and never manage
            ' the connection.
            If command.Connection.State <> ConnectionState.Open Then
                command.Connection.Open()
            End If

            Dim evnt As SeminarEvent = Nothing

            Try
                Using reader As IDataReader = command.ExecuteReader()

                    ' GetOrdinal throws when the result set has no fileID column, so every query
                    ' passed in must select the view's file columns.
                    Dim fileIDOrdinal As Integer = reader.GetOrdinal("fileID")
                    While reader.Read()
                        ' Consecutive rows of the same event reuse evnt without searching results.
                        If evnt Is Nothing OrElse evnt.EventID <> reader("eventID") Then
                            ' No query orders by eventID, so another event's rows may come between.
                            evnt = results.Find(Function(e) e.EventID = reader("eventID"))
                            If evnt Is Nothing Then
                                ' The first row of a new eventID supplies the event's own fields.
                                ' Later rows of that event only contribute files.
                                evnt = eventMapper.Map(reader)
                                results.Add(evnt)
                            End If
                        End If

                        ' A null fileID means the row carries no file. For example, rows (1, file
                        ' 10), (1, file 11), (2, null) give event 1 with two files and event 2
                        ' with none.
                        If Not reader.IsDBNull(fileIDOrdinal) Then

                            evnt.Files.Add(fileMetaMapper.Map(reader))
                        End If
                    End While
                End Using
            Finally
                command.Connection.Close()
            End Try
            Return results
        End Function

        Public Sub DeleteEvent(ByVal eventID As Integer) Implements ISeminarEventService.DeleteEvent

            m_persister.Delete(eventID)

        End Sub

    End Class

End Namespace
