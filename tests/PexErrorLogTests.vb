Imports System.IO
Imports Xunit

Public Class PexErrorLogTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so the data folder is looked up again for every
    ''' test.
    ''' </summary>
    Private ReadOnly data As String = DataFolder()

    Private Function DataLines(ByVal file As String) As String()
        Return System.IO.File.ReadAllLines(Path.Combine(data, file))
    End Function

    <Fact>
    Public Sub DebugLogKeepsThePreviousLogAndWritesEachForm()
        File.WriteAllText(Path.Combine(data, "pm_debug.log"), "previous run" & vbCrLf)
        ' Dropping the cached instance makes the next Write behave as a new process would, moving
        ' the earlier log to pm_debug_last.log.
        ForgetDebugLog()
        PexErrorLog.Write("stamped")
        PexErrorLog.WriteWithoutTimestamp("plain")
        ' The arguments are joined with single spaces, and the line ends with a trailing space.
        PexErrorLog.WriteArgs("bar", 3, "of", 5)
        ' The report puts the outer message on its own line, the inner message on a later line,
        ' and ends with the end marker.
        PexErrorLog.Write(New Exception("outer", New InvalidOperationException("inner")))
        Dim other As String = Path.Combine(NewTempFolder(), "other.log")
        ' With an explicit path, the line goes to that file with no timestamp.
        PexErrorLog.Write("elsewhere", other)

        Assert.Equal({"previous run"}, DataLines("pm_debug_last.log"))
        Dim lines() As String = DataLines("pm_debug.log")
        Assert.Matches("^\d\d:\d\d:\d\d\tstamped$", lines(0))
        Assert.Equal("plain", lines(1))
        Assert.EndsWith(vbTab & "bar 3 of 5 ", lines(2))
        Assert.EndsWith(vbTab & "outer", lines(3))
        Assert.Contains(lines, Function(l) l.EndsWith(vbTab & "inner"))
        Assert.EndsWith(vbTab & " * End Exception Report *", lines.Last())
        Assert.Equal({"elsewhere"}, File.ReadAllLines(other))

        PexErrorLog.ClearLog()
        Assert.False(File.Exists(Path.Combine(data, "pm_debug.log")))
    End Sub

    <Fact>
    Public Sub DisabledLogWritesNothing()
        PexErrorLog.ClearLog()
        PexErrorLog.ClearBTLog()
        ' The tests share this static switch and run one at a time, so Finally must turn it back
        ' on for the tests that follow.
        PexErrorLog.SetEnableLog(False)
        Try
            PexErrorLog.Write("hidden")
            PexErrorLog.WriteBTLog("hidden")
        Finally
            PexErrorLog.SetEnableLog(True)
        End Try
        Assert.False(File.Exists(Path.Combine(data, "pm_debug.log")))
        Assert.False(File.Exists(Path.Combine(data, "PMBacktest.log")))
    End Sub

    <Fact>
    Public Sub PathEndingInBackslashGetsTheDefaultFileName()
        Dim folder As String = NewTempFolder()
        ' A path ending in a backslash is treated as a folder and gets the default file name.
        PexErrorLog.WriteWithoutTimestamp("in folder", folder & "\")
        Assert.Equal({"in folder"}, File.ReadAllLines(Path.Combine(folder, "pm_debug.log")))
    End Sub

    <Fact>
    Public Sub TimersAndAveragersWriteTheirLines()
        PexErrorLog.ClearLog()
        PexErrorLog.StartTimer("Run")
        PexErrorLog.WriteTiming("Step")
        PexErrorLog.StopTimer("Run")
        PexErrorLog.StartAverager("bars")
        PexErrorLog.AddAveragerTime("bars")
        PexErrorLog.AddAveragerTime("bars")
        PexErrorLog.StopAverager("bars")
        ' Stopping an averager that was never started must add no line, which keeps the count at
        ' four.
        PexErrorLog.StopAverager("never started")

        Dim lines() As String = DataLines("pm_debug.log")
        Assert.Equal(4, lines.Length)
        Assert.Matches("\tRun started at \S+", lines(0))
        Assert.Matches("\tStep at \S+ \(\d\d:\d\d:[\d.]+\) \(\d\d:\d\d:[\d.]+\)$", lines(1))
        Assert.Matches("\tRun completed at \S+ \(\d\d:\d\d:[\d.]+\) \(\d\d:\d\d:[\d.]+\)$", lines(2))
        Assert.Matches("\tAverage bars: \d\d:\d\d:[\d.]+ \(2\)$", lines(3))
    End Sub

    <Fact>
    Public Sub AveragerMadeByAddCountsFromZero()
        PexErrorLog.ClearLog()
        For i As Integer = 1 To 3
            ' The first add only creates the averager and starts it counting from zero, so three
            ' adds report a count of 2.
            PexErrorLog.AddAveragerTime("added")
        Next
        PexErrorLog.StopAverager("added")
        Assert.Matches("\tAverage added: \S+ \(2\)$", DataLines("pm_debug.log").Single())
    End Sub

    <Fact>
    Public Sub TabbedDataAndSpecialLogsMakeTheirSubfolder()
        Dim subfolder As String = Path.Combine(data, Guid.NewGuid().ToString())
        Dim name As String = Path.GetFileName(subfolder)
        ' The relative path lands under the data folder, and the library creates the missing
        ' subfolder.
        PexErrorLog.WriteTabbedData(New List(Of String) From {"Symbol", "Close", "Rank"}, name & "\tabbed.txt")
        PexErrorLog.WriteSpecialLog("special line", name & "\special.log")

        ' Items are joined by tabs, and a blank line follows the row.
        Assert.Equal({"Symbol" & vbTab & "Close" & vbTab & "Rank", ""}, File.ReadAllLines(Path.Combine(subfolder, "tabbed.txt")))
        Assert.Equal({"special line"}, File.ReadAllLines(Path.Combine(subfolder, "special.log")))
        Directory.Delete(subfolder, True)
    End Sub

    <Fact>
    Public Sub BackTestLogIsClearedAndWritten()
        PexErrorLog.WriteBTLog("old run")
        ' The earlier line must be gone, so clearing empties the file rather than marking it.
        PexErrorLog.ClearBTLog()
        PexErrorLog.WriteBTLog("Bar 1")
        PexErrorLog.WriteBTLog("Bar 2")
        Assert.Equal({"Bar 1", "Bar 2"}, DataLines("PMBacktest.log"))
    End Sub

    <Fact>
    Public Sub WalkForwardLogWritesOnlyWhatIsSaved()
        PexErrorLog.WriteWFLog("old run", True)
        PexErrorLog.ClearWFLog()
        PexErrorLog.WriteWFLog("Window 1", True)
        ' With the save flag False, nothing is written.
        PexErrorLog.WriteWFLog("not saved", False)
        Assert.Equal({"Window 1"}, DataLines("PMWalkforward.log"))
    End Sub

    <Fact>
    Public Sub StartupLogIsClearedAndWrittenWithDateAndTime()
        PexErrorLog.WriteStartupLog("old run")
        PexErrorLog.ClearStartupLog()
        PexErrorLog.WriteStartupLog("Loaded")
        Dim lines() As String = DataLines("PMStartup.log")
        Assert.Equal(2, lines.Length)
        ' Each startup line begins with a date and a time and is followed by a blank line, hence
        ' two lines.
        Assert.Matches("^\S+ \S+.* Loaded$", lines(0))
        Assert.Equal("", lines(1))
    End Sub

End Class
