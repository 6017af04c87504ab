''' <summary>
''' Deletes the file when the path is non-empty and the file exists, and returns True only when the
''' delete succeeds, with any delete exception returned as False.
''' </summary>
Public Module pmFileOperations

    Public Function SafeDeleteFile(ByVal thePathName As String) As Boolean
        If Not (String.IsNullOrEmpty(thePathName)) Then
            If (System.IO.File.Exists(thePathName)) Then
                Try
                    System.IO.File.Delete(thePathName)
                    Return True
                Catch
                End Try
            End If
        End If
        Return False
    End Function

End Module
