Imports ITSC.Core.Data
Imports ITSC.Core.Data.Mappers
Imports GARROLIX.Events.DataMappers
Imports GARROLIX.Events.Seminars
Imports GARROLIX.Events.Seminars.Persistence
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports GARROLIX.Events.Seminars.WCF.Contracts
Imports GARROLIX.Events.Data

Namespace Seminars.Services

    '''<summary>
    ''' SeminarService implements WCF Contracts with HTTP, XML and JSON endpoints.
    ''' </summary>
    Public Class SeminarService
        Implements ISeminarService
        ''' <summary>
        ''' Used only by Save. Every read goes through dao with MapperFactory.
        ''' </summary>
        Private m_persister As SeminarDTOPersister = Nothing
        Private m_mapperFactory As IDataMapperFactory
        Private dao As DBDao = New DaoEvents()


        Private ReadOnly Property SeminarDTOPersister() As SeminarDTOPersister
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
        ''' Routes through Init, which sets the persister and the mapper factory that the query
        ''' methods pass to dao.
        ''' </summary>
        Public Sub New()
            Init(New SeminarDTOPersister)
        End Sub

        Private Sub Init(ByVal persister As SeminarDTOPersister)
            m_persister = persister
            m_mapperFactory = New EventsMapperFactory()
        End Sub


        ' POST create/update
        Public Sub Save(ByRef entity As SeminarDTO)
            m_persister.Save(entity)
        End Sub


        ' NOT WCF Contract
        ' GET: returns the DTO for updating and deleting
        Public Function GetDTO(ByVal uniqueID As Integer) As SeminarDTO
            ' Reads the base seminars table, whereas GetSeminar reads vw_seminars and maps to
            ' Seminar.
            Dim cmd = dao.GetDbCommand("SELECT * FROM [Seminars].[seminars] WHERE seminarID=@uniqueID;")
            cmd.Parameters.Add(dao.CreateParameter("@uniqueID", uniqueID))
            Return dao.GetSingle(Of SeminarDTO)(cmd, MapperFactory)
        End Function

        Public Function GetSeminar(ByVal seminarID As Integer) As Seminar Implements ISeminarService.GetSeminar
            Dim cmd = dao.GetDbCommand("SELECT * FROM [Seminars].[vw_seminars] WHERE seminarID=@uniqueID;")
            cmd.Parameters.Add(dao.CreateParameter("@uniqueID", seminarID))
            Return dao.GetSingle(Of Seminar)(cmd, MapperFactory)
        End Function

        ''' <summary>
        ''' Overload by slug that is not in the WCF contract. It reads the same view, so it returns
        ''' the same Seminar shape as the ID lookup.
        ''' </summary>
        Public Function GetSeminar(ByVal slug As String) As Seminar
            Dim cmd As IDbCommand = dao.GetDbCommand("SELECT * FROM [Seminars].[vw_seminars] WHERE slug=@slug;")
            cmd.Parameters.Add(dao.CreateParameter("@slug", slug, 20, False))
            Return dao.GetSingle(Of Seminar)(cmd, MapperFactory)
        End Function

        Public Function GetActiveSeminars() As IList(Of Seminar) Implements ISeminarService.GetActiveSeminars
            ' Only active seminars, in sortIndex order.
            Dim cmd = dao.GetDbCommand("SELECT * FROM [Seminars].[vw_seminars] WHERE isActive=1 ORDER BY sortIndex;")

            Return dao.GetList(Of Seminar)(cmd, MapperFactory)
        End Function

        'Return seminars that had at least one event in the specified term
        Public Function GetSeminarsInTerm(ByVal term_code As String) As IList(Of Seminar)
            ' The inner query collects DISTINCT seminarIDs from the base events table, so a
            ' seminar with many events in the term still appears once. It applies no isActive or
            ' cancellation filter to those events, and the outer query orders seminars by
            ' sortIndex.
            Dim cmd = dao.GetDbCommand("SELECT * FROM [Seminars].[vw_seminars] AS sem INNER JOIN 
					(SELECT DISTINCT seminarID FROM [Seminars].[events] AS vevents 
					 INNER JOIN InfoAccess.STDNT_TERM_CODES AS term_codes
	                ON vevents.startDate BETWEEN term_codes.TERM_BEGIN_DATE AND term_codes.TERM_END_DATE
                    WHERE term_codes.TERM=@term) As sem_term ON sem.seminarID = sem_term.seminarID ORDER BY sem.sortIndex; ")
            cmd.Parameters.Add(dao.CreateParameter("@term", term_code, 10, False))
            Return dao.GetList(Of Seminar)(cmd, MapperFactory)
        End Function

        Public Function GetAllSeminars() As IList(Of Seminar)
            ' Includes inactive seminars, unlike GetActiveSeminars, in the same sortIndex order.
            Dim cmd As IDbCommand = dao.GetDbCommand("SELECT * FROM [Seminars].[vw_seminars] ORDER BY sortindex")
            Return dao.GetList(Of Seminar)(cmd, MapperFactory)
        End Function

    End Class

End Namespace
