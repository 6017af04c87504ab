Imports System.Resources

Namespace Properties

    ''' <summary>
    ''' The message formats of the exceptions, read from the embedded Resources.resx.
    ''' </summary>
    Public Class Resources

        ''' <summary>
        ''' The base name must match the embedded resource's manifest name, or every lookup throws
        ''' MissingManifestResourceException.
        ''' </summary>
        Private Shared ReadOnly Manager As New ResourceManager("pmResources.Resources", GetType(Resources).Assembly)

        ''' <summary>
        ''' Each property looks up its key again on every read, in the current UI culture;
        ''' ExceptionTests shows the messages built from these texts.
        ''' </summary>
        Public Shared ReadOnly Property ERROR_MONEY_MANAGEMENT_STRATEGY_FILE_DOESNOT_EXIST() As String
            Get
                Return Manager.GetString("ERROR_MONEY_MANAGEMENT_STRATEGY_FILE_DOESNOT_EXIST")
            End Get
        End Property

        Public Shared ReadOnly Property ERROR_MONEY_MANAGEMENT_STRATEGY_INTERFACE_ERROR() As String
            Get
                Return Manager.GetString("ERROR_MONEY_MANAGEMENT_STRATEGY_INTERFACE_ERROR")
            End Get
        End Property

        Public Shared ReadOnly Property ERROR_INTERNAL_EXECUTION_ERROR() As String
            Get
                Return Manager.GetString("ERROR_INTERNAL_EXECUTION_ERROR")
            End Get
        End Property

    End Class

End Namespace
