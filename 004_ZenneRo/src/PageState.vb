''' <summary>
''' Holds four independent values behind Friend get/set pairs: two Boolean flags, a count and a
''' limit. A new instance starts disabled and unlocked, with count 0 and limit -1. No method checks
''' the count against the limit or ties the values together.
''' </summary>
Friend NotInheritable Class PageState
    Private enabled As Boolean

    Private count As Integer

    Private limit As Integer

    Private locked As Boolean

    Public Sub New()
        SetEnabled(False)
        SetCount(0)
        SetLimit(-1)
        SetLocked(False)
    End Sub


    Friend Function GetEnabled() As Boolean
        Return enabled
    End Function

    Friend Sub SetEnabled(value As Boolean)
        enabled = value
    End Sub

    Friend Function GetCount() As Integer
        Return count
    End Function

    Friend Sub SetCount(value As Integer)
        count = value
    End Sub

    Friend Function GetLimit() As Integer
        Return limit
    End Function

    Friend Sub SetLimit(value As Integer)
        limit = value
    End Sub

    Friend Function GetLocked() As Boolean
        Return locked
    End Function

    Friend Sub SetLocked(value As Boolean)
        locked = value
    End Sub
End Class
