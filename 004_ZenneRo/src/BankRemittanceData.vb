''' <summary>
''' One line of a bank remittance, read from the remittance data file.
''' </summary>
<Serializable()>
Public Class BankRemittanceData
    Inherits SageDataObject

    Public Property ACCOUNT_REF As String
    Public Property ADDRESS_1 As String
    Public Property ADDRESS_2 As String
    Public Property ADDRESS_3 As String
    Public Property ADDRESS_4 As String
    Public Property ADDRESS_5 As String
    Public Property BANK As String
    Public Property CHEQUE_NO As String
    Public Property [DATE] As Date
    Public Property DETAILS As String
    Public Property FAX As String
    Public Property FOREIGN_RATE As Decimal
    Public Property GROSS_AMOUNT As Decimal
    Public Property INDEX As String
    Public Property INV_REF As String
    Public Property LASTLINE_FLAG As Short
    Public Property NAME As String
    Public Property NET_AMOUNT As Decimal
    Public Property PAYMENT_AMOUNT As Decimal
    Public Property PAYMENT_DATE As Date
    Public Property PAYMENT_FLAG As Short
    Public Property PAYMENT_NO As Integer
    Public Property PRINTED_FLAG As Short
    Public Property TAX_CODE As String
    Public Property TELEPHONE As String
    Public Property TRAN_TYPE As String
    Public Property URN As String
    Public Property VAT_AMOUNT As Decimal
    ''' <summary>
    ''' Position of the record in the data file. getBankRemittanceDataFromDtaRecord sets it after a
    ''' successful parse, and getRecordNumber returns it.
    ''' </summary>
    Public Property RecordNumber As Integer
    Friend Property fullyLoaded As Boolean

    Friend Shared Property DATA_FILE_NAME As String = "BNKREMDA"
    Friend Shared Property DATA_FILE_TYPE As Integer = Sage50FileLayout.Sage50AccountsDtaFile.BNKREMDA

    ''' <summary>
    ''' Shared lock that guards the cached list below across all callers and threads.
    ''' </summary>
    Private Shared bankRemittancesLock As New Object
    ''' <summary>
    ''' Nothing means the file has not been read yet; the first call to getBankRemittances fills it.
    ''' </summary>
    Private Shared bankRemittances As List(Of BankRemittanceData) = Nothing

    ''' <summary>
    ''' The records of the data file, read once and kept; forceReload reads the file again.
    ''' </summary>
    Friend Shared Function getBankRemittances(ByVal connectionMode As Constants.ConnectionMode, ByVal forceReload As Boolean) As List(Of BankRemittanceData)
        ' Loading while holding the lock makes a second caller wait and then take the list already
        ' loaded, instead of reading the file again.
        SyncLock bankRemittancesLock
            If forceReload OrElse bankRemittances Is Nothing Then
                ' A reload replaces the cached list with a new one, and a caller that got the old
                ' list keeps it. The returned list is the shared cache itself, so changing it
                ' changes what later callers receive.
                bankRemittances = LoadAllBatches(AddressOf loadBatchFromSageFile).Cast(Of BankRemittanceData).ToList()
            End If
            Return bankRemittances
        End SyncLock
    End Function

    ''' <summary>
    ''' Up to 999 records from the given record number on. Version 21 has no remittance file.
    ''' </summary>
    Friend Shared Function loadBatchFromSageFile(nextRecordNumberToLoad As Integer) As SageDataBatch
        ' Hands the file name, the file type and the record parser to LoadBatch, which calls
        ' getBankRemittanceDataFromDtaRecord for the records it reads.
        Return LoadBatch(nextRecordNumberToLoad, Nothing, 0, DATA_FILE_NAME, DATA_FILE_TYPE, Nothing, Nothing, Nothing, AddressOf getBankRemittanceDataFromDtaRecord)
    End Function

    ''' <summary>
    ''' Reads one record with the parser of the data version; a deleted record gives Nothing.
    ''' </summary>
    Friend Shared Function getBankRemittanceDataFromDtaRecord(ByVal sageVersion As Integer, dataFileRow As Byte(), ByVal indexKey As Object, ByVal dataFileRecordNumber As Integer, ByVal isDataCacheLoad As Boolean) As SageDataObject
        Dim result As BankRemittanceData = Nothing
        Try
            ' Each data version from 22 to 31 has its own parser. Any other version, 21 among
            ' them, matches no case and gives Nothing, the same result as a deleted record.
            Select Case sageVersion
                Case 22 : result = RecordParser.ParseBankRemittance(dataFileRow)
                Case 23 : result = SageRecordParser4.ParseBankRemittance(dataFileRow)
                Case 24 : result = RecordParsers.ParseBankRemittance(dataFileRow)
                Case 25 : result = SageRecordParser2.ParseBankRemittance(dataFileRow)
                Case 26 : result = SageRecordReader.BuildBankRemittance(dataFileRow)
                Case 27 : result = SageRecordMapper.MapBankRemittance(dataFileRow)
                Case 28 : result = RecordMapper.ReadBankRemittance(dataFileRow)
                Case 29 : result = RecordLoader.LoadBankRemittance(dataFileRow)
                Case 30 : result = SageRecordMapper2.ParseRemittanceData(dataFileRow)
                Case 31 : result = RecordParser2.ParseBankRemittance(dataFileRow)
            End Select
        Catch ex As InvalidRecordException
            ' Only InvalidRecordException is turned into Nothing; any other exception from a
            ' parser reaches the caller.
            Return Nothing
        End Try
        ' Left unset when no record was produced, so only parsed records carry a record number.
        If result IsNot Nothing Then result.RecordNumber = dataFileRecordNumber
        Return result
    End Function

    ''' <summary>
    ''' The URN serves as the record's code; a Nothing URN gives Nothing.
    ''' </summary>
    Public Overrides Function toCode() As String
        Return CStr(URN)
    End Function

    Friend Overrides Function getRecordNumber() As Integer
        Return RecordNumber
    End Function

End Class
