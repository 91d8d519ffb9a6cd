' Builds and queues purchase order emails, talks to a web service about approval links, acts on
' approval messages from a web app, and prepares purchase orders for background processing.
' SendPurchaseOrderEmail chooses a PurchaseOrderEmail2 builder for the email type and hands the
' result to SendEmailToRecipients, which queues one copy per recipient and then starts the
' dispatcher once. The link requests are serialized by the Build…Request functions and sent
' through HttpRequester, and their responses are read back with the same
' JsonSettings.DefaultOptions. LoadPurchaseOrderUsers reads the temporary table that
' RefreshPurchaseOrderCaches drops and recreates, so the refresh must run first.
' EnsureReferenceDataLoaded fills the shared static lists that LoadPurchaseOrderMessageData then
' copies into a message for the web app.
Imports System.Text

Imports AdvantageCommonCode
Imports AdvantageCommonCode.Licencing

Imports Newtonsoft.Json

Partial Module PurchaseOrderProcessing

    ''' <summary>
    ''' Returns True without sending anything when notifications are disabled, so callers treat
    ''' suppressed mail as delivered. It returns False when no builder matches the type, when the
    ''' builder yields no recipients, when the sender address is blank, or when
    ''' SendEmailToRecipients reports a failed queue. po may be Nothing, and then the sender comes
    ''' only from the purchaseOrderRaiserEmailAddress setting. The builders still receive po as it
    ''' is.
    ''' </summary>
    Friend Function SendPurchaseOrderEmail(ByVal po As PurchaseOrderFunctions.PurchaseOrder,
                         ByVal emailType As PurchaseOrderFunctions.PurchaseOrderEmailType,
                         ByVal sessionId As Integer,
                         ByVal extraRecipients As List(Of String),
                         ByVal webAppAction As String) As Boolean

        ' System.Enum.GetName returns Nothing for a value that is not defined in the enum, and &
        ' turns that into an empty string, so this log line cannot throw on an unknown type.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Purchase Order Email of Type: " & System.Enum.GetName(GetType(PurchaseOrderFunctions.PurchaseOrderEmailType), emailType), 52767US, 0S, 0)

        '   Stop emails for customers that don't want or cannot save POC deliveries
        Dim pocSettings As PurchaseOrderFunctions.PocSystemSettings = GetSystemSettings()
        ' This check runs before any descriptor is built, so a disabled site does no builder work
        ' and touches no recipient list.
        If pocSettings.disableEmailNotifications Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "sendPoEmail: emails disabled by customer setting", 52768US, 2S, sessionId)
            Return True
        End If

        ' Starts False so that every path that does not reach SendEmailToRecipients reports
        ' failure.
        Dim emailSendStatus As Boolean = False

        ' The label gains " - " plus the raiser's name when a PO is given, for example "Purchase
        ' Order Control Email - A" for raisedByName "A".
        Dim raisedBy As String = "Purchase Order Control Email"
        Dim emailFromAddress As String = Settings.getValue("purchaseOrderRaiserEmailAddress")
        Dim raisedByName As String = String.Empty

        ' With a PO, its raiser address replaces the setting value even when that address is
        ' blank. A blank address is then caught by the String.IsNullOrEmpty check before sending.
        If (po IsNot Nothing) Then
            raisedBy += " - " & po.raisedByName
            emailFromAddress = po.raisedByEmailAddress
            raisedByName = po.raisedByName
        End If

        Dim emailDescriptor As PurchaseOrderEmail2 = Nothing
        ' Nothing in this method changes this flag, so it always reaches SendEmailToRecipients as
        ' True. There, the doNotBccInternalEmails setting alone decides whether the default BCC is
        ' dropped.
        Dim includeFirstLineApprovalSpan As Boolean = True

        ' REQUEST_EMAIL, URGENT_EMAIL and DOCUMENT_ATTACHED_NOTIFICATION share
        ' CreatePurchaseOrderEmail, which is also given emailType so it can tell them apart. Every
        ' other listed type has its own builder. A type with no Case leaves emailDescriptor as
        ' Nothing, which leads to the error log and a False result.
        Select Case emailType
            Case PurchaseOrderFunctions.PurchaseOrderEmailType.REQUEST_EMAIL,
            PurchaseOrderFunctions.PurchaseOrderEmailType.URGENT_EMAIL,
            PurchaseOrderFunctions.PurchaseOrderEmailType.DOCUMENT_ATTACHED_NOTIFICATION

                emailDescriptor = PurchaseOrderEmail2.CreatePurchaseOrderEmail(po, pocSettings, emailType, sessionId)

            Case PurchaseOrderFunctions.PurchaseOrderEmailType.CANCEL_EMAIL
                emailDescriptor = PurchaseOrderEmail2.CreateAuthorisationRequestEmail(po, pocSettings, sessionId)

            Case PurchaseOrderFunctions.PurchaseOrderEmailType.APPROVE_EMAIL
                emailDescriptor = PurchaseOrderEmail2.CreateApprovalEmail(po, pocSettings, sessionId)

            Case PurchaseOrderFunctions.PurchaseOrderEmailType.REJECT_EMAIL
                emailDescriptor = PurchaseOrderEmail2.CreateRejectionEmail(po, pocSettings, sessionId)

            Case PurchaseOrderFunctions.PurchaseOrderEmailType.PO_MARKED_COMPLETE_EMAIL
                emailDescriptor = PurchaseOrderEmail2.CreateOrderStatusEmail(po, pocSettings, sessionId)

            Case PurchaseOrderFunctions.PurchaseOrderEmailType.PARTIAL_DELIVERY_RECEIVED_EMAIL
                emailDescriptor = PurchaseOrderEmail2.CreateOrderStatusReminderEmail(po, pocSettings, sessionId)

            Case PurchaseOrderFunctions.PurchaseOrderEmailType.SAGE_RECONCILIATION

                emailDescriptor = PurchaseOrderEmail2.CreateOrderListEmail(po, pocSettings, sessionId)

            Case PurchaseOrderFunctions.PurchaseOrderEmailType.DELIVERY_NOT_SAVED

                emailDescriptor = PurchaseOrderEmail2.CreateOrderCancelledEmail(po, pocSettings, sessionId)

            Case PurchaseOrderFunctions.PurchaseOrderEmailType.PDF_NOT_SENT

                emailDescriptor = PurchaseOrderEmail2.CreateOrderHeldEmail(po, pocSettings, sessionId)

            Case PurchaseOrderFunctions.PurchaseOrderEmailType.UNABLE_TO_APPROVE_PO_VIA_WEBAPP_EMAIL

                ' Only this builder receives webAppAction, so the parameter has no effect for any
                ' other email type.
                emailDescriptor = PurchaseOrderEmail2.CreateErrorNotificationEmail(po, pocSettings, webAppAction, sessionId)

            Case PurchaseOrderFunctions.PurchaseOrderEmailType.MARKED_COMPLETE_EXTERNALLY_EMAIL

                emailDescriptor = PurchaseOrderEmail2.CreateOrderStatusUpdateEmail(po, pocSettings, sessionId)

        End Select

        ' A Nothing descriptor is treated as a failure rather than an exception, so the caller
        ' only sees False and the error log entry.
        If (emailDescriptor Is Nothing) Then

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "sendPoEmail: emailDescriptor is null", 52769US, 0S, 0)

            emailSendStatus = False

        Else

            '   Add the email signature
            emailDescriptor.GetBody().Append(Email.BuildSignature())

            ' A Nothing list means no extra recipients. The extras are added to the builder's
            ' recipients and are handled exactly like them from here on.
            If extraRecipients IsNot Nothing Then
                For Each recipient As String In extraRecipients
                    emailDescriptor.GetRecipients().Add(recipient)
                Next
            End If

            ' The recipient count is checked before the sender address, so a message with neither
            ' logs only the first warning. Both cases leave emailSendStatus False.
            If emailDescriptor.GetRecipients().Count = 0 Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "sendPoEmail: no attachments to send...", 52770US, 0S, 0)
            ElseIf String.IsNullOrEmpty(emailFromAddress) Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "sendPoEmail: emailFromAddress is blank", 52771US, 0S, 0)
            Else

                ' GetRecipients().ToList() hands over a new list, and GetPlainRecipients() is
                ' matched to it by position inside SendEmailToRecipients. So the two lists' order
                ' must line up for each recipient to get the right body token.
                emailSendStatus = SendEmailToRecipients(raisedBy,
                                      emailFromAddress,
                                      emailDescriptor.GetRecipients().ToList(),
                                      raisedByName,
                                      emailDescriptor.GetPlainRecipients(),
                                      po,
                                      emailDescriptor.GetSubject(),
                                      emailDescriptor.GetBody().ToString(),
                                      sessionId,
                                      emailDescriptor.GetAttachmentNames(),
                                      pocSettings,
                                      includeFirstLineApprovalSpan)
            End If

        End If

        Return emailSendStatus

    End Function

    ''' <summary>
    ''' Queues one email per address, each addressed to that single recipient, with the same
    ''' subject, sender, BCC and attachments. The body is varied by replacing a resolved placeholder
    ''' with a per-recipient token. Each queue call has its own Try, so one failure marks the result
    ''' False but does not stop the remaining recipients. StartSending runs once at the end.
    ''' </summary>
    Private Function SendEmailToRecipients(ByVal raisedBy As String,
                         ByVal emailFromAddress As String,
                         ByVal emailRecipients As List(Of String),
                         ByVal displayNameOfSender As String,
                         ByVal plainRecipients As List(Of String),
                         ByVal po As PurchaseOrderFunctions.PurchaseOrder,
                         ByVal emailSubject As String,
                         ByVal emailBody As String,
                         ByVal sessionId As Integer,
                         ByVal attachments As List(Of String),
                         ByVal pocSettings As PurchaseOrderFunctions.PocSystemSettings,
                         ByVal includeFirstLineApprovalSpan As Boolean
                         ) As Boolean

        ' Starts True and is only set to False inside the Catch, so an empty recipient list
        ' returns True.
        Dim sendStatus As Boolean = True

        ' This value is the sender address alone and is passed unchanged to every QueueEmail call
        ' below.
        Dim emailRecipientsMasterString As String = emailFromAddress

        ' add the default email account to BCC ...
        Dim defaultBcc As New List(Of String)
        ' The default BCC is added only when bccAllEmailsTo has content. It is left out when both
        ' includeFirstLineApprovalSpan and doNotBccInternalEmails are True. And is not
        ' short-circuiting, but both operands are plain Boolean values, so evaluation order has no
        ' side effects.
        If Not pocSettings.bccAllEmailsTo.isNullEmptyOrWhiteSpace() Then

            If (includeFirstLineApprovalSpan And pocSettings.doNotBccInternalEmails) Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Not BCCing Default account due to setting doNotBccInternalEmails", 52848US, 0S, 0)
            Else
                defaultBcc.Add(pocSettings.bccAllEmailsTo)
            End If
        End If

        ' emailCounter indexes plainRecipients in step with the position in emailRecipients.
        ' plainRecipients must not be Nothing, because its Count is read on every pass.
        Dim emailCounter As Integer = 0

        '   Wrap sending to each separate PO email recipient in it's own exception handler to avoid any exception stopping all email sending
        For Each emailRecipient As String In emailRecipients
            ' Because this is declared inside the loop, it starts empty each time and holds only
            ' the current recipient when logged.
            Dim emailRecipientsString As String = String.Empty
            If emailRecipientsString <> String.Empty Then
                emailRecipientsString = emailRecipientsString & ", "
            End If
            emailRecipientsString = emailRecipientsString & emailRecipient

            Dim tokenValue As String = Nothing
            ' When plainRecipients is shorter than emailRecipients, the later recipients get an
            ' empty token. For example, with three recipients and two plain entries, the third
            ' body has the placeholder replaced by "".
            If (plainRecipients.Count > emailCounter) Then
                tokenValue = BuildEmailBody(po, plainRecipients(emailCounter), sessionId)
            Else
                tokenValue = String.Empty
            End If

            ' Replace works on the unchanged emailBody each time, so each recipient's body starts
            ' from the original text. A previous recipient's token never carries over.
            Dim modifiedEmailBody As String = emailBody.Replace(StringResolver.GetString(-54516600), tokenValue)
            Try

                ' The To list holds only the current address, so recipients do not see one
                ' another. All the other arguments are identical for every recipient in this call.
                EmailDispatcher.QueueEmail(raisedBy,
                                       emailFromAddress,
                                       New List(Of String) From {emailRecipient},
                                       displayNameOfSender,
                                       emailRecipientsMasterString,
                                       defaultBcc,
                                       emailSubject,
                                       modifiedEmailBody,
                                       String.Empty,
                                       sessionId,
                                       attachments,
                                       False)

                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "sendPoEmail: emails sent OK to " & emailRecipientsString & StringResolver.GetString(-54384263) & emailSubject, 52772US, 2S, sessionId)

            Catch ex As Exception

                EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "sendPoEmail: Exception occurred sending email to " & emailRecipient & ": " & ex.ToString(), 52773US, 2S, sessionId)
                ' On a failed queue, Settings.updateSettings is called with Nothing before the
                ' overall result is marked False. The loop then continues with the next address.
                Settings.updateSettings(Nothing)
                sendStatus = False

            End Try

            ' The counter is increased outside the Try, so after a failed recipient the next one
            ' still lines up with its own plainRecipients entry.
            emailCounter += 1

        Next

        ' Called once after the loop, even when some queue calls failed or nothing was queued.
        ' Emails queued above go out from here, not from QueueEmail.
        EmailDispatcher.StartSending(sessionId)

        Return sendStatus

    End Function

    ''' <summary>
    ''' Builds the token text for one recipient: a template body with a fixed heading, a label that
    ''' embeds the current company id between two resolved strings, and a third resolved string. The
    ''' result depends only on the company id and those strings.
    ''' </summary>
    Private Function BuildEmailBody(ByVal po As PurchaseOrderFunctions.PurchaseOrder,
                                    ByVal emailRecipient As String,
                                    ByVal sessionId As Integer) As String

        Dim sb As New StringBuilder()

        Dim labelHtmlText As String = StringResolver.GetString(-54489327) & CStr(Globals.CurrentCompany.GetId()) & StringResolver.GetString(-54489251)

        sb.Append(Email.BuildTemplateBody("You were issued a Purchase Order awaiting your authorisation", labelHtmlText, StringResolver.GetString(-54398200)))

        Return sb.ToString()


    End Function

    ''' <summary>
    ''' Sends the request built by BuildControlWebRequest and parses the JSON reply into a
    ''' PurchaseOrderControlWebResponse. Any exception from sending or parsing is caught and turned
    ''' into a response with operationSucceeded False and errorMessage set to the exception message,
    ''' so this function does not throw for those steps. A JSON null reply deserializes to Nothing.
    ''' </summary>
    Private Function SendControlWebRequest(ByVal po As PurchaseOrderFunctions.PurchaseOrder,
                                           ByVal emailRecipient As String,
                                           ByVal sessionId As Integer) As PurchaseOrderControlWebResponse

        ' This instance is replaced on both the success and the failure path.
        Dim generateMagicLinksResponse As PurchaseOrderControlWebResponse = New PurchaseOrderControlWebResponse()

        Try

            ' The same JsonSettings.DefaultOptions are used here as in BuildControlWebRequest, so
            ' property naming matches in both directions.
            generateMagicLinksResponse = JsonConvert.DeserializeObject(Of PurchaseOrderControlWebResponse)(HttpRequester.SendRequest(BuildControlWebRequest(po, emailRecipient)), JsonSettings.DefaultOptions)

        Catch ex As Exception

            generateMagicLinksResponse = New PurchaseOrderControlWebResponse()
            generateMagicLinksResponse.errorMessage = ex.Message
            generateMagicLinksResponse.operationSucceeded = False

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "generateMagicLinksForApprovePo: Exception occurred sending email to " & ": " & ex.ToString(), 52775US, 0S, 0)

        End Try

        Return generateMagicLinksResponse

    End Function

    ''' <summary>
    ''' Serializes a request with messageType generateMagicLinksForSpecificPo for one recipient
    ''' address. It carries the PO id, version, the group the PO is awaiting, the licence id and the
    ''' current company id. po must not be Nothing, because its fields are read directly.
    ''' </summary>
    Friend Function BuildControlWebRequest(ByVal po As PurchaseOrderFunctions.PurchaseOrder,
                                           ByVal emailRecipient As String) As String

        ' Licence.getLicence() and Globals.CurrentCompany are read at build time, so the request
        ' reflects the licence and company current when it is built.
        Dim message As PurchaseOrderControlWebRequest = New PurchaseOrderControlWebRequest() With {.messageType = "generateMagicLinksForSpecificPo",
                                                                                                    .poId = po.id,
                                                                                                    .poVersion = po.poVersion,
                                                                                                    .emailAddress = emailRecipient,
                                                                                                    .awaitingAuthorisationInGroupId = po.awaitingAuthorisationInGroup,
                                                                                                    .licenceId = Licence.getLicence().id,
                                                                                                    .companyId = Globals.CurrentCompany.GetId()}

        Return JsonConvert.SerializeObject(message, JsonSettings.DefaultOptions)

    End Function

    ''' <summary>
    ''' Sends an invalidateLinksForPo request only when at least one of the two operations looked up
    ''' by id is licensed. Otherwise nothing is sent. Failures are logged and swallowed, so callers
    ''' continue whether or not the service accepted the request.
    ''' </summary>
    Private Sub NotifyControlWebLinks(ByVal po As PurchaseOrderFunctions.PurchaseOrder,
                                      ByVal invalidateLinksForAllPoVersions As Boolean)

        ' Or is not short-circuiting, so both licence checks run even when the first is already
        ' True.
        If (Licence.getLicence().isOperationLicensed(Operation.getOperationById(CType(53, OperationId)))) Or
            (Licence.getLicence().isOperationLicensed(Operation.getOperationById(CType(54, OperationId)))) Then

            Dim enhancedMagicLinksCancelResponse As PurchaseOrderControlWebResponse = New PurchaseOrderControlWebResponse()

            Try

                ' A successful call replaces the default response with the parsed reply. The
                ' exception path sets operationSucceeded False.
                enhancedMagicLinksCancelResponse = JsonConvert.DeserializeObject(Of PurchaseOrderControlWebResponse)(HttpRequester.SendRequest(BuildInvalidateLinksRequest(po, invalidateLinksForAllPoVersions)), JsonSettings.DefaultOptions)

            Catch ex As Exception

                enhancedMagicLinksCancelResponse = New PurchaseOrderControlWebResponse()
                enhancedMagicLinksCancelResponse.operationSucceeded = False
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "cancelMagicLinks: Exception occurred sending web request: " & ex.ToString(), 52776US, 0S, 0)

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Builds the same request shape as BuildControlWebRequest, but without an email address and
    ''' with messageType invalidateLinksForPo. It adds the flag that says whether links for every PO
    ''' version, rather than only po.poVersion, should be invalidated.
    ''' </summary>
    Friend Function BuildInvalidateLinksRequest(ByVal po As PurchaseOrderFunctions.PurchaseOrder,
                                                ByVal invalidateLinksForAllPoVersions As Boolean) As String


        ' messageType is the only field that tells the service which action to take, so it must
        ' stay in step with what the service expects.
        Dim message As PurchaseOrderControlWebRequest = New PurchaseOrderControlWebRequest() With {.messageType = "invalidateLinksForPo",
                                                                                                    .poId = po.id,
                                                                                                    .poVersion = po.poVersion,
                                                                                                    .awaitingAuthorisationInGroupId = po.awaitingAuthorisationInGroup,
                                                                                                   .licenceId = Licence.getLicence().id,
                                                                                                   .companyId = Globals.CurrentCompany.GetId(),
                                                                                                   .invalidateLinksForAllPoVersions = invalidateLinksForAllPoVersions}

        Return JsonConvert.SerializeObject(message, JsonSettings.DefaultOptions)

    End Function

    ''' <summary>
    ''' Approves a PO on behalf of the address in the web app message, but only while the PO still
    ''' awaits the group the message names. The address is lower-cased before use, and
    ''' webAppMessage.emailAddress must not be Nothing. Only ValidationException is turned into a
    ''' failure result; other exceptions from AuthorisePurchaseOrder propagate.
    ''' </summary>
    Friend Sub ProcessApprovalMessage(ByVal webAppMessage As WebappMessageProcessing.PurchaseOrderApprovalMessage)

        Dim success As Boolean = False
        Dim output As String = Nothing

        Dim approverEmail As String = webAppMessage.emailAddress.ToLower
        ' The PO is loaded again instead of being taken from the message, so the group check below
        ' uses its current state.
        Dim po As PurchaseOrderFunctions.PurchaseOrder = GetPurchaseOrderById(webAppMessage.poId, 0)

        ' For example, a message for group 2 arriving after the PO has moved to group 3 is refused
        ' with the fixed message and logged as a warning. A link from an earlier stage therefore
        ' cannot approve a later stage.
        If (po.awaitingAuthorisationInGroup = webAppMessage.awaitingAuthorisationInGroupId) Then
            Try
                Dim response As ServerMessaging.Outcome = AuthorisePurchaseOrder(po, approverEmail, 0)
                success = response._succeeded
                output = response._message
            Catch ex As ValidationException
                success = False
                output = ex.Message
            End Try
        Else
            success = False
            output = "The Purchase Order is no longer in the person's approval group - will not try to authorise it on their behalf."
        End If

        ' Both outcomes are only logged; the Sub returns nothing to its caller.
        If success = False Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "processApproveWebMessage: failed to approve PO for " & approverEmail & ", errorMessage: " & output, 52777US, 0S, 0)
        Else
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "processApproveWebMessage: " & output, 52778US, 0S, 0)
        End If

    End Sub

    ''' <summary>
    ''' Loads the approver's rights by lower-cased address and passes the PO, the address, the
    ''' rights and a resolved status string to ChangePurchaseOrderStatus. A False result is only
    ''' logged as an error and is not raised.
    ''' </summary>
    Friend Sub ProcessApprovalRights(ByVal webAppMessage As WebappMessageProcessing.PurchaseOrderApprovalMessage)

        Dim approverEmail As String = webAppMessage.emailAddress.ToLower
        Dim po As PurchaseOrderFunctions.PurchaseOrder = GetPurchaseOrderById(webAppMessage.poId, 0)
        Dim userRights As PurchaseOrderFunctions.PurchaseOrderUserRights = New PurchaseOrderFunctions.PurchaseOrderUserRights With {.emailAddress = approverEmail}
        ' The rights object is seeded with the address and then replaced by whatever
        ' LoadUserRights returns.
        userRights = LoadUserRights(userRights, approverEmail, 0)

        Dim send As Boolean = ChangePurchaseOrderStatus(po, approverEmail, userRights, StringResolver.GetString(-54474362), 0)

        If Not send Then EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "processUnableToApproveWebMessage: Failed to send 'Unable to approve PO via the web-app' email ", 52779US, 0S, 0)

    End Sub


    ''' <summary>
    ''' Returns one ItemSummary per approval sequence number for the PO, each taken from its newest
    ''' row. The code comes from one column, the value from another and the description from the
    ''' name in a JSON user-rights column. It reads background_approval_versioned_list, which
    ''' RefreshPurchaseOrderCaches creates as a temporary table, so it must run where that table
    ''' exists.
    ''' </summary>
    Private Function LoadPurchaseOrderUsers(ByVal poId As Integer, sessionId As Integer) As List(Of PurchaseOrderFunctions.ItemSummary)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "getApprovalsForPo for " & CStr(poId), 52780US, 2S, sessionId)

        Dim approvals As New List(Of PurchaseOrderFunctions.ItemSummary)()

        ' ROW_NUMBER restarts at 1 for each APPR_SEQ_NO and orders by Created descending, then id
        ' descending, and the outer filter keeps row 1. For example, sequence 1 rows created at
        ' 09:00 and 10:00 keep only the 10:00 row, and equal Created values keep the higher id.
        ' APPR_SEQ_NO in the ORDER BY is constant within a partition, so it does not affect the
        ' choice.
        Dim getLatestPurchaseOrderApprovals As String = "
        SELECT * from (
            SELECT background_approval_versioned_list.*, ROW_NUMBER() OVER(PARTITION BY APPR_SEQ_NO ORDER BY APPR_SEQ_NO DESC, Created DESC, id DESC) AS latest_group_approval
            FROM background_approval_versioned_list
            WHERE background_approval_versioned_list.POC_PUR_ORD_ID = ?)a
                WHERE a.latest_group_approval = 1;"

        ' The single ? placeholder is bound positionally to poId.
        Dim queryParameters As New List(Of Object) From {poId}

        Dim dt As DataTable = Globals.Reporting.ExecuteQuery(getLatestPurchaseOrderApprovals, queryParameters, sessionId)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "getApprovalsForPo: Count of dt.Rows: " & CStr(dt.Rows.Count) & " for PO " & CStr(poId), 52781US, 2S, sessionId)

        ' The outer query has no ORDER BY, so the list follows whatever order the database
        ' returns.
        For Each approvalRow As DataRow In dt.Rows

            Dim workflow As PurchaseOrderFunctions.ItemSummary = New PurchaseOrderFunctions.ItemSummary()
            workflow.SetCode(CStr(approvalRow(StringResolver.GetString(-54512987))))
            ' CStr and CDec throw InvalidCastException on DBNull, and these lines sit outside the
            ' Try, so a null code or value aborts the whole call.
            workflow.SetValue(CDec(approvalRow(StringResolver.GetString(-54513014))))

            ' A row whose rights JSON fails to parse is still added, only without a description.
            ' Each bad row is logged separately.
            Try
                Dim userRights As PurchaseOrderFunctions.PurchaseOrderUserRights = JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PurchaseOrderUserRights)(CStr(approvalRow(StringResolver.GetString(-54358007))), JsonSettings.DefaultOptions)
                workflow.SetDescription(userRights.name)
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "getApprovalsForPO: Exception occurred getting approver names of Purchase Order: " & ex.ToString(), 52782US, 0S, 0)
            End Try

            approvals.Add(workflow)

        Next

        Return approvals

    End Function

    ''' <summary>
    ''' Drops background_approval_versioned_list if present, then recreates it with the structure of
    ''' the versioned background approval table. CREATE TABLE … LIKE copies columns and indexes but
    ''' no rows, so the table is empty afterwards. The drop must come first, because CREATE fails
    ''' when the table already exists.
    ''' </summary>
    Friend Sub RefreshPurchaseOrderCaches(ByVal sessionId As Integer)

        Dim query As String = "DROP TEMPORARY TABLE IF EXISTS background_approval_versioned_list;"
        Dim queryParameters As New List(Of Object) From {StringResolver.GetString(-54299127)}
        Globals.Reporting.ExecuteBatch(query, queryParameters, sessionId, False)

        query = "CREATE TEMPORARY TABLE background_approval_versioned_list LIKE appropriate_version.appropriate_versioned_background_approval_table;"
        Globals.Reporting.ExecuteBatch(query, queryParameters, sessionId, False)

    End Sub


    ''' <summary>
    ''' Refuses to continue without the licensed module or when the PO has no line items, throwing
    ''' RecoverableException in both cases. It stamps the session id on the PO, picks a description
    ''' of what will happen to it, optionally makes the PO id the order number, and then dispatches
    ''' the serialized PO as a ScheduledTask. The ServiceState from Dispatch is returned unchanged.
    ''' </summary>
    Friend Function StartPurchaseOrderWorkflow(ByVal thePurchaseOrder As PurchaseOrderFunctions.PurchaseOrder,
                                        ByVal isEdiRequest As Boolean,
                                        ByVal sessionId As Integer) As ServiceState


        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringResolver.GetString(-54490307), 52783US, 2S, sessionId)

        ' The licence failure is logged twice, the second time with the current user address,
        ' licence id and expiry, before the exception carrying the user-facing message is thrown.
        If Not LicenceLookup.IsModuleLicensed(New Operation(23, StringResolver.GetString(-54494851))) Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "sendPurchaseOrderToLegacy: Not licensed to save a Purchase Order", 52784US, 2S, sessionId)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "sendPurchaseOrderToLegacy: Not licensed... " & JsonSettings.CurrentUser.emailAddress & ", licence id " & CStr(JsonSettings.CurrentLicence.id) & ", expiry " & CStr(JsonSettings.CurrentLicence.expiryDate), 52785US, 2S, sessionId)
            Throw New RecoverableException("Your licence does not allow you to save a Purchase Order.")
        End If

        ' lineItems must not be Nothing, because Count is read directly. The exception for an
        ' empty list carries no message.
        If (thePurchaseOrder.lineItems.Count = 0) Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "sendPurchaseOrderToLegacy: purchase order must have at least one line item", 52786US, 2S, sessionId)
            Throw New RecoverableException()
        End If

        ' Set before serialization so the session id travels inside the JSON given to the task.
        thePurchaseOrder.sessionId = sessionId

        Dim pocSettings As PurchaseOrderFunctions.PocSystemSettings = GetSystemSettings()

        ' An admin edit with a nonzero order number uses automaticallyEmailSupplierAfterUpdates to
        ' pick one of two texts. Any other PO uses the "fully approved" text when
        ' automaticallyEmailSupplierOnceApproved is set, and otherwise the default. For example,
        ' isAdminEdit False with the once-approved setting True gives "PO fully approved - will
        ' automatically email supplier."
        Dim sendToLegacyAction As String = "purchase order saved, not sent"
        If (thePurchaseOrder.isAdminEdit And thePurchaseOrder.ORDER_NUMBER <> 0) Then
            If pocSettings.automaticallyEmailSupplierAfterUpdates Then
                sendToLegacyAction = "approver saved updates to Sage live PO - will automatically email supplier and update Sage"
            Else
                sendToLegacyAction = "approver saved updates to Sage live PO - will NOT reissue PO to supplier"
            End If
        ElseIf (pocSettings.automaticallyEmailSupplierOnceApproved) Then
            sendToLegacyAction = "PO fully approved - will automatically email supplier."
        End If

        ' This runs after the action text is chosen, so that choice sees the order number the PO
        ' arrived with. For example, id 1045 becomes ORDER_NUMBER "1045".
        If pocSettings.usePocIdAsSageOrderNumber Then

            thePurchaseOrder.ORDER_NUMBER = CStr(thePurchaseOrder.id)

        End If

        ' The PO is serialized here, so any later change to thePurchaseOrder does not reach the
        ' task.
        Dim wrEvent As New ScheduledTask(sendToLegacyAction, JsonConvert.SerializeObject(thePurchaseOrder, JsonSettings.DefaultOptions), ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING)

        Return wrEvent.Dispatch(True, sessionId)

    End Function

    ''' <summary>
    ''' Fills the message with every reference list the web app needs and marks it successful. If
    ''' EnsureReferenceDataLoaded throws RecoverableException, the message is returned at once with
    ''' operationSucceeded False and the exception text. Any other exception from loading or from
    ''' the getters propagates to the caller.
    ''' </summary>
    Private Function LoadPurchaseOrderMessageData(ByVal poMessage As PurchaseOrderFunctions.PurchaseOrderMessage,
                                                  ByVal sessionId As Integer) As Object

        Try
            ' Loading comes first so that the getters below read populated lists rather than
            ' fetching them one by one.
            EnsureReferenceDataLoaded(sessionId)

        Catch ex As RecoverableException
            poMessage.operationSucceeded = False
            poMessage.message = ex.Message

            Return poMessage
        End Try

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "getPurchaseOrderDataForWebApp: ", 52787US, 2S, sessionId)

        ' Each list is taken from its type's getter in Normal connection mode. The Boolean
        ' arguments differ per type and are passed as each getter defines them.
        poMessage.supplierCodes = SupplierFunctions.SupplierCode.getSupplierCodes(Constants.ConnectionMode.Normal, False, False, True, False, Nothing, Nothing)
        poMessage.customers = CustomerFunctions.Customer.getCustomers(Constants.ConnectionMode.Normal, False, False, Constants.LoadingMode.Normal, Nothing)
        poMessage.nominalCodes = NominalFunctions.NominalCode.getNominalCodes(Constants.ConnectionMode.Normal, False, False, Nothing)
        poMessage.departmentCodes = DepartmentFunctions.DepartmentCode.getDepartmentCodes(Constants.ConnectionMode.Normal, False, False, False, Nothing)
        poMessage.productCodes = ProductFunctions.ProductCode.getProductCodes(Constants.ConnectionMode.Normal, False, True, Constants.LoadingMode.Normal, True, False, Nothing)
        poMessage.projectCodes = ProjectFunctions.Project.getProjects(Constants.ConnectionMode.Normal, False, False, False, Nothing, Nothing)
        poMessage.costCodes = CostCodeFunctions.CostCode.getCostCodes(Constants.ConnectionMode.Normal, False, False, False, Nothing)
        poMessage.charityFunds = CharityFundFunctions.CharityFund.getCharityFunds(Constants.ConnectionMode.Normal, False, False, False, Nothing)
        poMessage.priceLists = PriceList.getPriceLists(Constants.ConnectionMode.Normal, False)
        poMessage.prices = Price.getPrices(Constants.ConnectionMode.Normal, Constants.LoadingMode.Normal, False)

        poMessage.taxCodes = TaxFunctions.TaxCode.getTaxCodes(Constants.ConnectionMode.Normal, False)

        poMessage.theSetupData = SetupDataFunctions.SetupData.getSetupData(Constants.ConnectionMode.Normal, False)

        ' Addresses are held per type, so COMPANY, CUSTOMER and SUPPLIER are each read with their
        ' own call.
        poMessage.companyAddresses = AddressFunctions.SageAddress.getAddresses(Constants.ConnectionMode.Normal, AddressFunctions.SageAddressTypes.COMPANY, False, Nothing)
        poMessage.customerAddresses = AddressFunctions.SageAddress.getAddresses(Constants.ConnectionMode.Normal, AddressFunctions.SageAddressTypes.CUSTOMER, False, Nothing)
        poMessage.supplierAddresses = AddressFunctions.SageAddress.getAddresses(Constants.ConnectionMode.Normal, AddressFunctions.SageAddressTypes.SUPPLIER, False, Nothing)
        poMessage.currencies = CurrencyFunctions.Currency.getCurrencies(Constants.ConnectionMode.Normal, False)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "getPurchaseOrderDataForWebApp output generated: ", 52788US, 2S, sessionId)

        ' Set only after every assignment has succeeded. An exception from any getter leaves this
        ' flag as it was on entry.
        poMessage.operationSucceeded = True

        Return poMessage

    End Function

    ''' <summary>
    ''' Each list is fetched only when not already loaded, and its flag is checked again after the
    ''' set. The first list still not loaded is reported with its fetch name and throws
    ''' SageServiceException. Lists after it are not tried, and lists loaded before it stay
    ''' loaded, so a retry fetches only the rest.
    ''' </summary>
    Friend Sub EnsureReferenceDataLoaded(ByVal sessionId As Integer)

        ' A Verbose entry marks the start. The matching end entry is written only when every list
        ' is loaded.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Starting bind of all sage lists.", 52789US, 2S, sessionId)

        Try

            ' Each block follows the same pattern: check the loaded flag, fetch by name through
            ' SageDataCache, store the result, and check the flag again. A list that is already
            ' loaded is neither fetched nor replaced.
            If Not SupplierFunctions.SupplierCode.isSupplierListLoaded() Then

                SupplierFunctions.SupplierCode.setSupplierCodes(SageDataCache(Of List(Of SupplierFunctions.SupplierCode)).Fetch("getSupplierCodes"), True)

                If Not SupplierFunctions.SupplierCode.isSupplierListLoaded() Then
                    ' HandleFileChanged is called with the same name used for the fetch before
                    ' throwing. That name therefore has to match the Fetch argument in each block.
                    DataCacheRefresher.HandleFileChanged("getSupplierCodes")
                    Throw New SageServiceException("Unable to process Purchase Order - supplier list not received from Sage")
                End If

            End If

            If Not CustomerFunctions.Customer.isCustomerListLoaded() Then

                CustomerFunctions.Customer.setCustomers(SageDataCache(Of List(Of CustomerFunctions.Customer)).Fetch("getCustomers"), True, True)

                If Not CustomerFunctions.Customer.isCustomerListLoaded() Then
                    DataCacheRefresher.HandleFileChanged("getCustomers")
                    Throw New SageServiceException("Unable to process Purchase Order - customer list not received from Sage")
                End If

            End If

            If Not NominalFunctions.NominalCode.isNominalListLoaded() Then

                NominalFunctions.NominalCode.setNominalCodes(SageDataCache(Of List(Of NominalFunctions.NominalCode)).Fetch("getNominalCodes"))

                If Not NominalFunctions.NominalCode.isNominalListLoaded Then
                    DataCacheRefresher.HandleFileChanged("getNominalCodes")
                    Throw New SageServiceException("Unable to process Purchase Order - Nominal list not received from Sage")
                End If

            End If

            If Not DepartmentFunctions.DepartmentCode.isDepartmentListLoaded() Then

                DepartmentFunctions.DepartmentCode.setDepartmentCodes(SageDataCache(Of List(Of DepartmentFunctions.DepartmentCode)).Fetch("getDepartments"))

                If Not DepartmentFunctions.DepartmentCode.isDepartmentListLoaded() Then
                    DataCacheRefresher.HandleFileChanged("getDepartments")
                    Throw New SageServiceException("Unable to process Purchase Order - Department list not received from Sage")
                End If

            End If

            If Not ProductFunctions.ProductCode.isProductListLoaded() Then

                ProductFunctions.ProductCode.setProductCodes(SageDataCache(Of List(Of ProductFunctions.ProductCode)).Fetch("getProductCodes"), True)

                If Not ProductFunctions.ProductCode.isProductListLoaded Then
                    DataCacheRefresher.HandleFileChanged("getProductCodes")
                    Throw New SageServiceException("Unable to process Purchase Order - Product list not received from Sage")
                End If

            End If

            If Not ProjectFunctions.Project.isProjectListLoaded() Then

                ProjectFunctions.Project.setProjects(SageDataCache(Of List(Of ProjectFunctions.Project)).Fetch("getProjects"))

                If Not ProjectFunctions.Project.isProjectListLoaded() Then
                    DataCacheRefresher.HandleFileChanged("getProjects")
                    Throw New SageServiceException("Unable to process Purchase Order - Project list not received from Sage")
                End If

            End If

            If Not CostCodeFunctions.CostCode.isCostCodeListLoaded() Then

                CostCodeFunctions.CostCode.setCostCodes(SageDataCache(Of List(Of CostCodeFunctions.CostCode)).Fetch("getCostCodes"))

                If Not CostCodeFunctions.CostCode.isCostCodeListLoaded() Then
                    DataCacheRefresher.HandleFileChanged("getCostCodes")
                    Throw New SageServiceException("Unable to process Purchase Order - Cost Code list not received from Sage")
                End If
            End If

            If Not TaxFunctions.TaxCode.isTaxCodeListLoaded Then

                TaxFunctions.TaxCode.setTaxCodes(SageDataCache(Of List(Of TaxFunctions.TaxCode)).Fetch("getTaxCodes"))

                If Not TaxFunctions.TaxCode.isTaxCodeListLoaded() Then
                    DataCacheRefresher.HandleFileChanged("getTaxCodes")
                    Throw New SageServiceException("Unable to process Purchase Order - Tax Code list not received from Sage")
                End If

            End If

            If Not CharityFundFunctions.CharityFund.isCharityFundListLoaded() Then

                CharityFundFunctions.CharityFund.setCharityFunds(SageDataCache(Of List(Of CharityFundFunctions.CharityFund)).Fetch("getCharityFunds"))

                If Not CharityFundFunctions.CharityFund.isCharityFundListLoaded() Then
                    DataCacheRefresher.HandleFileChanged("getCharityFunds")
                    Throw New SageServiceException("Unable to process Purchase Order - Charity Fund Code list not received from Sage")
                End If

            End If

            If Not SetupDataFunctions.SetupData.isSetupDataLoaded() Then

                SetupDataFunctions.SetupData.setSetupData(SageDataCache(Of SetupDataFunctions.SetupData).Fetch("getSetupData"))

                If Not SetupDataFunctions.SetupData.isSetupDataLoaded() Then
                    DataCacheRefresher.HandleFileChanged("getSetupData")
                    Throw New SageServiceException("Unable to process Purchase Order - Setup Data Code list not received from Sage")
                End If

            End If

            If Not PriceList.arePriceListsLoaded Then

                PriceList.setPriceLists(SageDataCache(Of List(Of PriceList)).Fetch("getPriceLists"))

                If Not PriceList.arePriceListsLoaded Then
                    DataCacheRefresher.HandleFileChanged("getPriceLists")
                    Throw New SageServiceException("Unable to process Purchase Order - Price List list not received from Sage")
                End If

            End If

            If Not Price.arePricesLoaded Then

                Price.setPrices(SageDataCache(Of List(Of Price)).Fetch("getPrices"), True)

                If Not Price.arePricesLoaded Then
                    DataCacheRefresher.HandleFileChanged("getPrices")
                    Throw New SageServiceException("Unable to process Purchase Order - Prices List list not received from Sage")
                End If

            End If

            ' COMPANY, CUSTOMER and SUPPLIER addresses share one setter keyed by address type.
            ' Each type has its own flag, so one can be loaded while another is still missing.
            If Not AddressFunctions.SageAddress.isAddressListLoaded(AddressFunctions.SageAddressTypes.COMPANY) Then

                AddressFunctions.SageAddress.setAddresses(AddressFunctions.SageAddressTypes.COMPANY,
                                                          SageDataCache(Of List(Of AddressFunctions.SageAddress)).Fetch("getCompanyAddresses"), True)

                If Not AddressFunctions.SageAddress.isAddressListLoaded(AddressFunctions.SageAddressTypes.COMPANY) Then
                    DataCacheRefresher.HandleFileChanged("getCompanyAddresses")
                    Throw New SageServiceException("Unable to process Purchase Order - Company Address list not received from Sage")
                End If

            End If

            If Not AddressFunctions.SageAddress.isAddressListLoaded(AddressFunctions.SageAddressTypes.CUSTOMER) Then

                AddressFunctions.SageAddress.setAddresses(AddressFunctions.SageAddressTypes.CUSTOMER,
                                                          SageDataCache(Of List(Of AddressFunctions.SageAddress)).Fetch("getCustomerAddresses"), True)

                If Not AddressFunctions.SageAddress.isAddressListLoaded(AddressFunctions.SageAddressTypes.CUSTOMER) Then
                    DataCacheRefresher.HandleFileChanged("getCustomerAddresses")
                    ' Unlike its neighbours, this block takes its exception message from
                    ' StringResolver.
                    Throw New SageServiceException(StringResolver.GetString(-54490718))
                End If

            End If

            If Not AddressFunctions.SageAddress.isAddressListLoaded(AddressFunctions.SageAddressTypes.SUPPLIER) Then

                AddressFunctions.SageAddress.setAddresses(AddressFunctions.SageAddressTypes.SUPPLIER,
                                                          SageDataCache(Of List(Of AddressFunctions.SageAddress)).Fetch("getSupplierAddresses"), True)

                If Not AddressFunctions.SageAddress.isAddressListLoaded(AddressFunctions.SageAddressTypes.SUPPLIER) Then
                    DataCacheRefresher.HandleFileChanged("getSupplierAddresses")
                    Throw New SageServiceException("Unable to process Purchase Order - Supplier Address list not received from Sage")
                End If

            End If

            ' The financial budget and project status lists are loaded here but are not copied
            ' into the message by LoadPurchaseOrderMessageData.
            If Not FinancialBudgetFunctions.FinancialBudget.isFinancialBudgetListLoaded Then

                FinancialBudgetFunctions.FinancialBudget.setFinancialBudgets(SageDataCache(Of List(Of FinancialBudgetFunctions.FinancialBudget)).Fetch("getFinancialBudgets"))

                If Not FinancialBudgetFunctions.FinancialBudget.isFinancialBudgetListLoaded Then
                    DataCacheRefresher.HandleFileChanged("getFinancialBudgets")
                    Throw New SageServiceException("Unable to process Purchase Order - Financial budget list not received from Sage")
                End If

            End If

            If Not ProjectStatus.isProjectStatusListLoaded Then

                ProjectStatus.setProjectStatuses(SageDataCache(Of List(Of ProjectStatus)).Fetch("getProjectStatuses"))

                If Not ProjectStatus.isProjectStatusListLoaded Then
                    DataCacheRefresher.HandleFileChanged("getProjectStatuses")
                    Throw New SageServiceException("Unable to process Purchase Order - Project Status list not received from Sage")
                End If

            End If

            ' The end time is written in the pattern yyyy-MM-dd-HH.mm.ss, for example 2-digit
            ' month and hour fields with dots between hour, minute and second.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Ending bind of all sage lists - " & Now.ToString("yyyy-MM-dd-HH.mm.ss"), 52790US, 2S, sessionId)

        Catch ex As FatalException
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Fatal Exception loading lists: " & ex.Message, 52791US, 2S, sessionId)
            ' Something went wrong and could not bind lists
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Delegates to SetupDataFunctions.SetupData.getFinancialYear and passes nothing back to its
    ''' caller.
    ''' </summary>
    Private Sub LoadFinancialYear()

        SetupDataFunctions.SetupData.getFinancialYear()

    End Sub

End Module
