' Turns one saved day record into up to three ledger documents: a primary customer invoice, a
' recipient invoice and a self-bill purchase order. It also keeps those documents in step when the
' record is edited. CreateDocuments first loads the earlier JSON copy of the record from the
' invoicebuilder table, then checks the new values with ValidateRecord, saves the new copy and
' runs CreateInvoice once for each document type. For each type, getDocumentEntity finds the open
' document that shares the record's account, PO number, grouping options and computed invoice
' date. The earlier copy takes its lines off the document it used to belong to, and the current
' record rebuilds the lines of its target document from every saved record linked to that
' document. generateCreateSageDocument fills the cached customer and supplier records that the tax
' and nominal override helpers read, so it must run before them for each document type.
Option Explicit On

Imports AdvantageCommonCode
Imports ZenneRo.CustomerFunctions
Imports ZenneRo.LedgerDocumentFunctions
Imports ZenneRo.LineItemFunctions
Imports ZenneRo.ProductFunctions
Imports ZenneRo.SupplierFunctions
Imports Newtonsoft.Json

''' <summary>
''' Holds one day record in the public properties below. SaveRecord stores them as JSON in
''' invoicebuilder, and GetInvoiceBuilderFromDbBydayRecordId and getChangedLineItemsFromIbFromDb
''' rebuild instances from that JSON. The Select Case blocks on DocumentToCreate show that Customer_
''' fields feed both the primary invoice and the purchase order, while Recipient_ fields feed the
''' secondary invoice.
''' </summary>
Public NotInheritable Class DayRecordInvoice
    ''' <summary>
    ''' ValidateRecord accepts only NO, DELIVERY_DATE or CLOSER_OF_THE_TWO here, ignoring case. The
    ''' value is part of the key getDocumentEntity uses to choose the open document a record joins.
    ''' The purchase order reuses the customer value.
    ''' </summary>
    Public Property Customer_Create_Separate_Invoice As String
    Public Property Recipient_Create_Separate_Invoice As String
    Public Property customer As Integer
    Public Property customer_comments As String
    Public Property customer_invoice As String
    Public Property Customer_Invoice_Account As String
    ''' <summary>
    ''' Selects the grouping date rule in get_DateToBeProcessed. DONT_DO_AUTO_INVOICING stops
    ''' document creation for that party, and the customer value also governs the purchase order.
    ''' </summary>
    Public Property Customer_Invoice_Date_Option As String
    Public Property Customer_Product_Description As String
    Public Property Customer_Invoice_Type As String
    Public Property Customer_Invoice_Type_Message As String
    Public Property Customer_Message1 As String
    Public Property Customer_Message2 As String
    ''' <summary>
    ''' Unit price of the purchase-order goods line. A non-zero value makes ValidateRecord require
    ''' Customer_SelfBill_Account to resolve to a supplier record.
    ''' </summary>
    Public Property Customer_Rebated As Decimal
    Public Property Customer_Rebated_FOC As Short
    Public Property Customer_Rebated_Per As String
    Public Property Customer_SelfBill_Account As String
    ''' <summary>
    ''' A non-zero flag lets goods lines with a zero price through in getSingleInvoiceChanges. It
    ''' also lets a document whose total is zero be written in
    ''' insertOrUpdateLedgerDocumentForDelivery.
    ''' </summary>
    Public Property Customer_show_zero_value_lines As Short
    Public Property Customer_Sold As Decimal
    Public Property Customer_Sold_Exclude As Integer
    Public Property Customer_Sold_Exclude_from_invoice As Decimal
    Public Property Customer_Sold_FOC As Integer
    Public Property Customer_Sold_Per As String
    Public Property Customer_VAT_Code As String
    Public Property dateout As String
    Public Property EditCustomerName As Short
    Public Property EditRecipientName As Short
    Public Property HaulageDescription As String
    ''' <summary>
    ''' A positive haulage_price adds one quantity-1 line to the primary invoice, priced at this
    ''' value. Any non-zero value makes ValidateRecord require the product code held in the haulage
    ''' setting.
    ''' </summary>
    Public Property haulage_price As Decimal
    ''' <summary>
    ''' Serves as the invoicebuilder row id and as the prefix of every validation message. Its
    ''' decimal text is written into COMMENT_1, which marks this record's lines inside a document
    ''' shared with other day records.
    ''' </summary>
    Public Property day_record_id As Integer
    Public Property Insert2ndDescriptionLine As String
    Public Property InsertDescriptionLine As String
    ''' <summary>
    ''' VB compares Nothing as equal to an empty string, so Nothing, empty and "None" all pass the
    ''' posted check in ValidateRecord. Any other value stops validation at once.
    ''' </summary>
    Public Property Invoice_Posted As String
    Public Property Invoice_Product_Code As String
    ''' <summary>
    ''' Replaces the computed grouping date when it holds text that DateTime.TryParse accepts. This
    ''' property covers the primary invoice and the purchase order; the recipient property below
    ''' covers the secondary invoice.
    ''' </summary>
    Public Property OverrideInvoiceDateRuleTo As String
    Public Property OverrideRecipientInvoiceDateRuleTo As String
    Public Property Customer_PO_Number As String
    Public Property quantity As Decimal
    Public Property Recipient_Invoice_Account As String
    Public Property Recipient_Invoice_Date_Option As String
    Public Property Recipient_Invoice_Number As String
    Public Property Recipient_Product_Description As String
    Public Property Recipient_Invoice_Type As String
    Public Property Recipient_Invoice_Type_Message As String
    Public Property Recipient_Message1 As String
    Public Property Recipient_Message2 As String
    Public Property Recipient_PO_Number As String
    Public Property Recipient_show_zero_value_lines As Short
    Public Property Recipient_Sold As Decimal
    Public Property Recipient_Sold_Exclude_from_invoice As Short
    Public Property Recipient_Sold_FOC As Short
    Public Property Recipient_Sold_Per As String
    Public Property Recipient_VAT_Code As String
    ''' <summary>
    ''' Parsed by getFormattedDateForDB either as a whole OLE Automation day number or as date text.
    ''' Text that fails both becomes DateTime.MinValue and fails validation.
    ''' </summary>
    Public Property record_date As String
    Public Property Customer_SelfBill_Number As String
    Public Property Supplier_Invoice_Number As String
    Public Property SurchargeDescription As String
    Public Property Surcharge_Applied As Decimal
    Public Property updated_time As String
    ''' <summary>
    ''' When the unit of sale equals KG, line quantity is weight_net / 1000 instead of quantity; for
    ''' example, 24500 gives 24.5.
    ''' </summary>
    Public Property weight_net As Decimal

    ''' <summary>
    ''' Party records cached by generateCreateSageDocument and read by override_Tax_Code_on_Document
    ''' and get_nominalcodeToUse. Json.NET with default settings writes only public members, so
    ''' these caches are not saved and are empty after deserialization.
    ''' </summary>
    Private _primary_Customer As Customer
    Private _recipient_Customer As Customer
    Private _SupplierCode As SupplierCode

    ''' <summary>
    ''' Collects one message per failed check or skipped document, each starting with day_record_id
    ''' and DLM. A failed check also clears Flag1 in ValidateRecord's result, which is what stops
    ''' processing.
    ''' </summary>
    Friend _validationErrors As List(Of String)
    Friend _auditLog As List(Of String)
    ''' <summary>
    ''' Holds three table names, indexed by a DocumentToCreate value or by theInvoiceSubType.
    ''' theInvoiceSubType is set to that same enum value cast to Short, so both indexes pick the
    ''' same entry.
    ''' </summary>
    Friend Shared _documentTableNames As New List(Of String) From {StringTable.GetString(-54434845), StringTable.GetString(-54434862), StringTable.GetString(-54434873)}
    Friend Shared _baseTableName As String = StringTable.GetString(-54435274)

    ''' <summary>
    ''' Json.NET uses this constructor when it deserializes saved records, so a rebuilt record
    ''' starts with empty lists and no cached parties until generateCreateSageDocument runs on it.
    ''' </summary>
    Public Sub New()
        Me.SetPrimaryCustomer(Nothing)
        Me.SetSecondaryCustomer(Nothing)
        Me.SetSupplier(Nothing)
        _validationErrors = New List(Of String)
        _auditLog = New List(Of String)
    End Sub

    ''' <summary>
    ''' These accessors are the only writers and readers of the three party caches. Each setter
    ''' replaces the cache outright, including with Nothing when a lookup finds no record.
    ''' </summary>
    Friend Function GetPrimaryCustomer() As Customer
        Return _primary_Customer
    End Function
    Friend Sub SetPrimaryCustomer(ByVal c As Customer)
        _primary_Customer = c
    End Sub

    Friend Function GetSecondaryCustomer() As Customer
        Return _recipient_Customer
    End Function
    Friend Sub SetSecondaryCustomer(ByVal c As Customer)
        _recipient_Customer = c
    End Sub

    Friend Function GetSupplier() As SupplierCode
        Return _SupplierCode
    End Function
    Friend Sub SetSupplier(ByVal c As SupplierCode)
        _SupplierCode = c
    End Sub

    ''' <summary>
    ''' Returns True only when validation passes, and only then touches any document. On failure the
    ''' reasons stay in _validationErrors, and neither the database row nor any ledger document is
    ''' changed.
    ''' </summary>
    Friend Function CreateDocuments() As Boolean
        Dim DeliveryOccured As Boolean = False

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54435298), 17530US, 0S, 0)
        'Get the previously saved record for this day_record_id.
        Dim previousRecord As DayRecordInvoice = GetInvoiceBuilderFromDbBydayRecordId()

        ' previousRecord was read before SaveRecord below overwrites the same invoicebuilder row,
        ' so it still holds the values the documents were last built from. ValidateRecord compares
        ' against it, and CreateInvoice uses it to detach this record from its old documents.
        If Me.ValidateRecord(previousRecord).GetFlag1() Then

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54435226), 17531US, 0S, 0)

            'save here in case an exception is triggered
            SaveRecord()

            ' The three types run in a fixed order, each independently. A posted earlier document
            ' raises RecoverableException, which ends only that type, while a FatalException from
            ' getDocumentEntity or getAmountSold leaves the remaining types unprocessed.
            CreateInvoice(previousRecord, DocumentToCreate.PrimaryCustomerInvoice)
            CreateInvoice(previousRecord, DocumentToCreate.SecondaryCustomerInvoice)
            CreateInvoice(previousRecord, DocumentToCreate.PurchaseOrder)

            'done
            DeliveryOccured = True
        End If

        Return DeliveryOccured
    End Function

    Private Function GetInvoiceBuilderFromDbBydayRecordId() As DayRecordInvoice
        Dim savedRecord As DayRecordInvoice = Nothing
        ' The row is keyed by day_record_id. An empty result returns Nothing, which CreateInvoice
        ' treats as a first run with no earlier document to update.
        Dim dt As DataTable = Globals.Gateway.ExecuteQuery("Select * FROM invoicebuilder WHERE id = ?", New List(Of Object) From {Me.day_record_id}, 0)

        ' Only the first row's data column is used. The JSON is trimmed before Json.NET rebuilds a
        ' DayRecordInvoice from it.
        If dt.Rows.Count > 0 Then
            'Convert data to a DayRecordInvoice object
            savedRecord = JsonConvert.DeserializeObject(Of DayRecordInvoice)(dt.Rows(0).Item("data").ToString.Trim)
        End If

        Return savedRecord
    End Function

    ''' <summary>
    ''' Runs every check and records each failure. Only the end-date and already-posted checks
    ''' return early. Flag1 is cleared by any failure and is the flag CreateDocuments reads. Flag2
    ''' records that the customer invoice account exists. Flags 3 to 9 mark changes against
    ''' previousRecord.
    ''' </summary>
    Friend Function ValidateRecord(ByVal previousRecord As DayRecordInvoice) As ConversionOptions
        Dim result As New ConversionOptions

        ' When the end-date setting is missing or unparseable, this check is skipped. When it is
        ' set, a record dated after it fails and none of the other checks run.
        Dim theStringToUseForDate As String = Settings.getValue(End_Date_for_delivery_records_to_be_processed)
        Dim the_date_to_not_process_after As DateTime
        If theStringToUseForDate IsNot Nothing AndAlso _
            DateTime.TryParse(theStringToUseForDate, the_date_to_not_process_after) Then

            ' An unparseable record_date gives DateTime.MinValue, which passes here and is
            ' rejected by the later date check.
            Dim this_day_record_can_be_processed As DateTime = getFormattedDateForDB(String.Empty)
            If this_day_record_can_be_processed > the_date_to_not_process_after Then
                Dim message As String = day_record_id & DLM & this_day_record_can_be_processed.ToString("yyyy-MM-dd") & " occurs greater than the end_date " & theStringToUseForDate & " allowed if mode is set To Test And trigger is manual. "
                _validationErrors.Add(message)
                result.SetFlag1(False)
                Return result
            End If
        End If

        ' A posted record returns at once with only this message, so its other fields are never
        ' checked.
        If (Me.Invoice_Posted <> String.Empty And _
            Me.Invoice_Posted <> "None") Then

            Dim message As String = day_record_id & DLM & "Invoice Already Posted To SBO. "
            _validationErrors.Add(message)
            result.SetFlag1(False)
            Return result
        End If

        'Ship surcharge and haulage costs?
        If (Me.haulage_price <> 0) Then
            ' The haulage product code comes from a setting and is trimmed. A missing product, or
            ' one with no STOCK_CODE, adds an error but validation continues.
            Dim theProductCodeToUse As String = Settings.getValue(Haulage_to_Sage_product_code).Trim
            Dim oProduct As ProductCode = _
                Globals.Database.GetRecord(Of ProductCode)(ProductCode.indx_STOCK_CODE, theProductCodeToUse)
            If oProduct Is Nothing OrElse oProduct.STOCK_CODE Is Nothing Then
                Dim message As String = day_record_id & DLM & "Haulage code " & theProductCodeToUse & " is invalid. "
                _validationErrors.Add(message)
                result.SetFlag1(False)
            End If
        End If

        ' Only a non-blank SurchargeDescription triggers the surcharge product check.
        ' Surcharge_Applied itself is not consulted here.
        If (Me.SurchargeDescription IsNot Nothing AndAlso Me.SurchargeDescription <> String.Empty) Then
            Dim theProductCodeToUseForSurcharge As String = Settings.getValue(app47_Surcharge_Applied).Trim
            Dim oProduct As ProductCode = _
                Globals.Database.GetRecord(Of ProductCode)(ProductCode.indx_STOCK_CODE, theProductCodeToUseForSurcharge)
            If oProduct Is Nothing OrElse oProduct.STOCK_CODE Is Nothing Then
                Dim message As String = day_record_id & DLM & "Surcharge code " & theProductCodeToUseForSurcharge & " is invalid. "
                _validationErrors.Add(message)
                result.SetFlag1(False)
            End If
        End If

        ' Change detection runs only when earlier checks passed and a saved copy exists. Changes
        ' are compared only when neither the old nor the new date option is
        ' DONT_DO_AUTO_INVOICING, because otherwise one side has no document to move between.
        If result.GetFlag1() AndAlso previousRecord IsNot Nothing Then
            If previousRecord.Customer_Invoice_Date_Option <> DONT_DO_AUTO_INVOICING And _
                Me.Customer_Invoice_Date_Option <> DONT_DO_AUTO_INVOICING Then
                ' Flag3 marks a move to another customer account. It is set only when the account
                ' differs and both the old and new accounts exist.
                If previousRecord.Customer_Invoice_Account <> Me.Customer_Invoice_Account AndAlso _
                    customerExistsInSBO(Me.Customer_Invoice_Account) AndAlso _
                    customerExistsInSBO(previousRecord.Customer_Invoice_Account) Then
                    result.SetFlag3(True)
                End If
                ' Flag4 and Flag5 mark changes to the separate-invoice option and to the date
                ' option. Either change can regroup the record onto another document.
                If result.GetFlag1() AndAlso previousRecord.Customer_Create_Separate_Invoice <> Me.Customer_Create_Separate_Invoice Then
                    result.SetFlag4(True)
                End If
                If result.GetFlag1() AndAlso previousRecord.Customer_Invoice_Date_Option <> Me.Customer_Invoice_Date_Option Then
                    result.SetFlag5(True)
                End If
            End If
            ' Flags 6, 7 and 8 repeat the account, separate-invoice and date-option comparisons
            ' for the recipient side, under the same rule that both recipient date options must be
            ' auto-invoicing.
            If result.GetFlag1() AndAlso previousRecord.Recipient_Invoice_Date_Option <> DONT_DO_AUTO_INVOICING And _
                Me.Recipient_Invoice_Date_Option <> DONT_DO_AUTO_INVOICING Then
                If result.GetFlag1() AndAlso previousRecord.Recipient_Invoice_Account <> Me.Recipient_Invoice_Account AndAlso _
                    customerExistsInSBO(Me.Recipient_Invoice_Account) AndAlso _
                    customerExistsInSBO(previousRecord.Recipient_Invoice_Account) Then
                    result.SetFlag6(True)
                End If
                If result.GetFlag1() AndAlso previousRecord.Recipient_Create_Separate_Invoice <> Me.Recipient_Create_Separate_Invoice Then
                    result.SetFlag7(True)
                End If
                If result.GetFlag1() AndAlso previousRecord.Recipient_Invoice_Date_Option <> Me.Recipient_Invoice_Date_Option Then
                    result.SetFlag8(True)
                End If
            End If
            ' Flag9 marks a change of self-bill supplier. It is set only under the customer
            ' date-option rule and when both the old and new suppliers exist.
            If previousRecord.Customer_Invoice_Date_Option <> DONT_DO_AUTO_INVOICING And _
                Me.Customer_Invoice_Date_Option <> DONT_DO_AUTO_INVOICING AndAlso _
                previousRecord.Customer_SelfBill_Account <> Me.Customer_SelfBill_Account AndAlso _
                supplierExistsInSBO(Me.Customer_SelfBill_Account) AndAlso _
                supplierExistsInSBO(previousRecord.Customer_SelfBill_Account) Then
                result.SetFlag9(True)
            End If
        End If

        ' Nothing is invalid here and is reported as an empty value. Other text is lower-cased
        ' before comparison, so for example "No" passes if NO holds the lower-case form.
        Dim theCustomerSeparateInvoice As String = Me.Customer_Create_Separate_Invoice
        If (theCustomerSeparateInvoice Is Nothing OrElse
                (theCustomerSeparateInvoice.ToLower <> NO And
                theCustomerSeparateInvoice.ToLower <> DELIVERY_DATE And
                theCustomerSeparateInvoice.ToLower <> CLOSER_OF_THE_TWO)) Then

            If theCustomerSeparateInvoice Is Nothing Then theCustomerSeparateInvoice = String.Empty
            Dim message As String = day_record_id & DLM & "Customer_Create_Separate_Invoice" & _
                " " & theCustomerSeparateInvoice & " Is invalid. "
            _validationErrors.Add(message)
            result.SetFlag1(False)
        End If

        Dim theRecipientSeparateInvoice As String = Me.Recipient_Create_Separate_Invoice
        If (theRecipientSeparateInvoice Is Nothing OrElse _
                (theRecipientSeparateInvoice.ToLower <> NO And _
                theRecipientSeparateInvoice.ToLower <> DELIVERY_DATE And _
                theRecipientSeparateInvoice.ToLower <> CLOSER_OF_THE_TWO)) Then

            If theRecipientSeparateInvoice Is Nothing Then theRecipientSeparateInvoice = String.Empty
            Dim message As String = day_record_id & DLM & "Recipient_Create_Separate_Invoice" & _
                " " & theRecipientSeparateInvoice & " Is invalid. "
            _validationErrors.Add(message)
            result.SetFlag1(False)
        End If

        ' An invoice account is required only when the customer is auto-invoiced and has something
        ' to bill: a non-zero Customer_Sold or zero lines shown. Flag2 records whether that
        ' account was found.
        If (Me.Customer_Invoice_Date_Option IsNot Nothing _
                    AndAlso Me.Customer_Invoice_Date_Option.ToUpper <> DONT_DO_AUTO_INVOICING _
                    AndAlso (Me.Customer_Sold <> 0 Or Me.Customer_show_zero_value_lines = 1)) Then

            Dim theAccount As String = Me.Customer_Invoice_Account
            If theAccount Is Nothing Then
                Dim message As String = day_record_id & DLM & "No customer_invoice_account. "
                _validationErrors.Add(message)
                result.SetFlag1(False)
            ElseIf Not customerExistsInSBO(theAccount) Then
                Dim message As String = day_record_id & DLM & "customer_invoice_account " & theAccount.ToUpper & " Is invalid. "
                _validationErrors.Add(message)

                ' Both flags are cleared so the later supplier check, which needs Flag2, is
                ' skipped for a bad account.
                result.SetFlag2(False)
                result.SetFlag1(False)
            Else
                result.SetFlag2(True)
            End If
        End If

        ' Runs the same account requirement for the recipient side, but sets no flag of its own
        ' beyond clearing Flag1 on failure.
        If (Me.Recipient_Invoice_Date_Option IsNot Nothing _
                    AndAlso Me.Recipient_Invoice_Date_Option.ToUpper <> DONT_DO_AUTO_INVOICING _
                    AndAlso (Me.Recipient_Sold <> 0 Or Me.Recipient_show_zero_value_lines = 1)) Then

            Dim theAccount As String = Me.Recipient_Invoice_Account
            If theAccount Is Nothing Then
                Dim message As String = day_record_id & DLM & "No recipient_invoice_account. "
                _validationErrors.Add(message)
                result.SetFlag1(False)
            ElseIf Not customerExistsInSBO(theAccount) Then
                Dim message As String = day_record_id & DLM & "recipient_invoice_account " & theAccount.ToUpper & " Is invalid. "
                _validationErrors.Add(message)
                result.SetFlag1(False)
            End If
        End If

        ' A rebate needs a self-bill supplier. getRecordNumberFromIndexByDirectFileAccess
        ' returning 0 is treated as no such supplier.
        If result.GetFlag1() AndAlso _
            result.GetFlag2() And _
            Me.Customer_Rebated <> 0 AndAlso _
            SupplierCode.getRecordNumberFromIndexByDirectFileAccess(Me.Customer_SelfBill_Account) = 0 Then
            Dim message As String = day_record_id & DLM & "Supplier " & Me.Customer_SelfBill_Account & " Is invalid. "
            _validationErrors.Add(message)
            result.SetFlag1(False)
        End If

        If (Me.Customer_Invoice_Date_Option Is Nothing) Then
            Dim message As String = day_record_id & DLM & "No customer_invoice_date_option. "
            _validationErrors.Add(message)
            result.SetFlag1(False)
        End If

        ' getFormattedDateForDB returns DateTime.MinValue for a missing or unparseable
        ' record_date, so this catches both cases.
        If getFormattedDateForDB(String.Empty) = DateTime.MinValue Then
            Dim message As String = day_record_id & DLM & "record_date Is invalid" & record_date & " Is invalid. "
            _validationErrors.Add(message)
            result.SetFlag1(False)
        End If

        'A line is shown when there is a value or when zero value lines are to be shown.
        If (Me.Customer_Sold <> 0 Or Me.Customer_show_zero_value_lines <> 0) Or _
             (Me.Recipient_Sold <> 0 Or Me.Recipient_show_zero_value_lines <> 0) Then

            ' The goods product must exist whenever either party would get a goods line. An empty
            ' STOCK_CODE counts as missing, and VB also treats Nothing as equal to String.Empty.
            Dim oProduct As ProductCode = Globals.Database.GetRecord(Of ProductCode)(ProductCode.indx_STOCK_CODE, Me.Invoice_Product_Code)
            If oProduct Is Nothing OrElse oProduct.STOCK_CODE = String.Empty Then
                Dim message As String = day_record_id & DLM & "Invoice_Product_Code """ & Me.Invoice_Product_Code & " Is invalid. "
                _validationErrors.Add(message)
                result.SetFlag1(False)
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Existence is an index lookup by account code in the local database. A Nothing result means
    ''' the account is unknown.
    ''' </summary>
    Private Shared Function customerExistsInSBO(ByVal accountRef As String) As Boolean
        Return Globals.Database.GetRecord(Of Customer)(CustomerFunctions.Customer.indx_CUSTOMER_CODE, accountRef) IsNot Nothing
    End Function

    ''' <summary>
    ''' Checks supplier existence the same way, by the supplier-code index instead of the
    ''' customer-code index.
    ''' </summary>
    Private Shared Function supplierExistsInSBO(ByVal accountRef As String) As Boolean
        Return Globals.Database.GetRecord(Of SupplierCode)(SupplierCode.indx_SUPP_CODE, accountRef) IsNot Nothing
    End Function

    ''' <summary>
    ''' Parses the record_date (or the given date) as an OLE date number or as a date string.
    ''' </summary>
    ''' <returns>the parsed date, or the minimum date if it cannot be parsed</returns>
    Private Function getFormattedDateForDB(ByVal DeliveryDate As String) As DateTime

        Dim theDate As DateTime = Nothing

        ' Callers pass String.Empty to mean the record's own record_date. In VB a Nothing argument
        ' also compares equal to String.Empty and takes this branch.
        If DeliveryDate = String.Empty Then
            DeliveryDate = Me.record_date
        End If

        If DeliveryDate IsNot Nothing Then
            Try
                ' Text that is not a whole number makes Convert.ToInt32 throw, which falls through
                ' to DateTime.Parse. Text that fails both leaves theDate at its default.
                theDate = DateTime.FromOADate(Convert.ToInt32(DeliveryDate))
            Catch
                Try
                    theDate = DateTime.Parse(DeliveryDate)
                Catch
                End Try
            End Try
        End If
        ' The default of a DateTime is DateTime.MinValue, which ValidateRecord uses as its marker
        ' for an invalid date.
        Return theDate
    End Function

    ''' <summary>
    ''' Uses DateTime.TryParse with the current culture. Only text it accepts is passed on to
    ''' getFormattedDateForDB as an override date.
    ''' </summary>
    Private Shared Function isValidDate(ByVal c As String) As Boolean
        Dim d As DateTime = Nothing
        Return DateTime.TryParse(c, d)
    End Function

    ''' <summary>
    ''' Upserts this record's JSON into invoicebuilder: a SELECT decides between UPDATE and INSERT
    ''' as two separate statements. date_will_be_processed is the record's own date, not the
    ''' grouping date from get_DateToBeProcessed.
    ''' </summary>
    Friend Sub SaveRecord()
        Dim strSQL As String
        Dim theParams As List(Of Object)

        Dim theJson As String = JsonConvert.SerializeObject(Me)
        Dim day_record_id As String = Me.day_record_id
        ' Inside this method, the name day_record_id refers to the String local declared above,
        ' not to the property.
        Dim date_will_be_processed As String = getFormattedDateForDB(String.Empty).ToString(MySQL_DB_DATE_FORMAT)
        Dim updated_time_as_now As String = Now.ToString(MySQL_DB_DATE_FORMAT)

        strSQL = "SELECT * FROM invoicebuilder WHERE id=?"
        theParams = New List(Of Object) From {day_record_id}

        ' An existing row keeps its other columns, and only the JSON, processed date and update
        ' time change.
        If Globals.Gateway.ExecuteQuery(strSQL, theParams, 0).Rows.Count > 0 Then
            strSQL = "UPDATE invoicebuilder SET data=?,date_will_be_processed=?,updated_time=? WHERE id = ?"

            theParams = New List(Of Object) From {theJson, date_will_be_processed, updated_time_as_now, day_record_id}
        Else
            strSQL = "INSERT INTO invoicebuilder VALUES(?,?,?,?,?,?,?)"

            ' The INSERT binds seven values by position: id, three zeros, the JSON, the processed
            ' date and the update time. These must stay in the table's column order.
            theParams = New List(Of Object) From {day_record_id, 0, 0, 0, theJson, date_will_be_processed, updated_time_as_now}
        End If

        Globals.Gateway.ExecuteBatch(strSQL, theParams, 0, False)

    End Sub

    ''' <summary>
    ''' c is the saved copy from before this run, or Nothing on a first run. d names the document
    ''' type. theStatus describes the open document the current values group into.
    ''' </summary>
    Private Sub CreateInvoice(ByVal c As DayRecordInvoice, ByVal d As DocumentToCreate)
        Dim theRequest As DocumentCreationRequest = generateCreateSageDocument(d)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54428228), 17533US, 0S, 0)
        Dim theStatus As DocumentStatus = CType(Me.getDocumentEntity(theRequest), DocumentStatus)
        ' isAutoInvoiced uses the current values, while the check below uses the saved ones. A
        ' record switched to DONT_DO_AUTO_INVOICING is detached from its old document and gets no
        ' new one.
        Dim isAutoInvoiced As Boolean = Me.get_InvoiceDateOption(d) <> DONT_DO_AUTO_INVOICING

        ' The saved copy computes its own grouping key inside UpdatePreviousDocument, so it finds
        ' the document this record used to belong to.
        If c IsNot Nothing AndAlso c.get_InvoiceDateOption(d) <> DONT_DO_AUTO_INVOICING Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54428286), 17538US, 0S, 0)
            Try
                c.UpdatePreviousDocument(d, theStatus, isAutoInvoiced)
            Catch x As RecoverableException
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, x.Message, 17540US, 0S, 0)
                _validationErrors.Add(day_record_id & StringTable.GetString(-54370969) & x.Message & StringTable.GetString(-54370969))
                Return
            End Try
        End If

        If isAutoInvoiced Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54428614), 17539US, 0S, 0)
            Me.CreateNewDocument(d, theStatus, theRequest)
        End If
    End Sub

    ''' <summary>
    ''' Runs on the saved copy. c is the type, d is the status of the current target document and m
    ''' is whether the current record is still auto-invoiced. Nothing happens when no old document
    ''' exists or its number is 0.
    ''' </summary>
    Private Sub UpdatePreviousDocument(ByVal c As DocumentToCreate, ByVal d As DocumentStatus, ByVal m As Boolean)
        Dim theRequest As DocumentCreationRequest = generateCreateSageDocument(c)
        Dim theStatus As DocumentStatus = CType(Me.getDocumentEntity(theRequest), DocumentStatus)

        If theStatus.IsFound() And theStatus.RecordNumber() > 0 Then
            ' A posted document cannot be rewritten, so the caller must stop this type.
            If theStatus.PostedFlag() > 0 Then
                Throw New RecoverableException(StringTable.GetString(-54428653) & [Enum].GetName(GetType(DocumentToCreate), c) & StringTable.GetString(-54428558) & theStatus.RecordNumber() & StringTable.GetString(-54428590))
            End If

            ' If the record still belongs to the same document and is still auto-invoiced,
            ' CreateNewDocument rebuilds that document. Only a move or a switch-off needs the old
            ' document rewritten here.
            If Not (d.RecordNumber() = theStatus.RecordNumber()) Or Not m Then
                theRequest.LinkedLedgerDocument2().lineItems = Me.getChangedLineItemsFromIbFromDb(c, theStatus.RecordNumber(), theRequest)
                ' The old document keeps the lines of every other day record linked to it, minus
                ' this record's lines, which are recognised by COMMENT_1.
                theRequest.LinkedLedgerDocument2().lineItems = Me.removeChangedLineItemsFromIbFromDb(theRequest.LinkedLedgerDocument2().lineItems)
                theRequest.LinkedLedgerDocument2().ACCOUNT_REF = theRequest.Number2()
                theRequest.LinkedLedgerDocument2().INVOICE_TYPE_CODE = 0
                theRequest.LinkedLedgerDocument2().theInvoiceSubType = CShort(theRequest.DocumentType2())
                theRequest.LinkedLedgerDocument2().DELETED_FLAG = 0
                theRequest.LinkedLedgerDocument2().theInvoiceSourceId = day_record_id

                ' When this record was the only contributor, the document is deleted in the ledger
                ' and its local links are removed instead of being rewritten empty.
                If theRequest.LinkedLedgerDocument2().lineItems.Count = 0 Then
                    deleteLedgerDocumentInSbo(theStatus.RecordNumber(), theRequest.LinkedLedgerDocument2())
                    DeleteLedgerDocument(theStatus.RecordNumber(), theRequest.LinkedLedgerDocument2())
                    Return
                End If

                Me.populateLedgerDocument(theStatus.RecordNumber(), c, theRequest.LinkedLedgerDocument2(), Should_Show_Zero_Qty(c))
            End If
        End If
    End Sub

    ''' <summary>
    ''' m is the request from generateCreateSageDocument and d is the found status. Header fields
    ''' are set the same way UpdatePreviousDocument sets them, and theInvoiceSubType carries the
    ''' DocumentToCreate value used to index the table names later.
    ''' </summary>
    Private Sub CreateNewDocument(ByVal c As DocumentToCreate, ByVal d As DocumentStatus, ByVal m As DocumentCreationRequest)
        m.LinkedLedgerDocument2().ACCOUNT_REF = m.Number2()
        m.LinkedLedgerDocument2().INVOICE_TYPE_CODE = 0
        m.LinkedLedgerDocument2().theInvoiceSubType = CShort(m.DocumentType2())
        m.LinkedLedgerDocument2().DELETED_FLAG = 0
        m.LinkedLedgerDocument2().theInvoiceSourceId = day_record_id

        ' An open, unposted document is rebuilt from the lines of every linked day record, with
        ' this record's old lines removed so they are not duplicated when added again below.
        If d.RecordNumber() > 0 Then
            If d.PostedFlag() = 0 Then
                m.LinkedLedgerDocument2().lineItems = Me.getChangedLineItemsFromIbFromDb(c, d.RecordNumber(), m)
                m.LinkedLedgerDocument2().lineItems = Me.removeChangedLineItemsFromIbFromDb(m.LinkedLedgerDocument2().lineItems)
            Else
                ' A posted document cannot take more lines. The number is reset to 0 so a new
                ' document is created, and the separate-invoice option is replaced with the
                ' string-table value carried in Customer2.
                d.SetRecordNumber(0)
                m.Customer2 = StringTable.GetString(-54428511)
                Me.set_SeparateInvoiceOption(m.Customer2(), c)
                m.LinkedLedgerDocument2().lineItems = New List(Of LineItem)
            End If
        Else
            ' A new document starts with no lines and a zero posted flag.
            m.LinkedLedgerDocument2().lineItems = New List(Of LineItem)
            d.SetPostedFlag(0S)
        End If

        ' The existing lines are passed in so the once-per-document message lines are not added a
        ' second time.
        m.LinkedLedgerDocument2().lineItems.AddRange(Me.getLineItems(c, m, m.LinkedLedgerDocument2().lineItems))

        ' Lines are ordered by JOB_REFERENCE, then by COMMENT_1, so lines from several day records
        ' interleave by their job reference and then by record id.
        m.LinkedLedgerDocument2().lineItems = m.LinkedLedgerDocument2().lineItems _
            .OrderBy(Function(theItem) theItem.JOB_REFERENCE) _
            .ThenBy(Function(theItem) theItem.COMMENT_1) _
            .ToList()

        Me.populateLedgerDocument(d.RecordNumber(), c, m.LinkedLedgerDocument2(), Should_Show_Zero_Qty(c))
    End Sub

    ''' <summary>
    ''' The purchase order has no separate-invoice field of its own, so it writes the customer's
    ''' field, matching how getDocumentEntity reads it.
    ''' </summary>
    Private Sub set_SeparateInvoiceOption(ByVal c As String, ByVal d As DocumentToCreate)
        Select Case d
            Case DocumentToCreate.PrimaryCustomerInvoice
                Customer_Create_Separate_Invoice = c
            Case DocumentToCreate.SecondaryCustomerInvoice
                Recipient_Create_Separate_Invoice = c
            Case DocumentToCreate.PurchaseOrder
                Customer_Create_Separate_Invoice = c
        End Select
    End Sub

    ''' <summary>
    ''' Sets the number on the concrete invoice or purchase-order object and deletes it in the
    ''' ledger. A number of 0 or less deletes nothing.
    ''' </summary>
    Private Shared Sub deleteLedgerDocumentInSbo(ByVal c As Integer, ByVal d As LedgerDocument)
        Select Case d.documentType
            Case SageDocumentType.INVOICE
                Dim theInvoice As SalesInvoiceFunctions.Invoice = d

                theInvoice.INVOICE_NUMBER_FOR_INVOICES = c
                If theInvoice.INVOICE_NUMBER_FOR_INVOICES > 0 Then
                    theInvoice.delete()
                End If
            Case SageDocumentType.PURCHASE_ORDER
                Dim _PurchaseOrder As PurchaseOrderFunctions.PurchaseOrder = d
                _PurchaseOrder.ORDER_NUMBER = c
                If _PurchaseOrder.ORDER_NUMBER > 0 Then
                    _PurchaseOrder.delete()
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Appends a number condition chosen by document type and subtype, then an id condition.
    ''' Parameters are added in the same order as the placeholders. The update runs only when
    ''' theInvoiceSourceId parses as an integer, but SaveLedgerEntry always runs.
    ''' </summary>
    Friend Sub LogLedgerDocument(ByVal d As LedgerDocument)
        Dim theMysqlStatement As String = StringTable.GetString(-54428515)
        Dim theParams As New List(Of Object)
        Select Case d.documentType
            Case SageDocumentType.INVOICE
                Select Case d.theInvoiceSubType
                    Case 0
                        theMysqlStatement &= " And ib_invoice_no = ?"
                    Case 1
                        theMysqlStatement &= " And ir_invoice_no = ?"
                End Select
                theParams.Add(d.INVOICE_NUMBER)
            Case SageDocumentType.PURCHASE_ORDER
                theMysqlStatement &= " And po_number = ?"
                theParams.Add(d.ORDER_NUMBER)
        End Select

        Dim invoice_Builder_day_record_id As Integer
        If Integer.TryParse(d.theInvoiceSourceId, invoice_Builder_day_record_id) Then
            theMysqlStatement &= " And id = ?"
            theParams.Add(invoice_Builder_day_record_id)
            Globals.Gateway.ExecuteBatch(theMysqlStatement, theParams, 0, False)
        End If

        Me.SaveLedgerEntry(d)
    End Sub

    ''' <summary>
    ''' Records the document against the record in a per-table entry. A count query decides between
    ''' INSERT and the UPDATE below. The subtype picks which party's options are stored and whether
    ''' INVOICE_NUMBER or ORDER_NUMBER is the document number.
    ''' </summary>
    Friend Sub SaveLedgerEntry(ByVal d As LedgerDocument)

        Dim recordDate As String
        Dim po_number As Integer
        Dim separate_invoice As String = String.Empty
        recordDate = String.Empty
        Dim invoice_date_option As String = String.Empty
        po_number = 0
        Dim invoice_doc As String = String.Empty

        ' Subtypes 0 and 1 store CUST_ORDER_NUMBER in recordDate; subtype 2 stores an empty value.
        ' The Trim calls need the option fields to be non-null.
        Select Case d.theInvoiceSubType
            Case 0
                recordDate = d.CUST_ORDER_NUMBER
                separate_invoice = Me.Customer_Create_Separate_Invoice.Trim
                invoice_date_option = Me.Customer_Invoice_Date_Option.Trim
                invoice_doc = Me.Customer_Invoice_Type.Trim
                po_number = CInt(d.INVOICE_NUMBER)
            Case 1
                recordDate = d.CUST_ORDER_NUMBER
                separate_invoice = Me.Recipient_Create_Separate_Invoice.Trim
                invoice_date_option = Me.Recipient_Invoice_Date_Option.Trim
                invoice_doc = Me.Recipient_Invoice_Type.Trim
                po_number = CInt(d.INVOICE_NUMBER)
            Case 2
                recordDate = String.Empty
                separate_invoice = Me.Customer_Create_Separate_Invoice.Trim
                invoice_date_option = Me.Customer_Invoice_Date_Option.Trim
                invoice_doc = Me.Customer_Invoice_Type.Trim
                po_number = CInt(d.ORDER_NUMBER)
        End Select

        If recordDate Is Nothing Then
            recordDate = String.Empty
        End If

        Dim theSql As String
        Dim theParams As List(Of Object)
        Dim theInvoiceDate As String = d.INVOICE_DATE.ToString(MySQL_DB_DATE_FORMAT)

        theSql = StringTable.GetString(-54428909)
        theParams = New List(Of Object) From {_documentTableNames(d.theInvoiceSubType), po_number}
        ' The count query binds the table-name entry and the document number. Zero matching
        ' entries leads to an INSERT with nine positional values, the last fixed at 0.
        If Convert.ToInt32(Globals.Gateway.ExecuteQuery(theSql, theParams, 0).Rows(0).Item("count")) = 0 Then
            theSql = StringTable.GetString(-54428738)
            theParams = New List(Of Object) From {
                _documentTableNames(d.theInvoiceSubType),
                d.ACCOUNT_REF,
                recordDate,
                po_number,
                separate_invoice,
                invoice_date_option,
                theInvoiceDate,
                invoice_doc,
                0
            }
            Globals.Gateway.ExecuteBatch(theSql, theParams, 0, False)
            Return
        End If

        theSql = " " &
                 "UPDATE sage_delivery " &
                     "SET invoice_account=?, " &
                     "separate_invoice=?, " &
                     "invoice_date_option=?, " &
                     "invoice_date=?, " &
                     "record_date=?,  " &
                     "invoice_doc=? " &
                     "WHERE invoice_no = ? AND invoice_doc = ?"
        ' Parameters bind by position: the six SET values first, then the document number and the
        ' _documentTableNames entry for the WHERE clause.
        theParams = New List(Of Object) From {
            d.ACCOUNT_REF,
            separate_invoice,
            invoice_date_option,
            theInvoiceDate,
            recordDate,
            invoice_doc,
            po_number,
            _documentTableNames(d.theInvoiceSubType)
        }
        Globals.Gateway.ExecuteBatch(theSql, theParams, 0, False)
    End Sub

    ''' <summary>
    ''' Called after a document is deleted in the ledger. It removes the local link rows for
    ''' document number c, then clears invoice_posted on the delivery rows of the day record named
    ''' in theInvoiceSourceId.
    ''' </summary>
    Friend Shared Sub DeleteLedgerDocument(ByVal c As Integer, ByVal d As LedgerDocument)

        Dim theQuery As String = StringTable.GetString(-54428515)
        Dim theParameter As String = String.Empty
        Dim theParameters As New List(Of Object)
        Select Case d.documentType
            Case SageDocumentType.INVOICE
                Select Case d.theInvoiceSubType
                    Case 0
                        theQuery &= StringTable.GetString(-54428940)
                        theParameter = StringTable.GetString(-54428975)
                    Case 1
                        theQuery &= StringTable.GetString(-54429382)
                        theParameter = StringTable.GetString(-54429415)
                End Select
            Case SageDocumentType.PURCHASE_ORDER
                theQuery &= StringTable.GetString(-54429436)
                theParameter = StringTable.GetString(-54429343)
        End Select

        ' The document number is bound to the first statement below, the document's day record
        ' (theInvoiceSourceId, set by the caller) to the second.
        theParameters.Add(c)

        Globals.Gateway.ExecuteBatch(theQuery & theParameter, theParameters, 0, False)
        theQuery = "UPDATE sage_delivery SET invoice_posted=null WHERE day_record_id = ?"
        Globals.Gateway.ExecuteBatch(theQuery, New List(Of Object) From {d.theInvoiceSourceId}, 0, False)
    End Sub

    ''' <summary>
    ''' Could be customer_invoice_date, recipient_invoice_date or customer_self_bill_invoice_date.
    ''' </summary>
    ''' <param name="c">The document to save: customer, primary customer or supplier.</param>
    ''' <returns>The invoice date option of that document</returns>
    Private Function get_InvoiceDateOption(ByVal c As DocumentToCreate) As String
        Dim theInvoiceDateOption As String = String.Empty
        Select Case c
            Case DocumentToCreate.PrimaryCustomerInvoice
                theInvoiceDateOption = Customer_Invoice_Date_Option
            Case DocumentToCreate.SecondaryCustomerInvoice
                theInvoiceDateOption = Recipient_Invoice_Date_Option
            Case DocumentToCreate.PurchaseOrder
                theInvoiceDateOption = Customer_Invoice_Date_Option
        End Select

        Return theInvoiceDateOption
    End Function

    ''' <summary>
    ''' Removes this record's lines in place and returns the same list. It walks backwards so each
    ''' RemoveAt shifts only items already checked.
    ''' </summary>
    Private Function removeChangedLineItemsFromIbFromDb(ByVal c As List(Of LineItem)) As List(Of LineItem)
        For a = c.Count - 1 To 0 Step -1
            ' Matching is by the whole decimal text of the id, as written by
            ' getSingleInvoiceChanges.
            If c.Item(a).COMMENT_1 = Me.day_record_id.ToString Then
                c.RemoveAt(a)
            End If
        Next
        Return c
    End Function

    ''' <summary>
    ''' Collects the current lines of document number b by replaying every saved record linked to it
    ''' in the table for c. Each record's lines are generated again rather than read from the
    ''' ledger.
    ''' </summary>
    Private Function getChangedLineItemsFromIbFromDb(ByVal c As DocumentToCreate, ByVal b As Integer, ByVal d As DocumentCreationRequest) As List(Of LineItem)
        Dim line_items As New List(Of LineItem)

        ' The table name from _documentTableNames is joined into the SQL text. Only the document
        ' number is a bound parameter.
        Dim theSql As String = "SELECT data FROM invoicebuilder WHERE last_mysql_table_updated = " &
            _documentTableNames(c) &
            " AND last_mysql_record_updated = ? Order By data DESC"
        With Globals.Gateway.ExecuteQuery(theSql, New List(Of Object) From {b}, 0)
            For Each row As DataRow In .Rows
                Dim previousib As DayRecordInvoice = JsonConvert.DeserializeObject(Of DayRecordInvoice)(row.Item("data").ToString.Trim)

                ' The result is discarded. The call is made for its side effect of filling the
                ' party caches on the rebuilt record, which override_Tax_Code_on_Document and
                ' get_nominalcodeToUse need before getLineItems runs.
                previousib.generateCreateSageDocument(c)

                ' The growing list is passed in, so the once-per-document message lines from the
                ' first record that has them block repeats from later records.
                line_items.AddRange(
                    previousib.getLineItems(c, d, line_items))
            Next
        End With

        Return line_items

    End Function

    ''' <summary>
    ''' The three message keys are tried for every document. The goods group runs only when there is
    ''' an amount or zero lines are shown, and the two insert-description keys within it apply only
    ''' to the primary invoice. Haulage and surcharge keys apply only to the primary invoice.
    ''' </summary>
    Private Function getLineItems(ByVal c As DocumentToCreate, ByVal d As DocumentCreationRequest, ByVal b As List(Of LineItem)) As List(Of LineItem)
        Dim line_items As New List(Of LineItem)
        line_items.AddRange(getSingleInvoiceChanges(c, StringTable.GetString(-54294294), b))
        line_items.AddRange(getSingleInvoiceChanges(c, StringTable.GetString(-54429228), b))
        line_items.AddRange(getSingleInvoiceChanges(c, StringTable.GetString(-54429233), b))

        ' Or here is not short-circuited, so both sides are evaluated. getAmountSold throws for
        ' any type outside the three handled.
        If Me.getAmountSold(c) > 0 Or _
            Me.Should_Show_Zero_Qty(c) Then
            If c = DocumentToCreate.PrimaryCustomerInvoice Then
                line_items.AddRange(getSingleInvoiceChanges(c, StringTable.GetString(-54429242), b))
                line_items.AddRange(getSingleInvoiceChanges(c, StringTable.GetString(-54429647), b))
            End If

            line_items.AddRange(getSingleInvoiceChanges(c, StringTable.GetString(-54429656), b))
        End If

        If c = DocumentToCreate.PrimaryCustomerInvoice Then
            line_items.AddRange(getSingleInvoiceChanges(c, StringTable.GetString(-54429664), b))
            line_items.AddRange(getSingleInvoiceChanges(c, StringTable.GetString(-54429672), b))
        End If

        Return line_items

    End Function

    ''' <summary>
    ''' Returns zero or one line for key d, following the Select Case below. Per-type values are
    ''' chosen first, then the key decides the price, quantity, product, description and job
    ''' reference. b holds lines already on the document, used for the once-only checks.
    ''' </summary>
    Private Function getSingleInvoiceChanges(ByVal c As DocumentToCreate, ByVal d As String, ByVal b As List(Of LineItem)) As List(Of LineItem)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54429680) & d & StringTable.GetString(-54301379), 17534US, 0S, 0)

        Dim line_items As New List(Of LineItem)
        Dim theAmountSold As Decimal = 0
        Dim theUnitOfSale As String = StringTable.GetString(-54429599)
        Dim theDescription As String = String.Empty
        Dim theTypeMessage As String = String.Empty
        Dim theMessage1 As String = String.Empty
        Dim theMessage2 As String = String.Empty
        Dim valueOfZeroRecord As Boolean = False
        Dim theAcNomToUseForHaulage As String = String.Empty
        Dim theTaxCodeToUseForHaulage As Integer = 0
        Dim theJobRef As String = getFormattedDateForDB(String.Empty).ToString(StringTable.GetString(-54429603))
        Dim theQty As Decimal = quantity
        Dim theProductCodeToUseForHaulage As String = Invoice_Product_Code
        Dim doWeHaveAnItemToInsert As Boolean = False
        Dim theLineAlreadyExists As Boolean

        Select Case c
            Case DocumentToCreate.PrimaryCustomerInvoice
                theAmountSold = Me.Customer_Sold

                If Me.Customer_Sold_Per IsNot Nothing Then
                    If Me.Customer_Sold_Per.Trim <> String.Empty Then
                        theUnitOfSale = Me.Customer_Sold_Per.Trim
                    End If
                    ' The unit defaults to the string-table value and is replaced by a non-blank
                    ' Sold_Per. The KG check runs only when Sold_Per is not Nothing, so a blank
                    ' but non-null Sold_Per compares the default unit.
                    If theUnitOfSale.ToUpper = KG Then
                        theQty = Me.weight_net / 1000
                    End If
                End If

                ' The Short flag converts to Boolean, so any non-zero value counts as showing zero
                ' lines.
                If Me.Customer_show_zero_value_lines Then
                    valueOfZeroRecord = True
                End If
                theDescription = Me.Customer_Product_Description
                theTypeMessage = Me.Customer_Invoice_Type_Message
                theMessage1 = Me.Customer_Message1
                theMessage2 = Me.Customer_Message2
            Case DocumentToCreate.SecondaryCustomerInvoice
                theAmountSold = Convert.ToDecimal(Me.Recipient_Sold)
                If Me.Recipient_Sold_Per IsNot Nothing Then
                    If Me.Recipient_Sold_Per.Trim <> String.Empty Then
                        theUnitOfSale = Me.Recipient_Sold_Per.Trim
                    End If
                    If theUnitOfSale.ToUpper = KG Then
                        theQty = Me.weight_net / 1000
                    End If

                End If

                If Me.Recipient_show_zero_value_lines Then
                    valueOfZeroRecord = True
                End If
                theDescription = Me.Recipient_Product_Description
                theTypeMessage = Me.Recipient_Invoice_Type_Message
                theMessage1 = Me.Recipient_Message1
                theMessage2 = Me.Recipient_Message2
            Case DocumentToCreate.PurchaseOrder
                theAmountSold = Convert.ToDecimal(Me.Customer_Rebated)
                If Me.Customer_Rebated_Per IsNot Nothing Then
                    If Me.Customer_Rebated_Per <> String.Empty Then
                        theUnitOfSale = Me.Customer_Rebated_Per.Trim
                    End If
                    If theUnitOfSale.ToUpper = KG Then
                        theQty = Me.weight_net / 1000
                    End If
                End If
                theDescription = Me.Customer_Product_Description
                theTypeMessage = Me.Customer_Invoice_Type_Message
                theMessage1 = Me.Customer_Message1
                theMessage2 = Me.Customer_Message2
        End Select

        theLineAlreadyExists = False
        Select Case d
            Case StringTable.GetString(-54294294)
                'Description line with the invoice type message, only once per document.
                For Each theExistingLineItem As LineItem In b
                    ' A message line is recognised by the description stock code plus a job
                    ' reference formatted from DateTime.MinValue. The three message keys use
                    ' MinValue plus 0, 1 and 2 days, so each is found independently.
                    If theExistingLineItem.STOCK_CODE = StringTable.GetString(-54300198) And _
                        theExistingLineItem.JOB_REFERENCE = DateTime.MinValue.ToString(StringTable.GetString(-54429603)) Then
                        theLineAlreadyExists = True
                    End If
                Next
                If Not theLineAlreadyExists Then
                    theDescription = theTypeMessage
                    If theDescription <> String.Empty Then
                        theAmountSold = 0
                        theQty = 0
                        theProductCodeToUseForHaulage = StringTable.GetString(-54300198)
                        theJobRef = DateTime.MinValue.ToString(StringTable.GetString(-54429603))
                        doWeHaveAnItemToInsert = True
                    End If
                End If

            Case StringTable.GetString(-54429228)
                'Description line with the first message, only once per document.
                For Each theExistingLineItem As LineItem In b
                    If theExistingLineItem.STOCK_CODE = StringTable.GetString(-54300198) And _
                        theExistingLineItem.JOB_REFERENCE = DateTime.MinValue.AddDays(1).ToString(StringTable.GetString(-54429603)) Then
                        theLineAlreadyExists = True
                    End If
                Next
                If Not theLineAlreadyExists Then
                    theDescription = theMessage1
                    If theDescription <> String.Empty Then
                        theAmountSold = 0
                        theQty = 0
                        theProductCodeToUseForHaulage = StringTable.GetString(-54300198)
                        theJobRef = DateTime.MinValue.AddDays(1).ToString(StringTable.GetString(-54429603))
                        doWeHaveAnItemToInsert = True
                    End If
                End If

            Case StringTable.GetString(-54429233)
                'Description line with the second message, only once per document.
                For Each theExistingLineItem As LineItem In b
                    If theExistingLineItem.STOCK_CODE = StringTable.GetString(-54300198) And _
                        theExistingLineItem.JOB_REFERENCE = DateTime.MinValue.AddDays(2).ToString(StringTable.GetString(-54429603)) Then
                        theLineAlreadyExists = True
                    End If
                Next
                If Not theLineAlreadyExists Then
                    theDescription = theMessage2
                    If theDescription <> String.Empty Then
                        theAmountSold = 0
                        theQty = 0
                        theProductCodeToUseForHaulage = StringTable.GetString(-54300198)
                        theJobRef = DateTime.MinValue.AddDays(2).ToString(StringTable.GetString(-54429603))
                        doWeHaveAnItemToInsert = True
                    End If
                End If

            Case StringTable.GetString(-54429656)
                'The goods line itself.
                If theAmountSold > 0 And theQty > 0 Or valueOfZeroRecord Then
                    Dim oProduct As ProductCode = _
                        Globals.Database.GetRecord(Of ProductCode)(ProductCode.indx_STOCK_CODE, theProductCodeToUseForHaulage)

                    If oProduct IsNot Nothing AndAlso oProduct.STOCK_CODE IsNot Nothing Then
                        theAcNomToUseForHaulage = oProduct.NOMINAL_CODE
                        ' Purchase orders post to the product's purchase nominal, while both
                        ' invoices use the sales nominal.
                        If c = DocumentToCreate.PurchaseOrder Then
                            theAcNomToUseForHaulage = oProduct.PURCHASE_NOMINAL_CODE
                        End If

                        ' Tax precedence is: the product's code, replaced by the party's default
                        ' when that party overrides product tax, then replaced by the record's VAT
                        ' code when it parses. The recipient code is used for the secondary
                        ' invoice and the customer code for the others.
                        If override_Tax_Code_on_Document(c) = -1 Then
                            theTaxCodeToUseForHaulage = oProduct.TAX_CODE
                        Else
                            theTaxCodeToUseForHaulage = override_Tax_Code_on_Document(c)
                        End If

                        If c = DocumentToCreate.SecondaryCustomerInvoice Then
                            If get_taxCodeIfNotNull(Me.Recipient_VAT_Code) <> -1 Then
                                theTaxCodeToUseForHaulage = get_taxCodeIfNotNull(Me.Recipient_VAT_Code)
                            End If
                        ElseIf get_taxCodeIfNotNull(Me.Customer_VAT_Code) <> -1 Then
                            theTaxCodeToUseForHaulage = get_taxCodeIfNotNull(Me.Customer_VAT_Code)
                        End If
                    End If
                    ' The line is added even when the product lookup fails. In that case the
                    ' nominal comes only from get_nominalcodeToUse or stays empty, and the tax
                    ' code stays 0.
                    doWeHaveAnItemToInsert = True
                End If

            Case StringTable.GetString(-54429664)
                theAmountSold = 0
                ' Haulage is a single line with quantity 1 and the price as its unit price. The
                ' text defaults to "Carriage" unless HaulageDescription is non-blank. The nominal
                ' and tax code come from the product in the haulage setting.
                If Me.haulage_price <> 0 Then
                    If Decimal.TryParse(Me.haulage_price, theAmountSold) = True Then
                        theQty = 1
                        theDescription = "Carriage"
                        If Me.HaulageDescription IsNot Nothing AndAlso _
                            Me.HaulageDescription.Trim <> String.Empty Then

                            theDescription = Me.HaulageDescription
                        End If

                        theProductCodeToUseForHaulage = Settings.getValue(Haulage_to_Sage_product_code).Trim
                        Dim oProduct As ProductCode = _
                            Globals.Database.GetRecord(Of ProductCode)(ProductCode.indx_STOCK_CODE, theProductCodeToUseForHaulage)

                        If oProduct IsNot Nothing AndAlso
                            oProduct.STOCK_CODE IsNot Nothing Then
                            theAcNomToUseForHaulage = oProduct.NOMINAL_CODE
                            theTaxCodeToUseForHaulage = oProduct.TAX_CODE
                        End If
                    End If
                    theUnitOfSale = StringTable.GetString(-54304368)
                End If
                ' Only a positive price with a product code yields a line. A negative haulage
                ' price passes validation but adds nothing.
                If theAmountSold > 0 And
                    theProductCodeToUseForHaulage <> String.Empty Then

                    doWeHaveAnItemToInsert = True

                End If

            Case StringTable.GetString(-54429672)
                theAmountSold = 0
                ' The surcharge follows the same pattern as haulage, with the surcharge setting's
                ' product and "Surcharge" as the default text. Again only a positive amount
                ' becomes a line.
                If Me.Surcharge_Applied <> 0 Then

                    theAmountSold = Me.Surcharge_Applied
                    theQty = 1
                    theDescription = "Surcharge"
                    If Me.SurchargeDescription IsNot Nothing AndAlso _
                        Me.SurchargeDescription.Trim <> String.Empty Then

                        theDescription = Me.SurchargeDescription
                    End If

                    theProductCodeToUseForHaulage = Settings.getValue(app47_Surcharge_Applied).Trim
                    Dim oProduct As ProductCode = _
                        Globals.Database.GetRecord(Of ProductCode)(ProductCode.indx_STOCK_CODE, theProductCodeToUseForHaulage)

                    If oProduct IsNot Nothing AndAlso
                        oProduct.STOCK_CODE IsNot Nothing Then
                        theAcNomToUseForHaulage = oProduct.NOMINAL_CODE
                        theTaxCodeToUseForHaulage = oProduct.TAX_CODE
                    End If

                    theUnitOfSale = StringTable.GetString(-54429530)

                End If
                If theAmountSold > 0 And
                    theProductCodeToUseForHaulage <> String.Empty Then

                    doWeHaveAnItemToInsert = True

                End If

            ' These two free-text lines go on the primary invoice only. They carry the description
            ' stock code with zero price and quantity, and they keep the record-date job
            ' reference.
            Case StringTable.GetString(-54429242)
                theDescription = Me.InsertDescriptionLine.Trim
                If theDescription <> String.Empty Then
                    'Quantity has to be set in the line_items record even if the amount is zero.
                    theAmountSold = 0
                    theQty = 0
                    theProductCodeToUseForHaulage = StringTable.GetString(-54300198)
                    doWeHaveAnItemToInsert = True
                End If

            Case StringTable.GetString(-54429647)
                theDescription = Me.Insert2ndDescriptionLine.Trim
                If theDescription <> String.Empty Then
                    'Quantity has to be set in the line_items record even if the amount is zero.
                    theAmountSold = 0
                    theQty = 0
                    theProductCodeToUseForHaulage = StringTable.GetString(-54300198)
                    doWeHaveAnItemToInsert = True
                End If

        End Select

        If doWeHaveAnItemToInsert = True Then
            Dim theLineItem As New LineItem

            theLineItem.STOCK_CODE = theProductCodeToUseForHaulage
            theLineItem.DESCRIPTION = theDescription
            theLineItem.UNIT_PRICE = theAmountSold
            theLineItem.QTY_ORDER = theQty
            ' Math.Max keeps the stored tax code at 0 or above. taxCodeIsOverridden marks the
            ' chosen code as fixed for this line.
            theLineItem.TAX_CODE = Math.Max(theTaxCodeToUseForHaulage, 0)
            theLineItem.taxCodeIsOverridden = True
            theLineItem.TAX_FLAG = 1

            ' All four net fields hold price times quantity; for example, 12.5 × 24.5 = 306.25.
            ' Description and message lines have 0 in both, so they add nothing to
            ' getDocumentTotal.
            theLineItem.NET_AMOUNT = theLineItem.UNIT_PRICE * theLineItem.QTY_ORDER
            theLineItem.FULL_NET_AMOUNT = theLineItem.NET_AMOUNT
            theLineItem.BASE_FULL_NET = theLineItem.NET_AMOUNT
            theLineItem.BASE_NET = theLineItem.NET_AMOUNT
            theLineItem.TAX_RATE = TaxFunctions.TaxCode.getTaxCodeFromList(CStr(theLineItem.TAX_CODE)).RATE
            ' COMMENT_1 identifies the contributing day record, and
            ' removeChangedLineItemsFromIbFromDb matches on this exact text.
            theLineItem.COMMENT_1 = Me.day_record_id.ToString

            theLineItem.COMMENT_2 = getFormattedDateForDB(String.Empty).ToString(StringTable.GetString(-54429549))

            ' A party that overrides product nominals supplies its default nominal. Otherwise the
            ' product's nominal chosen above is used.
            theLineItem.NOMINAL_CODE = If(get_nominalcodeToUse(c) = String.Empty, _
                                          theAcNomToUseForHaulage, _
                                          get_nominalcodeToUse(c))
            theLineItem.UNIT_OF_SALE = theUnitOfSale.ToLower
            theLineItem.JOB_REFERENCE = theJobRef

            line_items.Add(theLineItem)
        End If

        Return line_items

    End Function

    ''' <summary>
    ''' Drops the first character and parses the rest as an integer. For example, "T9" gives 9,
    ''' while "9", "TX" and Nothing give -1. VB compares Nothing equal to String.Empty, so Trim is
    ''' never called on Nothing.
    ''' </summary>
    Private Shared Function get_taxCodeIfNotNull(ByVal theTaxCode As String) As Integer
        Dim theDefaultTaxCode As Integer = -1
        Dim theParsedTaxCode As Integer
        If theTaxCode <> String.Empty AndAlso theTaxCode.Trim.Length > 1 AndAlso _
            Integer.TryParse(theTaxCode.ToString.Trim.Substring(1, theTaxCode.ToString.Trim.Length - 1), theParsedTaxCode) Then

            theDefaultTaxCode = theParsedTaxCode

        End If

        Return theDefaultTaxCode
    End Function

    ''' <summary>
    ''' Creates the body of the document request with its ledger document and the customer or supplier details.
    ''' </summary>
    ''' <param name="c">the document to create. (supplier, customer)</param>
    ''' <returns>the document request</returns>
    Private Function generateCreateSageDocument(ByVal c As DocumentToCreate) As DocumentCreationRequest
        Dim theDocumentSkeleton As New DocumentCreationRequest
        theDocumentSkeleton.DocumentType2 = c
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "now running generateCreateSageDocument with " & [Enum].GetName(GetType(DocumentToCreate), c), 17535US, 0S, 0)

        Dim thisQuantity = Convert.ToDecimal(Me.quantity)
        theDocumentSkeleton.Payload = StringTable.GetString(-54429599)

        'First define the document type, customer or supplier and the entity name.
        Select Case c
            Case DocumentToCreate.PrimaryCustomerInvoice
                theDocumentSkeleton.LinkedLedgerDocument2 = New SalesInvoiceFunctions.Invoice
                theDocumentSkeleton.LinkedLedgerDocument2().documentType = SageDocumentType.INVOICE
                theDocumentSkeleton.LinkedLedgerDocument2().theInvoiceType = InvoiceType.SalesInvoice
                theDocumentSkeleton.Number2 = Me.Customer_Invoice_Account
                theDocumentSkeleton.Reference2 = Me.Customer_Invoice_Date_Option
                theDocumentSkeleton.Notes2 = Me.Customer_Invoice_Type.Trim
                ' Loading the customer here also fills the cache used by the override helpers.
                ' This call must precede getLineItems for the same document type.
                SetPrimaryCustomer(Globals.Database.GetRecord(Of Customer)(CustomerFunctions.Customer.indx_CUSTOMER_CODE, theDocumentSkeleton.Number2()))
                If Me.GetPrimaryCustomer() IsNot Nothing Then
                    theDocumentSkeleton.LinkedLedgerDocument2().NAME = Me.GetPrimaryCustomer().NAME
                    theDocumentSkeleton.LinkedLedgerDocument2().DEF_TAX_CODE = Me.GetPrimaryCustomer().DEF_TAX_CODE
                    theDocumentSkeleton.LinkedLedgerDocument2().ADDRESS_1 = Me.GetPrimaryCustomer().ADDRESS_1
                    theDocumentSkeleton.LinkedLedgerDocument2().ADDRESS_2 = Me.GetPrimaryCustomer().ADDRESS_2
                    theDocumentSkeleton.LinkedLedgerDocument2().ADDRESS_3 = Me.GetPrimaryCustomer().ADDRESS_3
                    theDocumentSkeleton.LinkedLedgerDocument2().ADDRESS_4 = Me.GetPrimaryCustomer().ADDRESS_4
                    theDocumentSkeleton.LinkedLedgerDocument2().ADDRESS_5 = Me.GetPrimaryCustomer().ADDRESS_5
                    ' The delivery name and address copy the account's own name and address.
                    theDocumentSkeleton.LinkedLedgerDocument2().DELIVERY_NAME = Me.GetPrimaryCustomer().NAME
                    theDocumentSkeleton.LinkedLedgerDocument2().DEL_ADDRESS_1 = Me.GetPrimaryCustomer().ADDRESS_1
                    theDocumentSkeleton.LinkedLedgerDocument2().DEL_ADDRESS_2 = Me.GetPrimaryCustomer().ADDRESS_2
                    theDocumentSkeleton.LinkedLedgerDocument2().DEL_ADDRESS_3 = Me.GetPrimaryCustomer().ADDRESS_3
                    theDocumentSkeleton.LinkedLedgerDocument2().DEL_ADDRESS_4 = Me.GetPrimaryCustomer().ADDRESS_4
                    theDocumentSkeleton.LinkedLedgerDocument2().DEL_ADDRESS_5 = Me.GetPrimaryCustomer().ADDRESS_5
                    theDocumentSkeleton.LinkedLedgerDocument2().GLOBAL_NOM_CODE = Me.GetPrimaryCustomer().DEF_NOM_CODE
                    theDocumentSkeleton.LinkedLedgerDocument2().CUST_TEL_NUMBER = Me.GetPrimaryCustomer().TELEPHONE
                    theDocumentSkeleton.LinkedLedgerDocument2().CONTACT_NAME = Me.GetPrimaryCustomer().CONTACT_NAME
                    theDocumentSkeleton.LinkedLedgerDocument2().GLOBAL_NOM_CODE = Me.GetPrimaryCustomer().DEF_NOM_CODE
                    theDocumentSkeleton.LinkedLedgerDocument2().TAKEN_BY = "app47"
                End If
                theDocumentSkeleton.LinkedLedgerDocument2().CUST_ORDER_NUMBER = Me.Customer_PO_Number

                If Me.Customer_Sold_Per IsNot Nothing AndAlso Me.Customer_Sold_Per.Trim.ToUpper = KG Then
                    Dim t = Me.weight_net / 1000
                End If

                ' Customer2 and Supplier2 carry the separate-invoice and date options on the
                ' request. CreateNewDocument may replace Customer2 when the found document is
                ' already posted.
                theDocumentSkeleton.Customer2 = Me.Customer_Create_Separate_Invoice
                theDocumentSkeleton.Supplier2 = Me.Customer_Invoice_Date_Option
                ' Total2 is set when haulage or a surcharge is present; this happens only on the
                ' primary invoice request.
                If Me.haulage_price <> 0 Then
                    theDocumentSkeleton.Total2 = True
                End If
                If Me.Surcharge_Applied <> 0 Then
                    theDocumentSkeleton.Total2 = True
                End If
            Case DocumentToCreate.SecondaryCustomerInvoice
                theDocumentSkeleton.LinkedLedgerDocument2 = New SalesInvoiceFunctions.Invoice
                theDocumentSkeleton.LinkedLedgerDocument2().documentType = SageDocumentType.INVOICE
                theDocumentSkeleton.LinkedLedgerDocument2().theInvoiceType = InvoiceType.SalesInvoice
                theDocumentSkeleton.Number2 = Me.Recipient_Invoice_Account
                theDocumentSkeleton.Reference2 = Me.Recipient_Invoice_Date_Option
                theDocumentSkeleton.Notes2 = Me.Recipient_Invoice_Type.Trim
                SetSecondaryCustomer(Globals.Database.GetRecord(Of Customer)(CustomerFunctions.Customer.indx_CUSTOMER_CODE, theDocumentSkeleton.Number2()))
                If Me.GetSecondaryCustomer() IsNot Nothing Then
                    theDocumentSkeleton.LinkedLedgerDocument2().NAME = Me.GetSecondaryCustomer().NAME
                    theDocumentSkeleton.LinkedLedgerDocument2().DEF_TAX_CODE = Me.GetSecondaryCustomer().DEF_TAX_CODE
                    theDocumentSkeleton.LinkedLedgerDocument2().ADDRESS_1 = Me.GetSecondaryCustomer().ADDRESS_1
                    theDocumentSkeleton.LinkedLedgerDocument2().ADDRESS_2 = Me.GetSecondaryCustomer().ADDRESS_2
                    theDocumentSkeleton.LinkedLedgerDocument2().ADDRESS_3 = Me.GetSecondaryCustomer().ADDRESS_3
                    theDocumentSkeleton.LinkedLedgerDocument2().ADDRESS_4 = Me.GetSecondaryCustomer().ADDRESS_4
                    theDocumentSkeleton.LinkedLedgerDocument2().ADDRESS_5 = Me.GetSecondaryCustomer().ADDRESS_5
                    theDocumentSkeleton.LinkedLedgerDocument2().DELIVERY_NAME = Me.GetSecondaryCustomer().NAME
                    theDocumentSkeleton.LinkedLedgerDocument2().DEL_ADDRESS_1 = Me.GetSecondaryCustomer().ADDRESS_1
                    theDocumentSkeleton.LinkedLedgerDocument2().DEL_ADDRESS_2 = Me.GetSecondaryCustomer().ADDRESS_2
                    theDocumentSkeleton.LinkedLedgerDocument2().DEL_ADDRESS_3 = Me.GetSecondaryCustomer().ADDRESS_3
                    theDocumentSkeleton.LinkedLedgerDocument2().DEL_ADDRESS_4 = Me.GetSecondaryCustomer().ADDRESS_4
                    theDocumentSkeleton.LinkedLedgerDocument2().DEL_ADDRESS_5 = Me.GetSecondaryCustomer().ADDRESS_5
                    theDocumentSkeleton.LinkedLedgerDocument2().GLOBAL_NOM_CODE = Me.GetSecondaryCustomer().DEF_NOM_CODE
                    theDocumentSkeleton.LinkedLedgerDocument2().CUST_TEL_NUMBER = Me.GetSecondaryCustomer().TELEPHONE
                    theDocumentSkeleton.LinkedLedgerDocument2().CONTACT_NAME = Me.GetSecondaryCustomer().CONTACT_NAME
                    theDocumentSkeleton.LinkedLedgerDocument2().GLOBAL_NOM_CODE = Me.GetSecondaryCustomer().DEF_NOM_CODE
                    theDocumentSkeleton.LinkedLedgerDocument2().TAKEN_BY = "app47"
                End If
                theDocumentSkeleton.LinkedLedgerDocument2().CUST_ORDER_NUMBER = Me.Recipient_PO_Number

                If Me.Recipient_Sold_Per IsNot Nothing AndAlso Me.Recipient_Sold_Per.Trim.ToUpper = KG Then
                    Dim t = Me.weight_net / 1000
                End If

                theDocumentSkeleton.Customer2 = Me.Recipient_Create_Separate_Invoice
                theDocumentSkeleton.Supplier2 = Me.Recipient_Invoice_Date_Option
            Case DocumentToCreate.PurchaseOrder
                theDocumentSkeleton.LinkedLedgerDocument2 = New PurchaseOrderFunctions.PurchaseOrder
                theDocumentSkeleton.LinkedLedgerDocument2().documentType = SageDocumentType.PURCHASE_ORDER
                theDocumentSkeleton.Number2 = Me.Customer_SelfBill_Account
                theDocumentSkeleton.Reference2 = Me.Customer_Invoice_Date_Option
                theDocumentSkeleton.Notes2 = Me.Customer_Invoice_Type.Trim
                Me.SetSupplier(Globals.Database.GetRecord(Of SupplierCode)(SupplierCode.indx_SUPP_CODE, theDocumentSkeleton.Number2()))
                If Me.GetSupplier() IsNot Nothing Then
                    theDocumentSkeleton.LinkedLedgerDocument2().NAME = Me.GetSupplier().NAME
                    theDocumentSkeleton.LinkedLedgerDocument2().DEF_TAX_CODE = Me.GetSupplier().DEF_TAX_CODE
                    theDocumentSkeleton.LinkedLedgerDocument2().ADDRESS_1 = Me.GetSupplier().ADDRESS_1
                    theDocumentSkeleton.LinkedLedgerDocument2().ADDRESS_2 = Me.GetSupplier().ADDRESS_2
                    theDocumentSkeleton.LinkedLedgerDocument2().ADDRESS_3 = Me.GetSupplier().ADDRESS_3
                    theDocumentSkeleton.LinkedLedgerDocument2().ADDRESS_4 = Me.GetSupplier().ADDRESS_4
                    theDocumentSkeleton.LinkedLedgerDocument2().ADDRESS_5 = Me.GetSupplier().ADDRESS_5
                    theDocumentSkeleton.LinkedLedgerDocument2().DELIVERY_NAME = Me.GetSupplier().NAME
                    theDocumentSkeleton.LinkedLedgerDocument2().DEL_ADDRESS_1 = Me.GetSupplier().ADDRESS_1
                    theDocumentSkeleton.LinkedLedgerDocument2().DEL_ADDRESS_2 = Me.GetSupplier().ADDRESS_2
                    theDocumentSkeleton.LinkedLedgerDocument2().DEL_ADDRESS_3 = Me.GetSupplier().ADDRESS_3
                    theDocumentSkeleton.LinkedLedgerDocument2().DEL_ADDRESS_4 = Me.GetSupplier().ADDRESS_4
                    theDocumentSkeleton.LinkedLedgerDocument2().DEL_ADDRESS_5 = Me.GetSupplier().ADDRESS_5
                    theDocumentSkeleton.LinkedLedgerDocument2().GLOBAL_NOM_CODE = Me.GetSupplier().DEF_NOM_CODE
                    theDocumentSkeleton.LinkedLedgerDocument2().PAYMENT_TYPE = Me.GetSupplier().PAYMENT_TYPE
                    theDocumentSkeleton.LinkedLedgerDocument2().SUPP_TEL_NUMBER = Me.GetSupplier().TELEPHONE
                    theDocumentSkeleton.LinkedLedgerDocument2().CONTACT_NAME = Me.GetSupplier().CONTACT_NAME
                    theDocumentSkeleton.LinkedLedgerDocument2().GLOBAL_NOM_CODE = Me.GetSupplier().DEF_NOM_CODE
                    theDocumentSkeleton.LinkedLedgerDocument2().TAKEN_BY = "app47"
                End If
                ' The purchase order gets empty supplier and customer order numbers, matching the
                ' empty PO number getDocumentEntity uses for this type.
                theDocumentSkeleton.LinkedLedgerDocument2().SUPP_ORDER_NUMBER = String.Empty
                theDocumentSkeleton.LinkedLedgerDocument2().CUST_ORDER_NUMBER = theDocumentSkeleton.LinkedLedgerDocument2().SUPP_ORDER_NUMBER

                If Me.Customer_Rebated_Per IsNot Nothing AndAlso Me.Customer_Rebated_Per.Trim.ToUpper = KG Then
                    Dim t = Me.weight_net / 1000
                End If

                theDocumentSkeleton.Customer2 = Me.Customer_Create_Separate_Invoice
                theDocumentSkeleton.Supplier2 = Me.Customer_Invoice_Date_Option

        End Select

        Return theDocumentSkeleton
    End Function

    ''' <summary>
    ''' Returns the party's default tax code when that party overrides product tax, and -1
    ''' otherwise. It also returns -1 when the cache is empty because generateCreateSageDocument has
    ''' not run for this type.
    ''' </summary>
    Private Function override_Tax_Code_on_Document(ByVal c As DocumentToCreate) As Short
        Dim tax_codeTo_use As Short = -1
        Select Case c
            Case DocumentToCreate.PrimaryCustomerInvoice
                If Me.GetPrimaryCustomer() IsNot Nothing AndAlso _
                    Me.GetPrimaryCustomer().OVERRIDE_PRODUCT_TAX <> 0 Then

                    tax_codeTo_use = Me.GetPrimaryCustomer().DEF_TAX_CODE
                End If
            Case DocumentToCreate.SecondaryCustomerInvoice
                If Me.GetSecondaryCustomer() IsNot Nothing AndAlso _
                    Me.GetSecondaryCustomer().OVERRIDE_PRODUCT_TAX <> 0 Then

                    tax_codeTo_use = Me.GetSecondaryCustomer().DEF_TAX_CODE
                End If
            Case DocumentToCreate.PurchaseOrder
                If Me.GetSupplier() IsNot Nothing AndAlso _
                    Me.GetSupplier().OVERRIDE_PRODUCT_TAX <> 0 Then

                    tax_codeTo_use = Me.GetSupplier().DEF_TAX_CODE
                End If
        End Select

        Return tax_codeTo_use
    End Function

    ''' <summary>
    ''' Returns the party's default nominal code when it overrides product nominals. An empty string
    ''' tells getSingleInvoiceChanges to use the product's nominal.
    ''' </summary>
    Private Function get_nominalcodeToUse(ByVal c As DocumentToCreate) As String
        Dim nominal_codeToUse As String = String.Empty
        Select Case c
            Case DocumentToCreate.PrimaryCustomerInvoice
                If Me.GetPrimaryCustomer() IsNot Nothing AndAlso _
                    Me.GetPrimaryCustomer().OVERRIDE_PRODUCT_NOMINAL <> 0 Then

                    nominal_codeToUse = Me.GetPrimaryCustomer().DEF_NOM_CODE
                End If
            Case DocumentToCreate.SecondaryCustomerInvoice
                If Me.GetSecondaryCustomer() IsNot Nothing AndAlso _
                    Me.GetSecondaryCustomer().OVERRIDE_PRODUCT_NOMINAL <> 0 Then

                    nominal_codeToUse = Me.GetSecondaryCustomer().DEF_NOM_CODE
                End If
            Case DocumentToCreate.PurchaseOrder
                If Me.GetSupplier() IsNot Nothing AndAlso _
                    Me.GetSupplier().OVERRIDE_PRODUCT_NOMINAL <> 0 Then

                    nominal_codeToUse = Me.GetSupplier().DEF_NOM_CODE
                End If
        End Select

        Return nominal_codeToUse
    End Function

    ''' <summary>
    ''' The purchase order is priced from the rebate. Any DocumentToCreate value other than the
    ''' three handled throws FatalException.
    ''' </summary>
    Private Function getAmountSold(ByVal c As DocumentToCreate) As Decimal
        Dim amountSold As Decimal
        Select Case c
            Case DocumentToCreate.PrimaryCustomerInvoice
                amountSold = Me.Customer_Sold
            Case DocumentToCreate.SecondaryCustomerInvoice
                amountSold = Me.Recipient_Sold
            Case DocumentToCreate.PurchaseOrder
                amountSold = Me.Customer_Rebated
            Case Else
                Throw New FatalException("Document is not allowed: " & c)
        End Select
        Return amountSold
    End Function

    ''' <summary>
    ''' Purchase orders never show zero-value lines. The invoices follow their party's non-zero
    ''' flag.
    ''' </summary>
    Private Function Should_Show_Zero_Qty(ByVal c As DocumentToCreate) As Boolean
        Dim showZeroValue As Boolean = False
        Select Case c
            Case DocumentToCreate.PrimaryCustomerInvoice
                If Me.Customer_show_zero_value_lines <> 0 Then
                    showZeroValue = True
                End If
            Case DocumentToCreate.SecondaryCustomerInvoice
                If Me.Recipient_show_zero_value_lines <> 0 Then
                    showZeroValue = True
                End If
            Case DocumentToCreate.PurchaseOrder
        End Select
        Return showZeroValue
    End Function

    ''' <summary>
    ''' Looks up the saved document that matches this record's grouping parameters.
    ''' </summary>
    ''' <param name="c">the document request: customer, supplier, etc.</param>
    ''' <returns>the status of the document found</returns>
    Private Function getDocumentEntity(ByVal c As DocumentCreationRequest) As Object
        ' Builds a seven-part grouping key and looks up the open document matching it. The key is
        ' the table name, account, PO number, separate-invoice option, date option, grouping date
        ' and invoice type. Records with equal keys share a document.
        Dim theAcountRef, theCreateSeparateInvoiceParameter, aInvoiceDateOption, theDocumentSubType, thePo_Number As String
        Dim entityData As New DocumentStatus
        theAcountRef = Nothing
        theCreateSeparateInvoiceParameter = Nothing
        aInvoiceDateOption = Nothing
        theDocumentSubType = Nothing
        thePo_Number = String.Empty

        Select Case c.DocumentType2()
            Case DocumentToCreate.PrimaryCustomerInvoice
                theAcountRef = Me.Customer_Invoice_Account
                thePo_Number = Me.Customer_PO_Number
                theCreateSeparateInvoiceParameter = Me.Customer_Create_Separate_Invoice
                aInvoiceDateOption = Me.Customer_Invoice_Date_Option
                theDocumentSubType = Me.Customer_Invoice_Type
            Case DocumentToCreate.SecondaryCustomerInvoice
                theAcountRef = Me.Recipient_Invoice_Account
                thePo_Number = Me.Recipient_PO_Number
                theCreateSeparateInvoiceParameter = Me.Recipient_Create_Separate_Invoice
                aInvoiceDateOption = Me.Recipient_Invoice_Date_Option
                theDocumentSubType = Me.Recipient_Invoice_Type.Trim
            Case DocumentToCreate.PurchaseOrder
                theAcountRef = Me.Customer_SelfBill_Account
                thePo_Number = String.Empty
                theCreateSeparateInvoiceParameter = Me.Customer_Create_Separate_Invoice
                aInvoiceDateOption = Me.Customer_Invoice_Date_Option
                theDocumentSubType = Me.Customer_Invoice_Type
        End Select

        'Retrieve it from the db
        Dim dt As DataTable
        ' The grouping date is formatted for the database, so two deliveries that map to the same
        ' Friday, for example, produce the same key and join one document.
        Dim theIbDateToBeProcessed As String = Convert.ToDateTime(get_DateToBeProcessed(c.DocumentType2())).ToString(MySQL_DB_DATE_FORMAT)
        Dim theRowCount As Integer
        Dim theTableName As String = _documentTableNames(c.DocumentType2())
        Dim theSql As String = StringTable.GetString(-54429904)
        Dim theList As List(Of Object) = New List(Of Object) From {
            theTableName,
            theAcountRef,
            thePo_Number,
            theCreateSeparateInvoiceParameter,
            aInvoiceDateOption,
            theIbDateToBeProcessed,
            theDocumentSubType
        }
        dt = Globals.Gateway.ExecuteQuery(theSql, theList, 0)

        theRowCount = dt.Rows.Count
        ' No row leaves the status not found with number 0. One row gives its id and posted flag.
        ' More than one row is ambiguous and throws FatalException with the whole key in the
        ' message.
        Select Case theRowCount
            Case 0
            Case 1
                entityData.SetFound(True)
                entityData.SetRecordNumber(CInt(dt.Rows(0).Item("id")))
                entityData.SetPostedFlag(CShort(dt.Rows(0).Item(StringTable.GetString(-54429716))))
            Case Else
                Throw New FatalException(StringTable.GetString(-54429733) & c.DocumentType2() _
                                         & StringTable.GetString(-54430182) & theAcountRef _
                                         & StringTable.GetString(-54430205) & thePo_Number _
                                         & StringTable.GetString(-54430104) & theCreateSeparateInvoiceParameter _
                                         & StringTable.GetString(-54430127) & aInvoiceDateOption _
                                         & StringTable.GetString(-54430139) & theIbDateToBeProcessed _
                                         & StringTable.GetString(-54430038) & theDocumentSubType)
        End Select

        'Return our candidate entity found.
        Return entityData
    End Function

    ''' <summary>
    ''' Depending on what the type of document is we're creating: primary invoice, secondary invoice
    ''' or supplier self_bill_invoice, we work out the invoice date from the invoice date option.
    ''' </summary>
    ''' <param name="c">the particular document to work out the date for</param>
    ''' <returns>the invoice date</returns>
    Private Function get_DateToBeProcessed(ByVal c As DocumentToCreate) As DateTime
        ' Starts from the record date and moves it forward or to a month end according to the
        ' type's date option. The override dates are applied afterwards.
        Dim theDaysToAdd As Integer
        Dim theDateToBeProcessed As DateTime = getFormattedDateForDB(String.Empty)
        Dim theInvoiceDateOption As String = String.Empty
        Select Case c
            Case DocumentToCreate.PrimaryCustomerInvoice
                theInvoiceDateOption = Customer_Invoice_Date_Option
            Case DocumentToCreate.SecondaryCustomerInvoice
                theInvoiceDateOption = Recipient_Invoice_Date_Option
            Case DocumentToCreate.PurchaseOrder
                theInvoiceDateOption = Customer_Invoice_Date_Option
        End Select

        Dim theDayOfWeek As Integer = theDateToBeProcessed.DayOfWeek

        'We know the difference to add to the day to get to the day of the week we're looking for,
        'e.g. Friday = 5 and the record_date day of the week = 2, then the difference = 3.
        Select Case theInvoiceDateOption.ToUpper
            Case FRIDAY
                ' The negative case wraps to the next week. For example, a Saturday record (6)
                ' gives -1 + 7 = 6, moving it to the following Friday; a record already on a
                ' Friday gets 0.
                theDaysToAdd = 5 - theDayOfWeek
                If theDaysToAdd < 0 Then
                    theDaysToAdd += 7
                End If
                theDateToBeProcessed = theDateToBeProcessed.AddDays(theDaysToAdd)
            Case SATURDAY
                theDaysToAdd = 6 - theDayOfWeek
                If theDaysToAdd < 0 Then
                    theDaysToAdd += 7
                End If
                theDateToBeProcessed = theDateToBeProcessed.AddDays(theDaysToAdd)
            Case SUNDAY
                ' Sunday is day 0, so every other day wraps forward. For example, a Wednesday (3)
                ' gives -3 + 7 = 4.
                theDaysToAdd = 0 - theDayOfWeek
                If theDaysToAdd < 0 Then
                    theDaysToAdd += 7
                End If
                theDateToBeProcessed = theDateToBeProcessed.AddDays(theDaysToAdd)
            Case MONTH
                ' Here theDaysToAdd holds the month length, so the result is the month's last day.
                ' For example, a 30-day month gives day 30, and the time of day is dropped.
                theDaysToAdd = DateTime.DaysInMonth(theDateToBeProcessed.Year, theDateToBeProcessed.Month)
                theDateToBeProcessed = New DateTime(theDateToBeProcessed.Year, theDateToBeProcessed.Month, theDaysToAdd)
            Case FULL_MONTH
                theDaysToAdd = DateTime.DaysInMonth(theDateToBeProcessed.Year, theDateToBeProcessed.Month)
                theDateToBeProcessed = New DateTime(theDateToBeProcessed.Year, theDateToBeProcessed.Month, theDaysToAdd)
                ' FULL_MONTH steps back from the last day to the last Saturday on or before it.
                ' For example, a month ending on a Tuesday steps back three days.
                While theDateToBeProcessed.DayOfWeek <> DayOfWeek.Saturday
                    theDateToBeProcessed = theDateToBeProcessed.AddDays(-1)
                End While
            Case StringTable.GetString(-54429985), DONT_DO_AUTO_INVOICING
                'The record_date is used as it is.
            Case Else
                ' Any other option groups by the current time rather than by the record date.
                theDateToBeProcessed = Now()
        End Select

        'We allow two options: to override the Customer_invoice_date or
        'Recipient_invoice_date.
        If c <> DocumentToCreate.SecondaryCustomerInvoice AndAlso _
        Me.OverrideInvoiceDateRuleTo IsNot Nothing AndAlso _
        Me.OverrideInvoiceDateRuleTo.Trim <> String.Empty AndAlso _
        isValidDate(Me.OverrideInvoiceDateRuleTo.ToString.Trim) Then

            ' The override text is parsed by getFormattedDateForDB, so it is read as a whole OLE
            ' day number if it is one, and as date text otherwise.
            theDateToBeProcessed = getFormattedDateForDB(Me.OverrideInvoiceDateRuleTo.ToString.Trim)

        End If

        If c = DocumentToCreate.SecondaryCustomerInvoice AndAlso _
        Me.OverrideRecipientInvoiceDateRuleTo IsNot Nothing AndAlso _
        Me.OverrideRecipientInvoiceDateRuleTo.Trim <> String.Empty AndAlso _
        isValidDate(Me.OverrideRecipientInvoiceDateRuleTo.Trim) Then

            theDateToBeProcessed = getFormattedDateForDB(Me.OverrideRecipientInvoiceDateRuleTo.Trim)

        End If

        Return theDateToBeProcessed
    End Function

    ''' <summary>
    ''' Populates the LedgerDocument with the invoice date and number and then creates or updates it.
    ''' </summary>
    ''' <param name="i">invoice or order number to use</param>
    ''' <param name="c">Document type: Primary Customer Invoice, Secondary Customer Invoice etc</param>
    ''' <param name="m">the ledger document</param>
    ''' <param name="n">whether zero value lines are shown</param>
    Private Sub populateLedgerDocument(ByVal i As Integer,
                                       ByVal c As DocumentToCreate,
                                       ByVal m As LedgerDocument,
                                       ByVal n As Boolean)
        ' i is the found document number, or 0 when a new document must be made. n is the
        ' zero-line flag passed on to insertOrUpdateLedgerDocumentForDelivery.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "now running populateLedgerDocument " _
            & i & " " & [Enum].GetName(GetType(DocumentToCreate), c) & " ", 17536US, 0S, 0)

        ' The invoice date is the grouping date used in getDocumentEntity, so the document's date
        ' matches its key.
        m.INVOICE_DATE = get_DateToBeProcessed(c)

        Dim entityName As String = m.NAME
        Select Case c
            Case DocumentToCreate.PrimaryCustomerInvoice

                ' With the edit flag at 1, the invoice type is appended to the name sent with the
                ' document; for example, "North Yard" with type "B" becomes "North Yard-B". The
                ' purchase order follows the customer's edit flag.
                If Me.EditCustomerName = 1 AndAlso Me.Customer_Invoice_Type.Trim <> String.Empty Then
                    m.NAME &= "-" & Me.Customer_Invoice_Type.Trim
                End If

                m.INVOICE_NUMBER_FOR_INVOICES = i
            Case DocumentToCreate.SecondaryCustomerInvoice
                If EditRecipientName = 1 AndAlso Me.Recipient_Invoice_Type.Trim <> String.Empty Then
                    m.NAME &= "-" & Me.Recipient_Invoice_Type.Trim
                End If

                m.INVOICE_NUMBER_FOR_INVOICES = i
            Case DocumentToCreate.PurchaseOrder
                If EditCustomerName = 1 AndAlso Me.Customer_Invoice_Type.Trim <> String.Empty Then
                    m.NAME &= "-" & Me.Customer_Invoice_Type.Trim
                End If
                'Do the same for the purchase-order
                m.ORDER_NUMBER = i
                m.ORDER_DATE = m.INVOICE_DATE
        End Select
        ' The original name is restored after the write, so a later call with the same ledger
        ' document does not append the type twice.
        Me.insertOrUpdateLedgerDocumentForDelivery(m, n)
        'Set this back in case it's not the only ledger document in this run
        m.NAME = entityName
    End Sub

    ''' <summary>
    ''' Returns True when an existing document is left unwritten. A document with number above 0
    ''' whose total is 0, with zero lines not shown, is skipped. Otherwise a document with lines is
    ''' written when its total is positive or zero lines are shown, and then logged.
    ''' </summary>
    Private Function insertOrUpdateLedgerDocumentForDelivery(ByVal c As LedgerDocument, ByVal d As Boolean) As Boolean
        Dim isUnchanged As Boolean = False
        Select Case c.documentType
            Case SageDocumentType.INVOICE
                Dim theInvoice As SalesInvoiceFunctions.Invoice = c
                If c.INVOICE_NUMBER_FOR_INVOICES > 0 And (getDocumentTotal(c) = 0 And Not d) Then
                    isUnchanged = True
                ElseIf c.lineItems.Count > 0 And (getDocumentTotal(c) > 0 Or d) Then
                    theInvoice.createInvoice()
                    Me.LogLedgerDocument(theInvoice)
                End If
            Case SageDocumentType.PURCHASE_ORDER
                Dim thePurchaseOrder As PurchaseOrderFunctions.PurchaseOrder = c
                If thePurchaseOrder.ORDER_NUMBER > 0 And (getDocumentTotal(c) = 0 And Not d) Then
                    isUnchanged = True
                ElseIf c.lineItems.Count > 0 And (getDocumentTotal(c) > 0 Or d) Then
                    thePurchaseOrder.insertOrUpdatePo()
                    Me.LogLedgerDocument(thePurchaseOrder)
                End If
        End Select
        Return isUnchanged
    End Function

    ''' <summary>
    ''' Adds net plus tax over all lines. For example, lines of 100 + 20 and 50 + 10 give 180. An
    ''' empty line list gives 0.
    ''' </summary>
    Private Shared Function getDocumentTotal(ByVal c As LedgerDocument) As Decimal
        Dim theTotal As Decimal
        theTotal = 0
        For Each theLineItem As LineItem In c.lineItems
            theTotal = theTotal + (theLineItem.NET_AMOUNT + theLineItem.TAX_AMOUNT)
        Next
        Return theTotal
    End Function

End Class
