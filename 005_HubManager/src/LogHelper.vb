''' <summary>
''' Holds a log-entry routine whose body is empty, so calls to it have no effect.
''' </summary>
Module LogHelper

  Friend Sub WriteLogEntry(ByVal level As ReportLogger.LogLevel,
                           ByVal kind As OperationMapper.OperationKind,
                           ByVal message As String,
                           ByVal code As Integer)
  End Sub

End Module
