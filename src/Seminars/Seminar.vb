Imports System.Runtime.Serialization

Namespace Seminars
''' <summary>
''' The DataContract serializers read and write only the DataMember properties below, so the private
''' backing fields are never serialized directly.
''' </summary>
<DataContract>
Public Class Seminar
    Inherits ITSC.Core.DomainModel.DomainEntity(Of Integer)

#Region "Declarations"
    ''' <summary>
    ''' SeminarID is Int16 while UniqueID is Integer, so writes through UniqueID narrow.
    ''' </summary>
    Private _SeminarID As Int16
    Private _Title As String
    Private _ShortTitle As String
    Private _Slug As String
    Private _ShowOnWeb As Boolean
    Private _SortIndex As Int16
    ''' <summary>
    ''' The organizer's name, mail and phone sit beside the user ID, but no property here keeps them
    ''' in step with it.
    ''' </summary>
    Private _OrganizerUserID As Integer
    Private _OrganizerFirstName As String
    Private _OrganizerLastName As String
    Private _OrganizerMail As String
    Private _OrganizerOfficePhone As String
    Private _IsActive As Boolean
    Private _DefaultStartTime As TimeSpan
    Private _DefaultEndTime As TimeSpan
    Private _DefaultLocation As String
#End Region

#Region "Constructors"
    ''' <summary>
    ''' These defaults hold only for objects built with New. DataContractSerializer skips
    ''' constructors when it deserializes, so a member missing from a payload keeps Nothing, 0 or
    ''' False. For example, an absent ShowOnWeb arrives as False, not True.
    ''' </summary>
    Public Sub New()
        ' The -1 literals reach the Int16 properties through an implicit Integer-to-Int16
        ' conversion, which fits because -1 is in range.
        SeminarID = -1
        Title = ""
        ShortTitle = ""
        Slug = ""
        ShowOnWeb = True
        SortIndex = -1
        OrganizerUserID = -1
        OrganizerFirstName = ""
        OrganizerLastName = ""
        OrganizerMail = ""
        OrganizerOfficePhone = ""
        IsActive = True
        ' Nothing on a TimeSpan is TimeSpan.Zero, so a new seminar's default times read as
        ' 00:00:00 rather than as no value.
        DefaultStartTime = Nothing
        DefaultEndTime = Nothing
        DefaultLocation = ""
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Maps the base class's Integer key onto the Int16 SeminarID. The setter narrows, so a value
    ''' outside -32768 to 32767, such as 40000, raises OverflowException under VB's default overflow
    ''' checking.
    ''' </summary>
    Public Overrides Property UniqueID As Integer
        Get
            Return SeminarID
        End Get
        Set(value As Integer)
            SeminarID = value
        End Set
    End Property

    ''' <summary>
    ''' A DataMember with no Name uses the property name, so the serialized key is SeminarID with
    ''' this exact casing; renaming the property changes the payload.
    ''' </summary>
    <DataMember>
    Public Property SeminarID As Int16
        Get
            Return _SeminarID
        End Get
        Set(value As Int16)
            _SeminarID = value
        End Set
    End Property

    <DataMember>
    Public Property Title As String
        Get
            Return _Title
        End Get
        Set(value As String)
            _Title = value
        End Set
    End Property

    <DataMember>
    Public Property ShortTitle As String
        Get
            Return _ShortTitle
        End Get
        Set(value As String)
            _ShortTitle = value
        End Set
    End Property

    <DataMember>
    Public Property Slug As String
        Get
            Return _Slug
        End Get
        Set(value As String)
            _Slug = value
        End Set
    End Property

    <DataMember>
    Public Property ShowOnWeb As Boolean
        Get
            Return _ShowOnWeb
        End Get
        Set(value As Boolean)
            _ShowOnWeb = value
        End Set
    End Property

    <DataMember>
    Public Property SortIndex As Int16
        Get
            Return _SortIndex
        End Get
        Set(value As Int16)
            _SortIndex = value
        End Set
    End Property

    <DataMember>
    Public Property OrganizerUserID As Integer
        Get
            Return _OrganizerUserID
        End Get
        Set(value As Integer)
            _OrganizerUserID = value
        End Set
    End Property

    <DataMember>
    Public Property OrganizerFirstName As String
        Get
            Return _OrganizerFirstName
        End Get
        Set(value As String)
            _OrganizerFirstName = value
        End Set
    End Property

    <DataMember>
    Public Property OrganizerLastName As String
        Get
            Return _OrganizerLastName
        End Get
        Set(value As String)
            _OrganizerLastName = value
        End Set
    End Property

    <DataMember>
    Public Property OrganizerMail As String
        Get
            Return _OrganizerMail
        End Get
        Set(value As String)
            _OrganizerMail = value
        End Set
    End Property

    <DataMember>
    Public Property OrganizerOfficePhone As String
        Get
            Return _OrganizerOfficePhone
        End Get
        Set(value As String)
            _OrganizerOfficePhone = value
        End Set
    End Property

    <DataMember>
    Public Property IsActive As Boolean
        Get
            Return _IsActive
        End Get
        Set(value As Boolean)
            _IsActive = value
        End Set
    End Property

    ''' <summary>
    ''' The DataContract serializers write a TimeSpan as an ISO 8601 duration; for example, 9 hours
    ''' 30 minutes becomes PT9H30M.
    ''' </summary>
    <DataMember>
    Public Property DefaultStartTime As TimeSpan
        Get
            Return _DefaultStartTime
        End Get
        Set(value As TimeSpan)
            _DefaultStartTime = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing ties this value to DefaultStartTime, so an end earlier than the start is stored as
    ''' given.
    ''' </summary>
    <DataMember>
    Public Property DefaultEndTime As TimeSpan
        Get
            Return _DefaultEndTime
        End Get
        Set(value As TimeSpan)
            _DefaultEndTime = value
        End Set
    End Property

    <DataMember>
    Public Property DefaultLocation As String
        Get
            Return _DefaultLocation
        End Get
        Set(value As String)
            _DefaultLocation = value
        End Set
    End Property
#End Region

End Class

End Namespace
