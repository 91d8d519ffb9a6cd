' Members of HeaderData (HeaderData.vb) that other files call and no file holds.
' createSingleTransactionPostOnceLoggedOn and createJournalInSage still throw NotSupportedException: no
' line of the first commit posts a transaction header with its splits, or a journal, to the accounting
' engine. It names no posting object and no header fields for one (SplitData.update only rewrites a
' split record that already exists), and nothing shows where a posted split's recordNumber or splitId
' would come from.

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
    ''' <summary>
    ''' True for a known type that the import can't post: getAccountInformation and
    ''' SplitDetails.getPostingsForTransactionType handle the customer, supplier, bank and journal
    ''' types only. An unknown code is not one of these; the caller reports it on its own.
    ''' </summary>
    Friend Shared Function disallowedTransactionType(typeString As String) As Boolean
        Dim typeNumber As Integer = getSdoIntegerForTypeString(typeString)
        Return typeNumber > 0 AndAlso Not (SplitData.customerTransactionTypes.Contains(typeNumber) OrElse SplitData.supplierTransactionTypes.Contains(typeNumber) OrElse
                                           SplitData.bankTransactionTypes.Contains(typeNumber) OrElse typeNumber = TransactionFunctions.TransactionTypes.sdoJD OrElse
                                           typeNumber = TransactionFunctions.TransactionTypes.sdoJC)
    End Function
    ''' <summary>
    ''' One error line when the journal debits (JD) and credits (JC) of the batch, net and tax in
    ''' the home currency, don't come to the same total; else an empty list.
    ''' </summary>
    Friend Shared Function ensureTransactionImportsBalance(headers As List(Of HeaderData)) As List(Of String)
        Dim debits As Decimal = 0
        Dim credits As Decimal = 0
        For Each header As HeaderData In headers
            Dim total As Decimal = header.splits.Sum(Function(s) s.netAmount + s.taxAmount)
            If header.typeAsSdoInteger = TransactionFunctions.TransactionTypes.sdoJD Then debits += total
            If header.typeAsSdoInteger = TransactionFunctions.TransactionTypes.sdoJC Then credits += total
        Next
        If debits = credits Then Return New List(Of String)
        Return New List(Of String) From {"Journal debits (" & FormatNumber(debits, 2) & ") and credits (" & FormatNumber(credits, 2) & ") do not balance."}
    End Function
    ''' <summary>
    ''' The header at a record number of the data file; forceReload reads the file again first.
    ''' </summary>
    Friend Shared Function getHeaderDataByRecordNumber(recordNumber As Integer, forceReload As Boolean) As HeaderData
        Dim header As HeaderData = getHeaders(Nothing, forceReload).FirstOrDefault(Function(h) h.RecordNumber = recordNumber)
        If header Is Nothing Then Throw New RecordExceptions.RecordFormatException("No transaction header at record " & recordNumber & ".")
        Return header
    End Function
    ''' <summary>
    ''' An error line for each required field left blank: the account of a customer, supplier or
    ''' bank type, a nominal code on every split, and the date.
    ''' </summary>
    Friend Function checkAllRequiredInformationIsPresent(check As RequiredInformationCheck) As List(Of String)
        Dim errorLines As New List(Of String)
        If String.IsNullOrEmpty(ACCOUNT_REF) AndAlso accountTableName() IsNot Nothing Then
            errorLines.Add("An account reference is required for transaction type " & type & ".")
        End If
        If splits.Exists(Function(s) String.IsNullOrEmpty(s.nominalCode)) Then errorLines.Add("A nominal code is required.")
        If [DATE] = Nothing Then errorLines.Add("A date is required.")
        Return errorLines
    End Function
    ''' <summary>
    ''' An error line for the account and for each nominal code given that the record lists don't
    ''' hold, worded as RecordLookupCache.FindRecord words it, so a row's lookup error isn't repeated.
    ''' </summary>
    Friend Function verifyAccountsExist() As List(Of String)
        Dim errorLines As New List(Of String)
        Dim find As Action(Of String, String) = Sub(tableName, key)
                                                    Try
                                                        RecordExceptions.EmptyPlaceholder.FindRecord(tableName, key)
                                                    Catch ex As Exception
                                                        errorLines.Add(ex.Message)
                                                    End Try
                                                End Sub
        If Not String.IsNullOrEmpty(ACCOUNT_REF) AndAlso accountTableName() IsNot Nothing Then find(accountTableName(), ACCOUNT_REF)
        For Each split As SplitData In splits
            If Not String.IsNullOrEmpty(split.nominalCode) Then find(StringTable.GetString(-54300910), split.nominalCode)
        Next
        Return errorLines
    End Function
    ''' <summary>
    ''' The table that holds this type's account, by the names TransactionImporter.getAccountInformation
    ''' passes to FindRecord; Nothing for a type with no account (journals).
    ''' </summary>
    Private Function accountTableName() As String
        If SplitData.customerTransactionTypes.Contains(typeAsSdoInteger) Then Return StringTable.GetString(-54300867)
        If SplitData.supplierTransactionTypes.Contains(typeAsSdoInteger) Then Return StringTable.GetString(-54300881)
        If SplitData.bankTransactionTypes.Contains(typeAsSdoInteger) Then Return StringTable.GetString(-54300922)
        Return Nothing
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
