Imports System.Runtime.Serialization

Namespace Seminars
''' <summary>
''' Carries the core fields of Seminar in a flatter form. The lower-case member names become the
''' serialized keys exactly as written, the times travel as strings, and the organizer's name and
''' contact fields are left out.
''' </summary>
<DataContract()>
Public Class SeminarDTO
    Inherits ITSC.Core.DomainModel.DomainEntity(Of Integer)

    ''' <summary>
    ''' The Int16 here matches Seminar.SeminarID, so the same range limit applies when an Integer
    ''' key is stored.
    ''' </summary>
    Private _seminarID As Int16
    Private _title As String
    Private _shortTitle As String
    Private _slug As String
    Private _showOnWeb As Boolean
    Private _sortIndex As Int16
    Private _organizer_user_id As Integer
    Private _isActive As Boolean
    Private _start_time As String
    Private _end_time As String
    Private _location As String

    ''' <summary>
    ''' As with Seminar, these defaults hold only for New; deserialization skips the constructor, so
    ''' absent members arrive as Nothing, 0 or False.
    ''' </summary>
    Public Sub New()
        seminarID = -1
        title = ""
        shortTitle = ""
        slug = ""
        showOnWeb = True
        sortIndex = -1
        organizer_user_id = -1
        isActive = True
        ' Times default to empty strings, and no format is checked anywhere in this class.
        start_time = ""
        end_time = ""
        location = ""
    End Sub

    ''' <summary>
    ''' Stores through seminarID, an Int16, so an Integer key above 32767 or below -32768 raises
    ''' OverflowException under default overflow checking.
    ''' </summary>
    Public Overrides Property UniqueID As Integer
        Get
            Return seminarID
        End Get
        Set(value As Integer)
            seminarID = value
        End Set
    End Property

#Region "Properties"
    <DataMember()>
    Public Property seminarID As Int16
        Get
            Return _seminarID
        End Get
        Set(ByVal value As Int16)
            _seminarID = value
        End Set
    End Property

    <DataMember()>
    Public Property title As String
        Get
            Return _title
        End Get
        Set(ByVal value As String)
            _title = value
        End Set
    End Property

    <DataMember()>
    Public Property shortTitle As String
        Get
            Return _shortTitle
        End Get
        Set(ByVal value As String)
            _shortTitle = value
        End Set
    End Property

    <DataMember()>
    Public Property slug As String
        Get
            Return _slug
        End Get
        Set(ByVal value As String)
            _slug = value
        End Set
    End Property

    <DataMember()>
    Public Property showOnWeb As Boolean
        Get
            Return _showOnWeb
        End Get
        Set(ByVal value As Boolean)
            _showOnWeb = value
        End Set
    End Property

    ''' <summary>
    ''' Short and Int16 are the same type, so this property matches its Int16 backing field with no
    ''' conversion.
    ''' </summary>
    <DataMember()>
    Public Property sortIndex As Short
        Get
            Return _sortIndex
        End Get
        Set(ByVal value As Short)
            _sortIndex = value
        End Set
    End Property

    <DataMember()>
    Public Property organizer_user_id As Integer
        Get
            Return _organizer_user_id
        End Get
        Set(ByVal value As Integer)
            _organizer_user_id = value
        End Set
    End Property

    <DataMember()>
    Public Property isActive As Boolean
        Get
            Return _isActive
        End Get
        Set(value As Boolean)
            _isActive = value
        End Set
    End Property

    ''' <summary>
    ''' Free text. Whatever string is set, including an empty one, is serialized unchanged, unlike
    ''' Seminar's TimeSpan times.
    ''' </summary>
    <DataMember()>
    Public Property start_time As String
        Get
            Return _start_time
        End Get
        Set(value As String)
            _start_time = value
        End Set
    End Property

    <DataMember()>
    Public Property end_time As String
        Get
            Return _end_time
        End Get
        Set(value As String)
            _end_time = value
        End Set
    End Property

    <DataMember()>
    Public Property location As String
        Get
            Return _location
        End Get
        Set(ByVal value As String)
            _location = value
        End Set
    End Property

#End Region

End Class
End Namespace
