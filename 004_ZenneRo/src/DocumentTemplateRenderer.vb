''' <summary>
''' Turns a text template into HTML by finding a named section marker, reading the slash-separated
''' field list inside it, and replacing that whole section with a rendered table of a ledger
''' document's line items. ExpandTemplate first rewrites special tokens across the template, then
''' repeatedly calls ReplaceSection, which chains ExtractSection, ParseFieldList and
''' RenderLedgerBody and then fills currency placeholders in the rendered text. RenderLedgerBody
''' emits a header block, one row per line item through RenderLineItem, and footer rows whose width
''' comes from a checklist built with HasField. The parsed field list is the only state passed
''' between these steps, and it fixes column order for every row; RenderInvoiceLines applies the
''' same cell pattern to a single invoice header row.
''' </summary>
Friend NotInheritable Class DocumentTemplateRenderer

    Friend Shared Function ExpandTemplate(ByVal ledgerDocument As LedgerDocumentFunctions.LedgerDocument, ByVal setupData As SetupDataFunctions.SetupData, ByVal template As String) As String
        ' The special-token rewrite runs once over the whole template before any section work, so
        ' section markers are matched against the rewritten text rather than the raw input.
        Dim result As String = convertSpecialTokensFromPlainText(template)
        ' At most 20 passes run. Each pass hands the whole template to ReplaceSection, and the
        ' loop stops once the literal "{NormalLineItems}" text is gone. If a pass leaves that text
        ' in place, for example because ExtractSection finds no closing marker and ReplaceSection
        ' returns its input unchanged, all 20 passes run and the marker survives in the result.
        For iteration As Integer = 0 To 19
            If result.Contains("{NormalLineItems}") Then
                result = ReplaceSection(ledgerDocument, setupData, result, "NormalLineItems")
            Else
                Exit For
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Applies twelve fixed replacements from the string table in sequence. Each replacement works
    ''' on the output of the one before, so reordering them can change the result wherever one
    ''' replacement produces text that a later one searches for.
    ''' </summary>
    Private Shared Function convertSpecialTokensFromPlainText(ByVal str As String) As String
        str = str.Replace(StringTable.GetString(-54028704), StringTable.GetString(-54028715))
        str = str.Replace(StringTable.GetString(-54028650), StringTable.GetString(-54028558))
        str = str.Replace(StringTable.GetString(-54029023), StringTable.GetString(-54029049))
        str = str.Replace(StringTable.GetString(-54028882), StringTable.GetString(-54028908))
        str = str.Replace(StringTable.GetString(-54029275), StringTable.GetString(-54029310))
        str = str.Replace(StringTable.GetString(-54029171), StringTable.GetString(-54029084))
        str = str.Replace(StringTable.GetString(-54029477), StringTable.GetString(-54029503))
        str = str.Replace(StringTable.GetString(-54029363), StringTable.GetString(-54029782))
        str = str.Replace(StringTable.GetString(-54029664), StringTable.GetString(-54029573))
        str = str.Replace(StringTable.GetString(-54029971), StringTable.GetString(-54029997))
        str = str.Replace(StringTable.GetString(-54030276), StringTable.GetString(-54030307))
        str = str.Replace(StringTable.GetString(-54030096), StringTable.GetString(-54030133))
        Return str
    End Function

    Friend Shared Function ExtractSection(ByVal template As String, ByVal placeholderName As String) As String
        ' The opening marker searched for is a table prefix followed directly by placeholderName.
        Dim result As String = StringTable.GetString(-54392279) & placeholderName
        ' InStr is 1-based and returns 0 on a miss, so subtracting 1 gives a 0-based start and
        ' turns a miss into -1. That case throws a RecoverableException with no message, which
        ' ReplaceSection catches.
        Dim startIndex As Integer = InStr(template, result) - 1
        If startIndex < 0 Then
            Throw New AdvantageCommonCode.RecoverableException()
        End If
        ' The closing search starts at the opening marker's own 1-based position, so a closing
        ' marker earlier in the template is ignored. A missing closing marker throws with a
        ' message that names the placeholder.
        Dim endPosition As Integer = InStr(startIndex + 1, template, StringTable.GetString(-54318096))
        If endPosition <= 0 Then
            Throw New AdvantageCommonCode.RecoverableException(StringTable.GetString(-54104166) & placeholderName & StringTable.GetString(-54269460))
        End If
        ' Traced: an opening marker at 1-based position 5 gives startIndex 4. A closing marker at
        ' 1-based 20 gives length 16, so Substring(4, 16) covers 0-based 4 through 19, which
        ' includes the closing marker's first character.
        Dim length As Integer = endPosition - startIndex
        result = template.Substring(startIndex, length)
        Return result
    End Function

    ''' <summary>
    ''' Returns (label, field) pairs in template order, and that order later fixes column order in
    ''' every rendered row. ReplaceSection does not catch exceptions thrown here, so a malformed
    ''' segment propagates out of ReplaceSection and ExpandTemplate to their caller.
    ''' </summary>
    Friend Shared Function ParseFieldList(ByVal placeholderContents As String, ByVal placeholderName As String) As List(Of Tuple(Of String, String))
        Dim result As New List(Of Tuple(Of String, String))
        ' Removes every copy of the opening text, built as prefix, name and then the separator
        ' string, and every copy of the closing text. This leaves only the field specification.
        placeholderContents = placeholderContents.Replace(StringTable.GetString(-54392279) & placeholderName & StringTable.GetString(-54392287), String.Empty)
        placeholderContents = placeholderContents.Replace(StringTable.GetString(-54318096), String.Empty)

        Dim parts As String()
        ' An empty segment, from "//" or a trailing "/", still yields an entry whose field name is
        ' an empty string.
        For Each token As String In placeholderContents.Split("/"c)
            If token.Contains(StringTable.GetString(-54392287)) Then
                parts = token.Split(":"c)
                ' A segment that contains the separator string must split on ":" into exactly two
                ' parts. "a:b" gives ("a", "b"), while "a:b:c" or a segment with no colon throws a
                ' RecoverableException that quotes the segment.
                If UBound(parts) <> 1 Then
                    Throw New AdvantageCommonCode.RecoverableException(StringTable.GetString(-54104094) & token & StringTable.GetString(-54104116))
                End If
                result.Add(New Tuple(Of String, String)(parts(0), parts(1)))
            Else
                ' Segments without the separator have no label, so Item1 is Nothing and the whole
                ' segment becomes the field name.
                result.Add(New Tuple(Of String, String)(Nothing, token))
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Linear search on Item2 only, the field name; labels are ignored. Returns False for an empty
    ''' list and stops at the first match, so duplicate fields count once.
    ''' </summary>
    Friend Shared Function HasField(ByVal distinctTokens As List(Of Tuple(Of String, String)), ByVal tokenName As String) As Boolean
        Dim result As Boolean = False

        For Each item As Tuple(Of String, String) In distinctTokens
            If item.Item2 = tokenName Then
                result = True
                Exit For
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Builds one table row for an invoice header, with one cell per parsed field in list order.
    ''' Every field opens and closes a cell even when its name matches no case, so the row is always
    ''' as wide as the field list.
    ''' </summary>
    Friend Shared Function RenderInvoiceLines(ByVal distinctTokens As List(Of Tuple(Of String, String)), ByVal header As HeaderData, ByVal invoice As SalesInvoiceFunctions.Invoice, ByVal reminderPattern As CreditControllerFunctions.ReminderPattern) As String
        Dim result As New Text.StringBuilder("<tr>")

        For Each token As Tuple(Of String, String) In distinctTokens
            ' The classification depends only on the field name, so a given field gets the same
            ' cell opening on every row.
            Dim tokenType As Integer = ValueClassifier.ClassifyValue(token.Item2)

            ' Each cell opening is assembled from a fixed start, a middle piece chosen by the
            ' classifier's result, and a fixed end. A result other than 0, 1 or 2 adds no middle
            ' piece.
            result.Append(StringTable.GetString(-54104546))
            Select Case tokenType
                Case 0
                    result.Append(StringTable.GetString(-54028344))
                Case 1
                    result.Append(StringTable.GetString(-54028347))
                Case 2
                    result.Append(StringTable.GetString(-54028752))
            End Select
            result.Append(StringTable.GetString(-54398730))

            Dim creditPrefix As String = String.Empty
            ' creditPrefix depends only on the header's transaction type, cast to TransactionTypes
            ' and looked up in SplitData.creditTransactionTypes. It is therefore the same for
            ' every cell of the row.
            If SplitData.creditTransactionTypes.Contains(CType(header.typeAsSdoInteger, TransactionFunctions.TransactionTypes)) Then
                creditPrefix = StringTable.GetString(-54104486)
            End If

            Select Case token.Item2
                Case StringTable.GetString(-54304274)
                    result.Append(header.ACCOUNT_REF)
                Case StringTable.GetString(-54296764)
                    ' The header date and the reminder date below share one table format string,
                    ' so changing it changes both.
                    result.Append(header.DATE.ToString(StringTable.GetString(-54383628)))
                Case StringTable.GetString(-54296655)
                    result.Append(header.INV_REF)
                Case StringTable.GetString(-54296696)
                    result.Append(header.DETAILS)
                Case StringTable.GetString(-54296585)
                    ' Adds the prefix, the raw currency SYMBOL and the gross foreign amount to two
                    ' decimals. For example, net 100 and tax 20 give the symbol followed by
                    ' 120.00, and FormatNumber applies the current culture's separators.
                    result.Append(creditPrefix & CurrencyFunctions.Currency.getCurrencyById(header.currencyId).SYMBOL & FormatNumber(header.FOREIGN_NET_AMOUNT + header.FOREIGN_TAX_AMOUNT, 2))
                Case StringTable.GetString(-54296616)
                    ' Same layout as the gross amount, but uses the outstanding foreign balance
                    ' instead of net plus tax.
                    result.Append(creditPrefix & CurrencyFunctions.Currency.getCurrencyById(header.currencyId).SYMBOL & FormatNumber(header.outstandingAmountForeign, 2))
                Case StringTable.GetString(-54296698)
                    Dim reminderDate As String = String.Empty
                    ' The reminder date stays empty for credit types. For other types it comes
                    ' from CreditControllerOperations.GetReminderDate, using the header and
                    ' reminderPattern.baseOn.
                    If Not SplitData.creditTransactionTypes.Contains(CType(header.typeAsSdoInteger, TransactionFunctions.TransactionTypes)) Then
                        reminderDate = CreditControllerOperations.GetReminderDate(header, reminderPattern.baseOn).ToString(StringTable.GetString(-54383628))
                    End If
                    result.Append(reminderDate)
                Case StringTable.GetString(-54296637)
                    ' This case and the next fill only for non-credit types, while the two after
                    ' fill only for credit types. A template can therefore place debit and credit
                    ' amounts in separate columns. These four cases pass the symbol through
                    ' getHtmlForCurrencySymbol and add no credit prefix.
                    If Not SplitData.creditTransactionTypes.Contains(CType(header.typeAsSdoInteger, TransactionFunctions.TransactionTypes)) Then
                        result.Append(CurrencyFunctions.Currency.getHtmlForCurrencySymbol(CurrencyFunctions.Currency.getCurrencyById(header.currencyId).SYMBOL) & FormatNumber(header.FOREIGN_NET_AMOUNT + header.FOREIGN_TAX_AMOUNT, 2))
                    End If
                Case StringTable.GetString(-54297064)
                    If Not SplitData.creditTransactionTypes.Contains(CType(header.typeAsSdoInteger, TransactionFunctions.TransactionTypes)) Then
                        result.Append(CurrencyFunctions.Currency.getHtmlForCurrencySymbol(CurrencyFunctions.Currency.getCurrencyById(header.currencyId).SYMBOL) & FormatNumber(header.outstandingAmountForeign, 2))
                    End If
                Case StringTable.GetString(-54297036)
                    If SplitData.creditTransactionTypes.Contains(CType(header.typeAsSdoInteger, TransactionFunctions.TransactionTypes)) Then
                        result.Append(CurrencyFunctions.Currency.getHtmlForCurrencySymbol(CurrencyFunctions.Currency.getCurrencyById(header.currencyId).SYMBOL) & FormatNumber(header.FOREIGN_NET_AMOUNT + header.FOREIGN_TAX_AMOUNT, 2))
                    End If
                Case StringTable.GetString(-54297088)
                    If SplitData.creditTransactionTypes.Contains(CType(header.typeAsSdoInteger, TransactionFunctions.TransactionTypes)) Then
                        result.Append(CurrencyFunctions.Currency.getHtmlForCurrencySymbol(CurrencyFunctions.Currency.getCurrencyById(header.currencyId).SYMBOL) & FormatNumber(header.outstandingAmountForeign, 2))
                    End If
                Case StringTable.GetString(-54412543)
                    ' The customer order number needs an invoice; with Nothing, the cell stays
                    ' empty.
                    If invoice IsNot Nothing Then
                        result.Append(invoice.CUST_ORDER_NUMBER)
                    End If
                Case StringTable.GetString(-54027765)
                    Try
                        ' Finds the first line item whose key matches the invoice number. Every
                        ' failure is swallowed and leaves the cell empty, including a Nothing
                        ' invoice or a missing line, where reading firstLine.lineProduct fails.
                        Dim firstLine As LineItemFunctions.LineItem = Globals.Database.FindFirstRecord(Of LineItemFunctions.LineItem)(StringTable.GetString(-54385183), StringTable.GetString(-54311138), invoice.INVOICE_NUMBER_FOR_INVOICES)
                        ' A service product with non-empty service text shows that text with one
                        ' table string replaced by another. Any other line shows its description,
                        ' then each non-empty comment preceded by the same separator string.
                        If firstLine.lineProduct.isServiceProduct AndAlso firstLine.serviceItemText <> String.Empty Then
                            result.Append(Replace(firstLine.serviceItemText, StringTable.GetString(-54354758), StringTable.GetString(-54104492)))
                        Else
                            result.Append(firstLine.DESCRIPTION)
                            If firstLine.COMMENT_1 <> String.Empty Then
                                result.Append(StringTable.GetString(-54340310) & firstLine.COMMENT_1)
                            End If
                            If firstLine.COMMENT_2 <> String.Empty Then
                                result.Append(StringTable.GetString(-54340310) & firstLine.COMMENT_2)
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Case StringTable.GetString(-54296671)
                    ' The split record is looked up by the header record number, and a Nothing
                    ' result leaves the cell empty instead of throwing.
                    Dim splitRecord As SplitData = Globals.Database.FindFirstRecord(Of SplitData)(StringTable.GetString(-54385020), StringTable.GetString(-54353093), header.headerRecordNumber)
                    If splitRecord IsNot Nothing Then
                        result.Append(splitRecord.extraRef)
                    End If
            End Select

            result.Append(StringTable.GetString(-54438507))
        Next

        result.Append("</tr>")
        Return result.ToString
    End Function

    ''' <summary>
    ''' Returns the template unchanged when it lacks the opening text for placeholderName or when
    ''' ExtractSection throws RecoverableException. Any other exception, such as one from
    ''' ParseFieldList, is not caught here.
    ''' </summary>
    Friend Shared Function ReplaceSection(ByVal ledgerDocument As LedgerDocumentFunctions.LedgerDocument, ByVal setupData As SetupDataFunctions.SetupData, ByVal template As String, ByVal placeholderName As String) As String
        Dim result As String = template
        If result.Contains(StringTable.GetString(-54392279) & placeholderName & StringTable.GetString(-54392287)) Then
            Dim placeholderContents As String = Nothing
            Try
                placeholderContents = DocumentTemplateRenderer.ExtractSection(template, placeholderName)
            Catch ex As AdvantageCommonCode.RecoverableException
                Return result
            End Try

            ' The fields inside the extracted section become the column specification for every
            ' row RenderLedgerBody produces.
            Dim distinctTokens As List(Of Tuple(Of String, String)) =
                DocumentTemplateRenderer.ParseFieldList(placeholderContents, placeholderName)
            Dim placeholderContentsConverted As String =
                RenderLedgerBody(ledgerDocument, setupData, distinctTokens)

            ' The currency comes from the ledger document's CURRENCYID, not from any line item.
            ' Its code is used as stored, while its symbol goes through the HTML symbol
            ' conversion.
            Dim currency As CurrencyFunctions.Currency = CurrencyFunctions.Currency.getCurrencyById(ledgerDocument.CURRENCYID)
            Dim currencyCode As String = currency.CODE
            Dim currencySymbol As String = CurrencyFunctions.Currency.getHtmlForCurrencySymbol(currency.SYMBOL)
            ' The two document currency placeholders are filled only inside the rendered section.
            ' Copies of them elsewhere in the template are left as they are.
            placeholderContentsConverted = placeholderContentsConverted.Replace("{DOCUMENT_CURRENCY_CODE}", currencyCode)
            placeholderContentsConverted = placeholderContentsConverted.Replace("{DOCUMENT_CURRENCY_SYMBOL}", currencySymbol)

            ' String.Replace swaps every copy of the extracted section text. Two identical
            ' sections are therefore both rendered in one pass, and ExpandTemplate's loop does not
            ' need a second pass for them.
            result = result.Replace(placeholderContents, placeholderContentsConverted)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Output order is fixed: header block, then one row per item of ledgerDocument.lineItems in
    ''' collection order, then the footer. An empty collection yields only the header and footer.
    ''' All three parts receive the same field list, which keeps their columns aligned.
    ''' </summary>
    Friend Shared Function RenderLedgerBody(ByVal ledgerDocument As LedgerDocumentFunctions.LedgerDocument, ByVal setupData As SetupDataFunctions.SetupData, ByVal distinctTokens As List(Of Tuple(Of String, String))) As String
        Dim result As New Text.StringBuilder

        result.Append(getHtmlForHeaderFromLedgerDocument(ledgerDocument, distinctTokens))

        For Each lineItem As LineItemFunctions.LineItem In ledgerDocument.lineItems
            result.Append(RenderLineItem(lineItem, setupData, distinctTokens))
        Next

        result.Append(getHtmlForFooterFromLedgerDocument(ledgerDocument, distinctTokens))

        Return result.ToString
    End Function

    ''' <summary>
    ''' Wraps whatever ErrorMessageBuilder.BuildMessage returns for the field list in a div; the
    ''' ledger document itself is not read here.
    ''' </summary>
    Private Shared Function getHtmlForHeaderFromLedgerDocument(ByVal ledgerDocument As LedgerDocumentFunctions.LedgerDocument, ByVal distinctTokens As List(Of Tuple(Of String, String))) As String
        Dim result As New Text.StringBuilder("<div>")
        result.Append(ErrorMessageBuilder.BuildMessage(distinctTokens))
        result.Append("</div>")
        Return result.ToString
    End Function

    ''' <summary>
    ''' Produces one row per line item. Every field except the one checked first gets exactly one
    ''' cell, using the same opening pattern as RenderInvoiceLines. Unknown field names therefore
    ''' give empty cells rather than shifting later columns.
    ''' </summary>
    Friend Shared Function RenderLineItem(ByVal lineItem As LineItemFunctions.LineItem, ByVal setupData As SetupDataFunctions.SetupData, ByVal distinctTokens As List(Of Tuple(Of String, String))) As String
        Dim result As New Text.StringBuilder("<tr>")

        For Each token As Tuple(Of String, String) In distinctTokens
            Select Case token.Item2
                ' This field gets no cell in line rows. In getHtmlForFooterFromLedgerDocument, its
                ' presence switches on the carriage and totals rows instead.
                Case Is = StringTable.GetString(-54028399)

                Case Else
                    Dim tokenType As Integer = ValueClassifier.ClassifyValue(token.Item2)

                    result.Append(StringTable.GetString(-54104546))
                    Select Case tokenType
                        Case 0
                            result.Append(StringTable.GetString(-54028344))
                        Case 1
                            result.Append(StringTable.GetString(-54028347))
                        Case 2
                            result.Append(StringTable.GetString(-54028752))
                    End Select
                    result.Append(StringTable.GetString(-54398730))

                    Select Case token.Item2
                        Case StringTable.GetString(-54027382)
                            result.Append(lineItem.STOCK_CODE)
                        Case StringTable.GetString(-54276854)
                            result.Append(lineItem.DESCRIPTION)
                            If lineItem.lineProduct.isServiceProduct AndAlso lineItem.serviceItemText <> String.Empty Then
                                ' Here the description is always shown. Service text, when
                                ' present, is appended between an opening table string and the
                                ' same closing string ExtractSection searches for; otherwise each
                                ' non-empty comment follows the description.
                                result.Append(StringTable.GetString(-54512047) & Replace(lineItem.serviceItemText, StringTable.GetString(-54354758), StringTable.GetString(-54104492)) & StringTable.GetString(-54318096))
                            Else
                                If lineItem.COMMENT_1 <> String.Empty Then
                                    result.Append(StringTable.GetString(-54340310) & lineItem.COMMENT_1)
                                End If
                                If lineItem.COMMENT_2 <> String.Empty Then
                                    result.Append(StringTable.GetString(-54340310) & lineItem.COMMENT_2)
                                End If
                            End If
                        ' Unlike the previous case, service text replaces the description rather
                        ' than following it.
                        Case StringTable.GetString(-54027265)
                            If lineItem.lineProduct.isServiceProduct AndAlso lineItem.serviceItemText <> String.Empty Then
                                result.Append(Replace(lineItem.serviceItemText, StringTable.GetString(-54354758), StringTable.GetString(-54104492)))
                            Else
                                result.Append(lineItem.DESCRIPTION)
                                If lineItem.COMMENT_1 <> String.Empty Then
                                    result.Append(StringTable.GetString(-54340310) & lineItem.COMMENT_1)
                                End If
                                If lineItem.COMMENT_2 <> String.Empty Then
                                    result.Append(StringTable.GetString(-54340310) & lineItem.COMMENT_2)
                                End If
                            End If
                        ' Shows service text only. Non-service lines, and service lines with empty
                        ' text, get an empty cell.
                        Case StringTable.GetString(-54027308)
                            If lineItem.lineProduct.isServiceProduct AndAlso lineItem.serviceItemText <> String.Empty Then
                                result.Append(Replace(lineItem.serviceItemText, StringTable.GetString(-54354758), StringTable.GetString(-54104492)))
                            End If
                        Case StringTable.GetString(-54296981)
                            ' Numeric cells stay present but empty for a line whose STOCK_CODE
                            ' equals this table string. Code, name and project fields are not
                            ' filtered this way.
                            If lineItem.STOCK_CODE <> StringTable.GetString(-54300198) Then
                                ' The format mask is a table prefix with STOCK_QTYDP from setup
                                ' appended, so the quantity's decimal places follow the setup
                                ' value.
                                result.Append(Format(lineItem.QTY_ORDER, StringTable.GetString(-54337013) & CStr(setupData.STOCK_QTYDP)))
                            End If
                        Case StringTable.GetString(-54297000)
                            If lineItem.STOCK_CODE <> StringTable.GetString(-54300198) Then
                                ' Unit price after a percentage discount, in Decimal arithmetic.
                                ' For example, UNIT_PRICE 50 with DISCOUNT_AMOUNT 10 gives 50 × (1
                                ' − 10/100) = 45, formatted with STOCK_UNITDP from setup.
                                result.Append(Format(lineItem.UNIT_PRICE * (1D - lineItem.DISCOUNT_AMOUNT / 100D), StringTable.GetString(-54337013) & CStr(setupData.STOCK_UNITDP)))
                            End If
                        Case StringTable.GetString(-54297016)
                            If lineItem.STOCK_CODE <> StringTable.GetString(-54300198) Then
                                ' Same discounted price as above, but formatted with a fixed table
                                ' format instead of the setup's decimal places.
                                result.Append(Format(lineItem.UNIT_PRICE * (1D - lineItem.DISCOUNT_AMOUNT / 100D), StringTable.GetString(-54349890)))
                            End If
                        Case StringTable.GetString(-54296900)
                            If lineItem.STOCK_CODE <> StringTable.GetString(-54300198) Then
                                result.Append(Format(lineItem.NET_AMOUNT, StringTable.GetString(-54349890)))
                            End If
                        Case StringTable.GetString(-54027716)
                            Try
                                ' A product lookup that throws, or returns no record, leaves the
                                ' cell empty because the exception is swallowed.
                                Dim productCode As ProductFunctions.ProductCode = Globals.Database.GetRecord(Of ProductFunctions.ProductCode)(StringTable.GetString(-54300749), lineItem.STOCK_CODE)
                                result.Append(productCode.SUPPLIER_PART_NUMBER)
                            Catch ex As Exception
                            End Try
                        Case StringTable.GetString(-54296698)
                            ' DateTime.MinValue is treated as "no due date", so the cell stays
                            ' empty.
                            If lineItem.DUE_DATE > DateTime.MinValue Then
                                result.Append(lineItem.DUE_DATE.ToString(StringTable.GetString(-54383628)))
                            End If
                        Case StringTable.GetString(-54296916)
                            If lineItem.STOCK_CODE <> StringTable.GetString(-54300198) Then
                                result.Append(Format(lineItem.TAX_AMOUNT, StringTable.GetString(-54349890)))
                            End If
                        Case StringTable.GetString(-54296932)
                            If lineItem.STOCK_CODE <> StringTable.GetString(-54300198) Then
                                ' Line gross is computed here as NET_AMOUNT plus TAX_AMOUNT; for
                                ' example, 45 and 9 give 54.
                                result.Append(Format(lineItem.NET_AMOUNT + lineItem.TAX_AMOUNT, StringTable.GetString(-54349890)))
                            End If
                        Case StringTable.GetString(-54417761)
                            result.Append(lineItem.NOMINAL_CODE)
                        Case StringTable.GetString(-54027752)
                            result.Append(lineItem.DEPT_NUMBER)
                        Case StringTable.GetString(-54412822)
                            result.Append(lineItem.JOB_REFERENCE)
                        Case StringTable.GetString(-54412700)
                            result.Append(lineItem.UNIT_OF_SALE)
                        Case StringTable.GetString(-54027683)
                            Try
                                ' Nominal and department names come from separate lookups keyed by
                                ' the line's codes. The department key is DEPT_NUMBER converted
                                ' with CStr, and any failure leaves only that cell empty.
                                Dim nominalCode As NominalFunctions.NominalCode = Globals.Database.GetRecord(Of NominalFunctions.NominalCode)(StringTable.GetString(-54300910), lineItem.NOMINAL_CODE)
                                result.Append(nominalCode.NAME)
                            Catch ex As Exception
                            End Try
                        Case StringTable.GetString(-54027706)
                            Try
                                Dim departmentCode As DepartmentFunctions.DepartmentCode = Globals.Database.GetRecord(Of DepartmentFunctions.DepartmentCode)(StringTable.GetString(-54300823), CStr(lineItem.DEPT_NUMBER))
                                result.Append(departmentCode.NAME)
                            Catch ex As Exception
                            End Try
                        Case StringTable.GetString(-54027604)
                            Try
                                ' Each project field reads the project record again by PROJECT_ID
                                ' as a string, and nothing is cached between cells or rows. A row
                                ' with several project fields makes one lookup per field, and a
                                ' failed lookup empties just that cell.
                                Dim project As ProjectFunctions.Project = Globals.Database.GetRecord(Of ProjectFunctions.Project)(StringTable.GetString(-54300763), CStr(lineItem.PROJECT_ID))
                                result.Append(project.Reference)
                            Catch ex As Exception
                            End Try
                        Case StringTable.GetString(-54027618)
                            Try
                                Dim project As ProjectFunctions.Project = Globals.Database.GetRecord(Of ProjectFunctions.Project)(StringTable.GetString(-54300763), CStr(lineItem.PROJECT_ID))
                                result.Append(project.Reference)
                            Catch ex As Exception
                            End Try
                        Case StringTable.GetString(-54027645)
                            Try
                                Dim project As ProjectFunctions.Project = Globals.Database.GetRecord(Of ProjectFunctions.Project)(StringTable.GetString(-54300763), CStr(lineItem.PROJECT_ID))
                                result.Append(project.Name)
                            Catch ex As Exception
                            End Try
                        Case StringTable.GetString(-54027532)
                            Try
                                Dim project As ProjectFunctions.Project = Globals.Database.GetRecord(Of ProjectFunctions.Project)(StringTable.GetString(-54300763), CStr(lineItem.PROJECT_ID))
                                result.Append(project.Description)
                            Catch ex As Exception
                            End Try
                        Case StringTable.GetString(-54027554)
                            Try
                                Dim project As ProjectFunctions.Project = Globals.Database.GetRecord(Of ProjectFunctions.Project)(StringTable.GetString(-54300763), CStr(lineItem.PROJECT_ID))
                                result.Append(project.Address1)
                            Catch ex As Exception
                            End Try
                        Case StringTable.GetString(-54027578)
                            Try
                                Dim project As ProjectFunctions.Project = Globals.Database.GetRecord(Of ProjectFunctions.Project)(StringTable.GetString(-54300763), CStr(lineItem.PROJECT_ID))
                                result.Append(project.Address2)
                            Catch ex As Exception
                            End Try
                        Case StringTable.GetString(-54027986)
                            Try
                                Dim project As ProjectFunctions.Project = Globals.Database.GetRecord(Of ProjectFunctions.Project)(StringTable.GetString(-54300763), CStr(lineItem.PROJECT_ID))
                                result.Append(project.Address3)
                            Catch ex As Exception
                            End Try
                        Case StringTable.GetString(-54028010)
                            Try
                                Dim project As ProjectFunctions.Project = Globals.Database.GetRecord(Of ProjectFunctions.Project)(StringTable.GetString(-54300763), CStr(lineItem.PROJECT_ID))
                                result.Append(project.Address4)
                            Catch ex As Exception
                            End Try
                        Case StringTable.GetString(-54027906)
                            Try
                                Dim project As ProjectFunctions.Project = Globals.Database.GetRecord(Of ProjectFunctions.Project)(StringTable.GetString(-54300763), CStr(lineItem.PROJECT_ID))
                                result.Append(project.Address5)
                            Catch ex As Exception
                            End Try
                        Case StringTable.GetString(-54027930)
                            Try
                                Dim project As ProjectFunctions.Project = Globals.Database.GetRecord(Of ProjectFunctions.Project)(StringTable.GetString(-54300763), CStr(lineItem.PROJECT_ID))
                                result.Append(project.Contact)
                            Catch ex As Exception
                            End Try
                    End Select

                    ' Closes the cell opened for this field, whether or not any value was
                    ' appended.
                    result.Append(StringTable.GetString(-54438507))
            End Select
        Next

        result.Append("</tr>")
        Return result.ToString
    End Function

    ''' <summary>
    ''' Builds the footer. The checklist has one entry per known line-item field, keyed by a label
    ''' string and set to whether the field list contains that field. tokenCount counts the true
    ''' entries, so fields in the list that are not named here add nothing to it. A field added to
    ''' RenderLineItem needs a matching entry here to be counted and padded.
    ''' </summary>
    Private Shared Function getHtmlForFooterFromLedgerDocument(ByVal ledgerDocument As LedgerDocumentFunctions.LedgerDocument, ByVal distinctTokens As List(Of Tuple(Of String, String))) As String
        Dim result As New Text.StringBuilder
        Dim tokenCount As Int32 = 0

        Dim checklist As New Dictionary(Of String, Boolean)

        checklist.Item(StringTable.GetString(-54104353)) = HasField(distinctTokens, StringTable.GetString(-54276854))
        If checklist.Item(StringTable.GetString(-54104353)) = True Then tokenCount += 1
        checklist.Item(StringTable.GetString(-54104772)) = HasField(distinctTokens, StringTable.GetString(-54027265))
        If checklist.Item(StringTable.GetString(-54104772)) = True Then tokenCount += 1
        checklist.Item(StringTable.GetString(-54104820)) = HasField(distinctTokens, StringTable.GetString(-54027308))
        If checklist.Item(StringTable.GetString(-54104820)) = True Then tokenCount += 1
        checklist.Item(StringTable.GetString(-54104735)) = HasField(distinctTokens, StringTable.GetString(-54296981))
        If checklist.Item(StringTable.GetString(-54104735)) = True Then tokenCount += 1
        checklist.Item(StringTable.GetString(-54104755)) = HasField(distinctTokens, StringTable.GetString(-54297000))
        If checklist.Item(StringTable.GetString(-54104755)) = True Then tokenCount += 1
        checklist.Item(StringTable.GetString(-54104663)) = HasField(distinctTokens, StringTable.GetString(-54297016))
        If checklist.Item(StringTable.GetString(-54104663)) = True Then tokenCount += 1
        checklist.Item(StringTable.GetString(-54104682)) = HasField(distinctTokens, StringTable.GetString(-54296900))
        If checklist.Item(StringTable.GetString(-54104682)) = True Then tokenCount += 1
        checklist.Item(StringTable.GetString(-54104590)) = HasField(distinctTokens, StringTable.GetString(-54296916))
        If checklist.Item(StringTable.GetString(-54104590)) = True Then tokenCount += 1
        checklist.Item(StringTable.GetString(-54104613)) = HasField(distinctTokens, StringTable.GetString(-54296932))
        If checklist.Item(StringTable.GetString(-54104613)) = True Then tokenCount += 1
        checklist.Item(StringTable.GetString(-54104638)) = HasField(distinctTokens, StringTable.GetString(-54027382))
        If checklist.Item(StringTable.GetString(-54104638)) = True Then tokenCount += 1
        checklist.Item(StringTable.GetString(-54105053)) = HasField(distinctTokens, StringTable.GetString(-54027716))
        If checklist.Item(StringTable.GetString(-54105053)) = True Then tokenCount += 1
        checklist.Item(StringTable.GetString(-54104968)) = HasField(distinctTokens, StringTable.GetString(-54296698))
        If checklist.Item(StringTable.GetString(-54104968)) = True Then tokenCount += 1
        checklist.Item(StringTable.GetString(-54104987)) = HasField(distinctTokens, StringTable.GetString(-54417761))
        If checklist.Item(StringTable.GetString(-54104987)) = True Then tokenCount += 1
        checklist.Item(StringTable.GetString(-54105010)) = HasField(distinctTokens, StringTable.GetString(-54027752))
        If checklist.Item(StringTable.GetString(-54105010)) = True Then tokenCount += 1
        checklist.Item(StringTable.GetString(-54104916)) = HasField(distinctTokens, StringTable.GetString(-54412822))
        If checklist.Item(StringTable.GetString(-54104916)) = True Then tokenCount += 1
        checklist.Item(StringTable.GetString(-54104948)) = HasField(distinctTokens, StringTable.GetString(-54412700))
        If checklist.Item(StringTable.GetString(-54104948)) = True Then tokenCount += 1
        checklist.Item(StringTable.GetString(-54104854)) = HasField(distinctTokens, StringTable.GetString(-54027683))
        If checklist.Item(StringTable.GetString(-54104854)) = True Then tokenCount += 1
        checklist.Item(StringTable.GetString(-54104896)) = HasField(distinctTokens, StringTable.GetString(-54027706))
        If checklist.Item(StringTable.GetString(-54104896)) = True Then tokenCount += 1
        checklist.Item(StringTable.GetString(-54105310)) = HasField(distinctTokens, StringTable.GetString(-54027604))
        If checklist.Item(StringTable.GetString(-54105310)) = True Then tokenCount += 1
        checklist.Item(StringTable.GetString(-54105344)) = HasField(distinctTokens, StringTable.GetString(-54027618))
        If checklist.Item(StringTable.GetString(-54105344)) = True Then tokenCount += 1
        checklist.Item(StringTable.GetString(-54105247)) = HasField(distinctTokens, StringTable.GetString(-54027645))
        If checklist.Item(StringTable.GetString(-54105247)) = True Then tokenCount += 1
        checklist.Item(StringTable.GetString(-54105266)) = HasField(distinctTokens, StringTable.GetString(-54027532))
        If checklist.Item(StringTable.GetString(-54105266)) = True Then tokenCount += 1
        checklist.Item(StringTable.GetString(-54105180)) = HasField(distinctTokens, StringTable.GetString(-54027554))
        If checklist.Item(StringTable.GetString(-54105180)) = True Then tokenCount += 1
        checklist.Item(StringTable.GetString(-54105095)) = HasField(distinctTokens, StringTable.GetString(-54027578))
        If checklist.Item(StringTable.GetString(-54105095)) = True Then tokenCount += 1
        checklist.Item(StringTable.GetString(-54105126)) = HasField(distinctTokens, StringTable.GetString(-54027986))
        If checklist.Item(StringTable.GetString(-54105126)) = True Then tokenCount += 1
        checklist.Item(StringTable.GetString(-54105537)) = HasField(distinctTokens, StringTable.GetString(-54028010))
        If checklist.Item(StringTable.GetString(-54105537)) = True Then tokenCount += 1
        checklist.Item(StringTable.GetString(-54105584)) = HasField(distinctTokens, StringTable.GetString(-54027906))
        If checklist.Item(StringTable.GetString(-54105584)) = True Then tokenCount += 1
        checklist.Item(StringTable.GetString(-54105483)) = HasField(distinctTokens, StringTable.GetString(-54027930))
        If checklist.Item(StringTable.GetString(-54105483)) = True Then tokenCount += 1

        ' Carriage and totals rows appear only when the list holds the field that RenderLineItem
        ' skips. Without it, only the two closing strings at the end are written.
        If HasField(distinctTokens, StringTable.GetString(-54028399)) = True Then
            ' A spacer row of tokenCount empty cells separates the line rows from the carriage
            ' row.
            result.Append(getRepeatStringForLineItem(tokenCount))
            result.Append("<tr>")
            ' Carriage row: a label cell, padding cells, then one value cell for each of the net,
            ' tax and gross columns present.
            result.Append(StringTable.GetString(-54511669))
            result.Append(StringTable.GetString(-54512257))
            result.Append(StringTable.GetString(-54438507))
            ' Net, tax and gross are excluded from padding because they receive value cells below,
            ' and skipping one more entry accounts for the label cell. With five other fields
            ' enabled, this gives 1 label cell plus 4 padding cells, so those columns still line
            ' up with the line rows.
            result.Append(getPaddingCellsForFooterRow(checklist, 1, New List(Of String) From {StringTable.GetString(-54104682), StringTable.GetString(-54104590), StringTable.GetString(-54104613)}))

            If checklist.Item(StringTable.GetString(-54104682)) = True Then
                result.Append(StringTable.GetString(-54511982))
                result.Append(Format(ledgerDocument.CARR_NET, StringTable.GetString(-54349890)))
                result.Append(StringTable.GetString(-54438507))
            End If

            If checklist.Item(StringTable.GetString(-54104590)) = True Then
                result.Append(StringTable.GetString(-54511982))
                result.Append(Format(ledgerDocument.CARR_TAX, StringTable.GetString(-54349890)))
                result.Append(StringTable.GetString(-54438507))
            End If

            If checklist.Item(StringTable.GetString(-54104613)) = True Then
                result.Append(StringTable.GetString(-54511982))
                ' Carriage gross is CARR_NET plus CARR_TAX; for example, 10 and 2 give 12.
                result.Append(Format(ledgerDocument.CARR_NET + ledgerDocument.CARR_TAX, StringTable.GetString(-54349890)))
                result.Append(StringTable.GetString(-54438507))
            End If

            result.Append("</tr>")

            ' A second spacer row comes before the totals row.
            result.Append(getRepeatStringForLineItem(tokenCount))
            result.Append("<tr>")
            result.Append(StringTable.GetString(-54511669))
            result.Append(StringTable.GetString(-54105525))
            result.Append(StringTable.GetString(-54438507))
            ' This row skips two entries because it has both the label cell and the extra cell
            ' appended next. With five other fields enabled, that gives 2 + 3 = 5 cells before the
            ' totals.
            result.Append(getPaddingCellsForFooterRow(checklist, 2, New List(Of String) From {StringTable.GetString(-54104682), StringTable.GetString(-54104590), StringTable.GetString(-54104613)}))
            result.Append(StringTable.GetString(-54511982))
            result.Append(StringTable.GetString(-54105412))
            result.Append(StringTable.GetString(-54438507))

            If checklist.Item(StringTable.GetString(-54104682)) = True Then
                result.Append(StringTable.GetString(-54511982))
                ' Totals add carriage to the item sums. For example, ITEMS_NET 200 and CARR_NET 10
                ' give 210, and each total is wrapped in the same pair of table strings.
                result.Append(StringTable.GetString(-54510982) & Format(ledgerDocument.ITEMS_NET + ledgerDocument.CARR_NET, StringTable.GetString(-54349890)) & StringTable.GetString(-54512299))
                result.Append(StringTable.GetString(-54438507))
            End If

            If checklist.Item(StringTable.GetString(-54104590)) = True Then
                result.Append(StringTable.GetString(-54511982))
                result.Append(StringTable.GetString(-54510982) & Format(ledgerDocument.ITEMS_TAX + ledgerDocument.CARR_TAX, StringTable.GetString(-54349890)) & StringTable.GetString(-54512299))
                result.Append(StringTable.GetString(-54438507))
            End If

            If checklist.Item(StringTable.GetString(-54104613)) = True Then
                result.Append(StringTable.GetString(-54511982))
                ' The gross total is read from grossTotal rather than added from the net and tax
                ' totals written above.
                result.Append(StringTable.GetString(-54510982) & Format(ledgerDocument.grossTotal, StringTable.GetString(-54349890)) & StringTable.GetString(-54512299))
                result.Append(StringTable.GetString(-54438507))
            End If

            result.Append("</tr>")
        End If

        ' These two strings are written whether or not the carriage and totals rows were produced.
        result.Append(StringTable.GetString(-54392537))
        result.Append(StringTable.GetString(-54392556))

        Return result.ToString
    End Function

    ''' <summary>
    ''' Emits one empty cell for each checklist entry that is true and not in excludedKeys, after
    ''' passing over the first skipCount such entries in the dictionary's enumeration order. If
    ''' there are fewer qualifying entries than skipCount, nothing is emitted; skipCount 0 pads
    ''' every qualifying entry.
    ''' </summary>
    Private Shared Function getPaddingCellsForFooterRow(ByVal checklist As Dictionary(Of String, Boolean), ByVal skipCount As Integer, ByVal excludedKeys As List(Of String)) As String
        Dim result As New Text.StringBuilder
        Dim remaining As Integer = skipCount

        For Each item As KeyValuePair(Of String, Boolean) In checklist
            If item.Value AndAlso Not excludedKeys.Contains(item.Key) Then
                If remaining > 0 Then
                    remaining -= 1
                Else
                    result.Append(StringTable.GetString(-54512276))
                    result.Append(StringTable.GetString(-54438507))
                End If
            End If
        Next

        Return result.ToString
    End Function

    ''' <summary>
    ''' Returns a row of itemCount empty cells; for example, 3 gives three cells, and zero or a
    ''' negative count gives an empty row. The function is declared As Object but always returns a
    ''' String, which StringBuilder.Append writes as text.
    ''' </summary>
    Private Shared Function getRepeatStringForLineItem(ByVal itemCount As Int32) As Object
        Dim result As New Text.StringBuilder("<tr>")
        For index As Integer = 0 To itemCount - 1
            result.Append("<td>&nbsp;</td>")
        Next
        result.Append("</tr>")
        Return result.ToString
    End Function

End Class
