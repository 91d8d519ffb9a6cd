''' <summary>
''' Contracts for getting a row reader, refreshing, and reading, checking or resetting row values.
''' </summary>
Friend Interface IRowSource
    Function GetReader() As IRowReader
End Interface

Friend Interface IRefreshable
    Sub Refresh()
End Interface

Friend Interface IRowReader
    Function IsValid() As Boolean
    Function GetValue() As Object
    Sub Reset()
End Interface
