' Stand-in for the host platform's TsShareNet library, which no registry serves. It holds only what
' pmError calls: the platform's folders, found on this machine through System.Environment.

Public Enum SpecialFolder
    ApplicationData = Environment.SpecialFolder.ApplicationData
    CommonApplicationData = Environment.SpecialFolder.CommonApplicationData
End Enum

Public Enum SpecialFolderOption
    ''' <summary>The platform decides: the folder is made when it is missing.</summary>
    Auto = 0
    ''' <summary>The folder is made when it is missing.</summary>
    Create = Environment.SpecialFolderOption.Create
    ''' <summary>The path is given without looking at the disk.</summary>
    DoNotVerify = Environment.SpecialFolderOption.DoNotVerify
End Enum

Public Class TradeStationEnvironment

    Public Shared Function GetFolderPath(ByVal folder As SpecialFolder, Optional ByVal [option] As SpecialFolderOption = SpecialFolderOption.Auto) As String
        If [option] = SpecialFolderOption.Auto Then [option] = SpecialFolderOption.Create
        Return Environment.GetFolderPath(CType(folder, Environment.SpecialFolder), CType([option], Environment.SpecialFolderOption))
    End Function

End Class
