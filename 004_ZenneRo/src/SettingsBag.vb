''' <summary>
''' Plain holder with no checks: each setter stores the value as given, and each getter returns the
''' stored value. A list obtained from a getter is the very list the bag holds, so changes made to
''' it show here.
''' </summary>
NotInheritable Friend Class SettingsBag

#Region "Fields"
    Private _bhides As Boolean
    Private _cchides As List(Of String)
    Private _bvhides As Boolean
    Private _cvhides As List(Of String)
    Private _brhides As Boolean
    Private _crhides As List(Of String)
    Private _bchides As Boolean
    Private _cchdes As List(Of String)

    Private _nnegpref As Integer
    Private _csignpref As String
    Private _npospref As Integer
    Private _csymbolpref As String
    Private _dpayd As DateTime
    Private _dpayf As DateTime
    Private _dsub As DateTime
    Private _dpae As DateTime
#End Region

    ''' <summary>
    ''' Defaults are all flags False, all item lists Nothing rather than empty, both numbers 0, both
    ''' strings empty, and all dates Date.MinValue.
    ''' </summary>
    Public Sub New()
        SetEnabled(False)
        ' The lists stay Nothing until a setter supplies one, so callers must check for Nothing
        ' before iterating any ...Items list.
        SetEnabledItems(Nothing)
        SetVisible(False)
        SetVisibleItems(Nothing)
        SetLocked(False)
        SetLockedItems(Nothing)
        SetArchived(False)
        SetArchivedItems(Nothing)
        SetCount(0)
        SetLabel(String.Empty)
        SetLimit(0)
        SetTag(String.Empty)
        ' Date is a value type and cannot be Nothing, so Date.MinValue is the value a date holds
        ' until it is set.
        SetCreatedAt(Date.MinValue)
        SetUpdatedAt(Date.MinValue)
        SetExpiresAt(Date.MinValue)
        SetLastAccessedAt(Date.MinValue)
    End Sub

#Region "Accessors"

    Friend Function GetEnabled() As Boolean
        Return _bhides
    End Function

    Friend Sub SetEnabled(ByVal value As Boolean)
        _bhides = value
    End Sub

    ''' <summary>
    ''' Returns the held list itself, not a copy, and Nothing until SetEnabledItems is given a list.
    ''' </summary>
    Friend Function GetEnabledItems() As List(Of String)
        Return _cchides
    End Function

    ''' <summary>
    ''' Keeps the caller's list reference and accepts Nothing.
    ''' </summary>
    Friend Sub SetEnabledItems(ByVal value As List(Of String))
        _cchides = value
    End Sub

    Friend Function GetVisible() As Boolean
        Return _bvhides
    End Function

    Friend Sub SetVisible(ByVal value As Boolean)
        _bvhides = value
    End Sub

    Friend Function GetVisibleItems() As List(Of String)
        Return _cvhides
    End Function

    Friend Sub SetVisibleItems(ByVal value As List(Of String))
        _cvhides = value
    End Sub

    Friend Function GetLocked() As Boolean
        Return _brhides
    End Function

    Friend Sub SetLocked(ByVal value As Boolean)
        _brhides = value
    End Sub

    Friend Function GetLockedItems() As List(Of String)
        Return _crhides
    End Function

    Friend Sub SetLockedItems(ByVal value As List(Of String))
        _crhides = value
    End Sub

    Friend Function GetArchived() As Boolean
        Return _bchides
    End Function

    Friend Sub SetArchived(ByVal value As Boolean)
        _bchides = value
    End Sub

    Friend Function GetArchivedItems() As List(Of String)
        Return _cchdes
    End Function

    Friend Sub SetArchivedItems(ByVal value As List(Of String))
        _cchdes = value
    End Sub

    Friend Function GetCount() As Integer
        Return _nnegpref
    End Function

    Friend Sub SetCount(ByVal value As Integer)
        _nnegpref = value
    End Sub

    Friend Function GetLabel() As String
        Return _csignpref
    End Function

    Friend Sub SetLabel(ByVal value As String)
        _csignpref = value
    End Sub

    Friend Function GetLimit() As Integer
        Return _npospref
    End Function

    Friend Sub SetLimit(ByVal value As Integer)
        _npospref = value
    End Sub

    Friend Function GetTag() As String
        Return _csymbolpref
    End Function

    Friend Sub SetTag(ByVal value As String)
        _csymbolpref = value
    End Sub

    Friend Function GetCreatedAt() As Date
        Return _dpayd
    End Function

    Friend Sub SetCreatedAt(ByVal value As Date)
        _dpayd = value
    End Sub

    Friend Function GetUpdatedAt() As Date
        Return _dpayf
    End Function

    Friend Sub SetUpdatedAt(ByVal value As Date)
        _dpayf = value
    End Sub

    Friend Function GetExpiresAt() As Date
        Return _dsub
    End Function

    Friend Sub SetExpiresAt(ByVal value As Date)
        _dsub = value
    End Sub

    Friend Function GetLastAccessedAt() As Date
        Return _dpae
    End Function

    Friend Sub SetLastAccessedAt(ByVal value As Date)
        _dpae = value
    End Sub

#End Region

End Class
