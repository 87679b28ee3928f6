Imports System.Runtime.Serialization

Namespace Seminars
''' <summary>
''' The event's files are held as a list of per-file info objects. SeminarEventFileListDTO can be
''' built from this object and then shares that same list.
''' </summary>
<DataContract()>
Public Class SeminarEventDTO
    Inherits ITSC.Core.DomainModel.DomainEntity(Of Integer)

    ''' <summary>
    ''' eventID is a full Integer, so UniqueID maps onto it with no narrowing, unlike the Int16
    ''' seminarID.
    ''' </summary>
    Private _eventID As Integer
    Private _seminarID As Int16
    Private _title As String
    Private _presenter As String
    Private _presenter_info As String
    Private _presenter_institution As String
    Private _presenter_dept As String
    Private _startDate As Date
    Private _endDate As Date
    Private _location As String
    Private _abstract As String
    Private _isCancelled As Boolean
    Private _diffDay As Boolean
    Private _sequence As Int16
    Private _uid As Guid
    Private _is_job_market As Boolean
    Private _photo_id As Integer?
    Private _files As IList(Of SeminarEventFileInfoDTO)

    ''' <summary>
    ''' These defaults apply only to New. A deserialized instance skips the constructor, so a
    ''' payload without files leaves files as Nothing instead of an empty list.
    ''' </summary>
    Public Sub New()
        eventID = -1
        seminarID = -1
        title = ""
        presenter = ""
        presenter_info = ""
        presenter_institution = ""
        presenter_dept = ""
        ' Nothing for a Date is Date.MinValue, so a new event's start and end read as that minimum
        ' value until they are set.
        startDate = Nothing
        endDate = Nothing
        location = ""
        abstract = ""
        ' A new event starts with isCancelled and diffDay both True, while is_job_market starts
        ' False.
        isCancelled = True
        diffDay = True
        sequence = -1
        ' Nothing on a Guid gives Guid.Empty; no new Guid is generated here.
        uid = Nothing
        is_job_market = False
        ' photo_id is nullable, so Nothing means no value (HasValue is False), not 0, and it
        ' serializes as null.
        photo_id = Nothing
		' Starting with an empty list lets callers add files without a null check on a new
		' instance.
		files = New List(Of SeminarEventFileInfoDTO)
    End Sub

#Region "Properties"
    ''' <summary>
    ''' Maps the base Integer key directly onto eventID, so any Integer value fits.
    ''' </summary>
    Public Overrides Property UniqueID As Integer
        Get
            Return eventID
        End Get
        Set(value As Integer)
            eventID = value
        End Set
    End Property

    <DataMember()>
    Public Property eventID As Integer
        Get
            Return _eventID
        End Get
        Set(ByVal value As Integer)
            _eventID = value
        End Set
    End Property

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
    Public Property presenter As String
        Get
            Return _presenter
        End Get
        Set(value As String)
            _presenter = value
        End Set
    End Property

	''' <summary>
	''' It is still a DataMember, so it keeps being serialized; Obsolete only raises compile-time
	''' warnings where the property is used.
	''' </summary>
	<Obsolete("use presenter_dept and presenter_institution instead")>
	<DataMember()>
    Public Property presenter_info As String
        Get
            Return _presenter_info
        End Get
        Set(ByVal value As String)
            _presenter_info = value
        End Set
    End Property

    <DataMember()>
    Public Property presenter_institution As String
        Get
            Return _presenter_institution
        End Get
        Set(value As String)
            _presenter_institution = value
        End Set
    End Property

    <DataMember()>
    Public Property presenter_dept As String
        Get
            Return _presenter_dept
        End Get
        Set(value As String)
            _presenter_dept = value
        End Set
    End Property

    ''' <summary>
    ''' DataContractJsonSerializer writes a Date in its /Date(milliseconds)/ form, so JSON clients
    ''' receive that string rather than an ISO date.
    ''' </summary>
    <DataMember()>
    Public Property startDate As Date
        Get
            Return _startDate
        End Get
        Set(ByVal value As Date)
            _startDate = value
        End Set
    End Property

    <DataMember()>
    Public Property endDate As Date
        Get
            Return _endDate
        End Get
        Set(ByVal value As Date)
            _endDate = value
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

    <DataMember()>
    Public Property abstract As String
        Get
            Return _abstract
        End Get
        Set(ByVal value As String)
            _abstract = value
        End Set
    End Property

    <DataMember()>
    Public Property isCancelled As Boolean
        Get
            Return _isCancelled
        End Get
        Set(ByVal value As Boolean)
            _isCancelled = value
        End Set
    End Property

    <DataMember()>
    Public Property diffDay As Boolean
        Get
            Return _diffDay
        End Get
        Set(ByVal value As Boolean)
            _diffDay = value
        End Set
    End Property

    <DataMember()>
    Public Property sequence As Short
        Get
            Return _sequence
        End Get
        Set(value As Short)
            _sequence = value
        End Set
    End Property

    <DataMember()>
    Public Property uid As Guid
        Get
            Return _uid
        End Get
        Set(value As Guid)
            _uid = value
        End Set
    End Property

    <DataMember()>
    Public Property is_job_market As Boolean
        Get
            Return _is_job_market
        End Get
        Set(value As Boolean)
            _is_job_market = value
        End Set
    End Property

    ''' <summary>
    ''' Nullable Integer; on reading, check HasValue before using Value.
    ''' </summary>
    <DataMember()>
    Public Property photo_id As Integer?
        Get
            Return _photo_id
        End Get
        Set(value As Integer?)
            _photo_id = value
        End Set
    End Property

    ''' <summary>
    ''' The setter stores the list reference it is given, Nothing included. A list shared with a
    ''' SeminarEventFileListDTO shows the same additions through both objects.
    ''' </summary>
    <DataMember()>
    Public Property files As IList(Of SeminarEventFileInfoDTO)
        Get
            Return _files
        End Get
        Set(value As IList(Of SeminarEventFileInfoDTO))
            _files = value
        End Set
    End Property
#End Region


End Class
End Namespace
