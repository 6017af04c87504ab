Imports System.IO
Imports Xunit

Public Class StrategyLogTests

    ''' <summary>
    ''' 14:35 becomes 1435 in the CSV's Time column, and the date is written month first.
    ''' </summary>
    Private Shared ReadOnly BarDate As New Date(2026, 3, 2, 14, 35, 0)

    ''' <summary>
    ''' Each strategy log lives in a folder named Debug-, then the portfolio, a dash and the
    ''' execution ID, under the data folder.
    ''' </summary>
    Private Shared Function LogFolder(ByVal portfolio As String, ByVal execID As Integer) As String
        Return Path.Combine(DataFolder(), "Debug-" & portfolio & "-" & execID)
    End Function

    <Fact>
    Public Sub WritesTheLogTheScriptAndTheSetupInstructions()
        ' The 1 and 2 after the name give the .1.2 suffix on every file.
        Dim log As New StrategyLog("", 9, "Strat", 1, 2, "Daily", "first text", False, 5)
        log.InitializeBar(1, BarDate)
        log.InitializeSymbol("AAA", 10, 12, 9, 11)
        log.InitializeRefSsymbol(0, "IDX", 100, 102, 99, 101)
        log.SetVariableValue("ELBarID", "1", 0)
        log.SetVariableValue("Avg", "10.5", 2)
        ' AVG overwrites Avg, so the AAA row gets 10.75.
        log.SetVariableValue("AVG", "10.75", 2)
        ' BBB sets no values, so its ELBarID and Avg cells are empty and the row ends in two
        ' commas.
        log.InitializeSymbol("BBB", 20, 22, 19, 21)
        log.InitializeRefSsymbol(0, "IDX", 200, 202, 199, 201)
        ' The later text replaces first text as the script's opening line.
        log.SetStrategyText("my strategy")
        log.FinalizeLog()

        Dim folder As String = LogFolder("Strat", 9)
        Dim csv() As String = File.ReadAllLines(Path.Combine(folder, "PMLog.1.2.csv"))
        Assert.Equal("BarID,Bar Date,Time,Symbol,Open,High,Low,Close,Symbol of Data 2,Open of Data2,High of Data2,Low of Data2,Close of Data2,ELBarID,Avg", csv(0))
        Assert.Equal("1,03/02/2026,1435,AAA,10,12,9,11,IDX,100,102,99,101,1,10.75", csv(1))
        Assert.Equal("1,03/02/2026,1435,BBB,20,22,19,21,IDX,200,202,199,201,,", csv(2))

        Dim script() As String = File.ReadAllLines(Path.Combine(folder, "TSStrategy.1.2.txt"))
        Assert.Equal("my strategy", script(0))
        Assert.Contains("Variable: LogFile(""" & Path.Combine(folder, "TSLog.1.2.csv") & """);", script)
        Assert.Contains("LogLine = LogLine + "","" + Avg + newline ;", script)
        Assert.Equal("FileAppend (LogFile, LogLine) ;", script.Last())

        Dim setup As String = File.ReadAllText(Path.Combine(folder, "TSSetupInstructions.1.2.txt"))
        ' The setup instructions name the last symbol logged, and Bars Back is the last argument
        ' plus one, so 5 gives 6.
        Assert.Contains("5. Format the symbol: BBB", setup)
        Assert.Contains("Bars Back: 6", setup)
        Assert.Contains("Insert Data2: IDX", setup)
    End Sub

    <Fact>
    Public Sub SplitsALongLogPathIntoParts()
        ' An 80-character portfolio name makes the log path long enough to need splitting.
        Dim portfolio As New String("P"c, 80)
        Dim log As New StrategyLog("", 3, portfolio, 1, 1, "Daily", "", True, 0)
        log.InitializeBar(1, BarDate)
        log.InitializeSymbol("AAA", 1, 1, 1, 1)
        log.FinalizeLog()

        Dim script() As String = File.ReadAllLines(Path.Combine(LogFolder(portfolio, 3), "TSStrategy.1.1.txt"))
        ' Each split part is the quoted text of a LogFilePart variable, and the parts in order
        ' rebuild the full TSLog path.
        Dim parts = script.Where(Function(l) l.StartsWith("Variable: LogFilePart")).Select(Function(l) l.Split(""""c)(1)).ToArray()
        Assert.Equal(Path.Combine(LogFolder(portfolio, 3), "TSLog.1.1.csv"), String.Concat(parts))
        Assert.True(parts.All(Function(p) p.Length <= 50))
        ' The script rebuilds the path by adding LogFilePart1, LogFilePart2 and so on, in order.
        Assert.Contains("   LogFile = " & String.Join(" + ", parts.Select(Function(p, i) "LogFilePart" & (i + 1))) & ";", script)
        Assert.Contains(script, Function(l) l.Contains("GetSymbolName"))
    End Sub

    <Fact>
    Public Sub FlushesTheBufferEveryHundredRows()
        Dim log As New StrategyLog("", 4, "Flush", 1, 1, "Daily", "", False, 0)
        ' 101 rows without FinalizeLog: the file holds the header and the first 100 rows, and row
        ' 101 is still buffered.
        For bar As Integer = 1 To 101
            log.InitializeBar(bar, BarDate)
            log.InitializeSymbol("AAA", bar, bar, bar, bar)
        Next
        Dim csv() As String = File.ReadAllLines(Path.Combine(LogFolder("Flush", 4), "PMLog.1.1.csv"))
        Assert.Equal(101, csv.Length)
        Assert.StartsWith("100,", csv(100))
    End Sub

    <Fact>
    Public Sub StandardLogWritesARowPerSymbol()
        Dim data As String = DataFolder()
        ' The file name carries 5-6-7 and a start time, so old files are removed first.
        DeleteFiles(data, "stratStdLog-5-6-7-*.txt")
        Dim log As New StdStrategyLog("Std", 5, "Strat", 6, 7, BarDate, BarDate)
        log.InitializeBar(1, BarDate)
        log.InitializeSymbol("AAA", 10, 12, 9, 11)
        log.SetVariableValue("Avg", "10.5")
        ' A lower-case avg still overwrites Avg, so AAA's row shows 10.75.
        log.SetVariableValue("avg", "10.75")
        log.WriteStrategyLog()
        log.InitializeSymbol("BBB", 20, 22, 19, 21)
        log.WriteStrategyLog()

        ' Dates are month first with a 12-hour clock; BBB set no Avg, so its row ends in an empty
        ' cell.
        Assert.Equal({"BarID" & vbTab & "Bar Date" & vbTab & "Symbol" & vbTab & "Open" & vbTab & "High" & vbTab & "Low" & vbTab & "Close" & vbTab & "Avg",
                      "1" & vbTab & "03/02/2026 02:35:00 PM" & vbTab & "AAA" & vbTab & "10" & vbTab & "12" & vbTab & "9" & vbTab & "11" & vbTab & "10.75",
                      "1" & vbTab & "03/02/2026 02:35:00 PM" & vbTab & "BBB" & vbTab & "20" & vbTab & "22" & vbTab & "19" & vbTab & "21" & vbTab},
                     File.ReadAllLines(OnlyFile(data, "stratStdLog-5-6-7-*.txt")))
    End Sub

End Class
