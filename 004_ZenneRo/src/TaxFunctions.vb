' Caches the GL_CONTROL record's account numbers and its 100 tax code slots in shared,
' lock-guarded state, and uses them to choose a line item's tax code and to convert amounts
' between net and gross. TaxCode.loadTaxCodes is the single loader: for product codes 21 to 31 it
' hands off to a separate routine, otherwise it reads GL_CONTROL once, publishes a ControlData
' through setControlData and a list of TaxCode entries through setTaxCodes. getControlData,
' getTaxCodes and getTaxCodeFromList call that loader lazily when their loaded flag is False, and
' getControlData and getTaxCodes also call it when forceReload is True. calculate resolves a
' line's code from override, account, product and stock-code sources in a fixed precedence.
Imports AdvantageCommonCode

Module TaxFunctions

    <System.Serializable(),
     System.Reflection.Obfuscation(Feature:="renaming", Exclude:=True, StripAfterObfuscation:=False, ApplyToMembers:=True)>
    Public Class ControlData

        Inherits SageDataObject

        ''' <summary>
        ''' Each property receives the integer in the same-named GL_CONTROL field during
        ''' loadTaxCodes; all are read through ibg except LAST_GRN, which is read through amx.
        ''' </summary>
        Public Property ACCRUALS_NO() As Integer
        Public Property BADDEBTS_NO() As Integer
        Public Property CREDITORS_NO() As Integer
        Public Property DEBTORS_NO() As Integer
        Public Property DEFBANK_NO() As Integer
        Public Property DEFFINANCE_NO() As Integer
        Public Property DEFREVALUE_NO() As Integer
        Public Property DEFSALES_NO() As Integer
        Public Property LAST_GRN() As Integer
        Public Property MANUALADJUSTMENTS_NO() As Integer
        Public Property MISPOSTINGS_NO() As Integer
        Public Property PDISCOUNT_NO() As Integer
        Public Property PLYEARAC_NO() As Integer
        Public Property PREPAYMENTS_NO() As Integer
        Public Property PTAX_NO() As Integer
        Public Property SDISCOUNT_NO() As Integer
        Public Property STAX_NO() As Integer
        Public Property SUSPENSE_NO() As Integer
        Public Property VATLIABILITY_NO() As Integer

        ''' <summary>
        ''' Calling this on a ControlData always throws NotImplementedException.
        ''' </summary>
        Friend Overrides Function getRecordNumber() As Integer
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' One ControlData instance is shared by all callers; controlDataLock guards the reference,
        ''' and controlDataLoaded turns True on the first setControlData and is never reset in this
        ''' module.
        ''' </summary>
        Private Shared controlDataLock As New Object()
        Private Shared theControlData As ControlData = Nothing
        Private Shared controlDataLoaded As Boolean = False

        Friend Shared Function isControlDataLoaded() As Boolean
            Return controlDataLoaded
        End Function

        ''' <summary>
        ''' The instance is stored by reference, and a Nothing argument is stored as is and still
        ''' marks the data as loaded.
        ''' </summary>
        Friend Shared Sub setControlData(ByVal newControlData As ControlData)
            SyncLock controlDataLock
                theControlData = newControlData
            End SyncLock

            controlDataLoaded = True
        End Sub

        ''' <summary>
        ''' Loading goes through TaxCode.loadTaxCodes, because its GL_CONTROL path fills both caches
        ''' in one read. The caller receives the shared instance itself, so changes made to it are
        ''' visible to every other caller.
        ''' </summary>
        Friend Shared Function getControlData(ByVal connectionMode As Constants.ConnectionMode,
                                ByVal forceReload As Boolean) As ControlData
            If forceReload Or controlDataLoaded = False Then
                TaxFunctions.TaxCode.loadTaxCodes(connectionMode)
            End If

            SyncLock controlDataLock
                Return theControlData
            End SyncLock
        End Function

        ''' <summary>
        ''' Writes one named field straight to the GL_CONTROL record. The cached ControlData is left
        ''' unchanged, so getControlData keeps returning the old value until it is called with
        ''' forceReload True.
        ''' </summary>
        Friend Shared Sub updateControlDataField(ByVal useAlternativeSdoUser As Boolean,
                                                 ByVal fieldName As String,
                                                 ByVal fieldValue As Object)
            Dim sdo As Object = SageAccountsSession.GetHandle(useAlternativeSdoUser, False).frr(helperGLCONTROLEntity)

            sdo.lkc(1)

            ' The assignment is late-bound through Object, so a wrong field name or an unsuitable
            ' value type fails at run time rather than at compile time.
            sdo.amx.Item(fieldName).Value = fieldValue

            ' A False result from kmm(1) is reported as a RecoverableException with a fixed
            ' message.
            If Not sdo.kmm(1) Then
                Throw New RecoverableException( _
                    "Failed to save GL_CONTROL changes.")
            End If

            ' The reference is cleared before SystemHelpers.CollectGarbage runs, so this method no
            ' longer holds the object at that point.
            sdo = Nothing

            SystemHelpers.CollectGarbage()
        End Sub

        Public Overrides Function toCode() As String
            Return String.Empty
        End Function

    End Class

    <System.Serializable(),
     System.Reflection.Obfuscation(Feature:="renaming", Exclude:=True, StripAfterObfuscation:=False, ApplyToMembers:=True)>
    Public Class TaxCode

        Inherits SageDataObject

        ''' <summary>
        ''' taxRateNumber is the slot index from 0 to 99 that forms the T prefix of the GL_CONTROL
        ''' field names. RATE is a percentage, so 20 means 20%, as grossToNet and ToString both
        ''' treat it.
        ''' </summary>
        Public Property taxRateNumber() As Integer = 0
        Public Property IN_USE() As Boolean = False
        Public Property RATE() As Decimal = 0.0
        Public Property DESCRIPTION() As String = String.Empty

        ''' <summary>
        ''' Fallback codes for lines whose product gives no TAX_CODE; lookups use the default
        ''' comparer, so STOCK_CODE must match a key exactly and case-sensitively. For example,
        ''' "Digital" yields 1. Because the field is typed Object, TryGetValue is resolved
        ''' late-bound.
        ''' </summary>
        Private Shared _taxCodeBySpecialProductCode As Object = New Dictionary(Of String, Short) From { _
                                                                        {"Free", 1},
                                                                        {"TakeOut", 0},
                                                                        {"Digital", 1},
                                                                        {"Restricted", 0}}

        Friend Overrides Function getRecordNumber() As Integer
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' Precedence: an overridden line code wins outright; next comes the customer or supplier
        ''' default, but only when that account has OVERRIDE_PRODUCT_TAX = 1 or the product gives no
        ''' code; then the product's code; then the special stock-code table. If nothing matches,
        ''' the result is -1.
        ''' </summary>
        Friend Shared Function calculate(ByVal lineItem As LineItemFunctions.LineItem) As Short
            Dim toAccount As Integer = -1
            Dim fromProduct As Short?
            Dim fromCustomer As Short?
            Dim fromSupplier As String
            Dim customerRecord As CustomerFunctions.Customer = Nothing
            Dim supplierCodeRecord As SupplierFunctions.SupplierCode = Nothing
            fromSupplier = Nothing

            If lineItem.taxCodeIsOverridden Then
                toAccount = lineItem.TAX_CODE
                Return toAccount
            End If

            ' lineProduct is tested with isNullObject instead of a Nothing check, and its
            ' STOCK_CODE is still read below when that test is True.
            If lineItem.lineProduct.isNullObject = False Then
                fromProduct = lineItem.lineProduct.TAX_CODE
            End If

            ' Account defaults are consulted only when the line has a parent document with a
            ' non-empty ACCOUNT_REF; any account type other than customer or supplier throws.
            If Not lineItem.parentDocument Is Nothing _
               AndAlso Not String.IsNullOrEmpty(lineItem.parentDocument.ACCOUNT_REF) Then
                Select Case lineItem.parentDocument.getAccountType()
                    Case Constants.AccountType.Customer
                        customerRecord = lineItem.parentDocument.getCustomer()
                        If customerRecord IsNot Nothing Then
                            fromCustomer = customerRecord.DEF_TAX_CODE
                        End If
                    Case Constants.AccountType.Supplier
                        supplierCodeRecord = lineItem.parentDocument.getSupplier()
                        If supplierCodeRecord IsNot Nothing Then
                            fromSupplier = supplierCodeRecord.DEF_TAX_CODE
                        End If
                    Case Else
                        Throw New Exception("Expected either a customer or a supplier.")
                End Select
            End If

            ' Example: a customer default of 2, a product code of 1 and OVERRIDE_PRODUCT_TAX = 0
            ' skip this return, so the product's 1 is used below; with OVERRIDE_PRODUCT_TAX = 1
            ' the result is 2.
            If Not customerRecord Is Nothing _
               AndAlso fromCustomer.HasValue Then
                If customerRecord.OVERRIDE_PRODUCT_TAX = 1 _
                   OrElse fromProduct Is Nothing Then
                    toAccount = fromCustomer
                    Return toAccount
                End If
            End If

            If Not supplierCodeRecord Is Nothing _
               AndAlso Not fromSupplier Is Nothing Then
                If supplierCodeRecord.OVERRIDE_PRODUCT_TAX = 1 _
                    OrElse fromProduct Is Nothing Then
                    ' The supplier default is held as a string, so CInt converts it, and
                    ' non-numeric text throws InvalidCastException.
                    toAccount = CInt(fromSupplier)
                    Return toAccount
                End If
            End If

            ' Reached only when no account default returned early; the stock-code table is tried
            ' only when the product supplied no code.
            If lineItem.lineProduct.isNullObject = False _
               AndAlso fromProduct.HasValue Then
                toAccount = fromProduct
            Else
                ' If TryGetValue finds no key, toAccount keeps its initial -1 and that is
                ' returned.
                Dim specialTaxCode As Short = -1

                If String.IsNullOrEmpty(lineItem.lineProduct.STOCK_CODE) = False _
                   AndAlso _taxCodeBySpecialProductCode.TryGetValue(lineItem.lineProduct.STOCK_CODE, specialTaxCode) Then
                    toAccount = specialTaxCode
                End If
            End If

            Return toAccount
        End Function

        ''' <summary>
        ''' taxCodes is the sorted list and taxCodesLookup maps taxRateNumber to its entry.
        ''' setTaxCodes swaps both under taxCodeLock, while taxCodesLoaded tells the getters whether
        ''' to load first.
        ''' </summary>
        Private Shared taxCodeLock As New Object()
        Private Shared taxCodes As List(Of TaxCode) = Nothing
        Private Shared taxCodesLookup As Dictionary(Of Integer, TaxCode) = Nothing
        Private Shared taxCodesLoaded As Boolean = False

        Friend Shared Function isTaxCodeListLoaded() As Boolean
            Return taxCodesLoaded
        End Function

        ''' <summary>
        ''' The old collections are cleared before being dropped, so a list a caller obtained
        ''' earlier from getTaxCodes is emptied too. This method takes no lock itself; setTaxCodes
        ''' calls it inside taxCodeLock.
        ''' </summary>
        Friend Shared Sub resetList()
            If Not taxCodes Is Nothing Then
                taxCodes.Clear()
            End If

            If Not taxCodesLookup Is Nothing Then
                taxCodesLookup.Clear()
            End If

            taxCodes = Nothing
            taxCodesLookup = Nothing
            taxCodesLoaded = False
        End Sub

        ''' <summary>
        ''' A Nothing argument is ignored and the current cache stays. The list is sorted in place
        ''' by taxRateNumber before being adopted, so getTaxCodes returns entries in ascending
        ''' order. Duplicate numbers make ToDictionary throw; that error is logged, an empty lookup
        ''' is used, and the list is still stored and marked as loaded.
        ''' </summary>
        Friend Shared Sub setTaxCodes(ByVal newTaxCodes As List(Of TaxCode))
            If Not newTaxCodes Is Nothing Then
                newTaxCodes.Sort(Function(ByVal c As TaxCode, ByVal d As TaxCode) c.taxRateNumber.CompareTo(d.taxRateNumber))

                SyncLock taxCodeLock
                    resetList()

                    taxCodes = newTaxCodes

                    Try
                        taxCodesLookup = taxCodes.ToDictionary(Function(ByVal c As TaxCode) c.taxRateNumber)
                    Catch ex As Exception
                        taxCodesLookup = New Dictionary(Of Integer, TaxCode)
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Failed to create tax codes lookup dictionary: " & ex.Message, 25003, 0, 0)

                    End Try

                    taxCodesLoaded = True
                End SyncLock
            End If
        End Sub

        ''' <summary>
        ''' The shared list itself is returned, so a later reload that runs resetList empties what
        ''' the caller holds.
        ''' </summary>
        Friend Shared Function getTaxCodes(ByVal connectionMode As Constants.ConnectionMode,
                                           ByVal forceReload As Boolean) As List(Of TaxCode)
            If forceReload Or taxCodesLoaded = False Then
                loadTaxCodes(connectionMode)
            End If

            SyncLock taxCodeLock
                Return taxCodes
            End SyncLock
        End Function

        ''' <summary>
        ''' Each TaxCode object from the cached list is passed to ctl.lkj.lju, loading first with
        ''' the Standard connection mode if needed.
        ''' </summary>
        Friend Shared Sub populateDropdown(ByVal ctl As Object)
            For Each taxCode As TaxCode In getTaxCodes(Constants.ConnectionMode.Standard, False)
                ctl.lkj.lju(taxCode)
            Next
        End Sub

        ''' <summary>
        ''' Passes each entry's ToString text instead of the object, for example "T1 - 20.00% -".
        ''' </summary>
        Friend Shared Sub populateColumnList(ByVal col As Object)
            For Each taxCode As TaxCode In getTaxCodes(Constants.ConnectionMode.Standard, False)
                col.lkj.lju(taxCode.ToString())
            Next
        End Sub

        ''' <summary>
        ''' Each of product codes 21 to 31 hands loading to its own routine and returns without
        ''' running the GL_CONTROL read below; any other code falls through to it.
        ''' </summary>
        Friend Shared Sub loadTaxCodes(ByVal connectionMode As Constants.ConnectionMode)
            Select Case SageAccountsSession.GetProductCode()
                Case 21
                    SageRecordParser3.LoadTaxCodes()
                    Exit Sub
                Case 22
                    RecordParser.LoadTaxCodes()
                    Exit Sub
                Case 23
                    SageRecordParser4.LoadTaxCodes()
                    Exit Sub
                Case 24
                    RecordParsers.LoadTaxCodes()
                    Exit Sub
                Case 25
                    SageRecordParser2.LoadTaxCodes()
                    Exit Sub
                Case 26
                    SageRecordReader.LoadTaxCodes()
                    Exit Sub
                Case 27
                    SageRecordMapper.ImportTaxCodes()
                    Exit Sub
                Case 28
                    RecordMapper.LoadTaxCodes()
                    Exit Sub
                Case 29
                    RecordLoader.LoadTaxCodes()
                    Exit Sub
                Case 30
                    SageRecordMapper2.LoadTaxCodes()
                    Exit Sub
                Case 31
                    RecordParser2.LoadTaxCodes()
                    Exit Sub
            End Select


            Dim taxCodes As New List(Of TaxCode)
            ' CBool turns any non-zero connectionMode value into True for the first argument of
            ' GetHandle.
            Dim GL_CONTROL As Object = SageAccountsSession.GetHandle(CBool(connectionMode), False).frr(helperGLCONTROLEntity)

            GL_CONTROL.lkc(1)

            ' ControlData is published before the tax slots are read, so a failure in the loop
            ' below still leaves the control fields cached.
            Dim newControlData = New ControlData With
            {.ACCRUALS_NO = GL_CONTROL.ibg.Item("ACCRUALS_NO").Value,
            .BADDEBTS_NO = GL_CONTROL.ibg.Item("BADDEBTS_NO").Value,
            .CREDITORS_NO = GL_CONTROL.ibg.Item("CREDITORS_NO").Value,
            .DEBTORS_NO = GL_CONTROL.ibg.Item("DEBTORS_NO").Value,
            .DEFBANK_NO = GL_CONTROL.ibg.Item("DEFBANK_NO").Value,
            .DEFFINANCE_NO = GL_CONTROL.ibg.Item("DEFFINANCE_NO").Value,
            .DEFREVALUE_NO = GL_CONTROL.ibg.Item("DEFREVALUE_NO").Value,
            .DEFSALES_NO = GL_CONTROL.ibg.Item("DEFSALES_NO").Value,
            .LAST_GRN = GL_CONTROL.amx.Item("LAST_GRN").Value,
            .MANUALADJUSTMENTS_NO = GL_CONTROL.ibg.Item("MANUALADJUSTMENTS_NO").Value,
            .MISPOSTINGS_NO = GL_CONTROL.ibg.Item("MISPOSTINGS_NO").Value,
            .PDISCOUNT_NO = GL_CONTROL.ibg.Item("PDISCOUNT_NO").Value,
            .PLYEARAC_NO = GL_CONTROL.ibg.Item("PLYEARAC_NO").Value,
            .PREPAYMENTS_NO = GL_CONTROL.ibg.Item("PREPAYMENTS_NO").Value,
            .PTAX_NO = GL_CONTROL.ibg.Item("PTAX_NO").Value,
            .SDISCOUNT_NO = GL_CONTROL.ibg.Item("SDISCOUNT_NO").Value,
            .STAX_NO = GL_CONTROL.ibg.Item("STAX_NO").Value,
            .SUSPENSE_NO = GL_CONTROL.ibg.Item("SUSPENSE_NO").Value,
            .VATLIABILITY_NO = GL_CONTROL.ibg.Item("VATLIABILITY_NO").Value}

            ControlData.setControlData(newControlData)


            ' Builds exactly 100 entries, T0 to T99, whether or not each slot is in use; for slot
            ' 5 the fields read are T5_Flag, T5_DESC and T5_PCT.
            For taxRateNumber As Integer = 0 To 99
                Dim taxCode As TaxCode = New TaxCode()

                taxCode.taxRateNumber = taxRateNumber
                taxCode.IN_USE = GL_CONTROL.ibg.Item("T" & CStr(taxRateNumber) & "_Flag").Value
                taxCode.DESCRIPTION = GL_CONTROL.ibg.Item("T" & CStr(taxRateNumber) & "_DESC").Value
                taxCode.RATE = GL_CONTROL.ibg.Item("T" & CStr(taxRateNumber) & "_PCT").Value

                taxCodes.Add(taxCode)
            Next

            setTaxCodes(taxCodes)
        End Sub

        ''' <summary>
        ''' Trim removes only the trailing space, so the text ends with a dash; a rate of 17.5 in
        ''' slot 1 gives "T1 - 17.50% -". DESCRIPTION is not included.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return ("T" & CStr(taxRateNumber) & " - " & _
                    Format(RATE, "0.00") & "% - ").Trim()
        End Function

        ''' <summary>
        ''' The string argument is compared with the Integer taxRateNumber by late conversion, so
        ''' "5" matches slot 5. The list is scanned in order, and when nothing matches a
        ''' RecordFormatException naming the requested value is thrown.
        ''' </summary>
        Friend Shared Function getTaxCodeFromList(ByVal taxRateNumberToFind As String) As TaxCode
            If taxCodesLoaded = False Then
                loadTaxCodes(Constants.ConnectionMode.Standard)
            End If

            SyncLock taxCodeLock
                For Each taxCode As TaxCode In taxCodes
                    If taxCode.taxRateNumber = taxRateNumberToFind Then
                        Return taxCode
                    End If
                Next
            End SyncLock

            Throw New RecordExceptions.RecordFormatException( _
                "Failed to find tax code [" & taxRateNumberToFind & "].")

        End Function

        ''' <summary>
        ''' The Integer is passed as its decimal string and compared numerically again in
        ''' getTaxCodeFromList; an unknown code propagates RecordFormatException.
        ''' </summary>
        Friend Shared Function getTaxRate(ByVal taxRateNumberToFind As Integer) As Decimal
            Return getTaxCodeFromList(CStr(taxRateNumberToFind)).RATE

        End Function

        ''' <summary>
        ''' The gross amount is divided by 1 plus rate/100 in Double arithmetic and rounded to 2
        ''' places with Math.Round's default to-even rule. For example, 100 at 17.5% gives
        ''' 85.106..., which becomes 85.11.
        ''' </summary>
        Friend Shared Function grossToNet(ByVal grossAmount As Decimal,
                                          ByVal taxCode As Integer) As Decimal

            Dim taxrate As Double = (CDbl(getTaxRate(taxCode)) / 100.0)
            Dim netAmount As Double = Math.Round(CDbl(grossAmount) / (1.0 + taxrate), 2)
            Return netAmount

        End Function

        ''' <summary>
        ''' The net amount is multiplied by 1 plus rate/100 and rounded to 2 places; 85.11 at 17.5%
        ''' gives 100.00425, which becomes 100.00, so it round-trips with grossToNet in this case.
        ''' </summary>
        Friend Shared Function netToGross(ByVal netAmount As Decimal,
                                          ByVal taxCode As Integer) As Decimal

            Dim taxrate As Double = (CDbl(getTaxRate(taxCode)) / 100.0)
            Dim grossAmount As Double = Math.Round(CDbl(netAmount) * (1.0 + taxrate), 2)
            Return grossAmount

        End Function

        ''' <summary>
        ''' Returns only the slot number, such as "1", unlike the labelled ToString form.
        ''' </summary>
        Public Overrides Function toCode() As String
            Return CStr(taxRateNumber)
        End Function

    End Class

End Module
