' Plain stand-in for Ical.Net's calendar event class, so that SeminarVEvent can inherit it; it
' holds no calendar logic.
Namespace Ical.Net
    Public Class [Event]
        Public Sub New()
        End Sub
    End Class
End Namespace
