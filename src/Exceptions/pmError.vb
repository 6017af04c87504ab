' Three exception types that each keep a caller-supplied detail string and override Message to put
' that detail into a resource format string with String.Format. No constructor passes text to the
' base Exception, so the overridden Message is where the detail appears, apart from
' InternalMessage.
Option Explicit On


Namespace Exceptions

Public Class DLLNameNotFoundException
    Inherits Exception

    Private dllFileName As String

    Public Sub New(dllName As String)
        dllFileName = dllName
    End Sub

    Public Overrides ReadOnly Property Message() As String
        Get
            ' The stored file name fills the placeholder of the resource format string.
            Return String.Format(pmResources.Properties.Resources.ERROR_MONEY_MANAGEMENT_STRATEGY_FILE_DOESNOT_EXIST, dllFileName)
        End Get
    End Property

End Class

Public Class DLLNameInvalidException
    Inherits Exception

    Private dllFileName As String

    Public Sub New(dllName As String)
        dllFileName = dllName
    End Sub

    Public Overrides ReadOnly Property Message() As String
        Get
            Return String.Format(pmResources.Properties.Resources.ERROR_MONEY_MANAGEMENT_STRATEGY_INTERFACE_ERROR, dllFileName)
        End Get
    End Property

End Class

Public Class InternalExecutionError
    Inherits Exception

    Private _InternalMsg As String

    Public Sub New(theInternalDetails As String)
        _InternalMsg = theInternalDetails
    End Sub

    ''' <summary>
    ''' Gives the bare detail, without the resource wording that Message wraps around it.
    ''' </summary>
    Public ReadOnly Property InternalMessage() As String
        Get
            Return _InternalMsg
        End Get
    End Property

    Public Overrides ReadOnly Property Message() As String
        Get
            Return String.Format(pmResources.Properties.Resources.ERROR_INTERNAL_EXECUTION_ERROR, _InternalMsg)
        End Get
    End Property

End Class
End Namespace
