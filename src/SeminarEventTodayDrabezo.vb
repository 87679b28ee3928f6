Imports System.Runtime.Serialization

<DataContract()> _
Public Class SeminarEventTodayDrabezo
    Inherits TodayDrabezoEvent


    Private ReadOnly SeminarEvent As Seminars.SeminarEvent = Nothing
    ''' <summary>
    ''' sEvent must not be Nothing. Its start and end dates are copied into the base here, and the
    ''' other properties read it on each get.
    ''' </summary>
    Public Sub New(ByVal sEvent As Seminars.SeminarEvent)
        SeminarEvent = sEvent
        SetStartDate(sEvent.StartDate)
        SetEndDate(sEvent.EndDate)
    End Sub

    <DataMember()>
    Public Overrides Property id() As String
        Get
            ' The S prefix marks the id as a seminar one, so EventID 42 becomes "S42". The empty
            ' setter below, like the others in this class, discards any assigned value.
            Return String.Format("S{0}", Me.SeminarEvent.EventID)
        End Get
        Protected Set(value As String)
        End Set
    End Property

    Public Overrides Property title() As String
        Get
            If String.IsNullOrEmpty(Me.SeminarEvent.Title) Then
                Return "TBA" & If(String.IsNullOrEmpty(Me.SeminarEvent.Presenter), String.Empty, " - " & Me.SeminarEvent.Presenter & If(String.IsNullOrEmpty(Me.SeminarEvent.PresenterInstitution), String.Empty, ", " & Me.SeminarEvent.PresenterInstitution))
            Else
                Return Me.SeminarEvent.Title
            End If
        End Get
        Protected Set(value As String)
        End Set
    End Property

    Public Overrides Property subtitle() As String
        Get
            'IF there is no title, then this subtitle is handled by title.
            If (Not String.IsNullOrEmpty(Me.SeminarEvent.Title)) And (Not String.IsNullOrEmpty(Me.SeminarEvent.Presenter)) Then
                ' Only reached when both title and presenter exist. Job market talks get " (JMC)"
                ' after the name, e.g. "P (JMC), I".
                Return Me.SeminarEvent.Presenter & If(Me.SeminarEvent.IsJobMarket, " (JMC)", "") & If(String.IsNullOrEmpty(Me.SeminarEvent.PresenterInstitution), "", ", " & Me.SeminarEvent.PresenterInstitution)
            End If

            ' Otherwise SeminarTitle is shown, with " - Job Market Talk" added for job market
            ' events.
            Return Me.SeminarEvent.SeminarTitle & If(Me.SeminarEvent.IsJobMarket, " - Job Market Talk", "")
        End Get
        Protected Set(value As String)
        End Set
    End Property

    Public Overrides Property description() As String
        Get
            Return Me.SeminarEvent.Abstract
        End Get
        Protected Set(value As String)
        End Set
    End Property

    Public Overrides Property allDayEvent() As Boolean
        Get
            Return False
        End Get
        Protected Set(value As Boolean)
        End Set
    End Property

    Public Overrides Property sponsor() As String
        Get
            Return "Northwind Research Office"

        End Get
        Protected Set(value As String)
        End Set
    End Property

    Public Overrides Property location() As String
        Get
            Return Me.SeminarEvent.Location

        End Get
        Protected Set(value As String)
        End Set
    End Property

    Public Overrides Property narrative_listing() As String
        Get
            ' Same Abstract text as description.
            Return Me.SeminarEvent.Abstract
        End Get
        Protected Set(value As String)
        End Set
    End Property

End Class
