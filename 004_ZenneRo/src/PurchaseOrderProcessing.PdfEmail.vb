' Builds and emails a purchase order with a rendered PDF attached, fills HTML templates with
' order, company, supplier and project data, and applies invoice-batch delivery information back
' to purchase orders. SendPurchaseOrderEmail picks a template by target and passes its HTML
' through FillPurchaseOrderTemplate. It then renders the PDF, works out the recipients and
' subject, sends, records an audit line and saves the order. FillPurchaseOrderTemplate returns a
' ValueHolder holding the HTML before a separator token as its primary value and the part after it
' as its secondary value, and both callers wrap these in template header and footer.
' ProcessPurchaseOrderTransactions loads each referenced order once, applies each matching
' delivery to it, and then saves each loaded order.
Imports System.Text

Partial Module PurchaseOrderProcessing

   ''' <summary>
   ''' Returns an Outcome that starts as succeeded and becomes failed only when no recipient is
   ''' found or a step throws. Exceptions are logged here and do not escape. _message is set only on
   ''' the path where the email is sent.
   ''' </summary>
   Friend Function SendPurchaseOrderEmail(ByVal po As PurchaseOrderFunctions.PurchaseOrder, _
                                          ByVal userRights As PurchaseOrderFunctions.PurchaseOrderUserRights, _
                                          ByVal sendEmailsTo As CreditControllerFunctions.EmailTarget, _
                                          ByVal documentType As PurchaseOrderFunctions.PurchaseOrderDocumentType, _
                                          ByVal includeAttachmentsWithEmailToSupplier As Boolean, _
                                          ByVal userId As Integer) As ServerMessaging.Outcome
      Dim createPdfAndEmailReturnCode As New ServerMessaging.Outcome
      createPdfAndEmailReturnCode._succeeded = True
      Try
         Dim pocSettings As PurchaseOrderFunctions.PocSystemSettings = GetSystemSettings()
         Dim baseForPdfFilenameAndSubject As String = Nothing
         ' One base value feeds both the PDF filename and the subject, replacing the same
         ' string-table token in each, so both name the order the same way: ORDER_NUMBER when the
         ' setting is on, otherwise the internal id.
         If pocSettings.useSagePONumberInPdfFilenameAndEmailSubject Then
            baseForPdfFilenameAndSubject = po.ORDER_NUMBER
         Else
            baseForPdfFilenameAndSubject = po.id
         End If
         Dim sbEmailBody As New StringBuilder
         Dim emailTemplate As PurchaseOrderFunctions.PocEmailTemplate = Nothing
         ' Only the SUPPLIER and INTERNAL targets load a template. Any other target leaves
         ' emailTemplate as Nothing, so reading its header on the next line throws and the Catch
         ' below turns the call into a logged failure.
         Select Case sendEmailsTo
            Case CreditControllerFunctions.EmailTarget.SUPPLIER
               emailTemplate = LoadEmailTemplate(PurchaseOrderFunctions.PurchaseOrderTemplateTypes.COVERING_EMAIL, userId)
            Case CreditControllerFunctions.EmailTarget.INTERNAL
               emailTemplate = LoadEmailTemplate(PurchaseOrderFunctions.PurchaseOrderTemplateTypes.INTERNAL_EMAIL, userId)
         End Select
         sbEmailBody.Append(emailTemplate.header)
         Dim emailBodyAndRelatedDeliveries As ValueHolder
         ' The email body is header, then the filled template part, then the part after the
         ' separator token, then footer. When the template has no separator the secondary value is
         ' Nothing, and StringBuilder.Append adds nothing for it.
         emailBodyAndRelatedDeliveries = FillPurchaseOrderTemplate(emailTemplate.html, po, userRights, documentType)
         sbEmailBody.Append(emailBodyAndRelatedDeliveries.GetPrimaryValue)
         sbEmailBody.Append(emailBodyAndRelatedDeliveries.GetSecondaryValue)
         sbEmailBody.Append(emailTemplate.footer)


         ' The PDF bytes are rendered separately from the email body above, from the same order,
         ' rights and document type.
         Dim pdfContent() As Byte = RenderPurchaseOrderPdf(po, userRights, documentType, userId)

         ' The filename comes from the configured pattern with the order base and the supplier
         ' account reference substituted. The path returned after Prepare becomes the first
         ' attachment.
         Dim pdfGenerationResult As New CacheFileManager(pdfContent)
         Dim pdfFileNameInDb As String = pocSettings.pdfFilename.Replace(StringTable.GetString(-54486275), baseForPdfFilenameAndSubject)
         pdfFileNameInDb = pdfFileNameInDb.Replace(StringTable.GetString(-54365616), po.ACCOUNT_REF)
         pdfGenerationResult.SetFileLocation(pdfFileNameInDb, Nothing)
         pdfGenerationResult.Prepare()
         Dim pdfFile As String = pdfGenerationResult.GetFilePath()

         Dim supp As SupplierFunctions.SupplierCode
         ' A missing supplier record is replaced by an empty SupplierCode, so the address and
         ' contact reads below do not fail on Nothing.
         supp = Globals.Database.GetRecord(Of SupplierFunctions.SupplierCode)(StringTable.GetString(-54300881), po.ACCOUNT_REF)
         If supp Is Nothing Then
            supp = New SupplierFunctions.SupplierCode
         End If

         ' When the order has no contact name, the supplier's first email address stands in as the
         ' display name for the first supplier recipient.
         Dim supplierContactName As String = po.CONTACT_NAME
         If supplierContactName = String.Empty Then
            supplierContactName = supp.E_MAIL
         End If

         ' Sender name and address both come from the user who raised the order, not from the user
         ' sending it now.
         Dim sendFromEmailAddressName As String = po.raisedByName
         Dim sendFromEmailAddress As String = po.raisedByEmailAddress
         Dim senderName As String = po.raisedByName
         Dim distinctEmailAddresses As New HashSet(Of String)()
         ' Nothing here adds to this list, so the send goes out with an empty CC list.
         Dim ccEmailAddresses As New List(Of String)()

         Dim poEmailSubject As String
         ' Uses the same token substitution as the PDF filename, applied to the configured subject
         ' pattern.
         poEmailSubject = pocSettings.poEmailSubject.Replace(StringTable.GetString(-54486275), baseForPdfFilenameAndSubject)
         poEmailSubject = poEmailSubject.Replace(StringTable.GetString(-54365616), po.ACCOUNT_REF)

         ' The suffixes for UPDATED and CANCELLED are the same string-table entries that
         ' FillPurchaseOrderTemplate uses as its title suffix. NEW_PO leaves the subject
         ' unchanged, and so does every type when the setting is off.
         If pocSettings.modifyEmailSubjectForUpdatedAndCancelledPOs Then
            Select Case documentType
               Case PurchaseOrderFunctions.PurchaseOrderDocumentType.UPDATED
                  poEmailSubject &= StringTable.GetString(-54486289)
               Case PurchaseOrderFunctions.PurchaseOrderDocumentType.CANCELLED
                  poEmailSubject &= StringTable.GetString(-54486306)
               Case PurchaseOrderFunctions.PurchaseOrderDocumentType.NEW_PO
            End Select
         End If

         ' emailAddressesForEmail is only readable text for the outcome message. The recipients
         ' actually passed to the send come from distinctEmailAddresses.
         Dim emailAddressesForEmail As String = String.Empty
         Dim sendEmailToAtff As Boolean = False

         Select Case sendEmailsTo
            Case CreditControllerFunctions.EmailTarget.INTERNAL
               ' The internal recipient is the current user, built as one display-form entry of
               ' name, separator, address and a closing string, and the send is flagged with
               ' sendEmailToAtff True.
               emailAddressesForEmail = userRights.name & StringTable.GetString(-54299025) & userRights.emailAddress & StringTable.GetString(-54299034)
               distinctEmailAddresses.Add(emailAddressesForEmail)
               sendEmailToAtff = True
            Case CreditControllerFunctions.EmailTarget.SUPPLIER
               ' Each of the three supplier addresses is used only when its setting is on and the
               ' field is non-empty. With all three off or blank, no recipient is added and the
               ' failure branch below runs.
               If pocSettings.sendSupplierEmailsToAddress1 AndAlso supp.E_MAIL <> String.Empty Then
                  ' Only the first address carries the contact display name; the second and third
                  ' go in as bare addresses. The HashSet removes only exact string duplicates, so
                  ' E_MAIL2 equal to E_MAIL3 gives one recipient, but E_MAIL2 equal to E_MAIL
                  ' still gives two entries because one of them is in display form.
                  emailAddressesForEmail = supplierContactName & StringTable.GetString(-54299025) & supp.E_MAIL & StringTable.GetString(-54299034)
                  distinctEmailAddresses.Add(emailAddressesForEmail)
               End If
               If pocSettings.sendSupplierEmailsToAddress2 AndAlso supp.E_MAIL2 <> String.Empty Then
                  ' The separator is added only between entries, so with address 1 skipped and
                  ' address 2 present, the text starts directly with E_MAIL2.
                  If emailAddressesForEmail <> String.Empty Then
                     emailAddressesForEmail &= StringTable.GetString(-54274303)
                  End If
                  emailAddressesForEmail &= supp.E_MAIL2
                  distinctEmailAddresses.Add(supp.E_MAIL2)
               End If
               If pocSettings.sendSupplierEmailsToAddress3 AndAlso supp.E_MAIL3 <> String.Empty Then
                  If emailAddressesForEmail <> String.Empty Then
                     emailAddressesForEmail &= StringTable.GetString(-54274303)
                  End If
                  emailAddressesForEmail &= supp.E_MAIL3
                  distinctEmailAddresses.Add(supp.E_MAIL3)
               End If
               sendEmailToAtff = False
         End Select

         Dim filesToAttachToEmail As List(Of String) = New List(Of String)()
         filesToAttachToEmail.Add(pdfFile)
         ' The flag is checked whatever the target, so internal emails also carry the order's
         ' local attachments when it is set. The PDF stays first in the list either way.
         If includeAttachmentsWithEmailToSupplier Then
            filesToAttachToEmail.AddRange(po.getLocalAttachmentFilenameList)
         End If

         ' With no recipients nothing is sent, no audit line is added and the order is not saved.
         ' The outcome then reports failure.
         If distinctEmailAddresses.Count > 0 Then
            ' Recipients are passed as a list made from the set, in the set's enumeration order,
            ' and sendEmailToAtff carries the target choice made above.
            SendEmailToRecipients(sendFromEmailAddressName, _
                                  sendFromEmailAddress, _
                                  distinctEmailAddresses.ToList, _
                                  senderName, _
                                  ccEmailAddresses, _
                                  po, _
                                  poEmailSubject, _
                                  sbEmailBody.ToString, _
                                  userId, _
                                  filesToAttachToEmail, _
                                  pocSettings, _
                                  sendEmailToAtff)

            ' The message is set before the audit line and the save, so if either of those throws,
            ' the outcome keeps this message while the Catch marks it failed.
            createPdfAndEmailReturnCode._message = StringTable.GetString(-54341009) & emailAddressesForEmail
            ' The audit entry records the current user's email, name and initials, the order's
            ' current authorisation group and the local time from Now, with a fixed string-table
            ' label.
            Dim emailAuth As New PurchaseOrderFunctions.PurchaseOrderAuthorisation(userRights.emailAddress, _
                                                                                   userRights.getName, _
                                                                                   userRights.getInitials, _
                                                                                   po.awaitingAuthorisationInGroup, _
                                                                                   Now, _
                                                                                   StringTable.GetString(-54486333))
            ' The audit line is added before UpdatePurchaseOrder so that the save includes it.
            po.addStatusAuditLine(emailAuth)
            UpdatePurchaseOrder(po, userRights.emailAddress, userId)
         Else
            createPdfAndEmailReturnCode._succeeded = False
            ' Event id 52808 marks the no-recipient case, which is logged as a warning rather than
            ' an error.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, _
                                    StringTable.GetString(-54486734), _
                                    52808, _
                                    0, _
                                    userId)
         End If
      Catch ex As Exception
         ' Event id 52809 carries the full exception text from ex.ToString, stack trace included.
         EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, _
                                 StringTable.GetString(-54486348) & ex.ToString, _
                                 52809, _
                                 0, _
                                 userId)
         createPdfAndEmailReturnCode._succeeded = False
      End Try
      Return createPdfAndEmailReturnCode
   End Function

   ''' <summary>
   ''' Builds the PDF HTML from the PDF template. Header, filled primary part and footer go into the
   ''' primary value, while the part after the separator token is returned separately as the
   ''' secondary value instead of being inlined as SendPurchaseOrderEmail does.
   ''' </summary>
   Private Function BuildPdfContent(ByVal po As PurchaseOrderFunctions.PurchaseOrder, _
                                    ByVal userRights As PurchaseOrderFunctions.PurchaseOrderUserRights, _
                                    ByVal documentType As PurchaseOrderFunctions.PurchaseOrderDocumentType, _
                                    ByVal userId As Integer) As ValueHolder
      Dim sbEmailBody As New StringBuilder
      Dim emailTemplate As PurchaseOrderFunctions.PocEmailTemplate
      emailTemplate = LoadEmailTemplate(PurchaseOrderFunctions.PurchaseOrderTemplateTypes.PDF, userId)
      sbEmailBody.Append(emailTemplate.header)

      Dim pdfBodyAndRelatedDeliveries As ValueHolder = FillPurchaseOrderTemplate(emailTemplate.html, po, userRights, documentType)

      sbEmailBody.Append(pdfBodyAndRelatedDeliveries.GetPrimaryValue)
      sbEmailBody.Append(emailTemplate.footer)

      Dim returnObject As New ValueHolder
      returnObject.SetPrimaryValue(sbEmailBody.ToString)
      returnObject.SetSecondaryValue(pdfBodyAndRelatedDeliveries.GetSecondaryValue)
      Return returnObject
   End Function

   ''' <summary>
   ''' Fills placeholders with String.Replace, so each token is replaced wherever it occurs, and a
   ''' token whose value is Nothing or empty is simply removed. The steps run in a fixed order:
   ''' literal order, company and supplier fields; then DocumentTemplateRenderer.ExpandTemplate;
   ''' then user, approver, supplier contact and project fields; then CleanHtml and the split into
   ''' primary and secondary parts.
   ''' </summary>
   Private Function FillPurchaseOrderTemplate(ByVal html As String, _
                                              ByVal po As PurchaseOrderFunctions.PurchaseOrder, _
                                              ByVal userRights As PurchaseOrderFunctions.PurchaseOrderUserRights, _
                                              ByVal documentType As PurchaseOrderFunctions.PurchaseOrderDocumentType) As ValueHolder
      Dim myHtml As String = html
      Dim extraHeader As String = Nothing
      ' NEW_PO leaves extraHeader as Nothing, and concatenating Nothing in VB adds nothing, so new
      ' orders get bare titles.
      Select Case documentType
         Case PurchaseOrderFunctions.PurchaseOrderDocumentType.UPDATED
            extraHeader = StringTable.GetString(-54486289)
         Case PurchaseOrderFunctions.PurchaseOrderDocumentType.CANCELLED
            extraHeader = StringTable.GetString(-54486306)
         Case PurchaseOrderFunctions.PurchaseOrderDocumentType.NEW_PO
      End Select
      ' Two title variants are prepared, one built on ORDER_NUMBER and one on the internal id,
      ' each ending with the same suffix. They replace their title tokens near the end.
      Dim newPurchaseOrderTitle As String = StringTable.GetString(-54486449) & po.ORDER_NUMBER & extraHeader
      Dim newPurchaseOrderIdTitle As String = StringTable.GetString(-54486449) & po.id & extraHeader

      Dim ident As String = Nothing
      Dim ident2 As String = Nothing
      ' The suffix is placed only once. If the template contains either title token, the suffix
      ' travels in the title alone; otherwise it goes on the id token if present, else on the
      ' order-number token. Example: an UPDATED order whose template has no title token but has
      ' the id token gets po.id plus suffix there and a plain ORDER_NUMBER elsewhere. This test
      ' reads the raw template, before any replacement.
      If Not (myHtml.Contains(StringTable.GetString(-54350226)) Or myHtml.Contains(StringTable.GetString(-54486675))) Then
         If myHtml.Contains(StringTable.GetString(-54486275)) Then
            ident = extraHeader
         Else
            ident2 = extraHeader
         End If
      End If
      ' Company details come from setup data read in STANDARD connection mode.
      Dim settings As SetupDataFunctions.SetupData = SetupDataFunctions.SetupData.getSetupData(Constants.ConnectionMode.STANDARD, False)
      Dim supp As SupplierFunctions.SupplierCode
      ' Repeats the supplier lookup and empty fallback from SendPurchaseOrderEmail, because this
      ' method receives only the order.
      supp = Globals.Database.GetRecord(Of SupplierFunctions.SupplierCode)(StringTable.GetString(-54300881), po.ACCOUNT_REF)
      If supp Is Nothing Then
         supp = New SupplierFunctions.SupplierCode
      End If

      Dim contact As String = po.CONTACT_NAME
      ' An empty contact is replaced by a fixed string-table value, whereas the email path falls
      ' back to the supplier's email.
      If contact = String.Empty Then
         contact = StringTable.GetString(-54364924)
      End If
      Dim from As String = po.DEL_ADDRESS_1
      If (from = String.Empty And _
          po.DEL_ADDRESS_2 = String.Empty And _
          po.DEL_ADDRESS_3 = String.Empty And _
          po.DEL_ADDRESS_4 = String.Empty And _
          po.DEL_ADDRESS_5 = String.Empty) Then
         from = StringTable.GetString(-54350390)
      End If
      ' Some values, such as company name, telephone and contact, are written to two different
      ' tokens, so templates may use either form.
      myHtml = myHtml.Replace(StringTable.GetString(-54350265), settings.NAME)
      myHtml = myHtml.Replace(StringTable.GetString(-54486708), settings.NAME)
      myHtml = myHtml.Replace(StringTable.GetString(-54350165), settings.ADDRESS_1)
      myHtml = myHtml.Replace(StringTable.GetString(-54350187), settings.ADDRESS_2)
      myHtml = myHtml.Replace(StringTable.GetString(-54350081), settings.ADDRESS_3)
      myHtml = myHtml.Replace(StringTable.GetString(-54350119), settings.ADDRESS_4)
      myHtml = myHtml.Replace(StringTable.GetString(-54350141), settings.ADDRESS_5)
      myHtml = myHtml.Replace(StringTable.GetString(-54350547), settings.E_MAIL)
      myHtml = myHtml.Replace(StringTable.GetString(-54486605), settings.TELEPHONE)
      myHtml = myHtml.Replace(StringTable.GetString(-54350565), settings.TELEPHONE)
      myHtml = myHtml.Replace(StringTable.GetString(-54350579), settings.VAT_REG_NUMBER)
      myHtml = myHtml.Replace(StringTable.GetString(-54392295), po.ACCOUNT_REF)
      myHtml = myHtml.Replace(StringTable.GetString(-54341220), po.NAME)
      myHtml = myHtml.Replace(StringTable.GetString(-54341237), contact)
      myHtml = myHtml.Replace(StringTable.GetString(-54341121), contact)
      myHtml = myHtml.Replace(StringTable.GetString(-54341150), po.ADDRESS_1)
      myHtml = myHtml.Replace(StringTable.GetString(-54341164), po.ADDRESS_2)
      myHtml = myHtml.Replace(StringTable.GetString(-54341178), po.ADDRESS_3)
      myHtml = myHtml.Replace(StringTable.GetString(-54341592), po.ADDRESS_4)
      myHtml = myHtml.Replace(StringTable.GetString(-54341606), po.ADDRESS_5)
      myHtml = myHtml.Replace(StringTable.GetString(-54350789), supp.PAYMENT_DUE_DAYS)
      myHtml = myHtml.Replace(StringTable.GetString(-54350519), supp.VAT_REG_NUMBER)
      myHtml = myHtml.Replace(StringTable.GetString(-54486626), supp.BANK_ACCOUNT_NAME)
      myHtml = myHtml.Replace(StringTable.GetString(-54486536), supp.BANK_ACCOUNT_NUMBER)
      myHtml = myHtml.Replace(StringTable.GetString(-54486556), supp.BANK_ADDITIONAL_REF1)
      myHtml = myHtml.Replace(StringTable.GetString(-54486589), supp.BANK_ADDITIONAL_REF2)
      myHtml = myHtml.Replace(StringTable.GetString(-54486994), supp.BANK_ADDITIONAL_REF3)
      myHtml = myHtml.Replace(StringTable.GetString(-54487027), supp.BANK_ADDRESS_1)
      myHtml = myHtml.Replace(StringTable.GetString(-54486926), supp.BANK_ADDRESS_2)
      myHtml = myHtml.Replace(StringTable.GetString(-54486949), supp.BANK_ADDRESS_3)
      myHtml = myHtml.Replace(StringTable.GetString(-54486976), supp.BANK_ADDRESS_4)
      myHtml = myHtml.Replace(StringTable.GetString(-54486871), supp.BANK_ADDRESS_5)
      myHtml = myHtml.Replace(StringTable.GetString(-54486882), supp.BANK_BICSWIFT)
      myHtml = myHtml.Replace(StringTable.GetString(-54486908), supp.BANK_IBAN)
      myHtml = myHtml.Replace(StringTable.GetString(-54486794), supp.BANK_NAME)
      myHtml = myHtml.Replace(StringTable.GetString(-54486824), supp.BANK_ROLL_NUMBER)
      myHtml = myHtml.Replace(StringTable.GetString(-54486845), supp.BANK_SORT_CODE)
      myHtml = myHtml.Replace(StringTable.GetString(-54487256), supp.BUILD_SOCIETY_REF)
      myHtml = myHtml.Replace(StringTable.GetString(-54341620), po.DELIVERY_NAME)
      myHtml = myHtml.Replace(StringTable.GetString(-54341518), from)
      myHtml = myHtml.Replace(StringTable.GetString(-54341544), po.DEL_ADDRESS_2)
      myHtml = myHtml.Replace(StringTable.GetString(-54341554), po.DEL_ADDRESS_3)
      myHtml = myHtml.Replace(StringTable.GetString(-54341452), po.DEL_ADDRESS_4)
      myHtml = myHtml.Replace(StringTable.GetString(-54341478), po.DEL_ADDRESS_5)
      myHtml = myHtml.Replace(StringTable.GetString(-54487278), po.DEL_ADDRESS_CONTACT)
      myHtml = myHtml.Replace(StringTable.GetString(-54487170),
                              po.DEL_ADDRESS_TELEPHONE)
      myHtml = myHtml.Replace(StringTable.GetString(-54487204),
                              po.DEL_ADDRESS_TELEPHONE2)
      myHtml = myHtml.Replace(StringTable.GetString(-54487107),
                              po.DEL_ADDRESS_EMAIL)
      myHtml = myHtml.Replace(StringTable.GetString(-54487129),
                              po.raisedByName)
      myHtml = myHtml.Replace(StringTable.GetString(-54487156),
                              po.raisedByEmailAddress)
      ' ORDER_DATE fills two tokens in two string-table formats. The second format is also used
      ' for the due-date display token and for today's date.
      myHtml = myHtml.Replace(StringTable.GetString(-54350019),
                              po.ORDER_DATE.ToString(StringTable.GetString(-54383628)))
      myHtml = myHtml.Replace(StringTable.GetString(-54487060),
                              po.ORDER_DATE.ToString(StringTable.GetString(-54392142)))
      myHtml = myHtml.Replace(StringTable.GetString(-54487094),
                              po.INVOICE_NUMBER)
      myHtml = myHtml.Replace(StringTable.GetString(-54349960),
                              po.CUST_ORDER_NUMBER)
      myHtml = myHtml.Replace(StringTable.GetString(-54349982),
                              po.SUPP_ORDER_NUMBER)
      ' Each money token gets the currency symbol as HTML, a separator, and the amount in one
      ' shared number format. The currency is looked up by CURRENCYID again for every token.
      myHtml = myHtml.Replace(StringTable.GetString(-54350004),
                              CurrencyFunctions.Currency.getHtmlForCurrencySymbol(CurrencyFunctions.Currency.getCurrencyById(po.CURRENCYID).SYMBOL) & StringTable.GetString(-54301985) &
                              Format(po.ITEMS_NET, StringTable.GetString(-54349890)))
      myHtml = myHtml.Replace(StringTable.GetString(-54349911),
                              CurrencyFunctions.Currency.getHtmlForCurrencySymbol(CurrencyFunctions.Currency.getCurrencyById(po.CURRENCYID).SYMBOL) & StringTable.GetString(-54301985) &
                              Format(po.CARR_NET, StringTable.GetString(-54349890)))
      myHtml = myHtml.Replace(StringTable.GetString(-54349928),
                              CurrencyFunctions.Currency.getHtmlForCurrencySymbol(CurrencyFunctions.Currency.getCurrencyById(po.CURRENCYID).SYMBOL) & StringTable.GetString(-54301985) &
                              Format(po.ITEMS_TAX, StringTable.GetString(-54349890)))
      myHtml = myHtml.Replace(StringTable.GetString(-54349942),
                              CurrencyFunctions.Currency.getHtmlForCurrencySymbol(CurrencyFunctions.Currency.getCurrencyById(po.CURRENCYID).SYMBOL) & StringTable.GetString(-54301985) &
                              Format(po.CARR_TAX, StringTable.GetString(-54349890)))
      ' Tax is ITEMS_TAX plus CARR_TAX, and the total is all four amounts. For example, net 100,
      ' carriage 10 and taxes 20 and 2 give tax 22 and total 132.
      myHtml = myHtml.Replace(StringTable.GetString(-54349827),
                              CurrencyFunctions.Currency.getHtmlForCurrencySymbol(CurrencyFunctions.Currency.getCurrencyById(po.CURRENCYID).SYMBOL) & StringTable.GetString(-54301985) &
                              Format(po.ITEMS_TAX + po.CARR_TAX, StringTable.GetString(-54349890)))
      myHtml = myHtml.Replace(StringTable.GetString(-54349859),
                              CurrencyFunctions.Currency.getHtmlForCurrencySymbol(CurrencyFunctions.Currency.getCurrencyById(po.CURRENCYID).SYMBOL) & StringTable.GetString(-54301985) &
                              Format(po.ITEMS_NET + po.CARR_NET + po.ITEMS_TAX + po.CARR_TAX, StringTable.GetString(-54349890)))
      ' These tokens take the same amounts as above but without the currency symbol.
      myHtml = myHtml.Replace(StringTable.GetString(-54487492),
                              Format(po.ITEMS_NET, StringTable.GetString(-54349890)))
      myHtml = myHtml.Replace(StringTable.GetString(-54487518),
                              Format(po.CARR_NET, StringTable.GetString(-54349890)))
      myHtml = myHtml.Replace(StringTable.GetString(-54487543),
                              Format(po.ITEMS_TAX, StringTable.GetString(-54349890)))
      myHtml = myHtml.Replace(StringTable.GetString(-54487425),
                              Format(po.CARR_TAX, StringTable.GetString(-54349890)))
      myHtml = myHtml.Replace(StringTable.GetString(-54487454),
                              Format(po.ITEMS_TAX + po.CARR_TAX, StringTable.GetString(-54349890)))
      myHtml = myHtml.Replace(StringTable.GetString(-54487482),
                              Format(po.ITEMS_NET + po.CARR_NET + po.ITEMS_TAX + po.CARR_TAX, StringTable.GetString(-54349890)))
      myHtml = myHtml.Replace(StringTable.GetString(-54349888),
                              po.ANALYSIS_1)
      myHtml = myHtml.Replace(StringTable.GetString(-54350283),
                              po.ANALYSIS_2)
      myHtml = myHtml.Replace(StringTable.GetString(-54350298),
                              po.ANALYSIS_3)
      myHtml = myHtml.Replace(StringTable.GetString(-54487391),
                              po.NOTES_1)
      myHtml = myHtml.Replace(StringTable.GetString(-54487407),
                              po.NOTES_2)
      myHtml = myHtml.Replace(StringTable.GetString(-54487423),
                              po.NOTES_3)
      myHtml = myHtml.Replace(StringTable.GetString(-54487311),
                              CurrencyFunctions.Currency.getCurrencyById(po.CURRENCYID).CODE)
      myHtml = myHtml.Replace(StringTable.GetString(-54487321),
                              CurrencyFunctions.Currency.getHtmlForCurrencySymbol(CurrencyFunctions.Currency.getCurrencyById(po.CURRENCYID).SYMBOL))
      ' This is the same token tested at the start; ident carries the suffix only when that branch
      ' chose the id token.
      myHtml = myHtml.Replace(StringTable.GetString(-54486275),
                              po.id & ident)
      myHtml = myHtml.Replace(StringTable.GetString(-54487345),
                              po.id)
      myHtml = myHtml.Replace(StringTable.GetString(-54487756),
                              po.ORDER_NUMBER & ident2)
      Dim dueDateForAnyBase As String = String.Empty
      Dim dueDateForDisplay As String = String.Empty
      ' Comparing a Date with Nothing tests for the default Date value, so an unset due date
      ' leaves all three due-date tokens replaced by empty text.
      If po.DUE_DATE <> Nothing Then
         dueDateForAnyBase = po.DUE_DATE.ToString(StringTable.GetString(-54383628))
         dueDateForDisplay = po.DUE_DATE.ToString(StringTable.GetString(-54392142))
      End If
      myHtml = myHtml.Replace(StringTable.GetString(-54350034), dueDateForAnyBase)
      myHtml = myHtml.Replace(StringTable.GetString(-54350063), dueDateForAnyBase)
      myHtml = myHtml.Replace(StringTable.GetString(-54487779), dueDateForDisplay)

      ' ExpandTemplate receives the HTML after the order and company tokens above are filled,
      ' while the tokens handled below are still raw at that point.
      myHtml = DocumentTemplateRenderer.ExpandTemplate(po, settings, myHtml)

      myHtml = myHtml.Replace(StringTable.GetString(-54350325), userRights.name)
      myHtml = myHtml.Replace(StringTable.GetString(-54487687), userRights.name)
      myHtml = myHtml.Replace(StringTable.GetString(-54487709), userRights.emailAddress)
      myHtml = myHtml.Replace(StringTable.GetString(-54487732), po.raisedByName)
      myHtml = myHtml.Replace(StringTable.GetString(-54487627), po.raisedByEmailAddress)
      myHtml = myHtml.Replace(StringTable.GetString(-54350221), Today.ToString(StringTable.GetString(-54392142)))
      ' The titles are substituted late, after ExpandTemplate, although whether they carry the
      ' suffix was decided from the raw template at the start.
      myHtml = myHtml.Replace(StringTable.GetString(-54350226), newPurchaseOrderIdTitle)
      myHtml = myHtml.Replace(StringTable.GetString(-54486675), newPurchaseOrderTitle)
      ' Fills three approver lists, all names only: all approvers, only those who accepted, and
      ' all roles.
      myHtml = myHtml.Replace(StringTable.GetString(-54487651), po.getApproverList(PurchaseOrderFunctions.PurchaseOrderAuthorisation.ApproverListScope.ALL_APPROVERS, PurchaseOrderFunctions.PurchaseOrderAuthorisation.ApproverListFormat.NAMES_ONLY))
      myHtml = myHtml.Replace(StringTable.GetString(-54487668), po.getApproverList(PurchaseOrderFunctions.PurchaseOrderAuthorisation.ApproverListScope.ONLY_ACCEPTED, PurchaseOrderFunctions.PurchaseOrderAuthorisation.ApproverListFormat.NAMES_ONLY))
      myHtml = myHtml.Replace(StringTable.GetString(-54487566), po.getApproverList(PurchaseOrderFunctions.PurchaseOrderAuthorisation.ApproverListScope.ALL_ROLES, PurchaseOrderFunctions.PurchaseOrderAuthorisation.ApproverListFormat.NAMES_ONLY))
      ' Supplier contact fields come from the supplier record, except SUPP_TEL_NUMBER, which is
      ' read from the order.
      myHtml = myHtml.Replace(StringTable.GetString(-54487588), po.TAKEN_BY)
      myHtml = myHtml.Replace(StringTable.GetString(-54487601), supp.TELEPHONE)
      myHtml = myHtml.Replace(StringTable.GetString(-54488024), supp.TELEPHONE_2)
      myHtml = myHtml.Replace(StringTable.GetString(-54488041), supp.E_MAIL)
      myHtml = myHtml.Replace(StringTable.GetString(-54487940), supp.E_MAIL2)
      myHtml = myHtml.Replace(StringTable.GetString(-54487964), supp.E_MAIL3)
      myHtml = myHtml.Replace(StringTable.GetString(-54487988), supp.CONTACT_NAME)
      myHtml = myHtml.Replace(StringTable.GetString(-54487894), supp.TRADE_CONTACT)
      myHtml = myHtml.Replace(StringTable.GetString(-54487925), po.SUPP_TEL_NUMBER)
      myHtml = myHtml.Replace(StringTable.GetString(-54487821), supp.WWW)
      Dim projectReference As String = String.Empty
      Dim projectName As String = String.Empty
      Try
         Dim proj As ProjectFunctions.Project
         ' This project comes from the first line item. An order with no line items makes First
         ' throw, and a failed lookup makes reading proj throw. In either case the empty Catch
         ' leaves both values empty, so their tokens are removed.
         proj = Globals.Database.GetRecord(Of ProjectFunctions.Project)(StringTable.GetString(-54300763), CStr(po.lineItems.First.PROJECT_ID))
         projectReference = proj.Reference
         projectName = proj.Name
      Catch
      End Try
      myHtml = myHtml.Replace(StringTable.GetString(-54487846), projectReference)
      myHtml = myHtml.Replace(StringTable.GetString(-54488261), projectName)

      Dim deliveryAddressProjectReference As String = String.Empty
      Dim deliveryAddressProjectName As String = String.Empty
      Dim deliveryAddressProjectDescription As String = String.Empty
      Dim deliveryAddressProjectAddress1 As String = String.Empty
      Dim deliveryAddressProjectAddress2 As String = String.Empty
      Dim deliveryAddressProjectAddress3 As String = String.Empty
      Dim deliveryAddressProjectAddress4 As String = String.Empty
      Dim deliveryAddressProjectAddress5 As String = String.Empty
      Dim deliveryAddressProjectContact As String = String.Empty
      Try
         Dim proj As ProjectFunctions.Project
         ' The delivery-address project comes from the order header's PROJECT_ID instead. Values
         ' are assigned in order, so an exception partway through keeps those read before it and
         ' leaves the rest empty.
         proj = Globals.Database.GetRecord(Of ProjectFunctions.Project)(StringTable.GetString(-54300763), CStr(po.PROJECT_ID))
         deliveryAddressProjectReference = proj.Reference
         deliveryAddressProjectName = proj.Name
         deliveryAddressProjectDescription = proj.Description
         deliveryAddressProjectAddress1 = proj.Address1
         deliveryAddressProjectAddress2 = proj.Address2
         deliveryAddressProjectAddress3 = proj.Address3
         deliveryAddressProjectAddress4 = proj.Address4
         deliveryAddressProjectAddress5 = proj.Address5
         deliveryAddressProjectContact = proj.Contact
      Catch
      End Try
      ' Reference and name are each written to two tokens, this pair and the next.
      myHtml = myHtml.Replace(StringTable.GetString(-54488293), deliveryAddressProjectReference)
      myHtml = myHtml.Replace(StringTable.GetString(-54488316), deliveryAddressProjectName)

      myHtml = myHtml.Replace(StringTable.GetString(-54488224), deliveryAddressProjectReference)
      myHtml = myHtml.Replace(StringTable.GetString(-54488243), deliveryAddressProjectName)
      myHtml = myHtml.Replace(StringTable.GetString(-54488151), deliveryAddressProjectDescription)
      myHtml = myHtml.Replace(StringTable.GetString(-54488182), deliveryAddressProjectAddress1)
      myHtml = myHtml.Replace(StringTable.GetString(-54488083), deliveryAddressProjectAddress2)
      myHtml = myHtml.Replace(StringTable.GetString(-54488116), deliveryAddressProjectAddress3)
      myHtml = myHtml.Replace(StringTable.GetString(-54488529), deliveryAddressProjectAddress4)
      myHtml = myHtml.Replace(StringTable.GetString(-54488562), deliveryAddressProjectAddress5)
      myHtml = myHtml.Replace(StringTable.GetString(-54488479), deliveryAddressProjectContact)

      ' CleanHtml runs on the fully substituted HTML, before it is split.
      myHtml = CreditControllerOperations.CleanHtml(myHtml)
      Dim purchaseOrderAdditionalElements As String = Nothing
      Dim partsForDetailAndRelatedDeliveriesSeparatedByTags() As String
      Dim poTableSplit() As String = {StringTable.GetString(-54350256)}
      ' Only the first two parts are used. For text of the form A, separator, B, separator, C, the
      ' primary is A, the secondary is B, and C is dropped. With no separator, the whole HTML is
      ' the primary and the secondary stays Nothing.
      partsForDetailAndRelatedDeliveriesSeparatedByTags = myHtml.Split(poTableSplit, StringSplitOptions.None)
      If partsForDetailAndRelatedDeliveriesSeparatedByTags.Length > 1 Then
         myHtml = partsForDetailAndRelatedDeliveriesSeparatedByTags(0)
         purchaseOrderAdditionalElements = partsForDetailAndRelatedDeliveriesSeparatedByTags(1)
      End If
      Dim result As New ValueHolder
      result.SetPrimaryValue(myHtml)
      result.SetSecondaryValue(purchaseOrderAdditionalElements)
      Return result
   End Function

   ''' <summary>
   ''' The body is empty, so calling this has no effect.
   ''' </summary>
   Friend Sub ReservedNoOperation()

   End Sub

#Region "Updating PO from Invoice Creation Route"

   ''' <summary>
   '''   Updates the POs in an invoice batch
   '''   from the delivery information
   ''' </summary>
   Friend Sub ProcessPurchaseOrderTransactions(ByVal creator As TransactionCreator)
      Dim userRights As PurchaseOrderFunctions.PurchaseOrderUserRights
      Dim poId As Integer
      Dim po As PurchaseOrderFunctions.PurchaseOrder
      Dim relatedPOs As New Dictionary(Of Integer, PurchaseOrderFunctions.PurchaseOrder)
      ' Deliveries are walked over every split of every header in creator.transactionsToCreate,
      ' and splits with no relatedDeliveries are skipped.
      For Each invoiceHeader As HeaderData In creator.transactionsToCreate
         For Each invoiceSplit As SplitData In invoiceHeader.splits
            If invoiceSplit.relatedDeliveries Is Nothing Then
               Continue For
            End If
            For Each relatedDelivery As RelatedDelivery In invoiceSplit.relatedDeliveries
               poId = relatedDelivery.poId
               ' Each order id is fetched once and cached, including a Nothing result. An id that
               ' cannot be loaded is therefore not fetched again, but it is logged with event
               ' 52846 for every delivery that refers to it.
               If Not relatedPOs.Keys.Contains(poId) Then
                  'retrieve po and store in dictionary
                  po = GetPurchaseOrderById(poId, 0)
                  relatedPOs.Add(poId, po)
               End If
               If relatedPOs(poId) Is Nothing Then
                  EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, _
                                          StringTable.GetString(-54488507) & CStr(poId) & StringTable.GetString(-54488415), _
                                          52846, _
                                          0, _
                                          0)
               Else
                  ' Every delivery for an order is applied to the same cached instance, so several
                  ' deliveries on one order add up before it is saved.
                  relatedPOs(poId).updateWithDeliveryInformation(relatedDelivery)
               End If
            Next
         Next
      Next
      'we've got all the pos in a dictionary
      'loop through them for status and emails
      userRights = New PurchaseOrderFunctions.PurchaseOrderUserRights
      ' The rights used for all status changes and saves below are loaded for the batch creator's
      ' email address, and user id 0 is passed throughout.
      userRights.emailAddress = creator.userEmailAddress
      userRights = LoadUserRights(userRights, userRights.emailAddress, 0)

      ' Nothing entries cached above are logged again here with event 52847, once per order id.
      For Each po In relatedPOs.Values.ToList
         If po Is Nothing Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, _
                                    StringTable.GetString(-54488368), _
                                    52847, _
                                    0, _
                                    0)
         Else
            ' The status changes only when checkForFinalInvoiceAndAddAuditLine returns True, but
            ' the order is saved below in either case.
            If po.checkForFinalInvoiceAndAddAuditLine(userRights) Then
               ChangePurchaseOrderStatus(po, _
                                         userRights.emailAddress, _
                                         userRights, _
                                         StringTable.GetString(-54475861), _
                                         0)
            End If

            ' The save runs before isUpdate is set and updateIfReferenceMatches is called, so
            ' those two steps act on an order already saved with its delivery information.
            UpdatePurchaseOrder(po, _
                                userRights.emailAddress, _
                                0)
            po.isUpdate = True
            po.updateIfReferenceMatches()
         End If

      Next

   End Sub

#End Region

End Module
