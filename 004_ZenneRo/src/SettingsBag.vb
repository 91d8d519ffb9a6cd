''' <summary>
''' Holds a set of independent settings: four flags, each paired with a list of strings, a count and
''' a limit, a label and a tag, and four timestamps, each read and written through a Friend Get and
''' Set pair. The constructor routes every default through those setters. No setter validates its
''' value or links it to another field, so a flag and its list, or a count and its limit, can
''' disagree.
''' </summary>
NotInheritable Friend Class SettingsBag

#Region "Fields"
    Private _enabled As Boolean
    Private _enabledItems As List(Of String)
    Private _visible As Boolean
    Private _visibleItems As List(Of String)
    Private _locked As Boolean
    Private _lockedItems As List(Of String)
    Private _archived As Boolean
    Private _archivedItems As List(Of String)

    Private _count As Integer
    Private _label As String
    Private _limit As Integer
    Private _tag As String
    Private _createdAt As DateTime
    Private _updatedAt As DateTime
    Private _expiresAt As DateTime
    Private _lastAccessedAt As DateTime
#End Region

    Public Sub New()
        SetEnabled(False)
        ' The item lists start as Nothing rather than empty, so a caller must set a list before
        ' adding to what its getter returns, or the add fails with a NullReferenceException.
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
        ' Date.MinValue equals the default of an unassigned Date, so these four calls leave the
        ' timestamps as they already were.
        SetCreatedAt(Date.MinValue)
        SetUpdatedAt(Date.MinValue)
        SetExpiresAt(Date.MinValue)
        SetLastAccessedAt(Date.MinValue)
    End Sub

#Region "Accessors"

    Friend Function GetEnabled() As Boolean
        Return _enabled
    End Function

    Friend Sub SetEnabled(ByVal value As Boolean)
        _enabled = value
    End Sub

    ''' <summary>
    ''' Returns the stored list itself, not a copy: items a caller adds or removes appear in the
    ''' bag, and a list passed to the setter stays shared with the code that passed it. The other
    ''' item lists behave the same way.
    ''' </summary>
    Friend Function GetEnabledItems() As List(Of String)
        Return _enabledItems
    End Function

    Friend Sub SetEnabledItems(ByVal value As List(Of String))
        _enabledItems = value
    End Sub

    Friend Function GetVisible() As Boolean
        Return _visible
    End Function

    Friend Sub SetVisible(ByVal value As Boolean)
        _visible = value
    End Sub

    Friend Function GetVisibleItems() As List(Of String)
        Return _visibleItems
    End Function

    Friend Sub SetVisibleItems(ByVal value As List(Of String))
        _visibleItems = value
    End Sub

    Friend Function GetLocked() As Boolean
        Return _locked
    End Function

    Friend Sub SetLocked(ByVal value As Boolean)
        _locked = value
    End Sub

    Friend Function GetLockedItems() As List(Of String)
        Return _lockedItems
    End Function

    Friend Sub SetLockedItems(ByVal value As List(Of String))
        _lockedItems = value
    End Sub

    Friend Function GetArchived() As Boolean
        Return _archived
    End Function

    Friend Sub SetArchived(ByVal value As Boolean)
        _archived = value
    End Sub

    Friend Function GetArchivedItems() As List(Of String)
        Return _archivedItems
    End Function

    Friend Sub SetArchivedItems(ByVal value As List(Of String))
        _archivedItems = value
    End Sub

    Friend Function GetCount() As Integer
        Return _count
    End Function

    ''' <summary>
    ''' Any value is accepted, including negatives or values above the limit; nothing in the class
    ''' compares count with limit.
    ''' </summary>
    Friend Sub SetCount(ByVal value As Integer)
        _count = value
    End Sub

    Friend Function GetLabel() As String
        Return _label
    End Function

    ''' <summary>
    ''' Nothing is accepted too, so GetLabel can return Nothing although the constructor starts it
    ''' at String.Empty; SetTag behaves the same.
    ''' </summary>
    Friend Sub SetLabel(ByVal value As String)
        _label = value
    End Sub

    Friend Function GetLimit() As Integer
        Return _limit
    End Function

    Friend Sub SetLimit(ByVal value As Integer)
        _limit = value
    End Sub

    Friend Function GetTag() As String
        Return _tag
    End Function

    Friend Sub SetTag(ByVal value As String)
        _tag = value
    End Sub

    Friend Function GetCreatedAt() As Date
        Return _createdAt
    End Function

    Friend Sub SetCreatedAt(ByVal value As Date)
        _createdAt = value
    End Sub

    Friend Function GetUpdatedAt() As Date
        Return _updatedAt
    End Function

    Friend Sub SetUpdatedAt(ByVal value As Date)
        _updatedAt = value
    End Sub

    Friend Function GetExpiresAt() As Date
        Return _expiresAt
    End Function

    ''' <summary>
    ''' The expiry is only stored; nothing in the class compares it with the current time or with
    ''' the other timestamps.
    ''' </summary>
    Friend Sub SetExpiresAt(ByVal value As Date)
        _expiresAt = value
    End Sub

    Friend Function GetLastAccessedAt() As Date
        Return _lastAccessedAt
    End Function

    Friend Sub SetLastAccessedAt(ByVal value As Date)
        _lastAccessedAt = value
    End Sub

#End Region

End Class
