Imports System.Collections
Imports System.Collections.Generic
Imports System.ServiceModel
Imports System.ServiceModel.Web

Namespace Seminars.WCF.Contracts

    ''' <summary>
    ''' Served by SeminarEventService. WebInvoke with no Method uses POST, and WrappedRequest means
    ''' parameters arrive as named members of a wrapper in the body while the result is returned
    ''' unwrapped.
    ''' </summary>
    <ServiceContract()> _
    Public Interface ISeminarEventService

        <OperationContract()> _
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.WrappedRequest)> _
        Function SaveEvent(ByVal entity As SeminarEventDTO) As Integer

        ''' <summary>
        ''' Wrapped, unlike the others, wraps the response as well as the request.
        ''' </summary>
        <OperationContract()> _
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.Wrapped)> _
        Sub DeleteEvent(ByVal eventID As Integer)


        ' Returns a full object with presentation layer customizations
        <OperationContract()> _
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.WrappedRequest)> _
        Function GetEvent(ByVal eventID As Integer) As SeminarEvent

        'PURPOSE: Returns event objects by startdate
        'NOTES: Queries look at the START DATE to pick the events
        <OperationContract()> _
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.WrappedRequest)> _
        Function GetByDate(ByVal startDate As DateTime, ByVal endDate As DateTime) As IList(Of SeminarEvent)

        <OperationContract()> _
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.WrappedRequest)> _
        Function GetByTerm(ByVal term_code As String) As IList(Of SeminarEvent)

        <OperationContract()> _
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.WrappedRequest)> _
        Function GetTermByDate(ByVal objDate As DateTime) As IList(Of SeminarEvent)

        <OperationContract()> _
         <WebInvoke(BodyStyle:=WebMessageBodyStyle.WrappedRequest)> _
         Function GetBySeminar(ByVal seminarID As Int16, ByVal startDate As DateTime, ByVal endDate As DateTime) As IList(Of SeminarEvent)



    End Interface

    ''' <summary>
    ''' Served by SeminarService, which also offers lookups by slug and term that are not part of
    ''' this contract.
    ''' </summary>
    <ServiceContract()> _
    Public Interface ISeminarService

        ' Returns a full object with presentation layer customizations
        <OperationContract()> _
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.WrappedRequest)> _
        Function GetSeminar(ByVal seminarID As Integer) As Seminar

        ''' <summary>
        ''' Unlike the other operations in these contracts, this one carries no WebInvoke attribute.
        ''' </summary>
        <OperationContract()> _
         Function GetActiveSeminars() As IList(Of Seminar)

    End Interface

End Namespace
