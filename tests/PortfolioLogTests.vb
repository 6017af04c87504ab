Imports System.IO
Imports Xunit

Public Class PortfolioLogTests

    <Fact>
    Public Sub PortfolioLogWritesActionRowsAndSymbolRowsPerBar()
        Dim debug As String = HostDebugFolder(common:=True)
        ' The file name carries the log's start time, so old files are removed for OnlyFile to
        ' find exactly one.
        DeleteFiles(debug, "portfolioLog-11-*.txt")
        Dim log As New PortfolioLog("", 11, "Portfolio")
        For bar As Integer = 1 To 2
            log.InitializeBar(bar, New Date(2026, 3, bar, 16, 0, 0))
            log.InitializeSystemGroup(1)
            log.InitializeStrategy(2)
            log.InitializeSymbol("AAA", 10, 12, 9, 10 + bar)
            log.SetVariableValue("Avg", "a" & bar)
            If bar = 1 Then
                log.InitializeAction(7, "Buy")
                log.InitializePosition(3, "Long")
                ' Keys ignore case, so AVG overwrites AAA's Avg value of a1 with bought on the
                ' same row.
                log.SetVariableValue("AVG", "bought")
            End If
            log.InitializeSymbol("BBB", 20, 22, 19, 20 + bar)
            log.SetVariableValue("Avg", "b" & bar)
        Next
        ' CCC is logged under bar 2 with the new group 5 and strategy 6; it sets no value, yet its
        ' expected row repeats b2 from BBB.
        log.InitializeSystemGroup(5)
        log.InitializeStrategy(6)
        log.InitializeSymbol("CCC", 30, 32, 29, 31)
        ' Bar 2's rows, and CCC's, appear only after FinalizeLog.
        log.FinalizeLog()

        Dim t As String = vbTab
        ' Dates here are day first with a 12-hour clock and AM/PM; BBB on bar 1 leaves the four
        ' position and action cells empty.
        Assert.Equal({"BarID" & t & "Bar Date" & t & "Group" & t & "StratID" & t & "Symbol" & t & "Open" & t & "High" & t & "Low" & t & "Close" & t & "PositionID" & t & "PositionType" & t & "ActionID" & t & "ActionType" & t & "Avg",
                      "1" & t & "01/03/2026 04:00:00 PM" & t & "1" & t & "2" & t & "AAA" & t & "10" & t & "12" & t & "9" & t & "11" & t & "3" & t & "Long" & t & "7" & t & "Buy" & t & "bought",
                      "1" & t & "01/03/2026 04:00:00 PM" & t & "1" & t & "2" & t & "BBB" & t & "20" & t & "22" & t & "19" & t & "21" & t & t & t & t & t & "b1",
                      "2" & t & "02/03/2026 04:00:00 PM" & t & "1" & t & "2" & t & "AAA" & t & "10" & t & "12" & t & "9" & t & "12" & t & t & t & t & t & "a2",
                      "2" & t & "02/03/2026 04:00:00 PM" & t & "1" & t & "2" & t & "BBB" & t & "20" & t & "22" & t & "19" & t & "22" & t & t & t & t & t & "b2",
                      "2" & t & "02/03/2026 04:00:00 PM" & t & "5" & t & "6" & t & "CCC" & t & "30" & t & "32" & t & "29" & t & "31" & t & t & t & t & t & "b2"},
                     File.ReadAllLines(OnlyFile(debug, "portfolioLog-11-*.txt")))
    End Sub

    <Fact>
    Public Sub PortfolioStopLogWritesTheHeaderOnceAndARowPerBar()
        Dim debug As String = HostDebugFolder()
        DeleteFiles(debug, "PStopLog-12-*.txt")
        Dim log As New PortfolioStopLog(12, "Portfolio")
        log.InitializePStopLogging(1, New Date(2026, 3, 1, 9, 30, 0), True)
        log.SetVariableValue("Equity", "1000")
        log.SetVariableValue("Stop", "900")
        ' EQUITY replaces Equity's 1000 with 1010 on the same row.
        log.SetVariableValue("EQUITY", "1010")
        log.WritePStopLog()
        ' The file opens with the portfolio name and a blank line and has a single header; bar 2
        ' sets no Equity, so that cell is empty.
        log.InitializePStopLogging(2, New Date(2026, 3, 2, 16, 0, 0), False)
        log.SetVariableValue("Stop", "950")
        log.WritePStopLog()

        Dim t As String = vbTab
        Assert.Equal({"Portfolio", "", "BarID" & t & "Bar Date" & t & "On Open" & t & "Equity" & t & "Stop",
                      "1" & t & "03/01/2026 09:30" & t & "True" & t & "1010" & t & "900",
                      "2" & t & "03/02/2026 16:00" & t & "False" & t & t & "950"},
                     File.ReadAllLines(OnlyFile(debug, "PStopLog-12-*.txt")))
    End Sub

    <Fact>
    Public Sub RankingLogLeavesAnEmptyColumnBetweenRankValuesAndVariables()
        Dim data As String = DataFolder()
        ' The rank log goes to the data folder, named after the group name rather than the
        ' execution ID.
        Dim log As New RankingLog(13, "Portfolio", 1, "Ranked")
        log.InitializeRanking(4, New Date(2026, 3, 4, 16, 0, 0))
        For Each symbol As String In {"AAA", "BBB"}
            log.InitializeSymbol(symbol)
            log.SetRankValueValue("Rank", If(symbol = "AAA", "1", "2"))
            log.SetVariableValue(symbol, "Close", symbol.ToLower())
            log.WriteRankValueLog()
        Next

        Dim t As String = vbTab
        ' A blank column separates the rank values from the per-symbol variables.
        Assert.Equal({"BarID" & t & "Bar Date" & t & "Symbol" & t & "Rank" & t & t & "Close",
                      "4" & t & "03/04/2026 16:00" & t & "AAA" & t & "1" & t & t & "aaa",
                      "4" & t & "03/04/2026 16:00" & t & "BBB" & t & "2" & t & t & "bbb"},
                     File.ReadAllLines(Path.Combine(data, "rankLog-Ranked.txt")))
    End Sub

End Class
