''' <summary>
''' Holds mutable retry bookkeeping: an enabled switch, an attempt count, a last index and a closed
''' flag, each read and written through paired accessors. A new instance starts disabled, with zero
''' attempts, a last index of -1, and not closed.
''' </summary>
Friend NotInheritable Class RetryState

    Private _enabled As Boolean
    Private _attempts As Integer
    Private _lastIndex As Integer
    Private _closed As Boolean

    Public Sub New()
        SetEnabled(False)
        SetAttempts(0)
        SetLastIndex(-1)
        SetClosed(False)
    End Sub

    Friend Function GetEnabled() As Boolean
        Return _enabled
    End Function

    Friend Sub SetEnabled(enabled As Boolean)
        _enabled = enabled
    End Sub

    Friend Function GetAttempts() As Integer
        Return _attempts
    End Function

    Friend Sub SetAttempts(attempts As Integer)
        _attempts = attempts
    End Sub

    Friend Function GetLastIndex() As Integer
        Return _lastIndex
    End Function

    Friend Sub SetLastIndex(lastIndex As Integer)
        _lastIndex = lastIndex
    End Sub

    Friend Function GetClosed() As Boolean
        Return _closed
    End Function

    Friend Sub SetClosed(closed As Boolean)
        _closed = closed
    End Sub

End Class
