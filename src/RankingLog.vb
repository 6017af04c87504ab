' Writes a tab-separated ranking log for one strategy group, with one row per write. Callers set
' the bar with InitializeRanking, choose a symbol with InitializeSymbol, record per-symbol
' variables and shared rank values, then call WriteRankValueLog. The first write replaces the file
' contents and adds a header. Rank values are held once rather than per symbol, and the symbol is
' cleared after each row, so both must be set again before the next write.
Imports System.IO
Imports TsShareNet

Public Class RankingLog

    Private mExecutionID As Integer = 0 'the backtest or optimization ID or 0 for others
    Private mPortfolioName As String = ""
    Private mStratGrpID As Integer = 0
    Private mStrategyGroupName As String = ""
    Private mBarID As Integer = 0
    Private mBarDate As Date = Date.MinValue
    Private mSymbol As String = ""


    Private VariableNames As List(Of String) = Nothing
    Private VariableValues As Dictionary(Of String, Dictionary(Of String, String)) = Nothing

    Private rankinglogFileName As String = Nothing
    Private bWriteHeader As Boolean = True

    Private RankValues As Dictionary(Of String, String) = Nothing
    Public Sub New(execID As Integer, pName As String, stratGrpID As Integer, stratGrpName As String)
        mExecutionID = execID
        mPortfolioName = pName
        mStratGrpID = stratGrpID
        mStrategyGroupName = stratGrpName

        'file name for rankinglog
        Dim pmFolder As String
        pmFolder = System.IO.Path.Combine(TradeStationEnvironment.GetFolderPath(SpecialFolder.ApplicationData, SpecialFolderOption.Create), "PortfolioMaestro")

        ' The file name depends only on the group name, so any existing log for that group is
        ' deleted and each instance starts a new one. A failed delete is ignored.
        rankinglogFileName = System.IO.Path.Combine(pmFolder, "rankLog-" & stratGrpName & ".txt")

        If System.IO.File.Exists(rankinglogFileName) Then
            Try
                System.IO.File.Delete(rankinglogFileName)
            Catch ex As Exception
            End Try
        End If


        VariableNames = New List(Of String)

        VariableValues = New Dictionary(Of String, Dictionary(Of String, String))

        RankValues = New Dictionary(Of String, String)

    End Sub

    Public Sub InitializeRanking(BarID As Integer, BarDate As Date)

        mBarID = BarID
        mBarDate = BarDate

    End Sub

    Public Sub InitializeSymbol(Symbol As String)
        mSymbol = Symbol
        ' Must be called for a symbol before SetVariableValue uses it, because SetVariableValue
        ' indexes VariableValues directly and throws for an unknown symbol.
        If Not VariableValues.ContainsKey(mSymbol) Then
            VariableValues.Add(mSymbol, New Dictionary(Of String, String))
        End If
    End Sub

    Public Sub SetVariableValue(sSymbol As String, VName As String, vVal As String)
        If VariableValues(sSymbol).ContainsKey(VName) Then
            VariableValues(sSymbol).Item(VName) = vVal
        Else
            VariableValues(sSymbol).Add(VName, vVal)
            ' VariableNames is the union over all symbols, in first-seen order. It drives the header
            ' and the order of the values in each row.
            If Not VariableNames.Contains(VName) Then
                VariableNames.Add(VName)
            End If
        End If

    End Sub

    Private Function GetHeaderLine() As String
        Dim sHeader As String = ""
        sHeader = "BarID" & vbTab & "Bar Date" & vbTab & "Symbol"

        ' Rank columns follow the dictionary's enumeration order, the same enumeration
        ' RankValueLog uses for the row values. The extra tab leaves one empty column between the
        ' rank columns and the variable columns.
        For Each rVal As KeyValuePair(Of String, String) In RankValues
            sHeader &= vbTab & rVal.Key
        Next
        sHeader &= vbTab

        For Each name As String In VariableNames
            sHeader &= vbTab & name
        Next

        Return sHeader
    End Function


    ''' <summary>
    ''' Overwrites by key, so values set for a previous symbol remain until they are replaced.
    ''' </summary>
    Public Sub SetRankValueValue(VName As String, vVal As String)
        If RankValues.ContainsKey(VName) Then
            RankValues(VName) = vVal
        Else
            RankValues.Add(VName, vVal)
        End If
    End Sub

    Public Sub WriteRankValueLog()
        'write to file 
        Dim fHandle As Integer = FreeFile()
        ' The header is built only on the first write, so rank keys and variable names first seen
        ' later have no heading.
        If bWriteHeader Then
            FileOpen(fHandle, rankinglogFileName, OpenMode.Output)

            Dim sLine As String = GetHeaderLine()
            PrintLine(fHandle, sLine)

            bWriteHeader = False
        Else
            FileOpen(fHandle, rankinglogFileName, OpenMode.Append)
        End If
        PrintLine(fHandle, RankValueLog)
        FileClose(fHandle)


    End Sub

    Private Function RankValueLog() As String

        Dim sVariablesValues As String = ""

        sVariablesValues = mBarID.ToString & vbTab & mBarDate.ToString("MM/dd/yyyy HH:mm") & vbTab & mSymbol

        For Each rVal As KeyValuePair(Of String, String) In RankValues
            sVariablesValues &= vbTab & rVal.Value
        Next
        sVariablesValues &= vbTab

        If VariableValues.ContainsKey(mSymbol) Then
            ' Values follow VariableNames, as the header does. A variable this symbol never set
            ' leaves its column empty.
            For Each name As String In VariableNames
                Dim sValue As String = Nothing
                VariableValues(mSymbol).TryGetValue(name, sValue)
                sVariablesValues &= vbTab & sValue
            Next
        End If

        ' After this, a write without a fresh InitializeSymbol produces a row with an empty symbol
        ' and no variable values, unless an empty symbol was initialized.
        mSymbol = ""

        Return sVariablesValues
    End Function

End Class
