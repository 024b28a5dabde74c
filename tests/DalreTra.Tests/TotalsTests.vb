Imports DalreTra.TripDateTotaler

Public Class TotalsTests

    ''' <summary>
    ''' Each entry is a day offset from today followed by a trip total: "2 5" means five trips two
    ''' days from today. Two tests use these rows.
    ''' </summary>
    Private ReadOnly DayTotals As String() = {"1 3", "2 5", "3 1", "4 1"}

    <Fact>
    Public Sub CalculateCountsEachSourceAndVehicleRuleAndSavesTheRun()
        NewFolder()
        Dim totaler As New TripDateTotaler.TripDateTotaler()
        totaler.Start()

        ' Day 1 booked trips, day 2 and 3 unassigned ones (calculated, NUMTYPE override, alternate
        ' carrying every rider, no capacity), day 4 the pending request; see stubs/Trip.sql.
        Assert.Equal(DayTotals, Rows("DAY_TOTAL_LIVE"))
        ' The rows read as day offset, vehicle type, count. Day 2 splits into 2 BUS and 3 VAN,
        ' which add up to its total of 5.
        Assert.Equal({"1 BUS 2", "2 BUS 2", "2 VAN 3", "3 VAN 1", "4 BUS 1"}, Rows("DAY_VEHICLETYPE_TOTAL_LIVE"))
        Assert.Equal({"1 Athletics 1", "1 Field Trip 2", "2 Athletics 1", "2 Field Trip 1", "3 Field Trip 1", "4 Field Trip 1"}, _
            Rows("DAY_SCHEDULE_TOTAL_LIVE"))
        ' Rows turns the event's date into days from today, so the leading 0 means the run was
        ' logged today.
        Assert.StartsWith("0 Calculate Completed in", Rows("EVENTS").Single())

        ' NextRunDateTime is Interval (180) minutes after LastRunDateTime, and is what the service reads.
        Dim settings As String() = Rows("SETTINGS")
        ' Rows sorts the rows as text, so the LastRunDateTime and NextRunDateTime settings land at
        ' indexes 1 and 2. Both values come back as text, and CDate parses them.
        Dim lastRun As Date = CDate(settings(1).Substring("LastRunDateTime ".Length))
        Dim nextRun As Date = CDate(settings(2).Substring("NextRunDateTime ".Length))
        ' The 0.02-minute upper bound allows about 1.2 s between the two stored times.
        Assert.InRange((nextRun - lastRun).TotalMinutes, 180, 180.02)
        Assert.Equal(nextRun, totaler.GetNextRunDate())
        totaler.Dispose()
    End Sub

    <Fact>
    Public Sub FailedRunReturnsFalseAndLeavesTheLiveTotals()
        NewFolder()
        Dim totaler As New TripDateTotaler.TripDateTotaler()
        ' The first Start fills the live totals. Deleting TripSchl.mdb afterwards makes the next
        ' Calculate fail.
        totaler.Start()
        File.Delete("data/TripSchl.mdb")

        Dim dl As New DataLayer(TripIni)
        Dim nextRun As Date
        Assert.False(dl.Calculate(nextRun))
        Assert.NotNull(dl.GetLastException())
        ' A failed run leaves the earlier live totals in place.
        Assert.Equal(DayTotals, Rows("DAY_TOTAL_LIVE"))
        ' Start rethrows DataLayer's last exception when Calculate returns False.
        Assert.ThrowsAny(Of Exception)(Sub() totaler.Start())
    End Sub

    <Fact>
    Public Sub CalendarNotesCarryTheDayTotals()
        NewFolder()
        Call New TripDateTotaler.TripDateTotaler().Start()

        ' The range runs from today through day 41, and the last assertion shows that the end day
        ' is included. The collection is keyed by Date.
        Dim notes As CalendarNoteCollection = New DataLayer(TripIni).GetCalendarNotes(Date.Today, Date.Today.AddDays(41))
        Dim closure As CalendarNote = CType(notes(Date.Today.AddDays(1)), CalendarNote)
        Assert.Equal("3 Snow closure True 3", $"{closure.Severity} {closure.ShortText} {closure.SchoolIsClosed} {closure.TotalTrips}")
        Dim request As CalendarNote = CType(notes(Date.Today.AddDays(4)), CalendarNote)
        ' Day 4 has trips but no note text, so its severity is 0 and its short text is empty,
        ' which leaves two spaces between the values.
        Assert.Equal("0  1", $"{request.Severity} {request.ShortText} {request.TotalTrips}")
        Assert.True(notes.Contains(Date.Today.AddDays(41)))
    End Sub

    <Fact>
    Public Sub TripRequestByNumberAndDistrict()
        ' No totals run is needed here, because request lookup and district info read the sample
        ' databases directly.
        NewFolder()
        Dim request As TripRequest = TripRequest.GetTripRequestByRequestNumber(1001)
        Assert.Equal({"Lincoln High School", "Science Museum", "jsmith@example.org", "Pending"}, _
            {request.Customer, request.Destination, request.RequestorEmail, request.Status})
        Assert.Equal(Date.Today.AddDays(4), request.DepartDate)
        Assert.Null(TripRequest.GetTripRequestByRequestNumber(999))
        Assert.Equal("Springfield Public Schools<br>100 Main Street<br>Springfield, IL 62701<br>(217) 555-0100", _
            TripRequest.GetDistrictInfo())
    End Sub

End Class
