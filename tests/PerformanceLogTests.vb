Imports System.Configuration
Imports System.IO
Imports Xunit

Public Class PerformanceLogTests

    ''' <summary>
    ''' Inside the domain that RunWithAppSettings makes, this reads that domain's config, so it
    ''' gives the new temporary folder.
    ''' </summary>
    Private Shared ReadOnly Property ConfiguredFolder() As String
        Get
            Return ConfigurationManager.AppSettings("PerformanceLogPath")
        End Get
    End Property

    ''' <summary>Runs the callback with these settings and a new PerformanceLogPath; gives the log's lines.</summary>
    Private Shared Function LogLinesOf(ByVal callback As CrossAppDomainDelegate, ByVal performanceLog As String, ByVal levels As String) As String()
        ' A new folder for each run keeps the file read afterwards free of lines from other runs.
        Dim folder As String = NewTempFolder()
        RunWithAppSettings(callback, "PerformanceLog", performanceLog, "PerformanceLogLevel", levels, "PerformanceLogPath", folder)
        Return File.ReadAllLines(Path.Combine(folder, "pmPerformance.log"))
    End Function

    ''' <summary>
    ''' Shared, so the delegate carries no instance into the other application domain.
    ''' </summary>
    Private Shared Sub TimeOneSegment()
        Dim perf As New PerformanceLog(" ")
        ' Only level 3 is configured, so the level 4 write adds nothing, and the file holds four
        ' lines: the one-off line, the ProcessBar header, one summary row and a blank.
        perf.InitializePerformanceLogEntryTime(3)
        perf.WritePerformanceLog("Segment", 3, 2, True)
        perf.WritePerformanceLog("Not enabled", 4, 1, True)
        perf.SummarizePerformanceLevel()
    End Sub

    <Fact>
    Public Sub LogsOneOffLinesAndSummarizesEnabledLevels()
        Dim lines() As String = LogLinesOf(AddressOf TimeOneSegment, "1", "3")
        Assert.Equal(4, lines.Length)
        Assert.Matches("^3\t\d+\t2\) Segment$", lines(0))
        Assert.Equal("ProcessBar" & vbTab & "Item" & vbTab & "Total Time" & vbTab & "Count" & vbTab & "Average Time", lines(1))
        Assert.Matches("^2\tSegment\t\d+\.\d{3}\t1\t\d+\.\d{3}$", lines(2))
        Assert.Equal("", lines(3))
    End Sub

    Private Shared Sub SummarizeOffThenSwitchedOn()
        Dim perf As New PerformanceLog(ConfiguredFolder)
        perf.WritePerformanceLog("Off", 1, 1, True)
        perf.SummarizePerformanceLevel()
        If File.Exists(Path.Combine(ConfiguredFolder, "pmPerformance.log")) Then Throw New Exception("written while off")
        ' With the log configured off, nothing was written above; naming the file and enabling
        ' level 5 gives only that level's header and a blank, since it timed nothing.
        perf.setPerformanceLogFileName(ConfiguredFolder)
        perf.SetLogLevel(5, True)
        perf.SummarizePerformanceLevel()
    End Sub

    <Fact>
    Public Sub StaysOffUnlessConfiguredOrSwitchedOn()
        Assert.Equal({"GenerateSignalsForBar" & vbTab & "Item" & vbTab & "Total Time" & vbTab & "Count" & vbTab & "Average Time", ""},
                     LogLinesOf(AddressOf SummarizeOffThenSwitchedOn, "0", "-1"))
    End Sub

    Private Shared Sub SummarizeConfiguredLevels()
        Call New PerformanceLog(ConfiguredFolder).SummarizePerformanceLevel()
    End Sub

    <Fact>
    Public Sub MinusOneEnablesEveryLevel()
        ' A -1 in the level list enables every level, so the summary gives one header per enum
        ' name, in declaration order.
        Assert.Equal([Enum].GetNames(GetType(PerformanceLog.PERF_LOG_LEVEL)), LogLinesOf(AddressOf SummarizeConfiguredLevels, "1", "2,-1").Where(Function(l) l <> "").Select(Function(l) l.Split(vbTab(0))(0)))
    End Sub

End Class
