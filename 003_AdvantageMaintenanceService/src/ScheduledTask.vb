''' <summary>
''' Describes one scheduled task by id, repeat count, kind and enabled flag, each changeable through
''' paired accessors. The constructor first assigns defaults (id -1, repeat count 1, Standard kind,
''' disabled), then overwrites every one with its arguments, so those defaults never survive
''' construction. Only enabled may be omitted, and then the task starts disabled.
''' </summary>
Friend NotInheritable Class ScheduledTask

    Private _id As Integer
    Private _repeatCount As Integer
    Private _kind As TaskKind
    Private _enabled As Boolean

    Friend Sub New(id As Integer, repeatCount As Integer, kind As TaskKind, Optional enabled As Boolean = False)
        SetId(-1)
        SetRepeatCount(1)
        SetKind(TaskKind.Standard)
        SetEnabled(False)
        SetId(id)
        SetRepeatCount(repeatCount)
        SetKind(kind)
        SetEnabled(enabled)
    End Sub

    Friend Function GetId() As Integer
        Return _id
    End Function

    Friend Sub SetId(id As Integer)
        _id = id
    End Sub

    Friend Function GetRepeatCount() As Integer
        Return _repeatCount
    End Function

    Friend Sub SetRepeatCount(repeatCount As Integer)
        _repeatCount = repeatCount
    End Sub

    Friend Function GetKind() As TaskKind
        Return _kind
    End Function

    Friend Sub SetKind(kind As TaskKind)
        _kind = kind
    End Sub

    Friend Function GetEnabled() As Boolean
        Return _enabled
    End Function

    Friend Sub SetEnabled(enabled As Boolean)
        _enabled = enabled
    End Sub

End Class
