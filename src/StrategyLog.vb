' Records strategy data for each bar and symbol as delimited text rows. Callers open a bar with
' InitializeBar and a symbol with InitializeSymbol, then collect named values with
' SetVariableValue, and a row is built from those fields. StdStrategyLog writes tab-separated rows
' straight to a file, one row per WriteStrategyLog call, and puts the header on the first write.
' StrategyLog builds comma-separated rows in memory whenever the next bar or symbol starts,
' flushes them to disk every 100 rows and adds columns for reference data series. Its FinalizeLog
' writes the last row and flushes the buffer, then generates an EasyLanguage strategy that writes
' the same columns inside TradeStation, plus a text file of setup steps so the two logs can be
' compared.
Option Strict Off
Imports System.IO
Imports TsShareNet


''' <summary>
''' Class represents a record of data corresponding to one execution
''' of a strategy on a bar of a specific symbol.
''' </summary>
''' <remarks></remarks>
Public Class StdStrategyLog

    Private mExecutionID As Integer = 0
    Private mPortfolioName As String = ""
    Private mSysGrpID As Integer = 0
    Private mStratInstID As Integer = 0
    Private mBarID As Integer = 0
    Private mBarDate As Date = Nothing
    Private mSymbol As String = ""
    Private mBarOpen As Double = 0
    Private mBarHigh As Double = 0
    Private mBarLow As Double = 0
    Private mBarClose As Double = 0

    ''' <summary>
    ''' Parallel arrays where index i of both describes one variable and only the first
    ''' VariableCount entries are used; names persist for the object's lifetime while values are
    ''' blanked per symbol.
    ''' </summary>
    Private VariableNames() As String = Nothing
    Private VariableValues() As String = Nothing
    Private VariableCount As Integer = 0

    ''' <summary>
    ''' Full output path built in the constructor; bWriteHeader makes only the first
    ''' WriteStrategyLog call truncate the file and write the header.
    ''' </summary>
    Private mStrategyLogFileName As String = Nothing
    Private bWriteHeader As Boolean = True


    ''' <summary>
    ''' The file name combines the type, the identifiers and the current time as an OLE Automation
    ''' date, so repeated runs with the same identifiers produce separate files in a fixed subfolder
    ''' of application data; the folder itself is not created here.
    ''' </summary>
    Public Sub New(ByVal sType As String, ByVal execID As Integer, ByVal pName As String, ByVal sysGrpID As Integer, ByVal stratInstID As Integer, _
                    ByVal StartDate As Date, ByVal enddate As Date)
        mExecutionID = execID
        mPortfolioName = pName
        mSysGrpID = 0
        mStratInstID = 0

        'Obtain a name for the log file  . . .
        mStrategyLogFileName = Path.Combine(TradeStationEnvironment.GetFolderPath(SpecialFolder.ApplicationData, SpecialFolderOption.DoNotVerify), _
                                                "PortfolioMaestro")

        ' For example, sType "Opt", execID 5, sysGrpID 2 and stratInstID 7 give a name starting
        ' "stratOptLog-5-2-7-", followed by the OA date and ".txt".
        Dim sFileName As String = "strat" & sType & "Log-" & execID.ToString & "-" & _
                                    sysGrpID.ToString & "-" & _
                                    stratInstID.ToString & "-" & Now.ToOADate & ".txt"
        mStrategyLogFileName = Path.Combine(mStrategyLogFileName, sFileName)

        ' Upper bound 100 gives 101 slots; SetVariableValue grows them by 100 more when they are
        ' full.
        ReDim VariableNames(100)
        ReDim VariableValues(100)
    End Sub

    ''' <summary>
    ''' Only records the bar; nothing is written here, so the caller must call WriteStrategyLog
    ''' itself for each row.
    ''' </summary>
    Public Sub InitializeBar(ByVal BarID As Integer, ByVal BarDate As Date)
        mBarID = BarID
        mBarDate = BarDate
    End Sub

    Public Sub InitializeSymbol(ByVal Symbol As String, ByVal dOpen As Double, ByVal dHigh As Double, ByVal dLow As Double, _
                        ByVal dClose As Double)
        mSymbol = Symbol
        mBarOpen = dOpen
        mBarHigh = dHigh
        mBarLow = dLow
        mBarClose = dClose

        ' Values are cleared but names and count are kept, so every row keeps the header's column
        ' layout and a variable not set for this symbol yields an empty column.
        For i As Integer = 0 To VariableCount - 1
            VariableValues(i) = ""
        Next
    End Sub

    ''' <summary>
    ''' Lookup is a linear, case-insensitive scan, so "Avg" and "AVG" share one column and the
    ''' spelling seen first is kept for the header.
    ''' </summary>
    Public Sub SetVariableValue(ByVal VName As String, ByVal vVal As String)
        'See if this variable has been set previously in this bar . . .
        For i As Integer = 0 To VariableCount - 1
            If VName.ToUpper = VariableNames(i).ToUpper Then
                'Variable has been set previously, replace the old value
                'with the new value
                VariableValues(i) = vVal
                Exit Sub
            End If
        Next

        'Add the variable value . . .
        If (VariableCount > VariableNames.Length - 1) Then
            ReDim Preserve VariableNames(VariableNames.Length + 100)
            ReDim Preserve VariableValues(VariableValues.Length + 100)
        End If
        VariableNames(VariableCount) = VName
        VariableValues(VariableCount) = vVal
        VariableCount += 1
    End Sub
    Public Sub WriteStrategyLog()
        'Had some issues with opening this file. It appears that sharing permission was set
        'only by this process. Needed to add Share.Default to enable other processes to open the
        'file.
        Dim nFraNum As Integer = FreeFile()
        ' The header lists only the variables registered before the first write; variables added
        ' later extend the data rows beyond it.
        If bWriteHeader Then
            ' OpenMode.Output truncates any existing file, so the first write starts it fresh and
            ' later writes append.
            FileOpen(nFraNum, mStrategyLogFileName, OpenMode.Output, OpenAccess.Default, OpenShare.Default)
            Dim sHead As String = GetHeaderLine()
            PrintLine(nFraNum, sHead)
            bWriteHeader = False
        Else
            FileOpen(nFraNum, mStrategyLogFileName, OpenMode.Append, OpenAccess.Default, OpenShare.Default)
        End If

        ' Building the row also clears mSymbol as a side effect.
        PrintLine(nFraNum, StrategyLog)
        FileClose(nFraNum)
    End Sub

    Private Function GetHeaderLine() As String
        Dim sLine As String = ""
        sLine = "BarID" & vbTab & "Bar Date" & vbTab & "Symbol" & vbTab & "Open" & vbTab & "High" & vbTab & "Low" & vbTab & "Close"

        For i As Integer = 0 To VariableCount - 1
            sLine = sLine & vbTab & VariableNames(i)
        Next
        Return sLine
    End Function

    Private Function StrategyLog() As String
        Dim sLine As String = ""

        ' The date uses a 12-hour clock with an AM/PM designator, followed by the symbol and the
        ' four prices in default numeric format.
        sLine = mBarID.ToString & vbTab & mBarDate.ToString("MM/dd/yyyy hh:mm:ss tt") & vbTab
        sLine = sLine & mSymbol & vbTab & mBarOpen.ToString & vbTab & mBarHigh.ToString & vbTab & mBarLow.ToString & vbTab & mBarClose.ToString

        For i As Integer = 0 To VariableCount - 1
            sLine = sLine & vbTab & VariableValues(i)
        Next

        ' Clearing the symbol marks this row as written until the next InitializeSymbol sets it
        ' again.
        mSymbol = ""

        Return sLine
    End Function
End Class
''' <summary>
''' Class represents a record of data corresponding to one execution
''' of a strategy on a bar of a specific symbol.
''' </summary>
''' <remarks></remarks>
Public Class StrategyLog
    ''' <summary>
    ''' One reference series' symbol and prices; BarInterval is only read by the setup instructions,
    ''' where an empty value means the main interval.
    ''' </summary>
    Private Structure refDataRecord
        Public symbol As String
        Public BarOpen As Double
        Public BarHigh As Double
        Public BarLow As Double
        Public BarClose As Double
        Public BarInterval As String
    End Structure
    ''' <summary>
    ''' Column separator, set to a comma in the constructor; it is used both for this log's rows and
    ''' for the separators emitted into the generated EasyLanguage code, so the two files share a
    ''' layout.
    ''' </summary>
    Private msSep As String = ""
    Private mBarsReferenced As Integer = 0
    Private mBarInterval As String = ""
    Private mBarID As Integer = 0
    Private mBarDate As Date = Nothing
    Private mSymbol As String = ""
    Private mBarOpen As Double = 0
    Private mBarHigh As Double = 0
    Private mBarLow As Double = 0
    Private mBarClose As Double = 0
    Private VariableNames() As String = Nothing
    Private VariableValues() As String = Nothing
    ''' <summary>
    ''' Type code per variable, parallel to the names and values; WriteTSStrategy uses it to pick
    ''' the EasyLanguage conversion for that column.
    ''' </summary>
    Private VariableVarType() As Integer = Nothing
    Private VariableCount As Integer = 0

    ''' <summary>
    ''' Indexed by data-series number from 0, which the header and generated code map to Data2,
    ''' Data3 and so on; RefCount is one more than the highest index registered.
    ''' </summary>
    Private RefData() As refDataRecord = Nothing
    Private RefBarInterval As String = ""
    Private RefCount As Integer = 0

    Private mStrategyLogDir As String = Nothing
    Private mStrategyLogFileName As String = Nothing
    Private mTSstrategyLogFileName As String = Nothing
    Private mTSstrategyFileName As String = Nothing
    Private mTSstrategySetupInstructions As String = Nothing
    Private mTSStrategyText As String = String.Empty
    Private mTS2000iStrategy As Boolean = False
    Private mbWriteHeader As Boolean = True
    Private msLogHeader As String = ""
    ''' <summary>
    ''' Rows appended to msLog since the last flush, with a flush when this reaches 100;
    ''' mFirstLogWrite makes the first flush truncate the file and write the header.
    ''' </summary>
    Private mRecsInBuffer As Integer = 0
    Private mFirstLogWrite As Boolean = True
    Private msLog As New Text.StringBuilder

    ''' <summary>
    ''' Creates a debug folder named from the portfolio name and execution ID, and deletes earlier
    ''' copies of the four output files so a previous run's content cannot mix in. oldtype switches
    ''' the generated code to the older symbol-name function, and iBarsReferenced is added to the
    ''' bars-back figure in the instructions.
    ''' </summary>
    Public Sub New(ByVal appPath As String, ByVal execID As Integer, ByVal pName As String, ByVal sysGrpID As Integer, ByVal stratInstID As Integer, _
                ByVal barInterval As String, ByVal strategyText As String, ByVal oldtype As Boolean, ByVal iBarsReferenced As Integer)

        mStrategyLogDir = Path.Combine(TradeStationEnvironment.GetFolderPath(SpecialFolder.ApplicationData, SpecialFolderOption.DoNotVerify), _
                                            "PortfolioMaestro", "Debug-" & pName & "-" & execID.ToString)
        ' CreateDirectory also creates any missing parent folders.
        If Not Directory.Exists(mStrategyLogDir) Then
            Directory.CreateDirectory(mStrategyLogDir)
        End If

        'Obtain a name for the log file  . . .
        mStrategyLogFileName = Path.Combine(mStrategyLogDir, "PMLog." & sysGrpID.ToString & "." & stratInstID.ToString & ".csv")
        If File.Exists(mStrategyLogFileName) Then
            File.Delete(mStrategyLogFileName)
        End If

        mTSstrategyLogFileName = Path.Combine(mStrategyLogDir, "TSLog." & sysGrpID.ToString & "." & stratInstID.ToString & ".csv")
        If File.Exists(mTSstrategyLogFileName) Then
            File.Delete(mTSstrategyLogFileName)
        End If

        mTSstrategyFileName = Path.Combine(mStrategyLogDir, "TSStrategy." & sysGrpID.ToString & "." & stratInstID.ToString & ".txt")
        If File.Exists(mTSstrategyFileName) Then
            File.Delete(mTSstrategyFileName)
        End If

        mTSstrategySetupInstructions = Path.Combine(mStrategyLogDir, "TSSetupInstructions." & sysGrpID.ToString & "." & stratInstID.ToString & ".txt")
        If File.Exists(mTSstrategySetupInstructions) Then
            File.Delete(mTSstrategySetupInstructions)
        End If

        ReDim VariableNames(100)
        ReDim VariableValues(100)
        ReDim VariableVarType(100)
        msSep = ","
        mBarInterval = barInterval
        mTSStrategyText = strategyText

        mTS2000iStrategy = oldtype
        mBarsReferenced = iBarsReferenced
    End Sub

    ''' <summary>
    ''' Starting a new bar writes the pending row of the previous one. mBarID of 0 means no bar has
    ''' started yet, so the first call writes nothing and a bar ID of 0 is treated the same way.
    ''' </summary>
    Public Sub InitializeBar(ByVal BarID As Integer, ByVal BarDate As Date)
        If mBarID > 0 Then
            WriteStrategyLog()
        End If
        mBarID = BarID
        mBarDate = BarDate
    End Sub

    Public Sub InitializeSymbol(ByVal Symbol As String, ByVal dOpen As Double, ByVal dHigh As Double, ByVal dLow As Double, _
                        ByVal dClose As Double)
        'Write the strategy log from the previous symbol . . .
        If mSymbol <> "" Then
            WriteStrategyLog()
        End If

        mSymbol = Symbol
        mBarOpen = dOpen
        mBarHigh = dHigh
        mBarLow = dLow
        mBarClose = dClose

        For i As Integer = 0 To VariableCount - 1
            VariableValues(i) = ""
        Next

        ' Reference values are blanked rather than removed, so RefCount and the column layout stay
        ' fixed; a series that is not set again writes an empty symbol and zeros.
        For i As Integer = 0 To RefCount - 1
            RefData(i).symbol = ""
            RefData(i).BarOpen = 0
            RefData(i).BarHigh = 0
            RefData(i).BarLow = 0
            RefData(i).BarClose = 0
        Next
    End Sub

    ''' <summary>
    ''' Each call resizes the array to exactly dataSerie + 1 entries, so series are expected in
    ''' ascending order: dataSerie 0 gives bound 0 and RefCount 1, then dataSerie 1 preserves it at
    ''' bound 1 and RefCount 2, while a later call with 0 would shrink it back to one entry.
    ''' </summary>
    Public Sub InitializeRefSsymbol(ByVal dataSerie As Integer, ByVal Symbol As String, ByVal dOpen As Double, ByVal dHigh As Double, ByVal dLow As Double, _
                        ByVal dClose As Double, Optional ByVal barInterval As String = "")
        If RefCount = 0 Then
            ReDim RefData(dataSerie)
        Else
            ReDim Preserve RefData(dataSerie)
        End If

        RefData(dataSerie).symbol = Symbol
        RefData(dataSerie).BarOpen = dOpen
        RefData(dataSerie).BarHigh = dHigh
        RefData(dataSerie).BarLow = dLow
        RefData(dataSerie).BarClose = dClose
        RefData(dataSerie).BarInterval = barInterval


        RefCount = dataSerie + 1
    End Sub

    Public Sub SetStrategyText(ByVal StratText As String)
        mTSStrategyText = StratText
    End Sub
    ''' <summary>
    ''' Same case-insensitive lookup as the tab log; iVarType is stored only when the variable is
    ''' first added, and later calls keep the original type.
    ''' </summary>
    Public Sub SetVariableValue(ByVal VName As String, ByVal vVal As String, ByVal iVarType As Integer)
        'See if this variable has been set previously in this bar . . .
        For i As Integer = 0 To VariableCount - 1
            If VName.ToUpper = VariableNames(i).ToUpper Then
                'Variable has been set previously, replace the old value
                'with the new value
                VariableValues(i) = vVal
                Exit Sub
            End If
        Next

        'Add the variable value . . .
        If (VariableCount > VariableNames.Length - 1) Then
            ReDim Preserve VariableNames(VariableNames.Length + 100)
            ReDim Preserve VariableValues(VariableValues.Length + 100)
            ReDim Preserve VariableVarType(VariableVarType.Length + 100)
        End If
        VariableNames(VariableCount) = VName
        VariableValues(VariableCount) = vVal
        VariableVarType(VariableCount) = iVarType
        VariableCount += 1
    End Sub

    ''' <summary>
    ''' WriteStrategyLog clears mSymbol, so the symbol is saved and restored for
    ''' WriteTSInstructions, which prints it. The buffer is then flushed before the strategy and
    ''' instruction files are generated, and this is called after the last bar.
    ''' </summary>
    Public Sub FinalizeLog()
        If mBarID > 0 Then
            Dim sSymbolSave As String = mSymbol
            WriteStrategyLog()
            mSymbol = sSymbolSave
        End If

        WriteLogFile()
        WriteTSStrategy()
        WriteTSInstructions()
    End Sub
    Private Sub WriteLogFile()
        'Had some issues with opening this file. It appears that sharing permission was set
        'only by this process. Needed to add Share.Default to enable other processes to open the
        'file.
        Dim nFraNum As Integer = FreeFile()
        ' The header is built at the first flush, so it covers the variables and reference series
        ' known by then.
        If mFirstLogWrite Then
            FileOpen(nFraNum, mStrategyLogFileName, OpenMode.Output, OpenAccess.Default, OpenShare.Default)
            msLogHeader = GetHeaderLine()
            PrintLine(nFraNum, msLogHeader)
            mFirstLogWrite = False
        Else
            FileOpen(nFraNum, mStrategyLogFileName, OpenMode.Append, OpenAccess.Default, OpenShare.Default)
        End If

        ' Print is used rather than PrintLine because each buffered row already carries its line
        ' break.
        Print(nFraNum, msLog.ToString) ' each record already ends with vbCrLf
        FileClose(nFraNum)

        ' A fresh builder ensures each buffered row reaches the file exactly once.
        msLog = New Text.StringBuilder
    End Sub
    ''' <summary>
    ''' Emits the strategy text, then EasyLanguage code that recreates the TradeStation log with
    ''' this class's header on the first bar and appends one comma-separated row on every bar.
    ''' </summary>
    Private Sub WriteTSStrategy()
        Dim bSplitLogFileName As Boolean = False
        Dim iLogFileParts As Integer = 1
        Dim sa() As String = Nothing
        Dim nFraNum As Integer = FreeFile()
        FileOpen(nFraNum, mTSstrategyFileName, OpenMode.Output, OpenAccess.Default, OpenShare.Default)
        PrintLine(nFraNum, mTSStrategyText)

        PrintLine(nFraNum, "")
        PrintLine(nFraNum, "{The following creates a log to compare results with Portfolio Maestro}")
        PrintLine(nFraNum, "")

        PrintLine(nFraNum, "Variable: FirstBar(1) ;")

        ' For example, a 120-character path becomes LogFilePart1 to LogFilePart3 of 50, 50 and 20
        ' characters, joined at runtime by the generated line LogFile = LogFilePart1 +
        ' LogFilePart2 + LogFilePart3.
        If mTSstrategyLogFileName.Length > 75 Then
            bSplitLogFileName = True
            sa = SplitString(mTSstrategyLogFileName)
            iLogFileParts = sa.Length
            For i As Integer = 0 To iLogFileParts - 1
                PrintLine(nFraNum, "Variable: LogFilePart" & (i + 1).ToString & "(""" & sa(i) & """);")
            Next
            PrintLine(nFraNum, "Variable: LogFile(" & Chr(34) & Chr(34) & ");")
        Else
            PrintLine(nFraNum, "Variable: LogFile(""" & mTSstrategyLogFileName & """);")
        End If

        PrintLine(nFraNum, "Variable: LogLine(" & Chr(34) & Chr(34) & ");")
        PrintLine(nFraNum, "")
        ' FirstBar starts at 1 and is set to 0 inside the block, so the file is deleted and the
        ' header written only on the first bar the strategy runs.
        PrintLine(nFraNum, "if FirstBar <> 0 then begin")
        If bSplitLogFileName Then
            Dim s As String
            s = "   LogFile = "
            For i As Integer = 1 To iLogFileParts
                If i > 1 Then
                    s = s & " + "
                End If
                s = s & "LogFilePart" & i.ToString
            Next
            s = s + ";"
            PrintLine(nFraNum, s)
        End If
        PrintLine(nFraNum, "   FileDelete(LogFile);")
        Dim sHead As String = GetHeaderLine()
        ' A long header is written as several FileAppend calls of up to 50 characters, which land
        ' in the file as one contiguous header line before the NewLine.
        If sHead.Length > 75 Then
            Dim countHead() As String = SplitString(sHead)
            For i As Integer = 0 To countHead.Length - 1
                PrintLine(nFraNum, "   FileAppend (LogFile, """ & countHead(i) & """) ;")
            Next
        Else
            PrintLine(nFraNum, "   FileAppend (LogFile, """ & sHead & """) ;")
        End If
        PrintLine(nFraNum, "   FileAppend (LogFile, NewLine) ;")
        PrintLine(nFraNum, "   FirstBar = 0 ;")
        PrintLine(nFraNum, "end;")

        PrintLine(nFraNum, "")

        Dim sTSsymbol As String = "Symbol"
        ' The older strategy type uses GetSymbolName in place of Symbol.
        If mTS2000iStrategy Then
            sTSsymbol = "GetSymbolName"
        End If

        ' EasyLanguage Time is an HHMM number such as 1435, matching smillTime in
        ' WriteStrategyLog; prices are printed with 4 decimals.
        PrintLine(nFraNum, "LogLine = NumtoStr(BarNumber, 0) + "","" + ELDateToString(Date) + "","" + NumToStr(Time,0) + "",""" & _
                " + " & sTSsymbol & ";")
        PrintLine(nFraNum, "LogLine = LogLine + "","" + NumtoStr(Open, 4) + "","" + NumtoStr(High, 4) + "","" + NumtoStr(Low, 4);")
        PrintLine(nFraNum, "LogLine = LogLine + "","" + NumtoStr(Close, 4);")

        For i As Integer = 0 To RefCount - 1
            ' Reference series i is Data(i + 2) because Data1 is the chart's main series.
            PrintLine(nFraNum, "LogLine = LogLine + "","" +" & sTSsymbol & " of Data" & (i + 2).ToString & _
                    "+ "","" + NumtoStr(Open of Data" & (i + 2).ToString & ", 4) +" & _
                    " "","" + NumtoStr(High of Data" & (i + 2).ToString & ", 4) +" & _
                    " "","" + NumtoStr(Low of Data" & (i + 2).ToString & ", 4)+" & _
                    " "","" + NumtoStr(Close of Data" & (i + 2).ToString & ", 4);")

        Next
        PrintLine(nFraNum, "LogLine=LogLine + "","" + NumtoStr(BarNumber, 0);")

        Dim sExpr As String = ""
        ' Starting at index 1 means the BarNumber column just appended takes the place of the
        ' first registered variable in this class's header.
        For i As Integer = 1 To VariableCount - 1
            Dim sExpr1 As String = ""
            ' Codes 0 and 1 get conversion functions; other codes, including unknown ones, are
            ' concatenated as they are.
            Select Case VariableVarType(i)
                Case 0  'Integer
                    sExpr1 = " + NumtoStr(" & VariableNames(i) & ",4)"
                Case 1  'Boolean
                    sExpr1 = " + TrueFalsetoStr(" & VariableNames(i) & ")"
                Case 2  'Double
                    sExpr1 = " + " & VariableNames(i)
                Case 3  'String
                    sExpr1 = " + " & VariableNames(i)
                Case Else
                    sExpr1 = " + " & VariableNames(i)
            End Select
            ' Each variable adds a quoted separator and then its expression, so a type 0 variable
            ' Avg yields + "," + NumtoStr(Avg,4).
            sExpr = sExpr & " + """ & msSep & """" & sExpr1
        Next
        PrintLine(nFraNum, "LogLine = LogLine" & sExpr & " + newline ;")
        PrintLine(nFraNum, "FileAppend (LogFile, LogLine) ;")

        FileClose(nFraNum)
    End Sub
    ''' <summary>
    ''' Reads mSymbol, mBarDate and mBarID from the last bar, so it relies on FinalizeLog restoring
    ''' the symbol first. Bars Back for the main series adds the bars-referenced count, while
    ''' reference series get only mBarID.
    ''' </summary>
    Private Sub WriteTSInstructions()
        Dim nFraNum As Integer = FreeFile()
        FileOpen(nFraNum, mTSstrategySetupInstructions, OpenMode.Output, OpenAccess.Default, OpenShare.Default)
        PrintLine(nFraNum, "Perform the following steps in TradeStation to create a log file that")
        PrintLine(nFraNum, "can be compared with the log file from Portfolio Maestro:")
        PrintLine(nFraNum, "")
        PrintLine(nFraNum, "1. Open TradeStation and create a new EasyLanguage strategy.")
        PrintLine(nFraNum, "")
        PrintLine(nFraNum, "2. Copy and Paste the strategy stored in the file:")
        PrintLine(nFraNum, "     " & mTSstrategyFileName)
        PrintLine(nFraNum, "")
        PrintLine(nFraNum, "3. From the TradeStation Tools menu choose Verify")
        PrintLine(nFraNum, "")
        PrintLine(nFraNum, "4. Create a new TradeStation Chart")
        PrintLine(nFraNum, "")
        PrintLine(nFraNum, "5. Format the symbol: " & mSymbol)
        PrintLine(nFraNum, "                      " & mBarInterval)
        PrintLine(nFraNum, "                      Last Date: " & mBarDate.ToShortDateString)
        PrintLine(nFraNum, "                      Bars Back: " & (mBarID + mBarsReferenced).ToString)

        For i As Integer = 0 To RefCount - 1
            PrintLine(nFraNum, "")
            PrintLine(nFraNum, "   Insert Data" & (i + 2).ToString & ": " & RefData(i).symbol)
            ' An empty reference interval falls back to the main series interval.
            If RefData(i).BarInterval = "" Then
                PrintLine(nFraNum, "                      " & mBarInterval)
            Else
                PrintLine(nFraNum, "                      " & RefData(i).BarInterval)
            End If
            PrintLine(nFraNum, "                      Last Date: " & mBarDate.ToShortDateString)
            PrintLine(nFraNum, "                      Bars Back: " & mBarID.ToString)
        Next

        PrintLine(nFraNum, "")
        PrintLine(nFraNum, "6. Insert the Strategy you just created onto the chart.")
        PrintLine(nFraNum, "")
        PrintLine(nFraNum, "7. Format the strategy and set the Maximum number of bars study will reference to " & mBarsReferenced.ToString)
        PrintLine(nFraNum, "")
        PrintLine(nFraNum, "When the chart is displayed, the file: ")
        PrintLine(nFraNum, "     " & mTSstrategyLogFileName)
        PrintLine(nFraNum, "will have been created.  This can be compared to: ")
        PrintLine(nFraNum, "     " & mStrategyLogFileName)
        PrintLine(nFraNum, "")
        FileClose(nFraNum)
    End Sub

    ''' <summary>
    ''' The column order here must match WriteStrategyLog and the LogLine code in WriteTSStrategy,
    ''' or the two logs will not line up.
    ''' </summary>
    Private Function GetHeaderLine() As String
        Dim sLine As String = ""

        sLine = "BarID" & msSep & "Bar Date" & msSep & "Time" & msSep & "Symbol" & msSep & "Open" & msSep & "High" & msSep & "Low" & msSep & "Close"

        For i As Integer = 0 To RefCount - 1
            sLine = sLine & msSep & "Symbol of Data " & (i + 2).ToString
            sLine = sLine & msSep & "Open of Data" & (i + 2).ToString
            sLine = sLine & msSep & "High of Data" & (i + 2).ToString
            sLine = sLine & msSep & "Low of Data" & (i + 2).ToString
            sLine = sLine & msSep & "Close of Data" & (i + 2).ToString
        Next

        For i As Integer = 0 To VariableCount - 1
            sLine = sLine & msSep & VariableNames(i)
        Next

        Return sLine
    End Function

    Private Function SplitString(ByVal s As String) As String()
        'Note: TS2000 complained because the submitted string was longer (>75 chars) than 255 bytes, 
        'the maximum size of a string in TS2000
        Dim NumberParts As Integer = 0
        Dim sa() As String = Nothing

        ' Fix truncates, and any remainder adds one part: a length of 120 gives 2 + 1 = 3 parts,
        ' while a length of 100 gives exactly 2.
        NumberParts = Fix(s.Length / 50)

        If (s.Length Mod 50) > 0 Then
            NumberParts = NumberParts + 1
        End If

        ReDim sa(NumberParts - 1)
        For i As Integer = 0 To NumberParts - 1
            ' Every part but the last is exactly 50 characters, and the last takes the remainder.
            If i < NumberParts - 1 Then
                sa(i) = s.Substring(i * 50, 50)
            Else
                sa(i) = s.Substring(i * 50)
            End If
        Next

        Return sa
    End Function
    Private Sub WriteStrategyLog()
        Dim sLine As String = ""
        ' Hour * 100 + Minute gives 1435 for 14:35 and drops the seconds; Option Strict Off lets
        ' the integer convert implicitly to text.
        Dim smillTime As String = mBarDate.Hour * 100 + mBarDate.Minute

        ' In a custom .NET format, "/" is replaced by the current culture's date separator.
        sLine = mBarID.ToString & msSep & mBarDate.ToString("MM/dd/yyyy") & msSep & smillTime & msSep
        sLine = sLine & mSymbol & msSep & mBarOpen.ToString & msSep & mBarHigh.ToString & msSep & mBarLow.ToString & msSep & mBarClose.ToString
        For i As Integer = 0 To RefCount - 1
            sLine = sLine & msSep & RefData(i).symbol & msSep & RefData(i).BarOpen.ToString & msSep & RefData(i).BarHigh.ToString & msSep & RefData(i).BarLow.ToString & msSep & RefData(i).BarClose.ToString
        Next

        For i As Integer = 0 To VariableCount - 1
            If VariableNames(i).ToUpper = "ELBARID" Then
                Try
                    Dim iValue As Integer = CInt(VariableValues(i))
                Catch ex As Exception

                End Try
            End If
            sLine = sLine & msSep & VariableValues(i)
        Next
        ' The row ends with its own line break because WriteLogFile writes the buffer with Print.
        sLine = sLine & vbCrLf
        msLog.Append(sLine)

        mRecsInBuffer += 1
        ' Flushing every 100 rows bounds the buffer's size while keeping the number of file opens
        ' low.
        If mRecsInBuffer >= 100 Then
            WriteLogFile()
            mRecsInBuffer = 0
        End If

        ' Clearing the symbol and prices stops InitializeSymbol from writing this row again; a bar
        ' started without a new InitializeSymbol writes an empty symbol and zero prices.
        mSymbol = ""
        mBarOpen = 0
        mBarHigh = 0
        mBarLow = 0
        mBarClose = 0
    End Sub
End Class
