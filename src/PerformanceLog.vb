' Times code segments by level and item, adds up the elapsed ticks per (level, item) slot, and
' writes tab-separated lines to pmPerformance.log. Construction reads appSettings: PerformanceLog
' must equal 1, PerformanceLogLevel lists the levels (-1 for all), and the directory comes from
' the constructor argument or from PerformanceLogPath. At run time a caller marks a start with
' InitializePerformanceLogEntryTime, and each WritePerformanceLog call charges the ticks since the
' last mark to one item and moves the mark forward, so consecutive calls time consecutive
' segments. SummarizePerformanceLevel then prints totals, counts and averages for each enabled
' level.
Option Explicit On

Imports System.IO
Imports System.Configuration

Public Class PerformanceLog
    ''' <summary>
    ''' There are 10,000,000 ticks of 100 ns in one second.
    ''' </summary>
    Private Const CONVERTFROMTICKTOSECONDS As Long = 10000000
    Private Const MAXPERFLEVELS As Integer = 7
    Private Const MAXPERFLEVELITEMS As Integer = 18

    Public Enum PERF_LOG_LEVEL
        MainCalculate = 1
        ProcessIteration = 2
        ProcessBar = 3
        GroupBarProcessing = 4
        GenerateSignalsForBar = 5
        ELProcessBar = 6
        ELCodeBlock = 7
    End Enum

    Private performancelogFileName As String = Nothing
    Private m_performance As Boolean = False
    ''' <summary>
    ''' The arrays have upper bound 7, so indices 0..7 exist, while levels 1..7 are the ones that
    ''' get set up and reported.
    ''' </summary>
    Private m_LogLevel(MAXPERFLEVELS) As Boolean
    Private m_lastPerformanceLogEntryTime(MAXPERFLEVELS) As Long
    ''' <summary>
    ''' Items 1..18 of a level are allocated when the level is enabled, and item 0 is never
    ''' allocated.
    ''' </summary>
    Private m_pLogItemsInfo(MAXPERFLEVELS, MAXPERFLEVELITEMS) As PLogItemsInfo

    Private Class PLogItemsInfo

        Private m_ItemDesc As String
        Private m_ItemTimeTotal As Long
        Private m_ItemCount As Long

        Public Sub New()
            m_ItemDesc = ""
            m_ItemTimeTotal = 0
            m_ItemCount = 0
        End Sub

        ''' <summary>
        ''' The first non-empty value sticks, and later values are ignored while it is set.
        ''' </summary>
        Public Property ItemDesc() As String
            Get
                Return m_ItemDesc
            End Get
            Set(ByVal Value As String)
                If m_ItemDesc = "" Then
                    m_ItemDesc = Value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Assigning a value adds it to the total and counts one sample, so the setter accumulates
        ''' and does not replace.
        ''' </summary>
        Public Property SumItemTimeTotal() As Long
            Get
                Return m_ItemTimeTotal
            End Get
            Set(ByVal Value As Long)
                m_ItemTimeTotal += Value
                m_ItemCount += 1
            End Set
        End Property

        Public ReadOnly Property ItemCount() As Long
            Get
                Return m_ItemCount
            End Get
        End Property

        Public Function AvgItemTime() As Double
            'Average Time for item in Seconds
            If m_ItemCount > 0 Then
                ' Rounded to two decimals, for example a total of 12,345,678 ticks over 1 sample
                ' gives 1.2345678 s, which becomes 123.45678, rounds to 123 and ends as 1.23.
                AvgItemTime = Math.Round(CDbl(m_ItemTimeTotal) / CDbl(m_ItemCount) / CONVERTFROMTICKTOSECONDS * 100) / 100
            Else
                ' -1 marks an item that was never timed, and the summary skips it.
                AvgItemTime = -1
            End If
        End Function

        Public Function TotalItemTime() As Double
            'Total Time for item in Seconds
            TotalItemTime = Math.Round(CDbl(m_ItemTimeTotal) / CONVERTFROMTICKTOSECONDS * 100) / 100
        End Function

    End Class

    Public Property Performance() As Boolean
        Get
            Return m_performance
        End Get
        Set(ByVal Value As Boolean)
            m_performance = Value
        End Set
    End Property

    Public Function GetLogLevel(ByVal iLevel As Integer) As Boolean
        Return m_LogLevel(iLevel)
    End Function

    ''' <summary>
    ''' Enabling a level replaces its items with fresh ones, which drops any totals gathered so far,
    ''' while disabling keeps them.
    ''' </summary>
    Public Sub SetLogLevel(ByVal iLevel As Integer, ByVal Value As Boolean)
        m_LogLevel(iLevel) = Value
        If Value Then
            For i As Integer = 1 To MAXPERFLEVELITEMS
                m_pLogItemsInfo(iLevel, i) = New PLogItemsInfo
            Next i
        End If
    End Sub
    Public Sub New(ByVal sLogPath As String)
        MyBase.New()
        InitializePerformanceLogging(sLogPath)
    End Sub

    ''' <summary>
    ''' Turns logging on and sets each level to LogAllLevels, so passing False leaves every level
    ''' off until SetLogLevel is called.
    ''' </summary>
    Public Sub setPerformanceLogFileName(ByVal strBaseDir As String, Optional LogAllLevels As Boolean = False)
        performancelogFileName = Path.Combine(strBaseDir, "pmPerformance.log")
        Performance = True
        For iLevel As Integer = 1 To MAXPERFLEVELS
            SetLogLevel(iLevel, LogAllLevels)
            If LogAllLevels Then
                For i As Integer = 1 To MAXPERFLEVELITEMS
                    m_pLogItemsInfo(iLevel, i) = New PLogItemsInfo
                Next
            End If
        Next
    End Sub
    Private Sub InitializePerformanceLogging(ByVal sLogPath As String)
        Dim blLogSetting As Integer = -1
        Dim sLogFilePath As String
        Try
            ' With Option Strict off the setting converts to Integer, a non-numeric value throws
            ' and becomes -1, and only the value 1 turns logging on.
            blLogSetting = ConfigurationManager.AppSettings("PerformanceLog")
        Catch ex As Exception
            blLogSetting = -1
        End Try
        If blLogSetting = 1 Then
            Dim strLevel() As String
            Dim iLevel As Integer
            Dim bLogAllLevels As Boolean = False
            Dim aLogLevels As Integer()
            'Get the Log Levels
            Dim sLogLevels As String
            ReDim aLogLevels(0)
            Try
                sLogLevels = ConfigurationManager.AppSettings("PerformanceLogLevel")
                ' A -1 anywhere in the list enables all levels and stops the parsing.
                strLevel = sLogLevels.Split(","c)
                ReDim aLogLevels(strLevel.Length - 1)
                For iLevel = 0 To strLevel.Length - 1
                    aLogLevels(iLevel) = CInt(strLevel(iLevel))
                    If aLogLevels(iLevel) = -1 Then
                        bLogAllLevels = True
                        Exit For
                    End If
                Next
            Catch ex As Exception
            End Try
            If sLogPath.Trim <> "" Then
                sLogFilePath = sLogPath
            Else
                sLogFilePath = ConfigurationManager.AppSettings("PerformanceLogPath")
            End If
            setPerformanceLogFileName(sLogFilePath, bLogAllLevels)
            If Not bLogAllLevels Then
                For Each iLevel In aLogLevels
                    SetLogLevel(iLevel, True)
                Next
            End If
        End If
    End Sub

    Public Sub InitializePerformanceLogEntryTime(ByVal iLogLevel As Integer)
        If (Performance And GetLogLevel(iLogLevel)) Then
            Try
                ' Sets the start mark for this level, from which the next WritePerformanceLog call
                ' at the same level measures.
                m_lastPerformanceLogEntryTime(iLogLevel) = DateTime.Now.Ticks
            Catch ex As Exception

            End Try
        End If
    End Sub

    Public Sub SummarizePerformanceLevel()
        If (Performance) Then
            For iLevel As Integer = 1 To MAXPERFLEVELS
                If GetLogLevel(iLevel) Then
                    Dim PerfLevel As PERF_LOG_LEVEL
                    Dim sMessage As String = ""
                    PerfLevel = iLevel
                    sMessage = PerfLevel.ToString & vbTab & "Item" & vbTab & "Total Time" & vbTab & "Count" & vbTab & "Average Time"
                    WritePerformanceLogLine(sMessage)
                    For i As Integer = 1 To MAXPERFLEVELITEMS
                        ' Running this requires each item of an enabled level to exist, which
                        ' SetLogLevel ensures when it enables the level.
                        If (m_pLogItemsInfo(iLevel, i).AvgItemTime >= 0) Then
                            sMessage = i.ToString & vbTab & m_pLogItemsInfo(iLevel, i).ItemDesc & vbTab _
                                     & m_pLogItemsInfo(iLevel, i).TotalItemTime.ToString("#0.000") & vbTab _
                                     & m_pLogItemsInfo(iLevel, i).ItemCount.ToString & vbTab _
                                     & m_pLogItemsInfo(iLevel, i).AvgItemTime.ToString("#0.000")
                            WritePerformanceLogLine(sMessage)
                        End If
                    Next
                    WritePerformanceLogLine("")
                End If
            Next
        End If
    End Sub

    Public Sub WritePerformanceLog(ByVal sLogSegment As String, ByVal iLogLevel As Integer, ByVal iLogItem As Integer, Optional ByVal doWrite As Boolean = False)
        Try
            Dim sMessage As String
            If (Performance And GetLogLevel(iLogLevel)) Then
                Dim nOldStartTime As Long
                Dim nEndTime As Long
                Dim nTimeDiff As Long
                nOldStartTime = m_lastPerformanceLogEntryTime(iLogLevel)
                nEndTime = DateTime.Now.Ticks
                ' For example, a mark at 1,000,000 ticks and a now of 6,000,000 give 5,000,000
                ' ticks, which is 0.5 s.
                nTimeDiff = nEndTime - nOldStartTime
                m_pLogItemsInfo(iLogLevel, iLogItem).ItemDesc = sLogSegment
                m_pLogItemsInfo(iLogLevel, iLogItem).SumItemTimeTotal = nTimeDiff
                ' Moving the mark forward makes the next call at this level time only the segment
                ' after this one.
                m_lastPerformanceLogEntryTime(iLogLevel) = nEndTime
                ' The immediate line shows the raw tick difference, not seconds.
                If doWrite Then 'Used for One time processing
                    sMessage = iLogLevel.ToString & vbTab & nTimeDiff.ToString & vbTab & iLogItem.ToString & ") " & sLogSegment
                    WritePerformanceLogLine(sMessage)
                End If
            End If
        Catch ex As Exception
            Dim sMessage As String
            sMessage = ex.Message
        End Try
    End Sub

    Private Sub WritePerformanceLogLine(ByVal sMessage As String)
        Dim iFileHandle As Integer
        ' The file is opened in Append mode and closed for each line, so lines build up across
        ' runs and each one reaches the file at once.
        iFileHandle = FreeFile()
        FileOpen(iFileHandle, performancelogFileName, OpenMode.Append)
        PrintLine(iFileHandle, sMessage)
        FileClose(iFileHandle)
    End Sub

End Class
