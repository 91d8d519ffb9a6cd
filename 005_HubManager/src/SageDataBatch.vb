''' <summary>
''' One page of records read by SageDataObject.TryLoadBatch, with whether more follow and where
''' the next page starts.
''' </summary>
<Serializable>
Friend NotInheritable Class SageDataBatch

    Private _sdos As List(Of SageDataObjectWithHash)
    Private _hasMore As Boolean = False
    Private _sourceListIndex As Integer = 0

    Friend Function getSdos() As List(Of SageDataObjectWithHash)
        Return _sdos
    End Function

    Friend Sub setSdos(value As List(Of SageDataObjectWithHash))
        _sdos = value
    End Sub

    Friend Sub setHasMore(value As Boolean)
        _hasMore = value
    End Sub

    Friend Sub setSourceListIndex(value As Integer)
        _sourceListIndex = value
    End Sub

End Class
