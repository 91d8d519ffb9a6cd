#Region "Logging code - notify the user of errors"

Friend Module ReportLogger

    Friend Enum LogLevel
        Debug '                     Debug messages - including module entry / exit
        Information '               Information events
        Warning '                   Warnings
        [Error] '                   Errors
        Fatal '                     Fatal errors
        None '                      Don't log at all
        ''' <summary>
        ''' These aliases share values with earlier members: Trace equals Debug, info equals
        ''' Information, and Caution, Exception and errorMessage all equal Warning.
        ''' </summary>
        Trace = Debug
        info = Information
        Caution = Warning
        Exception = Warning
        errorMessage = Warning
    End Enum

    ''' <summary>
    ''' Aliases land on the case for the value they share, and None or any value not listed yields
    ''' an empty string.
    ''' </summary>
    Friend Function GetLevelCode(ByVal level As LogLevel) As Object
        Dim result As Object
        Select Case level
            Case LogLevel.Debug
                result = ResourceStrings.GetString(-96060853)
            Case LogLevel.Information
                result = ResourceStrings.GetString(-96060873)
            Case LogLevel.Warning
                result = ResourceStrings.GetString(-96060894)
            Case LogLevel.Error
                result = ResourceStrings.GetString(-96060912)
            Case LogLevel.Fatal
                result = ResourceStrings.GetString(-96060900)
            Case LogLevel.None
                result = String.Empty
            Case Else
                result = String.Empty
        End Select
        Return result
    End Function

    ' Errors and fatal errors are shown to the user
    Friend Sub ShowErrorMessage(ByVal level As LogLevel, ByVal message As String, _
     ByVal eventId As UShort, ByVal category As Short, ByVal logId As Integer)
        ' This compares declared values, so Error and Fatal pass. None also passes because it is
        ' declared after Fatal, while LogLevel.Exception equals Warning and is not shown.
        If level >= LogLevel.Error Then
            MessageBox.Show(message, ResourceStrings.GetString(-96060919) & CStr(eventId) & _
             ResourceStrings.GetString(-96060675), MessageBoxButtons.OK, MessageBoxIcon.Hand)
        End If
    End Sub

End Module

#End Region
