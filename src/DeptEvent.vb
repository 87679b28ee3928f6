' Holds one event as a plain serializable record with its summary, text and HTML descriptions,
' category and subcategory with sort indexes, dates, location, recurrence rule and identifiers,
' and has no behavior of its own.
Imports System.Runtime.Serialization

''' <summary>
''' Under DataContract only members marked DataMember are serialized, each under its property name,
''' so renaming a property changes the serialized form.
''' </summary>
<DataContract>
Public Class DeptEvent
    <DataMember()>
    Public Property EventID As Integer = -1
    <DataMember()>
    Public Property Summary As String = ""
    <DataMember()>
    Public Property DescriptionText As String = ""
    <DataMember()>
    Public Property DescriptionHTML As String = ""
    <DataMember()>
    Public Property SubCategoryID As Short = -1
    <DataMember()>
    Public Property SubCategorySortIndex As Short = 10
    <DataMember()>
    Public Property SubCategory As String = ""
    <DataMember()>
    Public Property Category As String = ""
    <DataMember()>
    Public Property CategorySortIndex As Short = 10
    <DataMember()>
    Public Property StartDate As Date = Date.MinValue
    <DataMember()>
    Public Property EndDate As Date = Date.MinValue
    <DataMember()>
    Public Property Location As String = ""
    <DataMember()>
    Public Property RecurrenceRule As String = ""
    <DataMember()>
    Public Property UID As New Guid
    <DataMember()>
    Public Property Sequence As Short = -1
    ''' <summary>
    ''' Nullable, so an event without a photo serializes as nil rather than a number.
    ''' </summary>
    <DataMember()>
    Public Property PhotoID As Integer? = Nothing
    <DataMember()>
    Public Property DateCreated As Date = Date.MinValue
    <DataMember()>
    Public Property DateModified As Date = Date.MinValue
End Class
