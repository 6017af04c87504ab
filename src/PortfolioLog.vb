' Builds a tab-separated debug log of one portfolio run in memory and writes it in one pass at
' FinalizeLog. Callers report context through nested Initialize calls (bar, system group,
' strategy, symbol, then action and position) and through SetVariableValue. Leaving a symbol saves
' a copy of its state in barSymbolList. A pending action row goes out as soon as another action or
' symbol arrives, and at the next bar each saved symbol with no action gets a plain row. The
' header is built last, so its variable columns cover every variable seen during the run.
Option Explicit On

Imports System.Text
Imports System.IO
Imports TsShareNet

Public Class PortfolioLog
    '-------------------------------------------------------------------------------
    ' Variables specific to the Execution ID Instance
    '-------------------------------------------------------------------------------
    Dim mExecutionID As Integer = 0
    Dim mPortfolioName As String = ""
    '-------------------------------------------------------------------------------
    ' Variables specific to the Bar ID Instance
    '-------------------------------------------------------------------------------
    Dim mSysGrpID As Integer = -1        'System Group ID
    Dim mStratInstID As Integer = -1    'Strategy Instance ID
    Dim mBarID As Integer = 0
    Dim mBarDate As DateTime = Nothing
    '-------------------------------------------------------------------------------
    ' Variables specific to the Symbol Level Instance
    '-------------------------------------------------------------------------------
    Dim mSymbol As String = ""
    Dim mBarOpen As Double = 0.0R
    Dim mBarHigh As Double = 0.0R
    Dim mBarLow As Double = 0.0R
    Dim mBarClose As Double = 0.0R
    Dim mActionID As Integer = -1
    Dim mActionType As String = ""
    '-------------------------------------------------------------------------------
    ' Variables specific to the Position Instance
    '-------------------------------------------------------------------------------
    Dim mPositionID As Integer = -1
    Dim mPositionType As String = ""
    ''' <summary>
    ''' A copy of one symbol's state, taken at the moment the caller moves on to another symbol,
    ''' group, strategy or bar.
    ''' </summary>
    Private Structure SymbolData
        Dim mSysGrpID As Integer
        Dim mStratInstID As Integer
        Dim mSymbol As String
        Dim mBarOpen As Double
        Dim mBarHigh As Double
        Dim mBarLow As Double
        Dim mBarClose As Double
        Dim VariableValues() As String
        Dim VariableCount As Integer
        Dim HasAction As Boolean
    End Structure
    ''' <summary>
    ''' VariableNames and VariableValues are parallel arrays, slot i of each belongs to the same
    ''' variable, and VariableCount is the number of slots in use.
    ''' </summary>
    Dim VariableNames() As String = Nothing
    Dim VariableValues() As String = Nothing
    Dim VariableCount As Integer = 0
    '-------------------------------------------------------------------------------
    ' Misc.
    '-------------------------------------------------------------------------------
    Dim mActionlogFileName As String = Nothing
    Dim bWriteHeader As Boolean = True
    ''' <summary>
    ''' Holds every finished row until FinalizeLog writes it.
    ''' </summary>
    Dim sLog As New StringBuilder
    ''' <summary>
    ''' Holds the saved symbols of the current bar and is emptied by WriteSymbolLog.
    ''' </summary>
    Dim barSymbolList As New ArrayList

    Public Sub New(ByVal appPath As String, ByVal execID As Integer, ByVal pName As String)
        mExecutionID = execID
        mPortfolioName = pName
        Dim pmUserDir As String = System.IO.Path.Combine(TradeStationEnvironment.GetFolderPath(SpecialFolder.CommonApplicationData, SpecialFolderOption.Auto), "PortfolioMaestro")
        ' The ToOADate value carries a fraction of a day, so runs with the same execution ID still
        ' get different file names.
        mActionlogFileName = Path.Combine(pmUserDir, "debug\portfolioLog-" & execID.ToString & "-" & Now.ToOADate & ".txt")
        ' ReDim 100 gives 101 slots, indices 0..100.
        ReDim VariableNames(100)
        ReDim VariableValues(100)
    End Sub

    Public Sub InitializeBar(ByVal BarID As Integer, ByVal BarDate As DateTime)
        ' Saving the current symbol first (an empty name clears it) lets WriteSymbolLog include
        ' it, and that has to happen before mBarID and mBarDate change, because the rows take
        ' those fields.
        If mSymbol <> "" Then
            InitializeSymbol("", 0, 0, 0, 0) ' store the last symbol of the bar
            WriteSymbolLog()
        End If
        mBarID = BarID
        mBarDate = BarDate
    End Sub

    Public Sub InitializeSystemGroup(ByVal sysGrpID As Integer)
        ' Saving now keeps the old group ID on that symbol's copy.
        If mSymbol <> "" Then InitializeSymbol("", 0, 0, 0, 0) ' store the group's last symbol
        mSysGrpID = sysGrpID
    End Sub

    Public Sub InitializeStrategy(ByVal StratInstID As Integer)
        If mSymbol <> "" Then InitializeSymbol("", 0, 0, 0, 0) ' store the strategy's last symbol
        mStratInstID = StratInstID
    End Sub

    Public Sub InitializeSymbol(ByVal Symbol As String, ByVal dOpen As Double, _
                                ByVal dHigh As Double, ByVal dLow As Double, ByVal dClose As Double)
        ' HasAction is True when an action is still pending, because that action's row, written
        ' just below with this symbol's prices, stands in for a plain symbol row.
        If mSymbol <> "" Then
            Dim sd As New SymbolData
            sd.mSysGrpID = mSysGrpID
            sd.mStratInstID = mStratInstID
            sd.mSymbol = mSymbol
            sd.mBarOpen = mBarOpen
            sd.mBarHigh = mBarHigh
            sd.mBarLow = mBarLow
            sd.mBarClose = mBarClose
            sd.HasAction = (mActionID >= 0)
            sd.VariableValues = CType(VariableValues.Clone, String())
            sd.VariableCount = VariableCount
            barSymbolList.Add(sd)
            ' A pending action belongs to the symbol being left, so its row is written now.
            If mActionID >= 0 Then WriteActionLog()
        End If
        ' Passing an empty Symbol clears the current symbol, so later calls don't save it again.
        mSymbol = Symbol
        mBarOpen = dOpen
        mBarHigh = dHigh
        mBarLow = dLow
        mBarClose = dClose
    End Sub

    Public Sub InitializeAction(ByVal actionID As Integer, ByVal actionType As String)
        ' Only one action is pending at a time, so the previous one is written before it gets
        ' replaced.
        If mActionID >= 0 Then WriteActionLog()     ' change action to last log
        mActionID = actionID
        mActionType = actionType
        ' Update action flag for this symbol
        For i As Integer = 0 To barSymbolList.Count - 1
            If CType(barSymbolList.Item(i), SymbolData).mSymbol = mSymbol _
                And CType(barSymbolList.Item(i), SymbolData).mSysGrpID = mSysGrpID _
                And CType(barSymbolList.Item(i), SymbolData).mStratInstID = mStratInstID Then
                Dim sd As SymbolData = CType(barSymbolList.Item(i), SymbolData)
                sd.HasAction = True
                ' SymbolData is a structure, so the changed copy has to be stored back into the
                ' list.
                barSymbolList.Item(i) = sd
            End If
        Next
    End Sub

    ''' <summary>
    ''' WriteActionLog does not reset the position fields, so they carry into later action rows
    ''' until this is called again.
    ''' </summary>
    Public Sub InitializePosition(ByVal positionID As Integer, ByVal positionType As String)
        mPositionID = positionID
        mPositionType = positionType
    End Sub

    ''' <summary>
    ''' The lookup ignores case, the stored name keeps the case of its first call, and values are
    ''' never cleared, so each row shows the latest value of each variable.
    ''' </summary>
    Public Sub SetVariableValue(ByVal VName As String, ByVal vVal As String)
        Dim i As Integer
        'Forcing all the variables save in uppercase to preserve the case for display purposes only. 
        For i = 0 To VariableCount - 1
            If VName.ToUpper = VariableNames(i).ToUpper Then
                VariableValues(i) = vVal
                Exit Sub
            End If
        Next
        ' Resize variable arrays as necessary
        If VariableCount > VariableNames.Length - 1 Then
            ReDim Preserve VariableNames(VariableNames.Length + 100)
            ReDim Preserve VariableValues(VariableValues.Length + 100)
        End If
        ' Add new variable name/value
        VariableNames(VariableCount) = VName
        VariableValues(VariableCount) = vVal
        VariableCount += 1
    End Sub

    Public Sub FinalizeLog()
        ' Calling InitializeBar with the same bar saves the last symbol and writes the rows still
        ' pending, without moving to a new bar.
        InitializeBar(mBarID, mBarDate) ' writes the last bar's rows
        Dim iFileHandle As Integer
        iFileHandle = FreeFile()
        ' Output mode replaces any earlier content of the file.
        FileOpen(iFileHandle, mActionlogFileName, OpenMode.Output)
        Dim sMessage As String
        sMessage = GetHeaderLine()
        PrintLine(iFileHandle, sMessage)
        Print(iFileHandle, sLog.ToString) ' each row already ends with vbCrLf
        FileClose(iFileHandle)
    End Sub

    ''' <summary>
    ''' The header has 13 fixed columns and then one column for each variable in the order it first
    ''' appeared, and rows written before a variable existed end earlier.
    ''' </summary>
    Private Function GetHeaderLine() As String
        Dim retLine As String = ""
        retLine = "BarID" & vbTab _
                & "Bar Date" & vbTab _
                & "Group" & vbTab _
                & "StratID" & vbTab _
                & "Symbol" & vbTab
        retLine = retLine & "Open" & vbTab _
                & "High" & vbTab _
                & "Low" & vbTab _
                & "Close" & vbTab
        retLine = retLine & "PositionID" & vbTab _
                & "PositionType" & vbTab
        retLine = retLine & "ActionID" & vbTab _
                & "ActionType"
        For i As Integer = 0 To VariableCount - 1
            retLine = retLine & vbTab & VariableNames(i)
        Next
        GetHeaderLine = retLine
    End Function

    Private Sub WriteActionLog() ' Write Action Level
        Dim line As String = ""
        ' The format gives a 12-hour clock with an AM/PM marker.
        line = mBarID.ToString & vbTab _
             & mBarDate.ToString("dd/MM/yyyy hh:mm:ss tt") & vbTab
        line = line & mSysGrpID & vbTab _
                    & mStratInstID & vbTab _
                    & mSymbol & vbTab _
                    & mBarOpen.ToString & vbTab _
                    & mBarHigh.ToString & vbTab _
                    & mBarLow.ToString & vbTab _
                    & mBarClose.ToString & vbTab
        line = line & mPositionID & vbTab _
                    & mPositionType & vbTab
        line = line & mActionID & vbTab _
                    & mActionType
        For i As Integer = 0 To VariableCount - 1
            line = line & vbTab & VariableValues(i)
        Next
        line = line & vbCrLf
        ' write to memory stream
        sLog.Append(line)
        ' Clearing the action makes the next check see no pending action, so this row isn't
        ' written twice.
        mActionID = -1
        mActionType = ""
    End Sub

    ''' <summary>
    ''' Writes rows only for saved symbols without an action, using the bar fields, which are still
    ''' those of the bar being closed.
    ''' </summary>
    Private Sub WriteSymbolLog() ' Write Symbol Level
        For i As Integer = 0 To barSymbolList.Count - 1
            If CType(barSymbolList.Item(i), SymbolData).HasAction = False Then
                Dim sd As SymbolData = CType(barSymbolList.Item(i), SymbolData)
                Dim line As String = ""
                line = mBarID.ToString & vbTab _
                     & mBarDate.ToString("dd/MM/yyyy hh:mm:ss tt") & vbTab
                line = line & sd.mSysGrpID & vbTab _
                            & sd.mStratInstID & vbTab _
                            & sd.mSymbol & vbTab _
                            & sd.mBarOpen.ToString & vbTab _
                            & sd.mBarHigh.ToString & vbTab _
                            & sd.mBarLow.ToString & vbTab _
                            & sd.mBarClose.ToString & vbTab
                ' These four tabs, together with the one after Close, leave PositionID,
                ' PositionType, ActionID and ActionType empty, so the variable values line up with
                ' the header.
                line = line & vbTab _
                            & vbTab
                line = line & vbTab
                line = line & ""
                ' The loop uses the copy's own count, so variables added after the copy was taken
                ' get no cells in this row.
                For j As Integer = 0 To sd.VariableCount - 1
                    line = line & vbTab & sd.VariableValues(j)
                Next
                line = line & vbCrLf
                ' write to stream
                sLog.Append(line)
            End If
        Next
        barSymbolList.Clear()
    End Sub

End Class
