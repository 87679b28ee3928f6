Imports System.Runtime.Serialization

<DataContract()>
Public Class DeptEventTodayDrabezo
    Inherits TodayDrabezoEvent

    Private ReadOnly DeptEvent As DeptEvent = Nothing
    ''' <summary>
    ''' Only the two dates are copied, through the base class's protected setters; every other
    ''' property reads the wrapped event on each get, and a Nothing dEvent throws at the first date
    ''' access.
    ''' </summary>
    Public Sub New(ByVal dEvent As DeptEvent)
        DeptEvent = dEvent
        SetStartDate(dEvent.StartDate)
        SetEndDate(dEvent.EndDate)
    End Sub

    <DataMember()>
    Public Overrides Property id() As String
        Get
            ' An EventID of 42 gives the id "D42".
            Return String.Format("D{0}", Me.DeptEvent.EventID)
        End Get
        Protected Set(value As String)
        End Set
    End Property

    ''' <summary>
    ''' The empty Protected Set discards any assigned value, so these overrides keep returning what
    ''' the wrapped event holds.
    ''' </summary>
    Public Overrides Property title() As String
        Get
            Return Me.DeptEvent.Summary
        End Get
        Protected Set(value As String)
        End Set
    End Property

    Public Overrides Property description() As String
        Get
            Return Me.DeptEvent.DescriptionText
        End Get
        Protected Set(value As String)
        End Set
    End Property

    Public Overrides Property location() As String
        Get
            Return Me.DeptEvent.Location
        End Get
        Protected Set(value As String)
        End Set
    End Property

    Public Overrides Property narrative_listing() As String
        Get
            Return Me.DeptEvent.DescriptionHTML
        End Get
        Protected Set(value As String)
        End Set
    End Property

End Class
