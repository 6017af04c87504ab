' Appends text lines to log files in a subfolder of the user's application-data folder, through
' one lazily created shared instance that every Shared method forwards to. Creating that instance
' rotates the main debug log, so the previous session's log is kept once under the "last" name.
' The main, back-test, walk-forward and startup writers each work out a target file and pass a
' finished line to DirectWrite, which opens, appends and closes the file on every call. Timers and
' named averagers keep timing state on the instance and report through the main log. The EnableLog
' flag silences the writers that check it.
Option Strict Off
Option Explicit On

Imports System.Text
Imports TsShareNet
Imports System.IO

Public Class PexErrorLog

    ' Enabled = False will result in doing nothing in error log
    Private bEnableLog As Boolean = True
    ''' <summary>
    ''' These are file names only; GetDataLogPath or the write methods add the folder. LOG_FILE is
    ''' also the name appended when a caller's path ends in a backslash.
    ''' </summary>
    Private ReadOnly LOG_FILE As String = "pm_debug.log"
    Private ReadOnly LAST_LOG_FILE As String = "pm_debug_last.log"
    Private ReadOnly BACKTEST_LOG_FILE As String = "PMBacktest.log"
    Private ReadOnly WF_LOG_FILE As String = "PMWalkforward.log"
    Private ReadOnly STARTUP_LOG_FILE As String = "PMStartup.log"
    ''' <summary>
    ''' StartMyTimer, WriteMyTiming and StopMyTimer share these fields: timeStart anchors the total
    ''' span and lastTime the span since the previous report. Before StartMyTimer runs, and after
    ''' StopMyTimer, both hold the default Date, so reported spans are measured from that value.
    ''' </summary>
    Private timeStart As Date
    Private lastTime As Date

    ''' <summary>
    ''' Maps an averager name to its Averager. A name must be started or added before StopAverager
    ''' reports anything for it.
    ''' </summary>
    Private averagers As New Hashtable

    ''' <summary>
    ''' GetInstance creates this on the first call to any Shared member, and that first call also
    ''' runs the log rotation in InitLogFile.
    ''' </summary>
    Private Shared mLog As PexErrorLog = Nothing

    Private Shared Function GetInstance() As PexErrorLog
        If mLog Is Nothing Then
            mLog = New PexErrorLog
        End If
        Return mLog
    End Function


    ''' <summary>
    ''' Private, so the only instance comes from GetInstance and the rotation in InitLogFile runs
    ''' when that shared instance is built.
    ''' </summary>
    Private Sub New()
        InitLogFile()
    End Sub


#Region " Class for performance testing "

    ''' <summary>
    ''' Measures wall-clock time from construction until StopTime, or until now while still running.
    ''' It divides that time by the number of Add calls to give a mean span per counted event.
    ''' </summary>
    Private Class Averager
        Private start As Date
        Private endDt As Date
        Private ct As Long = 0
        Private bRunning As Boolean = False


        Public ReadOnly Property Count() As Long
            Get
                Return ct
            End Get
        End Property

        Public Sub New()
            start = Date.Now
            bRunning = True
        End Sub

        Public Sub StopTime()
            bRunning = False
            endDt = Date.Now
        End Sub

        Private ReadOnly Property EndTime() As Date
            Get
                ' we could be actively running, in which case just return Now
                If (bRunning) Then
                    Return Date.Now
                Else
                    Return endDt
                End If
            End Get
        End Property

        Public Sub Add()
            ct += 1
        End Sub

        ''' <summary>
        ''' Uses integer division of ticks. For example, start, call Add 4 times and stop 2 seconds
        ''' later: 20,000,000 \ 4 = 5,000,000 ticks, which is 0.5 s. With no Add calls it returns
        ''' zero rather than dividing by zero.
        ''' </summary>
        Public ReadOnly Property Average() As TimeSpan
            Get
                Dim s As TimeSpan = EndTime.Subtract(start)
                If (ct = 0) Then
                    Return TimeSpan.FromSeconds(0)
                Else
                    Return (New TimeSpan(s.Ticks \ ct))
                End If
            End Get
        End Property
    End Class

#End Region

    Public Property EnableLog() As Boolean
        Get
            Return bEnableLog
        End Get
        Set(ByVal Value As Boolean)
            bEnableLog = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets both anchors, so a later WriteTiming measures from this moment.
    ''' </summary>
    Public Sub StartMyTimer(ByVal msg As String)
        timeStart = Date.Now
        lastTime = timeStart
        Write(msg & " started at " & timeStart.ToLongTimeString)
    End Sub

    ''' <summary>
    ''' Logs the span since the last WriteTiming and the span since StartTimer, then clears both
    ''' anchors.
    ''' </summary>
    Public Sub StopMyTimer(ByVal msg As String)
        Dim t As Date = Date.Now
        Write(msg & " completed at " & t.ToLongTimeString & " (" & t.Subtract(lastTime).ToString & ") (" & t.Subtract(timeStart).ToString & ")")
        timeStart = Nothing
        lastTime = Nothing
    End Sub

    ''' <summary>
    ''' Replaces any averager already stored under this name, which restarts its clock and sets its
    ''' count back to zero.
    ''' </summary>
    Public Sub StartMyAverager(ByVal name As String)
        averagers.Item(name) = New Averager
    End Sub

    Public Sub StopMyAverager(ByVal name As String)
        ' Hashtable returns Nothing for an unknown key, so stopping a name that was never started
        ' logs nothing.
        Dim avg As Averager = averagers.Item(name)
        If (avg IsNot Nothing) Then
            avg.StopTime()
            Write("Average " & name & ": " & avg.Average.ToString & " (" & avg.Count & ")")
        End If
    End Sub

    ''' <summary>
    ''' For a new name, the averager is created with its clock starting now and a count of zero.
    ''' Only later calls for the same name raise the count, so three calls on a fresh name leave a
    ''' count of 2.
    ''' </summary>
    Public Sub AddMyAveragerTime(ByVal name As String)
        Dim avg As Averager = averagers.Item(name)
        If (avg Is Nothing) Then
            avg = New Averager()
            averagers.Add(name, avg)
        Else
            avg.Add()
        End If
    End Sub

    Public Shared Sub StartAverager(ByVal name As String)
        GetInstance().StartMyAverager(name)
    End Sub

    Public Shared Sub StopAverager(ByVal name As String)
        GetInstance().StopMyAverager(name)
    End Sub

    Public Shared Sub AddAveragerTime(ByVal name As String)
        GetInstance().AddMyAveragerTime(name)
    End Sub

    Public Shared Sub StartTimer(ByVal msg As String)
        GetInstance().StartMyTimer(msg)
    End Sub

    Public Shared Sub StopTimer(ByVal msg As String)
        GetInstance().StopMyTimer(msg)
    End Sub

    Public Shared Sub SetEnableLog(ByVal bEnable As Boolean)
        GetInstance().EnableLog = bEnable
    End Sub

    ''' <summary>
    ''' The output has four parts: the message, the clock time, the span since the previous timing
    ''' report and the span since StartTimer. Then lastTime moves forward, so the next report
    ''' measures from here.
    ''' </summary>
    Public Sub WriteMyTiming(ByVal msg As String)
        ' writes a msg followed by a "timing" (how long since timing done last)
        Dim t As Date = Date.Now
        Write(msg & " at " & t.ToLongTimeString & " (" & t.Subtract(lastTime).ToString & ") (" & t.Subtract(timeStart).ToString & ")")
        lastTime = t
    End Sub

    Public Shared Sub WriteTiming(ByVal msg As String)
        GetInstance().WriteMyTiming(msg)
    End Sub

    ''' <summary>
    ''' Writes a timestamped entry to the main debug log, subject to EnableLog.
    ''' </summary>
    Public Shared Sub Write(ByVal msg As String)
        GetInstance().WriteToLog(msg, True)
    End Sub
    ''' <summary>
    ''' A single argument is written as Convert.ToString returns it. With several arguments, each is
    ''' followed by a space, so WriteArgs("a", 1) writes "a 1 " with a trailing space. Nothing is
    ''' written when there are no arguments.
    ''' </summary>
    Public Shared Sub WriteArgs(ByVal ParamArray list() As Object)
        If (Not IsNothing(list)) AndAlso list.Length > 0 Then
            If (list.Length = 1) Then
                Write(Convert.ToString(list(0)))
            Else
                Dim sb As New StringBuilder(256)
                For i As Integer = 0 To list.Length - 1
                    sb.Append(list(i)).Append(" ")
                Next
                Write(sb.ToString)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Passes includeTimeStamps = False, so this overload writes exactly as
    ''' WriteWithoutTimestamp(msg, logPath) does.
    ''' </summary>
    Public Shared Sub Write(ByVal msg As String, ByVal logPath As String)
        GetInstance().WriteToLog(msg, False, logPath)
    End Sub

    Public Shared Sub WriteWithoutTimestamp(ByVal msg As String)
        GetInstance().WriteToLog(msg, False)
    End Sub

    Public Shared Sub WriteWithoutTimestamp(ByVal msg As String, ByVal logPath As String)
        GetInstance().WriteToLog(msg, False, logPath)
    End Sub

    ''' <summary>
    ''' Writes one tab-separated row: {"a","b","c"} becomes a, tab, b, tab, c, with no trailing tab.
    ''' The row ends in CRLF and DirectWrite adds another line end, so a blank line follows each
    ''' row. EnableLog is not checked, and any exception is swallowed.
    ''' </summary>
    Public Shared Sub WriteTabbedData(ByVal fList As List(Of String), ByVal logFile As String)
        Dim sbTabbedData As New StringBuilder(256)
        Try
            If fList IsNot Nothing Then
                ' logFile is combined with the application-data subfolder, so it may name a
                ' further subfolder, which is created if absent.
                Dim dataFileName As String = GetInstance.GetDataLogPath(logFile)

                Dim dataFileInfo As New FileInfo(dataFileName)
                If Not dataFileInfo.Directory.Exists Then
                    dataFileInfo.Directory.Create()
                End If

                For i As Integer = 0 To fList.Count - 1
                    sbTabbedData.Append(fList.Item(i))
                    If i < (fList.Count - 1) Then
                        sbTabbedData.Append(vbTab)
                    End If
                Next
                sbTabbedData.Append(vbCrLf)
                GetInstance().DirectWrite(dataFileName, sbTabbedData.ToString)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Like WriteTabbedData, this writes whatever the EnableLog setting and swallows every
    ''' exception.
    ''' </summary>
    Public Shared Sub WriteSpecialLog(ByVal msg As String, ByVal logFile As String)
        Try
            Dim logFileName As String = GetInstance.GetDataLogPath(logFile)
            Dim logFileInfo As New FileInfo(logFileName)
            If Not logFileInfo.Directory.Exists Then
                logFileInfo.Directory.Create()
            End If

            GetInstance().DirectWrite(logFileName, msg)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Walks the InnerException chain from outermost to innermost, writing one entry per exception,
    ''' then writes a closing marker line. A Nothing argument writes only the marker.
    ''' </summary>
    Public Shared Sub Write(ByVal ex As Exception)
        Do While (ex IsNot Nothing)
            Write(ex.Message & vbCrLf & ex.StackTrace & vbCrLf & vbCrLf)
            ex = ex.InnerException
        Loop
        Write(" * End Exception Report *")
    End Sub

    Private Function GetDataLogPath(logfile As String) As String
        ' Every default log file lives in this one subfolder of the platform's application-data
        ' folder.
        Dim dataFileName As String = Path.Combine(TradeStationEnvironment.GetFolderPath(SpecialFolder.ApplicationData), "PortfolioMaestro", logfile)
        Return dataFileName
    End Function

    Public Shared Sub ClearLog(Optional ByVal logPath As String = Nothing, Optional ByVal logFile As String = Nothing)
        GetInstance.ClearLogFile(logPath, logFile)
    End Sub

    ''' <summary>
    ''' Nothing for either argument selects the default folder or LOG_FILE. An empty string does
    ''' not, since only Nothing is tested.
    ''' </summary>
    Private Sub ClearLogFile(Optional ByVal logPath As String = Nothing, Optional ByVal logFile As String = Nothing)
        Dim lPath As String = Nothing
        Dim lFile As String = Nothing

        If logPath Is Nothing Then
            lPath = System.IO.Path.Combine(TradeStationEnvironment.GetFolderPath(SpecialFolder.ApplicationData), "PortfolioMaestro")
        Else
            lPath = logPath
        End If

        If logFile Is Nothing Then
            lFile = LOG_FILE
        Else
            lFile = logFile
        End If

        Dim fName As String = System.IO.Path.Combine(lPath, lFile)
        pmFileOperations.SafeDeleteFile(fName)
    End Sub

    ''' <summary>
    ''' Runs once, when the shared instance is constructed. It deletes the old "last" log, then
    ''' renames the current log to that name, so the main log starts empty and the previous
    ''' session's log is kept one generation back. The delete must come first because renaming onto
    ''' an existing file name throws.
    ''' </summary>
    Private Sub InitLogFile()
        Dim logFileName As String = GetDataLogPath(LOG_FILE)
        Dim logLastFileName As String = GetDataLogPath(LAST_LOG_FILE)

        Dim logFileInfo As New FileInfo(logFileName)
        If Not logFileInfo.Directory.Exists Then
            logFileInfo.Directory.Create()
        End If

        If File.Exists(logLastFileName) Then
            pmFileOperations.SafeDeleteFile(logLastFileName)
        End If

        If File.Exists(logFileName) Then
            ' RenameFile takes a bare new name, so the file stays in the same folder.
            My.Computer.FileSystem.RenameFile(logFileName, LAST_LOG_FILE)
        End If

    End Sub

    ''' <summary>
    ''' Opens the file for appending, creating it if needed, then writes one line and closes it on
    ''' every call, so no handle is held between messages. Only IOException is swallowed; other
    ''' exceptions reach the caller.
    ''' </summary>
    Private Sub DirectWrite(ByVal theLogPathName As String,
                            ByVal theMessage As String)

        Try
            ' Open the stream.
            Using sw As TextWriter = TextWriter.Synchronized(File.AppendText(theLogPathName))
                ' Write the info to the log file.
                sw.WriteLine(theMessage)
                sw.Flush()
            End Using

        Catch sysException As IOException
        End Try
    End Sub

    ''' <summary>
    ''' Writes to the main debug log and, when asked, prefixes the invariant-culture long time
    ''' pattern and a tab. Empty or Nothing messages are dropped. The folder is not created here
    ''' because InitLogFile already creates it.
    ''' </summary>
    Private Sub WriteToLog(ByVal msg As String, ByVal includeTimeStamps As Boolean)
        If bEnableLog And Not String.IsNullOrEmpty(msg) Then
            Dim logFileName As String = GetDataLogPath(LOG_FILE)
            If includeTimeStamps Then
                msg = Now.ToString("T", Globalization.CultureInfo.InvariantCulture()) & vbTab & msg
            End If

            DirectWrite(logFileName, msg)
        End If
    End Sub

    ''' <summary>
    ''' An empty logPath falls back to the main log. A path ending in a backslash is treated as a
    ''' folder that receives LOG_FILE; any other path is used as the full file name. Here the
    ''' timestamp is followed by a space rather than the tab used by the two-argument overload.
    ''' </summary>
    Private Sub WriteToLog(ByVal msg As String, ByVal includeTimeStamps As Boolean, ByVal logPath As String)
        If String.IsNullOrEmpty(logPath) Then
            WriteToLog(msg, includeTimeStamps)
            Exit Sub
        End If

        If bEnableLog And Not String.IsNullOrEmpty(msg) Then
            Dim logFileName As String = Nothing
            If logPath.EndsWith("\") Then
                logFileName = System.IO.Path.Combine(logPath, LOG_FILE)
            Else
                logFileName = logPath
            End If

            If includeTimeStamps Then
                msg = Now.ToString("T", Globalization.CultureInfo.InvariantCulture()) & " " & msg
            End If

            DirectWrite(logFileName, msg)
        End If
    End Sub

    'TT#589-Separate log file for back test
    Public Shared Sub ClearBTLog(Optional ByVal logPath As String = Nothing, Optional ByVal logFile As String = Nothing)
        GetInstance().ClearBTLogFile(logPath, logFile)
    End Sub
    ''' <summary>
    ''' Deletes the BT Log file
    ''' </summary>
    ''' <param name="logPath"></param>
    ''' <param name="logFile"></param>
    ''' <remarks></remarks>
    Private Sub ClearBTLogFile(Optional ByVal logPath As String = Nothing, Optional ByVal logFile As String = Nothing)

        ' logPath is not used; the file is always looked up in the default application-data
        ' subfolder, named by logFile or BACKTEST_LOG_FILE.
        Dim lFile As String = Nothing
        If logFile Is Nothing Then
            lFile = BACKTEST_LOG_FILE
        Else
            lFile = logFile
        End If

        Dim fName As String = System.IO.Path.Combine(TradeStationEnvironment.GetFolderPath(SpecialFolder.ApplicationData), "PortfolioMaestro", lFile)
        pmFileOperations.SafeDeleteFile(fName)
    End Sub
    ''' <summary>
    ''' Calls method to write a message to the log file
    ''' </summary>
    ''' <param name="msg">Message</param>
    ''' <param name="logPath">Path</param>
    ''' <remarks></remarks>
    Public Shared Sub WriteBTLog(ByVal msg As String, Optional ByVal logPath As String = Nothing)
        GetInstance().WriteToBTLog(msg, logPath)
    End Sub
    ''' <summary>
    ''' Writes a message to the log file
    ''' </summary>
    ''' <param name="msg">Message</param>
    ''' <param name="logPath">Path</param>
    ''' <remarks></remarks>
    Private Sub WriteToBTLog(ByVal msg As String, Optional ByVal logPath As String = Nothing)
        ' Works out the file name the way WriteToLog does with a path, but falls back to
        ' BACKTEST_LOG_FILE in the default folder and creates the directory first. No timestamp is
        ' added, and any exception is swallowed.
        If bEnableLog And Not String.IsNullOrEmpty(msg) Then

            Dim logFileName As String = Nothing
            If String.IsNullOrEmpty(logPath) Then
                logFileName = System.IO.Path.Combine(TradeStationEnvironment.GetFolderPath(SpecialFolder.ApplicationData), "PortfolioMaestro", BACKTEST_LOG_FILE)
            ElseIf logPath.EndsWith("\") Then
                logFileName = System.IO.Path.Combine(logPath, BACKTEST_LOG_FILE)
            Else
                logFileName = logPath
            End If

            Try
                Dim logFileInfo As New FileInfo(logFileName)
                If Not logFileInfo.Directory.Exists Then
                    logFileInfo.Directory.Create()
                End If

                DirectWrite(logFileName, msg)
            Catch ex As Exception

            End Try
        End If
    End Sub

    'TT#592-Separate log file for WalkForward
    Public Shared Sub ClearWFLog(Optional ByVal logPath As String = Nothing, Optional ByVal logFile As String = Nothing)
        GetInstance().ClearWFLogFile(logPath, logFile)
    End Sub
    ''' <summary>
    ''' Deletes the WF Log file
    ''' </summary>
    ''' <param name="logPath"></param>
    ''' <param name="logFile"></param>
    ''' <remarks></remarks>
    Private Sub ClearWFLogFile(Optional ByVal logPath As String = Nothing, Optional ByVal logFile As String = Nothing)

        Dim lFile As String = Nothing
        If logFile Is Nothing Then
            lFile = WF_LOG_FILE
        Else
            lFile = logFile
        End If

        Dim fName As String = System.IO.Path.Combine(TradeStationEnvironment.GetFolderPath(SpecialFolder.ApplicationData), "PortfolioMaestro", lFile)
        pmFileOperations.SafeDeleteFile(fName)
    End Sub
    ''' <summary>
    ''' Calls method to write a message to the log file
    ''' </summary>
    ''' <param name="msg">Message</param>
    ''' <param name="logPath">Path</param>
    ''' <remarks></remarks>
    Public Shared Sub WriteWFLog(ByVal msg As String, ByVal saveLog As Boolean, Optional ByVal logPath As String = Nothing)
        ' saveLog lets callers switch logging off per call, in addition to EnableLog.
        If saveLog Then
            GetInstance().WriteToWFLog(msg, logPath)
        End If
    End Sub
    ''' <summary>
    ''' Writes a message to the log file
    ''' </summary>
    ''' <param name="msg">Message</param>
    ''' <param name="logPath">Path</param>
    ''' <remarks></remarks>
    Private Sub WriteToWFLog(ByVal msg As String, Optional ByVal logPath As String = Nothing)
        ' Uses the same path handling and error handling as WriteToBTLog, with WF_LOG_FILE as the
        ' default name.
        If bEnableLog And Not String.IsNullOrEmpty(msg) Then

            Dim logFileName As String = Nothing
            If String.IsNullOrEmpty(logPath) Then
                logFileName = System.IO.Path.Combine(TradeStationEnvironment.GetFolderPath(SpecialFolder.ApplicationData), "PortfolioMaestro", WF_LOG_FILE)
            ElseIf logPath.EndsWith("\") Then
                logFileName = System.IO.Path.Combine(logPath, WF_LOG_FILE)
            Else
                logFileName = logPath
            End If

            Try
                Dim logFileInfo As New FileInfo(logFileName)
                If Not logFileInfo.Directory.Exists Then
                    logFileInfo.Directory.Create()
                End If

                DirectWrite(logFileName, msg)
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' TT#1111
    ''' </summary>
    ''' <param name="logFile"></param>
    ''' <remarks></remarks>
    Public Shared Sub ClearStartupLog(Optional ByVal logFile As String = Nothing)
        GetInstance().ClearStartupLogFile(logFile)
    End Sub

    ''' <summary>
    ''' Deletes the startup log, or the given file name, from the default folder.
    ''' </summary>
    Private Sub ClearStartupLogFile(Optional ByVal logFile As String = Nothing)

        Dim lFile As String = Nothing
        If logFile Is Nothing Then
            lFile = STARTUP_LOG_FILE
        Else
            lFile = logFile
        End If

        Dim fName As String = System.IO.Path.Combine(TradeStationEnvironment.GetFolderPath(SpecialFolder.ApplicationData), "PortfolioMaestro", lFile)
        pmFileOperations.SafeDeleteFile(fName)

    End Sub

    Public Shared Sub WriteStartupLog(ByVal msg As String, Optional ByVal logPath As String = Nothing)
        GetInstance().WriteToStartupLog(msg, logPath)
    End Sub

    ''' <summary>
    ''' Unlike the other writers, this one still writes an empty message, and only Nothing selects
    ''' the default file. An empty logPath becomes the file name itself, and the exception FileInfo
    ''' then raises is swallowed.
    ''' </summary>
    Private Sub WriteToStartupLog(ByVal msg As String, Optional ByVal logPath As String = Nothing)
        If bEnableLog Then

            Dim logFileName As String = Nothing

            Try
                If logPath Is Nothing Then
                    logFileName = System.IO.Path.Combine(TradeStationEnvironment.GetFolderPath(SpecialFolder.ApplicationData), "PortfolioMaestro", STARTUP_LOG_FILE)
                ElseIf logPath.EndsWith("\") Then
                    logFileName = System.IO.Path.Combine(logPath, STARTUP_LOG_FILE)
                Else
                    logFileName = logPath
                End If

                Dim logFileInfo As New FileInfo(logFileName)
                If Not logFileInfo.Directory.Exists Then
                    logFileInfo.Directory.Create()
                End If


                ' Each entry is prefixed with the current-culture short date and long time.
                ' AppendLine adds a line end and DirectWrite adds another, so a blank line follows
                ' each entry.
                Dim tm As DateTime = Now
                Dim sb As New StringBuilder(256)
                sb.Append(tm.ToShortDateString)
                sb.Append(" ")
                sb.Append(tm.ToLongTimeString)
                sb.Append(" ")
                sb.AppendLine(msg)


                DirectWrite(logFileName, sb.ToString)


            Catch ex As Exception

            End Try
        End If
    End Sub

End Class
