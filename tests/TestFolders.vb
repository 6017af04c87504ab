Imports System.IO
Imports System.Reflection
Imports Xunit

' The logs share their files, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module TestFolders

    ''' <summary>The data folder that the library names under AppData, or under CommonData.</summary>
    Function DataFolder(Optional ByVal common As Boolean = False) As String
        Dim marker As String = Guid.NewGuid().ToString() & ".txt"
        PexErrorLog.WriteSpecialLog("", marker)
        Dim appData As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        Dim folder As String = Directory.GetDirectories(appData).First(Function(d) File.Exists(Path.Combine(d, marker)))
        File.Delete(Path.Combine(folder, marker))
        If common Then folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), Path.GetFileName(folder))
        Return folder
    End Function

    ''' <summary>The host installation's part: the debug folder under the data folder.</summary>
    Function HostDebugFolder(Optional ByVal common As Boolean = False) As String
        Return Directory.CreateDirectory(Path.Combine(DataFolder(common), "debug")).FullName
    End Function

    Function NewTempFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "pmError.Tests", Guid.NewGuid().ToString())).FullName
    End Function

    ''' <summary>The single file that a log named with its start time wrote.</summary>
    Function OnlyFile(ByVal folder As String, ByVal pattern As String) As String
        Return Directory.GetFiles(folder, pattern).Single()
    End Function

    Sub DeleteFiles(ByVal folder As String, ByVal pattern As String)
        For Each found As String In Directory.GetFiles(folder, pattern)
            File.Delete(found)
        Next
    End Sub

    ''' <summary>As a new process would: the next call makes the debug log's instance anew.</summary>
    Sub ForgetDebugLog()
        GetType(PexErrorLog).GetField("mLog", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Runs a shared sub in a new application domain whose config file holds these appSettings, as
    ''' the calling program's config would.
    ''' </summary>
    Sub RunWithAppSettings(ByVal callback As CrossAppDomainDelegate, ByVal ParamArray pairs() As String)
        Dim config As String = Path.Combine(NewTempFolder(), "app.config")
        Dim settings As String = ""
        For i As Integer = 0 To pairs.Length - 2 Step 2
            settings &= String.Format("<add key=""{0}"" value=""{1}"" />", pairs(i), pairs(i + 1))
        Next
        File.WriteAllText(config, "<configuration><appSettings>" & settings & "</appSettings></configuration>")
        Dim setup As New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, .ConfigurationFile = config}
        Dim domain As AppDomain = AppDomain.CreateDomain("appSettings", Nothing, setup)
        Try
            domain.DoCallBack(callback)
        Finally
            AppDomain.Unload(domain)
        End Try
    End Sub

End Module
