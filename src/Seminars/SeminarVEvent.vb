Namespace Seminars
    'Represents a Seminar as opposed to a GeneralEvent.
    Public Class SeminarVEvent
        Inherits Ical.Net.Event

        ''' <summary>
        ''' Ical.Net calendar event for a seminar. All VEVENT properties come from Ical.Net.Event.
        ''' </summary>
        Public Sub New(sEvent As SeminarEvent)
            MyBase.New()
        End Sub
    End Class
End Namespace
