''' <summary>
''' Reads goods-received note lines from the data file and keeps them in one shared list.
''' getGoodsNotes fills the list through LoadAllBatches, which calls loadBatchFromSageFile. That in
''' turn hands each raw record to getGoodsReceivedNoteFromDtaRecord, which picks a parser by data
''' version. goodsNotesLock guards the list. setGoodsNotes can swap in a list read back from the
''' data cache, and later getGoodsNotes calls reuse whatever list is held unless forceReload is set.
''' </summary>
Module GoodsNoteFunctions

    ''' <summary>
    ''' One line of a goods-received note, read from the goods-received data file.
    ''' </summary>
    <Serializable()>
    Public Class GoodsReceivedNote
        Inherits SageDataObject

        Public Property ACCOUNT_REF As String
        Public Property GOODS_NO As Integer
        Public Property GRN_NEXT As Integer
        Public Property GRN_PREV As Integer
        Public Property ITEM_NO As Integer
        Public Property ORDER_NO As Integer
        Public Property POP_ITEM_NO As Integer
        Public Property POSTED_DATE As Date
        Public Property QTY_AMOUNT As Decimal
        Public Property QTY_BALANCE As Decimal
        Public Property QTY_ORDERED As Decimal
        Public Property QTY_RECEIVED As Decimal
        Public Property QTY_TO_DELIVER As Decimal
        Public Property RECORD_CREATE_DATE As Date
        Public Property RECORD_MODIFY_DATE As Date
        Public Property REFERENCE As String
        Public Property STOCK_CODE As String
        Public Property STOCK_DESC As String
        Public Property SUPPLIER_GRN As String
        Public Property RecordNumber As Integer
        Friend Property fullyLoaded As Boolean

        ''' <summary>
        ''' LoadBatch is given this file name and layout type by loadBatchFromSageFile, so every
        ''' batch reads this one file.
        ''' </summary>
        Friend Shared Property DATA_FILE_NAME As String = "GNDATA"
        Friend Shared Property DATA_FILE_TYPE As Integer = Sage50FileLayout.Sage50AccountsDtaFile.GNDATA

        Private Shared goodsNotesLock As New Object
        ''' <summary>
        ''' This stays Nothing until the first load or a setGoodsNotes call with a list, and
        ''' isGoodsNoteListLoaded tests exactly that.
        ''' </summary>
        Private Shared goodsNotes As List(Of GoodsReceivedNote) = Nothing

        ''' <summary>
        ''' The records of the data file, read once and kept; forceReload reads the file again.
        ''' </summary>
        Friend Shared Function getGoodsNotes(ByVal connectionMode As Constants.ConnectionMode, ByVal forceReload As Boolean) As List(Of GoodsReceivedNote)
            SyncLock goodsNotesLock
                ' Only the first call, or a call with forceReload, reads the whole file; every
                ' other call returns the same list object, so all callers share it.
                If forceReload OrElse goodsNotes Is Nothing Then
                    ' Cast turns the loaded base-type objects into notes and ToList keeps them in
                    ' a new list that replaces the held one.
                    goodsNotes = LoadAllBatches(AddressOf loadBatchFromSageFile).Cast(Of GoodsReceivedNote).ToList()
                End If
                Return goodsNotes
            End SyncLock
        End Function

        Friend Shared Function isGoodsNoteListLoaded() As Boolean
            Return goodsNotes IsNot Nothing
        End Function

        ''' <summary>
        ''' The notes read back from the data cache; Nothing keeps the list held.
        ''' </summary>
        Friend Shared Sub setGoodsNotes(newGoodsNotes As List(Of GoodsReceivedNote))
            ' A Nothing argument is ignored rather than clearing the list, so passing Nothing
            ' never makes the next getGoodsNotes call read the file again.
            If newGoodsNotes IsNot Nothing Then
                SyncLock goodsNotesLock
                    goodsNotes = newGoodsNotes
                End SyncLock
            End If
        End Sub

        ''' <summary>
        ''' Up to 999 records from the given record number on. The parsers build the reference from the record.
        ''' </summary>
        Friend Shared Function loadBatchFromSageFile(nextRecordNumberToLoad As Integer) As SageDataBatch
            ' Only the start record, the file name, the layout type and the record reader are
            ' given; the other arguments are left as Nothing or 0.
            Return LoadBatch(nextRecordNumberToLoad, Nothing, 0, DATA_FILE_NAME, DATA_FILE_TYPE, Nothing, Nothing, Nothing, AddressOf getGoodsReceivedNoteFromDtaRecord)
        End Function

        ''' <summary>
        ''' Reads one record with the parser of the data version; a deleted record gives Nothing.
        ''' </summary>
        Friend Shared Function getGoodsReceivedNoteFromDtaRecord(ByVal sageVersion As Integer, dataFileRow As Byte(), ByVal indexKey As Object, ByVal dataFileRecordNumber As Integer, ByVal isDataCacheLoad As Boolean) As SageDataObject
            Dim result As GoodsReceivedNote = Nothing
            Try
                ' A version outside 21 to 31 matches no case, so result stays Nothing and the
                ' method returns Nothing, as it does for a deleted record.
                Select Case sageVersion
                    Case 21 : result = SageRecordParser3.ParseGoodsReceivedNote(Nothing, dataFileRow, isDataCacheLoad)
                    Case 22 : result = RecordParser.ParseGoodsReceivedNote(Nothing, dataFileRow, isDataCacheLoad)
                    Case 23 : result = SageRecordParser4.ParseGoodsReceivedNote(Nothing, dataFileRow, isDataCacheLoad)
                    Case 24 : result = RecordParsers.ParseGoodsReceivedNote(Nothing, dataFileRow, isDataCacheLoad)
                    Case 25 : result = SageRecordParser2.ParseGoodsReceivedNote(Nothing, dataFileRow, isDataCacheLoad)
                    Case 26 : result = SageRecordReader.BuildGoodsReceivedNote(Nothing, dataFileRow, isDataCacheLoad)
                    Case 27 : result = SageRecordMapper.MapGoodsReceivedNote(Nothing, dataFileRow, isDataCacheLoad)
                    Case 28 : result = RecordMapper.ReadGoodsReceivedNote(Nothing, dataFileRow, isDataCacheLoad)
                    Case 29 : result = RecordLoader.LoadGoodsReceivedNote(Nothing, dataFileRow, isDataCacheLoad)
                    Case 30 : result = SageRecordMapper2.ParseGoodsReceivedNote(Nothing, dataFileRow, isDataCacheLoad)
                    Case 31 : result = RecordParser2.ParseGoodsReceivedNote(Nothing, dataFileRow, isDataCacheLoad)
                End Select
            Catch ex As InvalidRecordException
                ' A record that a parser rejects with InvalidRecordException also returns Nothing
                ' instead of letting the exception propagate.
                Return Nothing
            End Try
            ' The parsers are given no record number, so it is set here from the record's position
            ' in the file; getRecordNumber returns it.
            If result IsNot Nothing Then result.RecordNumber = dataFileRecordNumber
            Return result
        End Function

        ''' <summary>
        ''' The goods number as text serves as the record's code; for example, GOODS_NO 42 gives
        ''' "42".
        ''' </summary>
        Public Overrides Function toCode() As String
            Return CStr(GOODS_NO)
        End Function

        Friend Overrides Function getRecordNumber() As Integer
            Return RecordNumber
        End Function

    End Class

End Module
