Imports pmError.Exceptions
Imports Xunit

Public Class ExceptionTests

    <Fact>
    Public Sub MessagesCarryTheDllNameOrDetails()
        ' Each message places its argument inside the resource text; InternalExecutionError also
        ' keeps the bare argument in InternalMessage.
        Assert.Equal("The money management strategy file mm.dll does not exist.", New DLLNameNotFoundException("mm.dll").Message)
        Assert.Equal("The file mm.dll does not implement the money management strategy interface.", New DLLNameInvalidException("mm.dll").Message)
        Dim internalError As New InternalExecutionError("x")
        Assert.Equal("An internal execution error occurred: x", internalError.Message)
        Assert.Equal("x", internalError.InternalMessage)
    End Sub

End Class
