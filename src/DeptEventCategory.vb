Imports System.Runtime.Serialization

''' <summary>
''' Both classes serialize the same four members with the same starting values, -1, an empty string,
''' 10 and True; only the name of the ID property differs.
''' </summary>
<DataContract>
Public Class DeptEventCategory
    <DataMember()>
    Public Property CategoryID As Short = -1
    <DataMember()>
    Public Property Description As String = ""
    <DataMember()>
    Public Property SortIndex As Short = 10
    <DataMember()>
    Public Property IsActive As Boolean = True
End Class

<DataContract>
Public Class DeptEventSubCategory
    <DataMember()>
    Public Property SubCategoryID As Short = -1
    <DataMember()>
    Public Property Description As String = ""
    <DataMember()>
    Public Property SortIndex As Short = 10
    <DataMember()>
    Public Property IsActive As Boolean = True
End Class
