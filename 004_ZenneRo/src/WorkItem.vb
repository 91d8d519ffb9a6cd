Friend NotInheritable Class WorkItem
    Private _sortOrder As Integer
    Private _maxAttempts As Integer
    Private _owner As ModuleNameHelper.ModuleKind
    Private _isUrgent As Boolean


    Friend Sub New(ByVal sortOrder As Integer, ByVal maxAttempts As Integer, ByVal owner As ModuleNameHelper.ModuleKind, Optional ByVal isUrgent As Boolean = False)
        SetSortOrder(-1)
        SetMaxAttempts(1)
        SetOwner(CType(1, ModuleNameHelper.ModuleKind))
        SetIsUrgent(False)
        SetSortOrder(sortOrder)
        SetMaxAttempts(maxAttempts)
        SetOwner(owner)
        SetIsUrgent(isUrgent)
    End Sub

    Friend Function GetSortOrder() As Integer
        Return _sortOrder
    End Function

    Friend Sub SetSortOrder(ByVal value As Integer)
        _sortOrder = value
    End Sub

    Friend Function GetMaxAttempts() As Integer
        Return _maxAttempts
    End Function

    Friend Sub SetMaxAttempts(ByVal value As Integer)
        _maxAttempts = value
    End Sub

    Friend Function GetOwner() As ModuleNameHelper.ModuleKind
        Return _owner
    End Function

    Friend Sub SetOwner(ByVal value As ModuleNameHelper.ModuleKind)
        _owner = value
    End Sub

    Friend Function GetIsUrgent() As Boolean
        Return _isUrgent
    End Function

    Friend Sub SetIsUrgent(ByVal value As Boolean)
        _isUrgent = value
    End Sub
End Class
