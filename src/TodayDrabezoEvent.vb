Imports System.Runtime.Serialization

''' <summary>
''' One item of the combined "today" feed. Subclasses override the members they fill; startDate and
''' endDate are set through SetStartDate and SetEndDate.
''' </summary>
<DataContract()>
<KnownType(GetType(SeminarEventTodayDrabezo))>
<KnownType(GetType(DeptEventTodayDrabezo))>
Public MustInherit Class TodayDrabezoEvent

    ''' <summary>
    ''' These backing fields are not serialized themselves; the DataMember properties carry them,
    ''' except for the two date fields below.
    ''' </summary>
    Private m_id As String
    Private m_title As String
    Private m_subtitle As String
    Private m_description As String
    Private m_allDayEvent As Boolean
    Private m_sponsor As String
    Private m_location As String
    Private m_narrative_listing As String
    ''' <summary>
    ''' The dates are serialized through their fields because the startDate and endDate properties
    ''' have no setter, which a DataMember property needs; Name keeps the keys startDate and
    ''' endDate.
    ''' </summary>
    <DataMember(Name:="startDate")> Private m_startDate As Date
    <DataMember(Name:="endDate")> Private m_endDate As Date

    ''' <summary>
    ''' Protected setters let only subclasses assign while still giving the serializer the setter a
    ''' DataMember property needs; overrides that read from a wrapped source ignore these backing
    ''' fields.
    ''' </summary>
    <DataMember()>
    Public Overridable Property id() As String
        Get
            Return m_id
        End Get
        Protected Set(value As String)
            m_id = value
        End Set
    End Property

    <DataMember()>
    Public Overridable Property title() As String
        Get
            Return m_title
        End Get
        Protected Set(value As String)
            m_title = value
        End Set
    End Property

    <DataMember()>
    Public Overridable Property subtitle() As String
        Get
            Return m_subtitle
        End Get
        Protected Set(value As String)
            m_subtitle = value
        End Set
    End Property

    <DataMember()>
    Public Overridable Property description() As String
        Get
            Return m_description
        End Get
        Protected Set(value As String)
            m_description = value
        End Set
    End Property

    ''' <summary>
    ''' DeptEventTodayDrabezo overrides none of subtitle, allDayEvent or sponsor, so its items keep
    ''' Nothing, False and Nothing for them.
    ''' </summary>
    <DataMember()>
    Public Overridable Property allDayEvent() As Boolean
        Get
            Return m_allDayEvent
        End Get
        Protected Set(value As Boolean)
            m_allDayEvent = value
        End Set
    End Property

    <DataMember()>
    Public Overridable Property sponsor() As String
        Get
            Return m_sponsor
        End Get
        Protected Set(value As String)
            m_sponsor = value
        End Set
    End Property

    <DataMember()>
    Public Overridable Property location() As String
        Get
            Return m_location
        End Get
        Protected Set(value As String)
            m_location = value
        End Set
    End Property

    <DataMember()>
    Public Overridable Property narrative_listing() As String
        Get
            Return m_narrative_listing
        End Get
        Protected Set(value As String)
            m_narrative_listing = value
        End Set
    End Property

    Public ReadOnly Property startDate() As Date
        Get
            Return m_startDate
        End Get
    End Property

    Public ReadOnly Property endDate() As Date
        Get
            Return m_endDate
        End Get
    End Property

    ''' <summary>
    ''' These are the only writers of the dates; DeptEventTodayDrabezo calls both from its
    ''' constructor.
    ''' </summary>
    Protected Sub SetStartDate(value As Date)
        m_startDate = value
    End Sub

    Protected Sub SetEndDate(value As Date)
        m_endDate = value
    End Sub

End Class

''' <summary>Seminar events as feed items, each a SeminarEventTodayDrabezo.</summary>
Public Class TodayDrabezoEventCollection
    Inherits List(Of TodayDrabezoEvent)

    ''' <summary>
    ''' The List constructor enumerates the Select at once, so every SeminarEvent is wrapped here in
    ''' input order; an empty list gives an empty collection and Nothing throws
    ''' ArgumentNullException.
    ''' </summary>
    Public Sub New(ByVal events As IList(Of Seminars.SeminarEvent))
        MyBase.New(events.Select(Function(sEvent) New SeminarEventTodayDrabezo(sEvent)))
    End Sub
End Class
