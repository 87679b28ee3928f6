Imports System.Runtime.Serialization

''' <summary>
''' Each member is serialized by name as a data contract. Instances created with New start with -1
''' for the IDs, empty strings, DateTime.MinValue for the dates and True for both flags.
''' </summary>
<DataContract()> _
Public Class UpdateSeminarEventDTO

    <DataMember()> Public Property eventID As Int32 = -1
    <DataMember()> Public Property seminarID As Int16 = -1
    <DataMember()> Public Property termID As Int32 = -1
    <DataMember()> Public Property title As String = ""
    <DataMember()> Public Property presenter As String = ""
    <Obsolete("use presenter_dept and presenter_institution instead")> <DataMember()> _
    Public Property presenter_info As String = ""

    <DataMember()> Public Property presenter_institution As String = ""
    <DataMember()> Public Property presenter_dept As String = ""

    <DataMember()> Public Property startDate As DateTime = DateTime.MinValue
    <DataMember()> Public Property endDate As DateTime = DateTime.MinValue
    <DataMember()> Public Property location As String = ""
    <DataMember()> Public Property isCanceled As Boolean = True
    <DataMember()> Public Property diffDay As Boolean = True
    <DataMember()> Public Property [abstract] As String = ""

End Class
