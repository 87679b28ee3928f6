Imports System.Net.Http
Imports System.Text
Imports GARROLIX.Events.Tests.DatabaseTests

''' <summary>The site over HTTP, as run.sh starts it. Data is written through the project's services (DatabaseTests' helpers),
''' in 2500 and with slugs of their own, away from other tests.</summary>
Public Class HttpTests

    ''' <summary>
    ''' One client is shared by all the tests; the port comes from EVENTS_PORT and is 8080 when that
    ''' variable is not set.
    ''' </summary>
    Private Shared ReadOnly Client As New HttpClient With {
        .BaseAddress = New Uri("http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("EVENTS_PORT"), "8080") & "/")}
    ''' <summary>
    ''' Every test here works in this year, so no other test's rows fall within its ranges.
    ''' </summary>
    Private Shared ReadOnly Day As Date = #1/1/2500#

    Private Shared Function JsonDate(d As Date) As String
        ' This is the WCF JSON date form, in quotes, with milliseconds since 1970 taken from the
        ' date as it stands, without any time zone conversion: one day after 1970 gives
        ' "\/Date(86400000)\/".
        Return """\/Date(" & CLng((d - New Date(1970, 1, 1)).TotalMilliseconds) & ")\/"""
    End Function

    Private Shared Function Post(path As String, content As Object) As String
        ' A string is sent as a UTF-8 JSON body; any other content, and Nothing, is passed through
        ' as it is, so Nothing sends a request with no body.
        If TypeOf content Is String Then content = New StringContent(content, Encoding.UTF8, "application/json")
        Dim response = Client.PostAsync(path, CType(content, HttpContent)).Result
        Dim body = response.Content.ReadAsStringAsync().Result
        ' When the request fails, the status and the body go into the assertion message.
        Assert.True(response.IsSuccessStatusCode, response.StatusCode & " " & body)
        Return body
    End Function

    <Fact>
    Public Sub EventServiceGetByCount()
        Dim start = Day.AddDays(10)
        Dim id = NewEvent(NewSeminar("httpfeed"), start.AddHours(15), "Feed talk")
        Dim json = Post("EventService.svc/GetByCount", "{""startDate"":" & JsonDate(start) & ",""count"":5}")
        ' The __type entry comes first and names the subclass, which is what lets a client tell
        ' feed items apart.
        Assert.StartsWith("[{""__type"":""SeminarEventTodayDrabezo:#GARROLIX.Events""", json)
        Assert.Contains("""id"":""S" & id & """", json)
        Assert.Contains("""title"":""Feed talk""", json)
    End Sub

    <Fact>
    Public Sub SeminarEventServiceGetBySeminar()
        Dim seminarID = NewSeminar("httprange")
        Dim inRange = NewEvent(seminarID, Day.AddHours(15), "In range")
        NewEvent(seminarID, Day.AddDays(3), "Later")
        NewEvent(NewSeminar("httpother"), Day.AddHours(15), "Other seminar")
        Dim json = Post("SeminarEventService.svc/GetBySeminar",
            "{""seminarID"":" & seminarID & ",""startDate"":" & JsonDate(Day) & ",""endDate"":" & JsonDate(Day.AddDays(1)) & "}")
        ' Splitting on the key and counting the pieces counts how many events came back, which
        ' must be exactly one.
        Assert.Equal(1, json.Split({"""EventID"":"}, StringSplitOptions.None).Length - 1)
        Assert.Contains("""EventID"":" & inRange & ",", json)
    End Sub

    <Fact>
    Public Sub SeminarServiceGetActiveSeminarsWithAnEmptyBody()
        NewSeminar("httpactive")
        Assert.Contains("""Slug"":""httpactive""", Post("SeminarService.svc/GetActiveSeminars", Nothing))
    End Sub

    <Fact>
    Public Sub FileUploadThenDownload()
        ' The array has 300001 bytes, because the bound in Dim data(300000) is inclusive.
        Dim data(300000) As Byte
        For i As Integer = 0 To data.Length - 1
            data(i) = CByte(i * 7 Mod 251)
        Next
        Dim name = "agenda 28.pdf"
        ' The file name contains a space and goes in quotes in the form part, so the check below
        ' shows it comes back unchanged.
        Dim json = Post("SeminarFileUpload.ashx", New MultipartFormDataContent From {{New ByteArrayContent(data), """file""", """" & name & """"}})
        Assert.Contains("""filename"":""" & name & """", json)
        ' The new file id is taken from the JSON reply and used for the download.
        Dim fileID = RegularExpressions.Regex.Match(json, """fileID"":(\d+)").Groups(1).Value
        Dim response = Client.GetAsync("SeminarFileDownload.ashx?fileID=" & fileID).Result
        Assert.Equal(data, response.Content.ReadAsByteArrayAsync().Result)
        Assert.Equal("attachment", response.Content.Headers.ContentDisposition.DispositionType)
        Assert.Equal("""" & name & """", response.Content.Headers.ContentDisposition.FileName)
    End Sub

End Class
