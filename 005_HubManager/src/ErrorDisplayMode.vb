''' <summary>
''' How ActionRunner reports a failed logon: in a message box, or in the log.
''' </summary>
Friend Enum ErrorDisplayMode
    Dialog
    Log
End Enum
