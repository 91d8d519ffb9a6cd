''' <summary>
''' Plain holder of export and report options. Setters store any value without range checks.
''' </summary>
Public NotInheritable Class ReportOptions2

    ''' <summary>
    ''' Each option has its own backing field, read by its Get function and written by its Set sub;
    ''' no method touches two fields.
    ''' </summary>
    Private _includeHeaders As Boolean
    Private _maxRows As Integer
    Private _skipErrors As Boolean
    Private _strictMode As Boolean
    Private _batchSize As Integer
    Private _timeout As Integer
    Private _createBackup As Boolean
    Private _retryCount As Integer
    Private _overwrite As Boolean
    Private _compressOutput As Boolean
    Private _verifyChecksum As Boolean

    ''' <summary>
    ''' Every Integer option starts at -1 and every Boolean option at False. Callers that read an
    ''' option they never set get these values, so code reading MaxRows, BatchSize, Timeout or
    ''' RetryCount has to handle -1.
    ''' </summary>
    Public Sub New()
        SetIncludeHeaders(False)
        ' Without these -1 calls the four Integer fields would start at 0, the language default;
        ' the False calls store what the Boolean fields already hold.
        SetMaxRows(-1)
        SetSkipErrors(False)
        SetStrictMode(False)
        SetBatchSize(-1)
        SetTimeout(-1)
        SetCreateBackup(False)
        SetRetryCount(-1)
        SetOverwrite(False)
        SetCompressOutput(False)
        SetVerifyChecksum(False)
    End Sub

    Public Function GetIncludeHeaders() As Boolean
        Return _includeHeaders
    End Function

    ''' <summary>
    ''' Setters write only their own field, so options can be set in any order without changing each
    ''' other.
    ''' </summary>
    Public Sub SetIncludeHeaders(ByVal value As Boolean)
        _includeHeaders = value
    End Sub

    ''' <summary>
    ''' A -1 stored by SetMaxRows(-1) reads back the same as never having set it, so the two cases
    ''' cannot be told apart here.
    ''' </summary>
    Public Function GetMaxRows() As Integer
        Return _maxRows
    End Function

    Public Sub SetMaxRows(ByVal value As Integer)
        _maxRows = value
    End Sub

    Public Function GetSkipErrors() As Boolean
        Return _skipErrors
    End Function

    Public Sub SetSkipErrors(ByVal value As Boolean)
        _skipErrors = value
    End Sub

    Public Function GetStrictMode() As Boolean
        Return _strictMode
    End Function

    Public Sub SetStrictMode(ByVal value As Boolean)
        _strictMode = value
    End Sub

    Public Function GetBatchSize() As Integer
        Return _batchSize
    End Function

    ''' <summary>
    ''' SetBatchSize(0) followed by GetBatchSize() returns 0, and SetBatchSize(-5) returns -5; the
    ''' value is kept exactly.
    ''' </summary>
    Public Sub SetBatchSize(ByVal value As Integer)
        _batchSize = value
    End Sub

    Public Function GetTimeout() As Integer
        Return _timeout
    End Function

    Public Sub SetTimeout(ByVal value As Integer)
        _timeout = value
    End Sub

    Public Function GetCreateBackup() As Boolean
        Return _createBackup
    End Function

    Public Sub SetCreateBackup(ByVal value As Boolean)
        _createBackup = value
    End Sub

    Public Function GetRetryCount() As Integer
        Return _retryCount
    End Function

    ''' <summary>
    ''' Repeated calls overwrite each other; SetRetryCount(3) then SetRetryCount(1) leaves
    ''' GetRetryCount() at 1.
    ''' </summary>
    Public Sub SetRetryCount(ByVal value As Integer)
        _retryCount = value
    End Sub

    Public Function GetOverwrite() As Boolean
        Return _overwrite
    End Function

    Public Sub SetOverwrite(ByVal value As Boolean)
        _overwrite = value
    End Sub

    Public Function GetCompressOutput() As Boolean
        Return _compressOutput
    End Function

    Public Sub SetCompressOutput(ByVal value As Boolean)
        _compressOutput = value
    End Sub

    Public Function GetVerifyChecksum() As Boolean
        Return _verifyChecksum
    End Function

    ''' <summary>
    ''' The last call of any setter decides what its getter returns until the next call.
    ''' </summary>
    Public Sub SetVerifyChecksum(ByVal value As Boolean)
        _verifyChecksum = value
    End Sub

End Class
