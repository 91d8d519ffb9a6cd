Friend Module CodeVerifier

    ''' <summary>
    ''' True when the number and its confirmation are the same, ignoring surrounding spaces.
    ''' </summary>
    Friend Function IsMatch(ByVal entered As String, ByVal confirmation As String) As Boolean
        Return entered.Trim() = confirmation.Trim()
    End Function

End Module
