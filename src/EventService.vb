Imports System.Collections.Generic
Imports System.Collections
Imports System.Linq
Imports GARROLIX.Events.Seminars.Services
Imports GARROLIX.Events.Services
Imports System.ServiceModel
Imports System.ServiceModel.Web


<ServiceContract()>
Public Interface IEventService

    <OperationContract()>
    <WebInvoke(BodyStyle:=WebMessageBodyStyle.WrappedRequest)>
    Function GetByDate(ByVal startDate As DateTime, ByVal endDate As DateTime) As IList(Of TodayDrabezoEvent)

    <OperationContract()>
    <WebInvoke(BodyStyle:=WebMessageBodyStyle.WrappedRequest)>
    Function GetByCount(ByVal startDate As DateTime, ByVal count As Short) As IList(Of TodayDrabezoEvent)

End Interface

Public Class EventService
    Implements IEventService

    ''' <summary>
    ''' Each EventService owns its own source services, and each of those builds its own DaoEvents.
    ''' </summary>
    Private m_seminarevents As SeminarEventService = New SeminarEventService()
    Private m_deptevents As DeptEventService = New DeptEventService()

    Public Function GetByCount(startDate As Date, count As Short) As IList(Of TodayDrabezoEvent) Implements IEventService.GetByCount
        ' Each source is asked for as many as count, since the final list may come entirely from
        ' one of them.
        Dim seminarevents As IEnumerable(Of TodayDrabezoEvent) = m_seminarevents.GetTodayEvents(startDate, count)
        Dim deptevents As IEnumerable(Of TodayDrabezoEvent) = m_deptevents.GetTodayEvents(startDate, count)
        ' Merges the two lists, sorts them by startDate and keeps the first count. For example,
        ' count 5 with five from each source gives ten candidates, and the five earliest are kept.
        ' OrderBy is stable, so on equal start times seminar events stay ahead of those from
        ' m_deptevents.
        Return seminarevents.Concat(deptevents).OrderBy(Function(o) o.startDate).Take(count).ToList()

    End Function

    <Obsolete("Still used?")>
    Public Function GetByDate(ByVal startDate As DateTime, ByVal endDate As DateTime) As IList(Of TodayDrabezoEvent) Implements IEventService.GetByDate
        ' Only the seminar source is consulted here. Its events are wrapped in
        ' TodayDrabezoEventCollection before being sorted by startDate.
        Dim seminarevents As IEnumerable(Of TodayDrabezoEvent) = New TodayDrabezoEventCollection(m_seminarevents.GetByDate(startDate, endDate))
        If seminarevents Is Nothing Then Return New List(Of TodayDrabezoEvent)
        Return seminarevents.OrderBy(Function(o) o.startDate).ToList()
    End Function

End Class
