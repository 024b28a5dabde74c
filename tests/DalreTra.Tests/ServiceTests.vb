Public Class ServiceTests

    ''' <summary>
    ''' The service's event log entries, oldest first.
    ''' </summary>
    Private Function EventLog() As String()
        If Not Directory.Exists("eventlog/Application") Then Return New String() {}
        Return (From file In Directory.GetFiles("eventlog/Application")
                Order By CInt(Path.GetFileNameWithoutExtension(file)) Select IO.File.ReadAllText(file)).ToArray()
    End Function

    <Fact>
    Public Sub ServiceLogsAFailedRunAndRecalculatesOnTheNextTick()
        NewFolder()
        Dim service As Process = Run(Root & "/scripts/service")
        Try
            ' OnStart finds NextRunDateTime empty; the first tick, 30 s on, is due and fails for the
            ' database taken away after the start.
            WaitFor(Function() EventLog().Length >= 1, 60)
            File.Move("data/TripSchl.mdb", "TripSchl.mdb")
            WaitFor(Function() EventLog().Length >= 3, 45)
            Dim entries As String() = EventLog()
            Assert.Contains("FormatException", entries(0))
            Assert.Contains("Calculating", entries(1))
            Assert.Contains("TripDateTotaler.Start", entries(2))

            File.Move("TripSchl.mdb", "data/TripSchl.mdb")
            WaitFor(Function() Rows("DAY_TOTAL_LIVE").Length > 0, 45)
            Assert.Contains("Calculating", EventLog()(3))
            Assert.Equal({"1 3", "2 5", "3 1", "4 1"}, Rows("DAY_TOTAL_LIVE"))
        Finally
            Run("-c ""kill $(cat dalretra.lock)""").WaitForExit()
            Assert.True(service.WaitForExit(10000))
        End Try
    End Sub

End Class
