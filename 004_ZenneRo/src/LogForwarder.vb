''' <summary>
''' Passes level, module kind, message and transaction id unchanged to Globals.Gateway.LogMessage.
''' </summary>
Friend Module LogForwarder

#Region "Logging"
    Friend Sub ForwardLog(ByVal level As LogLevel, ByVal moduleKind As ModuleNameHelper.ModuleKind, ByVal message As String, ByVal transactionID As Int32)

        Globals.Gateway.LogMessage(level, moduleKind, message, transactionID)
    End Sub

#End Region


End Module
