Imports System.IO
Imports System.Runtime.Serialization.Json

''' <summary>Rules that need no database.</summary>
Public Class ModelTests

    ''' <summary>
    ''' The event id is always 7, so every seminar item's id is "S7".
    ''' </summary>
    Private Shared Function Item(title As String, presenter As String, institution As String, jobMarket As Boolean) As SeminarEventTodayDrabezo
        Return New SeminarEventTodayDrabezo(New SeminarEvent With {.EventID = 7, .Title = title, .Presenter = presenter,
            .PresenterInstitution = institution, .IsJobMarket = jobMarket, .SeminarTitle = "Macro Lunch"})
    End Function

    <Fact>
    Public Sub SeminarItemTitleAndSubtitle()
        Dim untitled = Item("", "Ada Lovelace", "MIT", True)
        Assert.Equal("S7", untitled.id)
        ' With no title, the title becomes "TBA" with the presenter and institution after a dash,
        ' and the subtitle is the seminar title with a job market note.
        Assert.Equal("TBA - Ada Lovelace, MIT", untitled.title)
        Assert.Equal("Macro Lunch - Job Market Talk", untitled.subtitle)
        ' With no presenter, the title is "TBA" alone, even though an institution is given.
        Assert.Equal("TBA", Item("", "", "MIT", False).title)

        Dim titled = Item("Growth", "Ada Lovelace", "MIT", True)
        Assert.Equal("Growth", titled.title)
        ' With a title, the subtitle holds the presenter, (JMC) for a job market talk and then the
        ' institution; with no institution it is just the presenter, and with no presenter it
        ' falls back to the seminar title.
        Assert.Equal("Ada Lovelace (JMC), MIT", titled.subtitle)
        Assert.Equal("Ada Lovelace", Item("Growth", "Ada Lovelace", "", False).subtitle)
        Assert.Equal("Macro Lunch", Item("Growth", "", "MIT", False).subtitle)
    End Sub

    <Fact>
    Public Sub FileExtensionComesFromTheLastDot()
        Assert.Equal(".pdf", New SeminarEventFileMetadataDTO With {.filename = "AGENDA.v2.pdf"}.extension)
        Assert.Equal("", New SeminarEventFileMetadataDTO With {.filename = "AGENDA"}.extension)
        ' Only the part after the last dot counts, and a name that is nothing but a dot and an
        ' extension gets no extension.
        Assert.Equal("", New SeminarEventFileMetadataDTO With {.filename = ".pdf"}.extension)
    End Sub

    <Fact>
    Public Sub FeedListSerializesWithItsSubclasses()
        Dim feed As IList(Of TodayDrabezoEvent) = New List(Of TodayDrabezoEvent) From {
            Item("Growth", "Ada", "", False),
            New DeptEventTodayDrabezo(New DeptEvent With {.EventID = 3, .Summary = "Open house", .DescriptionHTML = "<p>x</p>"})}
        ' The serializer is declared for the list of the base type, so both subclasses have to be
        ' known to the data contract for writing and reading to work.
        Dim serializer As New DataContractJsonSerializer(GetType(IList(Of TodayDrabezoEvent)))
        Using stream As New MemoryStream
            serializer.WriteObject(stream, feed)
            Dim json As String = Text.Encoding.UTF8.GetString(stream.ToArray())
            Assert.Contains("""id"":""S7""", json)
            Assert.Contains("""title"":""Open house""", json)
            ' D3 must appear exactly once in the JSON.
            Assert.Equal(1, json.Split(New String() {"""id"":""D3"""}, StringSplitOptions.None).Length - 1)
            stream.Position = 0
            Dim back = CType(serializer.ReadObject(stream), IList(Of TodayDrabezoEvent))
            Assert.IsType(Of SeminarEventTodayDrabezo)(back(0))
            ' Reading the JSON back rebuilds each item as its own subclass, not as the base type.
            Assert.IsType(Of DeptEventTodayDrabezo)(back(1))
        End Using
    End Sub

    <Fact>
    Public Sub SeminarVEventIsACalendarEvent()
        Assert.IsAssignableFrom(Of Ical.Net.Event)(New SeminarVEvent(New SeminarEvent With {.EventID = 30}))
    End Sub

    <Fact>
    Public Sub ConnectionStringComesFromTheConfigFileOrIsAskedFor()
        ' The host and port are written in SQL Server's comma form.
        Assert.Contains("127.0.0.1,14330", Data.DB.EventsConnectionString())
        ' The new domain reads its config from none.config, so the lookup runs without this
        ' project's connection string.
        Dim setup As New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, .ConfigurationFile = "none.config"}
        Dim domain As AppDomain = AppDomain.CreateDomain("no config", Nothing, setup)
        Try
            ' Exceptions thrown in the other domain come back across to this call, so the message
            ' can be checked here.
            Dim ex = Assert.ThrowsAny(Of Exception)(Sub() domain.DoCallBack(AddressOf ReadConnectionString))
            Assert.Equal("Connection string ""events"" must be defined in the config file", ex.Message)
        Finally
            ' Unloading in Finally removes the domain even when an assertion fails.
            AppDomain.Unload(domain)
        End Try
    End Sub

    ''' <summary>
    ''' The method is Shared and takes no arguments, so that DoCallBack can run it inside the other
    ''' domain.
    ''' </summary>
    Private Shared Sub ReadConnectionString()
        Data.DB.EventsConnectionString()
    End Sub

End Class
