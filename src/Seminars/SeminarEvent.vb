Imports System.Runtime.Serialization

Namespace Seminars
    ''' <summary>
    ''' Wire contract for one seminar event. The -1, DateTime.MinValue and "" defaults stand for
    ''' "not set", so zero and empty values stay distinct from missing ones.
    ''' </summary>
    <DataContract> _
    Public Class SeminarEvent
        'Example VEVENT:
        'BEGIN:VEVENT
        'DTSTART;TZID=America/Los_Angeles:20160101T080000
        'DTSTAMP:20160319T215958Z
        'STATUS:CONFIRMED
        'DTEND;TZID=America/Los_Angeles:20160101T090000
        'LAST-MODIFIED:20160311T170527Z
        'CLASS:PUBLIC
        'SEQUENCE:0
        'END:VEVENT
        Public Sub New()
            ' Replaces the Nothing initializer on Files, so a constructed instance always has an
            ' empty list. DataContractSerializer does not run constructors, so a deserialized
            ' instance can still hold Nothing here.
            Files = New List(Of SeminarEventFileMetadataDTO)()
        End Sub

        <DataMember> Public Property UID() As Guid = Guid.Empty
        <DataMember> Public Property StartDate() As DateTime = DateTime.MinValue
        <DataMember> Public Property EndDate() As DateTime = DateTime.MinValue
        <DataMember> Public Property SeminarID() As Int16 = -1
        <DataMember> Public Property Sequence() As Int16 = -1
        <DataMember> Public Property SeminarSortIndex() As Int16 = -1
        <DataMember> Public Property EventID() As Int32 = -1
        <DataMember> Public Property TermID() As Int32 = -1
        <DataMember> Public Property IsCancelled() As Boolean = False
        <DataMember> Public Property IsDifferentDay() As Boolean = False
        ''' <summary> for titles that show up in the rendered HTML itself, like a seminar with a subtitle</summary>
        <DataMember> Public Property Title() As String = ""
        <DataMember> Public Property Abstract() As String = ""
        <DataMember> Public Property Presenter() As String = ""
        <DataMember, Obsolete("Use PresenterDept and PresenterInstitution")> Public Property PresenterInfo() As String = "" 'FYI, we started out with just this field, but eventually needed to break the info out into meaningful parts. At this point, care needs to be taken to use the PresenterInstitution and PresenterDept fields.
        <DataMember> Public Property PresenterInstitution() As String = ""
        <DataMember> Public Property PresenterDept() As String = ""
        <DataMember> Public Property IsJobMarket() As Boolean = False
        <DataMember> Public Property Location() As String = ""
        ''' <summary>The full title of the seminar/center/speaker series. For instance, "Here Lies Lee County Featuring the Covered Bridge"</summary>
        <DataMember> Public Property SeminarTitle() As String = ""
        ''' <summary>The short title of the seminar/center/speaker series. For instance, "HLLC". Not always filled in.</summary>
        <DataMember> Public Property SeminarShortTitle() As String = ""
        ''' <summary>The slug, which could be used to link the event with an associated seminar/center/speaker series. For instance, "hlcl".</summary>
        <DataMember> Public Property SeminarSlug() As String = ""
        ''' <summary>
        ''' Only PhotoID uses Nothing rather than -1 for no value.
        ''' </summary>
        <DataMember> Public Property PhotoID() As Integer?
        <DataMember> Public Property Files() As IList(Of SeminarEventFileMetadataDTO) = Nothing 'FYI DTO
        <DataMember> Public Property DateCreated() As DateTime = DateTime.MinValue
        <DataMember> Public Property DateModified() As DateTime = DateTime.MinValue
    End Class

    <DataContract> _
    Public Class SeminarEventFileMetadataDTO

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Copies only filename, mime_type and file_size. fileID, eventID and link_text keep their
        ''' -1 and "" defaults until set.
        ''' </summary>
        Public Sub New(dto As SeminarEventFileDTO)
            With dto
                Me.filename = .filename
                Me.mime_type = .mime_type
                Me.file_size = .file_size
            End With

        End Sub

        <DataMember> Public Property fileID As Integer = -1
        <DataMember> Public Property eventID As Integer = -1
        <DataMember> Public Property link_text As String = ""
        <DataMember> Public Property filename As String = "" 'Sample: "AGENDA.pdf"
        <DataMember> Public Property mime_type As String = "" 'Example: "application/pdf"
        ''' <summary>
        ''' The empty Private Set lets the data contract carry this member. Any incoming value is
        ''' dropped, because the getter always derives it from filename.
        ''' </summary>
        <DataMember> Public Property extension As String 'Gets populated automatically based on filename-Sample: ".pdf"
            Get
                ' The test is > 0, not >= 0, so a name whose only dot is first (".pdf") yields "".
                ' "AGENDA.pdf": the last dot is at 6, and Substring(6, 10 - 6) gives ".pdf".
                ' "AGENDA" gives "".
                If Me.filename.LastIndexOf(".") > 0 Then
                    Return Me.filename.Substring(Me.filename.LastIndexOf("."), Me.filename.Length - Me.filename.LastIndexOf("."))
                Else
                    Return ""
                End If
            End Get
            Private Set(value As String)
            End Set
        End Property
        <DataMember> Public Property file_size As Integer = -1 'Value in number of bytes
    End Class
End Namespace
