''' <summary>
''' A record source opens a cursor that reports availability, yields its current object, and closes.
''' </summary>
Friend Interface IRecordSource
    Function OpenCursor() As IRecordCursor
End Interface

Friend Interface IRefreshable
    Sub Refresh()
End Interface

Friend Interface IRecordCursor
    Function IsAvailable() As Boolean
    Function GetCurrent() As Object
    Sub Close()
End Interface
