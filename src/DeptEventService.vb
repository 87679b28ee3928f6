Imports ITSC.Core.Data
Imports ITSC.Core.Data.Mappers
Imports GARROLIX.Events.DataMappers
Imports GARROLIX.Events.Data

Namespace Services

    '''<summary>
    ''' Department events for the combined "today" feed.
    ''' </summary>
    Public Class DeptEventService
        Private m_mapperFactory As IDataMapperFactory = New EventsMapperFactory()
        Private dao As DBDao = New DaoEvents()

        ''' <summary>
        ''' Returns at most count feed items, earliest dt_start first; a count of 0 gives an empty
        ''' list.
        ''' </summary>
        Public Function GetTodayEvents(ByVal startDate As Date, ByVal count As Short) As IList(Of TodayDrabezoEvent)
            Dim cmd = dao.GetDbCommand(
                           "SELECT TOP (@count) * FROM [DeptEvents].[vw_events] WHERE dt_start >= CAST(@startDate AS date) ORDER BY dt_start;")
            cmd.Parameters.Add(dao.CreateParameter("@count", count))
            ' Both the Date parameter type and the CAST drop the time, so a startDate of 14:30
            ' still includes events that began at 09:00 that same day.
            cmd.Parameters.Add(dao.CreateParameter("@startDate", startDate, DbType.Date))
            ' Each mapped row is wrapped and upcast, so the list holds the base feed type.
            Return dao.GetList(Of DeptEvent)(cmd, m_mapperFactory).Select(Function(dEvent) CType(New DeptEventTodayDrabezo(dEvent), TodayDrabezoEvent)).ToList()
        End Function

    End Class

End Namespace
