''' <summary>
''' Holds one batch of Sage rows with hashes, plus paging state: whether more data remains and the
''' record number where the next batch starts.
''' </summary>
<Serializable>
Friend NotInheritable Class SageDataBatch

    ''' <summary>
    ''' This class does not itself limit the row list to this size.
    ''' </summary>
    Friend Const BATCH_SIZE As Integer = 999

    Private _rows As List(Of SageDataObjectWithHash)
    Private _hasMoreData As Boolean
    Private _nextBatchStartRecordNumber As Integer

    ''' <summary>
    ''' A new batch reports no more data and a next start of 0, and its rows stay Nothing until
    ''' SetRows is called.
    ''' </summary>
    Public Sub New()
        SetHasMoreData(False)
        SetNextBatchStartRecordNumber(0)
    End Sub

    Friend Function GetRows() As List(Of SageDataObjectWithHash)
        Return _rows
    End Function

    Friend Sub SetRows(value As List(Of SageDataObjectWithHash))
        _rows = value
    End Sub

    Friend Function GetHasMoreData() As Boolean
        Return _hasMoreData
    End Function

    Friend Sub SetHasMoreData(value As Boolean)
        _hasMoreData = value
    End Sub

    Friend Function GetNextBatchStartRecordNumber() As Integer
        Return _nextBatchStartRecordNumber
    End Function

    Friend Sub SetNextBatchStartRecordNumber(value As Integer)
        _nextBatchStartRecordNumber = value
    End Sub

End Class
