Imports System.IO
Imports Xunit

Public Class FileOperationsTests

    <Fact>
    Public Sub SafeDeleteFileIsTrueOnlyWhenItDeletedAFile()
        Dim existing As String = Path.Combine(NewTempFolder(), "delete.me")
        File.WriteAllText(existing, "x")
        ' Expects True only when an existing file was removed; a second call on the deleted file
        ' and a call with an empty path both give False instead of throwing.
        Assert.True(pmFileOperations.SafeDeleteFile(existing))
        Assert.False(File.Exists(existing))
        Assert.False(pmFileOperations.SafeDeleteFile(existing))
        Assert.False(pmFileOperations.SafeDeleteFile(""))
    End Sub

End Class
