Imports System.Runtime.Serialization

Namespace Seminars
''' <summary>
''' Pairs one event ID with that event's file list, which it can take straight from a
''' SeminarEventDTO.
''' </summary>
<DataContract()>
Public Class SeminarEventFileListDTO

    Private _eventID As Integer
    Private _files As IList(Of SeminarEventFileInfoDTO)

#Region "Constructors"
    ''' <summary>
    ''' eventID keeps the Integer default of 0 here; only the list is created.
    ''' </summary>
    Public Sub New()
        files = New List(Of SeminarEventFileInfoDTO)
    End Sub

    ''' <summary>
    ''' The list is shared by reference with the event, so additions through either object appear in
    ''' both. A Nothing event throws NullReferenceException.
    ''' </summary>
    Public Sub New(ByVal sEvent As SeminarEventDTO)
        eventID = sEvent.eventID
        files = sEvent.files
    End Sub

    ''' <summary>
    ''' Me. separates the properties from parameters of the same name. files is stored as given, so
    ''' Nothing stays Nothing.
    ''' </summary>
    Public Sub New(ByVal eventID As Integer, ByVal files As IList(Of SeminarEventFileInfoDTO))
        Me.eventID = eventID
        Me.files = files
    End Sub
#End Region

#Region "Properties"
    <DataMember()>
    Public Property eventID As Integer
        Get
            Return _eventID
        End Get
        Set(value As Integer)
            _eventID = value
        End Set
    End Property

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
