' Members of TransactionFunctions (TransactionFunctions.vb) that other files call and no file holds.
' IdentifyWarnings still throws NotSupportedException: its only caller, TransactionImporter.RecordSummary,
' is called by nothing, so no job shows what it must find.

Partial Module TransactionFunctions
    Friend NotInheritable Class Constants
        ''' <summary>
        ''' The receipts and payments on a customer or supplier account: they carry VAT only under the
        ''' cash-accounting scheme (SplitDetails.getPostingsForTransactionType posts no tax for them).
        ''' </summary>
        Friend Shared docTypesThatDoNotUseVatCodes As List(Of String) = cashTransactionTypes
    End Class
    ''' <summary>
    ''' Receipts and payments against a customer or supplier account, the types that allocations
    ''' apply to; the import gives them a fixed tax code.
    ''' </summary>
    Friend cashTransactionTypes As New List(Of String) From {"SR", "SA", "PP", "PA"}
    ''' <summary>
    ''' The values SettingsBootstrap permits for the duplicate-reference warnings setting: off,
    ''' header references, extra references, both.
    ''' </summary>
    Friend duplicateReferenceWarningOptions As New List(Of String) From {StringTable.GetString(-54013507), StringTable.GetString(-54013502),
                                                                         StringTable.GetString(-54013912), StringTable.GetString(-54013921)}
    ''' <summary>
    ''' The number of a tax code as a sheet or a record writes it: "T1", "t1" and "1" all give 1.
    ''' Anything else throws FatalException.
    ''' </summary>
    Friend Function DecodeTaxCode(value As String) As Integer
        Dim digits As String = If(value, String.Empty)
        If digits.StartsWith("T", StringComparison.OrdinalIgnoreCase) Then digits = digits.Substring(1)
        Dim taxCode As Integer
        If Not Integer.TryParse(digits, Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture, taxCode) Then
            Throw New FatalException("Tax code not recognised: " & value)
        End If
        Return taxCode
    End Function
    Friend Function IdentifyWarnings(connectionMode As ZenneRo.Constants.ConnectionMode, headers As List(Of HeaderData)) As List(Of String)
        Throw New NotSupportedException()
    End Function
    ''' <summary>
    ''' Headers that share type, account, date, reference and currency become the first of them,
    ''' with the others' splits (and allocation references) after its own, in sheet order. Every
    ''' header's net and tax amounts are set to the totals of its splits.
    ''' </summary>
    Friend Function ConsolidateHeaders(headers As List(Of HeaderData)) As List(Of HeaderData)
        Dim consolidated As New List(Of HeaderData)
        For Each header As HeaderData In headers
            Dim same As HeaderData = consolidated.Find(Function(h) h.type = header.type AndAlso h.ACCOUNT_REF = header.ACCOUNT_REF AndAlso h.DATE = header.DATE AndAlso
                                                                   h.ref = header.ref AndAlso h.currencyCode = header.currencyCode)
            If same Is Nothing Then
                consolidated.Add(header)
            Else
                same.splits.AddRange(header.splits)
                If same.allocationRefs IsNot Nothing AndAlso header.allocationRefs IsNot Nothing Then same.allocationRefs.AddRange(header.allocationRefs)
            End If
        Next
        For Each header As HeaderData In consolidated
            header.NET_AMOUNT = header.splits.Sum(Function(s) s.netAmount)
            header.TAX_AMOUNT = header.splits.Sum(Function(s) s.taxAmount)
        Next
        Return consolidated
    End Function
End Module
