Imports System.IO
Imports pmError

' A short back-test of two bars over two symbols, logged through every pmError log.
Module Program

    ''' <summary>
    ''' Runs two bars over AAA and BBB, feeding every log in the order bar, then group and strategy,
    ''' then symbol, then values, then write. It then finalizes the buffered logs and prints each
    ''' file written under the two data folders since the run began.
    ''' </summary>
    Sub Main()
        ' Set one second back so that files written in the first second still pass the >= started
        ' filter at the end.
        Dim started As Date = Date.Now.AddSeconds(-1)
        PexErrorLog.ClearBTLog()
        PexErrorLog.Write("Example back-test started")

        ' The host program's installation makes the data folders and their debug folders.
        Dim appData As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        Dim commonData As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        ' Takes the first AppData subfolder that holds pm_debug.log, which the Write just above
        ' has created; without that Write, First finds no match and throws.
        Dim dataName As String = Path.GetFileName(Directory.GetDirectories(appData).First(Function(d) File.Exists(Path.Combine(d, "pm_debug.log"))))
        Directory.CreateDirectory(Path.Combine(appData, dataName, "debug"))
        ' Both are needed: the tests find PortfolioLog's file in the common debug folder and
        ' PortfolioStopLog's file in the per-user one.
        Directory.CreateDirectory(Path.Combine(commonData, dataName, "debug"))

        Dim perf As New PerformanceLog("")
        Dim strategy As New StrategyLog("", 1, "Example", 1, 1, "Daily", "{ the strategy's own text }", False, 10)
        Dim std As New StdStrategyLog("Std", 1, "Example", 1, 1, #1/1/2026#, #1/2/2026#)
        Dim portfolio As New PortfolioLog("", 1, "Example")
        Dim pstop As New PortfolioStopLog(1, "Example")
        Dim ranking As New RankingLog(1, "Example", 1, "Group1")

        ' The MainCalculate entry time set here is what the closing write after the loop reports
        ' against; the ProcessBar time is set again on each bar.
        perf.InitializePerformanceLogEntryTime(PerformanceLog.PERF_LOG_LEVEL.MainCalculate)
        For bar As Integer = 1 To 2
            Dim barDate As New Date(2026, 1, bar, 16, 0, 0)
            perf.InitializePerformanceLogEntryTime(PerformanceLog.PERF_LOG_LEVEL.ProcessBar)
            PexErrorLog.WriteBTLog("Bar " & bar & " on " & barDate.ToShortDateString)
            ' Each log takes the bar before any symbol, and the portfolio log also needs its group
            ' and strategy first, because its rows carry Group and StratID columns.
            strategy.InitializeBar(bar, barDate)
            std.InitializeBar(bar, barDate)
            portfolio.InitializeBar(bar, barDate)
            portfolio.InitializeSystemGroup(1)
            portfolio.InitializeStrategy(1)
            ranking.InitializeRanking(bar, barDate)
            For Each symbol As String In {"AAA", "BBB"}
                ' AAA closes at 100 + bar and BBB at 50 + bar; on bar 2, AAA gets open 101, high
                ' 103, low 100 and close 102.
                Dim close As Double = If(symbol = "AAA", 100, 50) + bar
                strategy.InitializeSymbol(symbol, close - 1, close + 1, close - 2, close)
                strategy.InitializeRefSsymbol(0, "INDEX", 1000 + bar, 1010 + bar, 990 + bar, 1005 + bar)
                strategy.SetVariableValue("ELBarID", bar, 0)
                strategy.SetVariableValue("Average", close - 0.5, 2)
                std.InitializeSymbol(symbol, close - 1, close + 1, close - 2, close)
                std.SetVariableValue("Average", close - 0.5)
                ' One standard row per symbol, written only after that symbol's values are set.
                std.WriteStrategyLog()
                portfolio.InitializeSymbol(symbol, close - 1, close + 1, close - 2, close)
                portfolio.SetVariableValue("Average", close - 0.5)
                ' Only AAA on bar 2 gets an action and a position; every other portfolio row
                ' leaves those columns empty.
                If bar = 2 AndAlso symbol = "AAA" Then
                    portfolio.InitializeAction(1, "Buy")
                    portfolio.InitializePosition(1, "Long")
                    PexErrorLog.WriteBTLog("Buy " & symbol & " at " & close)
                End If
                ranking.InitializeSymbol(symbol)
                ranking.SetRankValueValue("Rank", If(symbol = "AAA", 1, 2))
                ranking.SetVariableValue(symbol, "Close", close)
                ranking.WriteRankValueLog()
                perf.WritePerformanceLog("Symbol " & symbol, PerformanceLog.PERF_LOG_LEVEL.ProcessBar, 2)
            Next
            ' Written once per bar, after all symbols; Equity is 100100 on bar 1 and 100200 on bar
            ' 2.
            pstop.InitializePStopLogging(bar, barDate, False)
            pstop.SetVariableValue("Equity", 100000 + bar * 100)
            pstop.WritePStopLog()
        Next
        ' StrategyLog's flushing test shows that rows past the last full hundred stay buffered
        ' until FinalizeLog, so these four rows reach the file only here.
        strategy.FinalizeLog()
        portfolio.FinalizeLog()
        perf.WritePerformanceLog("Back-test", PerformanceLog.PERF_LOG_LEVEL.MainCalculate, 1, True)
        perf.SummarizePerformanceLevel()
        PexErrorLog.Write("Example back-test finished")

        For Each folder As String In {Path.Combine(appData, dataName), Path.Combine(commonData, dataName)}
            For Each written As String In Directory.GetFiles(folder, "*", SearchOption.AllDirectories)
                If File.GetLastWriteTime(written) >= started Then Console.WriteLine(written)
            Next
        Next
        ' Printed on its own because GetFullPath resolves this name against the working directory,
        ' not against the data folders searched above.
        Console.WriteLine(Path.GetFullPath("pmPerformance.log"))
    End Sub

End Module
