' Members of HeaderData (HeaderData.vb) that other files call and no file holds; the
' bodies whose logic neither the callers nor the files beside them show throw NotSupportedException.

Partial Class HeaderData
    Public Enum RequiredInformationCheck
        Spreadsheet
    End Enum
    Public Property headerRecordNumber As Integer
    Public Property currencyCode As String
    Public Property currencyId As Integer
    Public Property exchangeRate As Double
    Public Property ref As String
    Public Property BANK_CODE_AS_INTEGER As Integer
    Public Property splits As New List(Of SplitData)
    Friend Property spreadsheetRowNumber As Integer = -1
    Friend Property detailsTruncated As Boolean
    Friend Property extraRefTruncated As Boolean
    Friend Property refTruncated As Boolean
    Friend Property lineErrors As New List(Of String)
    Friend Property allocationRefs As List(Of String)
    Friend Property doReversal As Boolean
    Friend Property reversalDate As Date
    Friend Property linkToPoc As Boolean
    Friend Property savePostingNumbers As Boolean
    Friend Function getNetAmount() As Decimal
        Return NET_AMOUNT
    End Function
    Friend Function getTaxAmount() As Decimal
        Return TAX_AMOUNT
    End Function
    ''' <summary>
    ''' The stored type number of a short type code (SI, BP, JD...), the reverse of sdoIntegerToType;
    ''' 0 for a code that names no type.
    ''' </summary>
    Friend Shared Function getSdoIntegerForTypeString(typeString As String) As Integer
        If Not [Enum].IsDefined(GetType(TransactionFunctions.TransactionTypes), "sdo" & typeString) Then Return 0
        Return CInt([Enum].Parse(GetType(TransactionFunctions.TransactionTypes), "sdo" & typeString))
    End Function
    Friend Shared Function disallowedTransactionType(typeString As String) As Boolean
        Throw New NotSupportedException()
    End Function
    Friend Shared Function ensureTransactionImportsBalance(headers As List(Of HeaderData)) As List(Of String)
        Throw New NotSupportedException()
    End Function
    ''' <summary>
    ''' The header at a record number of the data file; forceReload reads the file again first.
    ''' </summary>
    Friend Shared Function getHeaderDataByRecordNumber(recordNumber As Integer, forceReload As Boolean) As HeaderData
        Dim header As HeaderData = getHeaders(Nothing, forceReload).FirstOrDefault(Function(h) h.RecordNumber = recordNumber)
        If header Is Nothing Then Throw New RecordExceptions.RecordFormatException("No transaction header at record " & recordNumber & ".")
        Return header
    End Function
    Friend Function checkAllRequiredInformationIsPresent(check As RequiredInformationCheck) As List(Of String)
        Throw New NotSupportedException()
    End Function
    Friend Function verifyAccountsExist() As List(Of String)
        Throw New NotSupportedException()
    End Function
    ''' <summary>
    ''' The journal that reverses this one: a copy with debit and credit swapped, dated the reversal
    ''' date, its reference and the splits' extra references prefixed.
    ''' </summary>
    Friend Function reverseJournal(refPrefix As String, extraRefPrefix As String) As HeaderData
        Dim reversed As HeaderData = DataHelpers.DeepClone(Me)
        reversed.typeAsSdoInteger = If(typeAsSdoInteger = TransactionFunctions.TransactionTypes.sdoJD, TransactionFunctions.TransactionTypes.sdoJC, TransactionFunctions.TransactionTypes.sdoJD)
        reversed.type = sdoIntegerToType(reversed.typeAsSdoInteger).type
        reversed.DATE = reversalDate
        reversed.doReversal = False
        reversed.ref = refPrefix & ref
        For Each split As SplitData In reversed.splits
            split.extraRef = extraRefPrefix & split.extraRef
        Next
        Return reversed
    End Function
    Friend Sub createSingleTransactionPostOnceLoggedOn()
        Throw New NotSupportedException()
    End Sub
End Class

Partial Class HeaderData
    Friend Sub New()
    End Sub
    Friend Sub New(type As Integer, ref As String)
        typeAsSdoInteger = type
        Me.type = sdoIntegerToType(type).type
        Me.ref = ref
    End Sub
    Friend Sub createJournalInSage()
        Throw New NotSupportedException()
    End Sub
End Class
