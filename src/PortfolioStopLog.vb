''' <summary>
''' Collects named values for one portfolio, bar by bar, and appends them as tab-separated rows to a
''' debug file of its own. Names are registered on their first SetVariableValue and kept in parallel
''' arrays with their values. InitializePStopLogging starts a bar by clearing the values but not the
''' names. WritePStopLog writes the header on its first call and one row on every call.
''' </summary>
Public Class PortfolioStopLog

    Private mExecutionID As Integer = 0 'the backtest or optimization ID or 0 for others
    Private mPortfolioName As String = ""
    Private mBarID As Integer = 0
    Private mBarDate As Date = Date.MinValue
    Private mOnOpen As Boolean = False

    Dim VariableNames() As String = Nothing
    Dim VariableValues() As String = Nothing
    Dim VariableCount As Integer = 0
    Dim PStopLogFileName As String = Nothing

    Dim bWriteHeader As Boolean = True

    Public Sub New(execID As Integer, pName As String)
        mExecutionID = execID
        mPortfolioName = pName

        'file name for PStop Log
        Dim pmFolder As String
        pmFolder = System.IO.Path.Combine(TsShareNet.TradeStationEnvironment.GetFolderPath(TsShareNet.SpecialFolder.ApplicationData, TsShareNet.SpecialFolderOption.Create), "PortfolioMaestro")
        ' The name includes the execution ID and the current time as an OLE Automation date, so
        ' each instance gets its own file under the debug subfolder.
        PStopLogFileName = System.IO.Path.Combine(pmFolder, "debug\PStopLog-" & execID.ToString & "-" & Now().ToOADate & ".txt")

        ' An upper bound of 100 gives each parallel array 101 slots; VariableCount tracks how many
        ' are in use.
        ReDim VariableNames(100)
        ReDim VariableValues(100)

    End Sub

    Public Sub InitializePStopLogging(BarID As Integer, BarDate As Date, bOnOpen As Boolean)
        mBarID = BarID
        mBarDate = BarDate
        mOnOpen = bOnOpen

        For i As Integer = 0 To VariableCount - 1
            VariableValues(i) = ""
        Next
    End Sub

    Public Sub SetVariableValue(VName As String, vVal As String)
        For i As Integer = 0 To VariableCount - 1
            ' Names match case-insensitively, and the stored spelling is the one from the first
            ' call.
            If VName.ToUpper = VariableNames(i).ToUpper Then
                VariableValues(i) = vVal
                Exit Sub
            End If
        Next

        ' When every slot is used, both arrays grow together, for example from 101 to 202 slots,
        ' which keeps names and values at the same index.
        If VariableCount > VariableNames.Length - 1 Then
            ReDim Preserve VariableNames(VariableNames.Length + 100)
            ReDim Preserve VariableValues(VariableValues.Length + 100)
        End If

        VariableNames(VariableCount) = VName
        VariableValues(VariableCount) = vVal
        VariableCount += 1

    End Sub

    Public Sub WritePStopLog()
        'write to file 
        Dim fHandle As Integer = FreeFile()
        ' The first call truncates the file and writes the portfolio name, a blank line and the
        ' header. The header lists only names registered by then, so every variable should be
        ' registered before the first write.
        If bWriteHeader Then
            FileOpen(fHandle, PStopLogFileName, OpenMode.Output)
            PrintLine(fHandle, mPortfolioName)
            PrintLine(fHandle, "")
            Dim sLine As String = GetHeaderLine()
            PrintLine(fHandle, sLine)
            bWriteHeader = False
        Else
            FileOpen(fHandle, PStopLogFileName, OpenMode.Append)
        End If
        PrintLine(fHandle, PStopLog)
        FileClose(fHandle)


    End Sub

    Private Function GetHeaderLine() As String
        Dim sHeader As String = ""
        sHeader = "BarID" & vbTab & "Bar Date" & vbTab & "On Open"

        For i As Integer = 0 To VariableCount - 1
            sHeader &= vbTab & VariableNames(i)
        Next

        Return sHeader
    End Function

    Private Function PStopLog() As String

        Dim sVariablesValues As String = ""

        ' The row layout matches the header: bar ID, bar date as MM/dd/yyyy HH:mm, the on-open
        ' flag, then the values in registration order.
        sVariablesValues = mBarID.ToString & vbTab & mBarDate.ToString("MM/dd/yyyy HH:mm") & vbTab & mOnOpen.ToString
        For i As Integer = 0 To VariableCount - 1
            sVariablesValues &= vbTab & VariableValues(i)
        Next

        Return sVariablesValues
    End Function

End Class
