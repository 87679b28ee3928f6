Imports GARROLIX.Events.Seminars.Services

''' <summary>
''' What the services read and write, with the services as the program creates them, against the SQL Server
''' stand-in. Each test keeps to its own year and slugs, so that the tests share one database.
''' </summary>
<Collection("database")>
Public Class DatabaseTests

    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so these services are created fresh
    ''' for every test, while the database underneath is shared by the whole collection.
    ''' </summary>
    Private ReadOnly Seminars As New SeminarService()
    Private ReadOnly Events As New SeminarEventService()
    Private ReadOnly Files As New SeminarEventFileService()

    ''' <summary>What an outside system writes (term codes, organizers, department events).</summary>
    Friend Shared Sub Sql(text As String, ParamArray values() As Object)
        ' The connection string is the same one the services use, so rows written here are read
        ' back by the services exactly like rows from another system; Using disposes both the
        ' connection and the command, even when ExecuteNonQuery throws.
        Using conn As New SqlClient.SqlConnection(Data.DB.EventsConnectionString()), cmd = conn.CreateCommand()
            cmd.CommandText = text
            For i As Integer = 0 To values.Length - 1
                ' Parameters are named by position, so the SQL text must say @p0 for the first
                ' value; one value may be referred to more than once, as the 'Last' department
                ' event does with @p0 for both its start and end.
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            conn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Term rows are what the term-based service calls look up, so each test that uses a term code
    ''' writes its own code and dates first.
    ''' </summary>
    Private Sub Term(code As String, first As Date, last As Date)
        Sql("INSERT INTO [InfoAccess].[STDNT_TERM_CODES] (TERM, TERM_BEGIN_DATE, TERM_END_DATE) VALUES (@p0, @p1, @p2);", code, first, last)
    End Sub

    ''' <summary>
    ''' Save's result is not used; the id is found again by reading the seminar back by slug, so
    ''' each caller passes a slug no other test uses. The start time is written as "14:30" and comes
    ''' back as "14:30:00".
    ''' </summary>
    Friend Shared Function NewSeminar(slug As String, Optional active As Boolean = True, Optional sortIndex As Short = 1, Optional organizer As Integer = -1) As Short
        Dim service As New SeminarService()
        service.Save(New SeminarDTO With {.title = "Seminar " & slug, .shortTitle = slug.ToUpper(), .slug = slug,
                      .isActive = active, .sortIndex = sortIndex, .organizer_user_id = organizer, .start_time = "14:30"})
        Return service.GetSeminar(slug).SeminarID
    End Function

    ''' <summary>
    ''' The event always ends one hour after it starts and is marked as not spanning days; the id
    ''' returned is the one SaveEvent gives.
    ''' </summary>
    Friend Shared Function NewEvent(seminarID As Short, start As Date, Optional title As String = "Talk", Optional cancelled As Boolean = False) As Integer
        Return New SeminarEventService().SaveEvent(New SeminarEventDTO With {.seminarID = seminarID, .title = title, .presenter = "Ada",
                                .startDate = start, .endDate = start.AddHours(1), .isCancelled = cancelled, .diffDay = False})
    End Function

    ''' <summary>
    ''' The data is 0, 1, …, 255, 0, 1, … for size bytes, so a size of 300 stores 300 bytes that
    ''' differ from a 10-byte upload. The returned metadata is not yet tied to an event.
    ''' </summary>
    Private Function Upload(name As String, Optional size As Integer = 10) As SeminarEventFileMetadataDTO
        Return Files.Save(New SeminarEventFileDTO With {.filename = name, .mime_type = "application/pdf",
                          .data = Enumerable.Range(0, size).Select(Function(i) CByte(i Mod 256)).ToArray()})
    End Function

    ''' <summary>
    ''' The metadata object passed in is changed in place and saved again, so after the call the
    ''' caller's copy carries the new event id and link text.
    ''' </summary>
    Private Sub Attach(file As SeminarEventFileMetadataDTO, eventID As Integer, linkText As String)
        file.eventID = eventID
        file.link_text = linkText
        Files.Save(file)
    End Sub

    ''' <summary>What a client of the data contract gets back.</summary>
    Private Shared Function RoundTrip(Of T)(value As T) As T
        ' Writing to JSON and reading back leaves only what the data contract carries, so a test
        ' sees the object as a client of the service would.
        Dim serializer As New Runtime.Serialization.Json.DataContractJsonSerializer(GetType(T))
        Using stream As New IO.MemoryStream
            serializer.WriteObject(stream, value)
            stream.Position = 0
            Return CType(serializer.ReadObject(stream), T)
        End Using
    End Function

    ''' <summary>
    ''' The ids keep the order the service returned, so comparing with an array checks both which
    ''' events came back and in what order.
    ''' </summary>
    Private Shared Function Ids(events As IEnumerable(Of SeminarEvent)) As Integer()
        Return events.Select(Function(e) e.EventID).ToArray()
    End Function

    ' EventService

    <Fact>
    Public Sub FeedMergesSeminarAndDeptEventsByStartAndCutsToCount()
        ' Trace with a count of 2: the cancelled seminar event at 09:00 is skipped, the department
        ' event at 12:00 comes first, the seminar event the next day comes second, and the later
        ' department event 'Last' is cut by the count.
        Dim sem = NewSeminar("feedcount")
        Dim late = NewEvent(sem, #3/2/2199 10:00#)
        NewEvent(sem, #3/1/2199 09:00#, "Skipped", cancelled:=True)
        Sql("INSERT INTO [DeptEvents].[events] (summary, descr_text, descr_html, dt_start, dt_end, location) VALUES (@p0, 'text', '<p>html</p>', @p1, @p2, 'Hall');", "Open house", #3/1/2199 12:00#, #3/1/2199 13:00#)
        Sql("INSERT INTO [DeptEvents].[events] (summary, dt_start, dt_end) VALUES ('Last', @p0, @p0);", #3/5/2199#)

        Dim feed = New EventService().GetByCount(#3/1/2199#, 2)

        Assert.Equal(2, feed.Count)
        ' Department items have ids starting with "D", and seminar items "S" followed by the
        ' EventID, which is why the second item is checked against "S" & late.
        Assert.StartsWith("D", feed(0).id)
        Assert.Equal("Open house", feed(0).title)
        ' The feed's narrative listing takes the HTML description, not the plain text one.
        Assert.Equal("<p>html</p>", feed(0).narrative_listing)
        Assert.Equal("S" & late, feed(1).id)
    End Sub

    <Fact>
    Public Sub FeedByDateHoldsTheSeminarEventsInRange()
        Dim sem = NewSeminar("feedbydate")
        Dim inRange = NewEvent(sem, #5/2/2102 10:00#, "Growth")
        ' This event falls a month after the end of the queried range, so only the first one may
        ' come back.
        NewEvent(sem, #7/1/2102 10:00#)

        Dim feed = New EventService().GetByDate(#5/1/2102#, #6/1/2102#)

        Assert.Equal({"S" & inRange}, feed.Select(Function(f) f.id).ToArray())
        Assert.Equal("Growth", feed(0).title)
    End Sub

    ' SeminarEventService

    <Fact>
    Public Sub SaveEventInsertsANewEventAndUpdatesAnExistingOne()
        Dim dto As New SeminarEventDTO With {.seminarID = NewSeminar("saveevent"), .title = "First", .startDate = #1/3/2103 10:00#, .endDate = #1/3/2103 11:00#}
        Dim id = Events.SaveEvent(dto)
        Assert.True(id > 0)

        ' Reading back gives a DTO that carries its id, so the second save updates that row and
        ' returns the same id instead of inserting.
        dto = Events.GetDTO(id)
        dto.title = "Second"
        Assert.Equal(id, Events.SaveEvent(dto))
        Assert.Equal("Second", Events.GetDTO(id).title)
        ' A further new event must get a different id, which shows that the update did not take
        ' over the insert path.
        Assert.NotEqual(id, NewEvent(dto.seminarID, #1/4/2103#))
    End Sub

    <Fact>
    Public Sub DeleteEventRemovesIt()
        Dim id = NewEvent(NewSeminar("deleteevent"), #1/1/2104#)
        Events.DeleteEvent(id)
        ' GetDTO gives Nothing, not an exception, once the row is gone.
        Assert.Null(Events.GetDTO(id))
    End Sub

    <Fact>
    Public Sub GetEventCarriesSeminarFieldsAndFiles()
        Dim id = NewEvent(NewSeminar("getevent"), #1/5/2105 15:00#, "Trade")
        ' The two files differ in size, 300 and 10 bytes, so the size check below shows that each
        ' file reports its own size.
        Attach(Upload("paper.pdf", 300), id, "Paper")
        Attach(Upload("slides.pdf"), id, "Slides")

        Dim sEvent = Events.GetEvent(id)

        Assert.Equal("Trade", sEvent.Title)
        Assert.Equal("Seminar getevent", sEvent.SeminarTitle)
        Assert.Equal("getevent", sEvent.SeminarSlug)
        Assert.Equal(#1/5/2105 15:00#, sEvent.StartDate)
        ' The order of the event's files is not part of the contract, so the link texts are sorted
        ' before they are compared.
        Assert.Equal({"Paper", "Slides"}, sEvent.Files.Select(Function(f) f.link_text).OrderBy(Function(t) t).ToArray())
        Assert.Equal(300, sEvent.Files.Single(Function(f) f.link_text = "Paper").file_size)
        ' An id with no row gives Nothing.
        Assert.Null(Events.GetEvent(-5))
    End Sub

    <Fact>
    Public Sub GetByDateKeepsToActiveSeminars()
        Dim active = NewEvent(NewSeminar("bydate"), #2/1/2106#)
        ' Same day as the event above, but its seminar is inactive, so it must be left out.
        NewEvent(NewSeminar("bydateoff", active:=False), #2/1/2106#)
        Assert.Equal({active}, Ids(Events.GetByDate(#1/1/2106#, #12/31/2106#)))
    End Sub

    <Fact>
    Public Sub GetByTermTakesTheTermsDates()
        ' Term codes and years differ from test to test, because all the tests write to one
        ' database.
        Term("A107", #1/1/2107#, #6/30/2107#)
        Dim sem = NewSeminar("byterm")
        Dim inTerm = NewEvent(sem, #2/1/2107#)
        NewEvent(sem, #8/1/2107#)
        Assert.Equal({inTerm}, Ids(Events.GetByTerm("A107")))
    End Sub

    <Fact>
    Public Sub GetTermByDateOrdersBySeminarThenStart()
        Term("A108", #1/1/2108#, #6/30/2108#)
        ' The seminars are created in the reverse of their sort order, and the events of the first
        ' seminar are inserted out of start order, so the expected a1, a2, b can only come from
        ' sorting by sort index and then by start; the event after the term ends is dropped.
        Dim second = NewSeminar("termbydateb", sortIndex:=2)
        Dim first = NewSeminar("termbydatea", sortIndex:=1)
        Dim b = NewEvent(second, #2/1/2108#)
        Dim a2 = NewEvent(first, #3/1/2108#)
        Dim a1 = NewEvent(first, #2/15/2108#)
        NewEvent(first, #9/1/2108#)
        Assert.Equal({a1, a2, b}, Ids(Events.GetTermByDate(#4/1/2108#)))
    End Sub

    <Fact>
    Public Sub GetBySeminarKeepsToThatSeminar()
        Dim sem = NewSeminar("byseminar")
        Dim mine = NewEvent(sem, #2/1/2109#)
        NewEvent(NewSeminar("byseminarother"), #2/1/2109#)
        Assert.Equal({mine}, Ids(Events.GetBySeminar(sem, #1/1/2109#, #12/31/2109#)))
    End Sub

    <Fact>
    Public Sub GetBySeminarByTermBySlugWithDateOrTermCode()
        Term("A110", #1/1/2110#, #6/30/2110#)
        Dim mine = NewEvent(NewSeminar("slugterm"), #2/1/2110#)
        NewEvent(NewSeminar("slugtermother"), #2/1/2110#)
        ' Both overloads must select the same term: one takes a date inside the term, the other
        ' the term code.
        Assert.Equal({mine}, Ids(Events.GetBySeminarByTerm("slugterm", #3/1/2110#)))
        Assert.Equal({mine}, Ids(Events.GetBySeminarByTerm("slugterm", "A110")))
    End Sub

    <Fact>
    Public Sub GetTodayEventsSkipsCancelledAndCutsToCount()
        Dim sem = NewSeminar("today")
        ' With a count of 2 the cancelled event is skipped and does not use up a place, so the
        ' second and third events come back and the fourth is cut.
        NewEvent(sem, #1/1/2198 10:00#, cancelled:=True)
        Dim first = NewEvent(sem, #1/2/2198#)
        Dim second = NewEvent(sem, #1/3/2198#)
        NewEvent(sem, #1/4/2198#)
        Assert.Equal({"S" & first, "S" & second}, Events.GetTodayEvents(#1/1/2198#, 2).Select(Function(f) f.id).ToArray())
    End Sub

    <Fact>
    Public Sub GetNextEventSkipsCancelledOrIsNothing()
        Dim sem = NewSeminar("nextevent")
        NewEvent(sem, #1/10/2112#, cancelled:=True)
        Dim nextOne = NewEvent(sem, #1/20/2112 16:00#)
        Assert.Equal(nextOne, Events.GetNextEvent("nextevent", #1/5/2112#).EventID)
        ' A time later on the event's own day, after it has ended, still returns that event, while
        ' the next day returns Nothing.
        Assert.Equal(nextOne, Events.GetNextEvent("nextevent", #1/20/2112 18:00#).EventID)
        Assert.Null(Events.GetNextEvent("nextevent", #1/21/2112#))
    End Sub

    <Fact>
    Public Sub GetDTOReadsTheStoredRow()
        Dim dto As New SeminarEventDTO With {.seminarID = NewSeminar("eventdto"), .title = "Labor", .presenter_institution = "MIT",
            .startDate = #1/13/2113 10:00#, .endDate = #1/13/2113 11:00#, .isCancelled = False, .is_job_market = True,
            .uid = Guid.NewGuid(), .sequence = 2, .photo_id = 44}
        Dim stored = Events.GetDTO(Events.SaveEvent(dto))
        Assert.Equal({"Labor", "MIT"}, {stored.title, stored.presenter_institution})
        Assert.Equal(dto.uid, stored.uid)
        ' The literal is 2S because sequence is a Short, and Assert.Equal compares values of the
        ' same type.
        Assert.Equal(2S, stored.sequence)
        Assert.Equal(44, stored.photo_id)
        Assert.True(stored.is_job_market)
        Assert.False(stored.isCancelled)
        Assert.Equal(#1/13/2113 11:00#, stored.endDate)
        ' An event saved without a photo id reads back with Nothing for it.
        Assert.Null(Events.GetDTO(Events.SaveEvent(New SeminarEventDTO With {.seminarID = dto.seminarID, .startDate = #1/14/2113#, .endDate = #1/14/2113#})).photo_id)
    End Sub

    ' SeminarService

    <Fact>
    Public Sub SaveInsertsANewSeminarAndUpdatesAnExistingOne()
        Dim id = NewSeminar("saveseminar")
        Dim dto = Seminars.GetDTO(id)
        ' The time written as "14:30" is read back as hours, minutes and seconds, and a missing
        ' end time comes back as an empty string, not Nothing.
        Assert.Equal("14:30:00", dto.start_time)
        Assert.Equal("", dto.end_time)

        dto.title = "Renamed"
        dto.end_time = "16:00"
        Seminars.Save(dto)

        dto = Seminars.GetDTO(id)
        Assert.Equal({"Renamed", "16:00:00"}, {dto.title, dto.end_time})
        ' Saving the DTO read back updates the same row, so the slug still appears only once.
        Assert.Equal(1, Seminars.GetAllSeminars().Where(Function(s) s.Slug = "saveseminar").Count())
    End Sub

    <Fact>
    Public Sub GetDTOReadsTheSeminarRow()
        Dim dto = Seminars.GetDTO(NewSeminar("seminardto", sortIndex:=7))
        Assert.Equal({"seminardto", "SEMINARDTO"}, {dto.slug, dto.shortTitle})
        ' 7S matches the Short type of sortIndex.
        Assert.Equal(7S, dto.sortIndex)
        Assert.Null(Seminars.GetDTO(-3))
    End Sub

    <Fact>
    Public Sub GetSeminarByIdOrSlugCarriesTheOrganizer()
        ' The organizer row is written as another system would write it, under a user id no other
        ' test uses.
        Sql("INSERT INTO [Seminars].[organizers] (user_id, first_name, last_name, mail, office_phone) VALUES (@p0, 'Grace', 'Hopper', 'gh@example.org', '555-0100');", 1601)
        Dim id = NewSeminar("organizer", organizer:=1601)

        Dim byId = Seminars.GetSeminar(id)
        Assert.Equal({"Grace", "Hopper", "gh@example.org", "555-0100"}, {byId.OrganizerFirstName, byId.OrganizerLastName, byId.OrganizerMail, byId.OrganizerOfficePhone})
        ' The seminar's default start time is the stored start time as a TimeSpan.
        Assert.Equal(New TimeSpan(14, 30, 0), byId.DefaultStartTime)
        Assert.Equal("Seminar organizer", Seminars.GetSeminar("organizer").Title)
        ' A seminar whose organizer id matches no row gives an empty mail, not Nothing.
        Assert.Equal("", Seminars.GetSeminar(NewSeminar("noorganizer")).OrganizerMail)
    End Sub

    <Fact>
    Public Sub GetActiveSeminarsLeavesOutInactiveOnes()
        NewSeminar("active")
        NewSeminar("activeoff", active:=False)
        Dim slugs = Seminars.GetActiveSeminars().Select(Function(s) s.Slug).ToList()
        Assert.Contains("active", slugs)
        Assert.DoesNotContain("activeoff", slugs)
    End Sub

    <Fact>
    Public Sub GetSeminarsInTermHoldsThoseWithAnEventInTheTerm()
        Term("A118", #1/1/2118#, #6/30/2118#)
        NewEvent(NewSeminar("interm"), #2/1/2118#)
        NewEvent(NewSeminar("intermlater"), #8/1/2118#)
        ' Only seminars with an event inside the term dates count; the other seminar's event falls
        ' after the term ends.
        Assert.Equal({"interm"}, Seminars.GetSeminarsInTerm("A118").Select(Function(s) s.Slug).ToArray())
    End Sub

    <Fact>
    Public Sub GetAllSeminarsHoldsInactiveOnesToo()
        NewSeminar("allinactive", active:=False)
        Assert.Contains("allinactive", Seminars.GetAllSeminars().Select(Function(s) s.Slug))
    End Sub

    ' SeminarEventFileService

    <Fact>
    Public Sub SaveUploadStoresItOnNoEvent()
        Dim meta = Upload("Agenda.pdf", 1234)
        Assert.True(meta.fileID > 0)
        ' A fresh upload belongs to no event, and the extension is derived from the file name.
        Assert.Equal(-1, meta.eventID)
        Assert.Equal({"Agenda.pdf", "application/pdf", ".pdf"}, {meta.filename, meta.mime_type, meta.extension})
        Assert.Equal(1234, meta.file_size)
        ' The DTO goes through JSON before Save, and its size of 3 shows that the file size is
        ' counted from the data that survived the round trip.
        Assert.Equal(3, Files.Save(RoundTrip(New SeminarEventFileDTO With {.filename = "a.pdf", .data = {1, 2, 3}})).file_size)
    End Sub

    <Fact>
    Public Sub SaveMetadataAttachesTheFileWithItsLinkText()
        Dim id = NewEvent(NewSeminar("attach"), #1/1/2121#)
        Dim meta = Upload("a.pdf")
        Attach(meta, id, "Agenda")
        Dim stored = Files.GetMetadataDTO(meta.fileID)
        Assert.Equal(id, stored.eventID)
        Assert.Equal("Agenda", stored.link_text)
    End Sub

    <Fact>
    Public Sub SaveFileListMakesTheEventsFilesExactlyTheListed()
        Dim id = NewEvent(NewSeminar("filelist"), #1/1/2122#)
        Dim dropped = Upload("a.pdf")
        Dim kept = Upload("b.pdf")
        Attach(dropped, id, "A")
        Attach(kept, id, "B")
        Dim added = Upload("c.pdf")
        Dim elsewhere = Upload("d.pdf")
        Attach(elsewhere, NewEvent(NewSeminar("filelistother"), #1/1/2122#), "D")

        ' The list names the kept file with new link text and the newly added file; the dropped
        ' file is not in it, and the file of the other event is not touched.
        Files.Save(New SeminarEventFileListDTO(id, New List(Of SeminarEventFileInfoDTO) From {
            New SeminarEventFileInfoDTO With {.fileID = kept.fileID, .link_text = "B2"},
            New SeminarEventFileInfoDTO With {.fileID = added.fileID, .link_text = "C"}}))

        Assert.Equal({"B2", "C"}, Files.GetMetadataByEvent(id).Select(Function(f) f.link_text).OrderBy(Function(t) t).ToArray())
        ' A file left out of the list is deleted, not just unlinked, so its metadata is gone.
        Assert.Null(Files.GetMetadataDTO(dropped.fileID))
        Assert.Equal("D", Files.GetMetadataDTO(elsewhere.fileID).link_text)

        ' An empty list removes every file of the event.
        Files.Save(New SeminarEventFileListDTO(id, New List(Of SeminarEventFileInfoDTO)))
        Assert.Empty(Files.GetMetadataByEvent(id))
    End Sub

    <Fact>
    Public Sub GetFileDataGivesTheStoredBytes()
        ' 200000 bytes far exceeds TdsStream's 4096-byte packet size, so the data has to cross
        ' many packets each way and still come back byte for byte.
        Dim meta = Upload("big.bin", 200000)
        Dim stored = Files.GetFileData(meta.fileID)
        Assert.Equal(Enumerable.Range(0, 200000).Select(Function(i) CByte(i Mod 256)).ToArray(), stored.data)
        ' The file size survives the JSON round trip of the full file DTO.
        Assert.Equal(200000, RoundTrip(stored).file_size)
    End Sub

    <Fact>
    Public Sub GetMetadataDTOIsNothingForAnUnknownFile()
        Assert.Equal("x.txt", Files.GetMetadataDTO(Upload("x.txt").fileID).filename)
        Assert.Null(Files.GetMetadataDTO(-9))
    End Sub

    <Fact>
    Public Sub GetMetadataByEventListsItsFiles()
        Dim id = NewEvent(NewSeminar("eventfiles"), #1/1/2125#)
        Attach(Upload("one.pdf"), id, "One")
        ' An upload that was never attached must not show up among the event's files.
        Upload("loose.pdf")
        Assert.Equal({"one.pdf"}, Files.GetMetadataByEvent(id).Select(Function(f) f.filename).ToArray())
    End Sub

    <Fact>
    Public Sub MaintenanceDeletesOldUnattachedUploadsOnly()
        Dim oldLoose = Upload("old.pdf")
        Dim recentLoose = Upload("new.pdf")
        Dim oldAttached = Upload("kept.pdf")
        Attach(oldAttached, NewEvent(NewSeminar("maintenance"), #1/1/2126#), "Kept")
        ' Setting tm_add back by hand puts the first loose upload and the attached one six days in
        ' the past and the other loose upload three days in the past. The result pins only that
        ' six days is old enough to be deleted and three days is not.
        Sql("UPDATE [Seminars].[files] SET tm_add = @p0 WHERE fileID IN (@p1, @p2);", Date.UtcNow.AddDays(-6), oldLoose.fileID, oldAttached.fileID)
        Sql("UPDATE [Seminars].[files] SET tm_add = @p0 WHERE fileID = @p1;", Date.UtcNow.AddDays(-3), recentLoose.fileID)

        Files.Maintenance()

        Assert.Null(Files.GetMetadataDTO(oldLoose.fileID))
        Assert.NotNull(Files.GetMetadataDTO(recentLoose.fileID))
        Assert.NotNull(Files.GetMetadataDTO(oldAttached.fileID))
    End Sub

End Class
