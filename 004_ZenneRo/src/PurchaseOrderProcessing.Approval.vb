' Purchase orders are saved, sent for approval, approved or escalated, and their budget effect is
' tracked. ProcessPurchaseOrder takes a submitted order through these steps in order:
' ResolvePurchaseOrderVersion, an optional re-approval check against the stored order, limit
' checks and auto-escalation, then insert or update, then ApplyPurchaseOrderEdit.
' ApplyPurchaseOrderEdit runs CheckBudgetLimits and then CompletePurchaseOrderSave, which starts
' the workflow and approval email or queues a request email. AuthorisePurchaseOrder handles one
' approver's decision and then also finishes through CompletePurchaseOrderSave. Budget figures are
' read from and written back to JSON records obtained through ResolveAccountReference.
Partial Module PurchaseOrderProcessing

    Friend Function ProcessPurchaseOrder(ByVal poMaster As PurchaseOrderFunctions.PurchaseOrder, ByVal user As PurchaseOrderFunctions.PurchaseOrderUserRights, ByVal userAccount As Integer) As ServerMessaging.Outcome
        Dim result As New ServerMessaging.Outcome

        Dim settings As PurchaseOrderFunctions.PocSystemSettings = GetSystemSettings()
        Dim existingPo As PurchaseOrderFunctions.PurchaseOrder = Nothing  'only applies to updates, will be used later

        'carry out auto-increment which needs to be done for all new orders/new versions of existing orders
        Dim reopeningProcessed As String = Nothing
        ' ResolvePurchaseOrderVersion takes poMaster ByRef and may change its id and poVersion. It
        ' must run before the isAdminEdit branch and before the version test near the end, which
        ' decides between insert and update.
        reopeningProcessed = ResolvePurchaseOrderVersion(poMaster, userAccount)

        'check if updating an existing order
        If poMaster.isAdminEdit Then
            ' The stored order is loaded by the id that ResolvePurchaseOrderVersion may just have
            ' set. It is the baseline for the re-approval check and for removing budget
            ' commitments.
            existingPo = GetPurchaseOrderById(poMaster.id, userAccount)

            poMaster.copyAuthorisationsDeliveriesAndDocumentsFromPreviousVersionOfPo(existingPo)

            'we need to know if there are changes that need to be re-approved
            If Not existingPo Is Nothing Then
                ' RequiresReapproval is called with the edited order as its first argument and the
                ' stored order as its second. Its "Before" parameter therefore holds the new
                ' values.
                poMaster.reapprovalRequired = RequiresReapproval(poMaster, existingPo, user, settings, userAccount)
            End If

            If Not existingPo Is Nothing Then
                ' An order still waiting for authorisation had its line values counted in budget
                ' actuals. Calling UpdateBudgetCommitments with -1 subtracts each line's BASE_NET
                ' again before the edited version is processed.
                If PurchaseOrderFunctions.AwaitingAuthorisationStatuses.FullColumnNames.Contains(existingPo.poStatus) Then
                    UpdateBudgetCommitments(existingPo, -1, userAccount)

                    If poMaster.deliveries Is Nothing Then
                        If settings.automaticallyOrderNewPOs Then
                            poMaster.placeOnOrder()
                        End If
                    End If

                    'if new version needs to be re-approved, then need to call it "previous version" so that the correct anchors are used in email
                    If poMaster.reapprovalRequired Then
                        poMaster.previousVersion = existingPo
                    Else
                        Dim editedPo As New PurchaseOrderFunctions.EditedPurchaseOrder
                        editedPo.CurrentPurchaseOrder = poMaster
                        ' The stored status is copied onto poMaster before the task is built.
                        ' EditedPurchaseOrder holds poMaster by reference, so the copied status is
                        ' included in the JSON serialised on the next statement.
                        poMaster.poStatus = existingPo.poStatus
                        editedPo.poPreviousVersion = existingPo
                        Dim amend As New ScheduledTask(
                            StringTable.GetString(-54318596),
                            Newtonsoft.Json.JsonConvert.SerializeObject(editedPo, JsonSettings.DefaultOptions),
                            ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING
                        )
                        ' Without re-approval, the edit is handed to a scheduled task that carries
                        ' both the current and the previous version, instead of going back through
                        ' approval.
                        amend.Dispatch(True, userAccount)
                    End If
                End If
            End If

            If poMaster.reapprovalRequired Then

                'set the status to awaiting re-approval appropriately
                poMaster.previousPoStatus = poMaster.poStatus
                ' The status from StringTable -54306612 is the one the approval and escalation
                ' logic below checks for. ApplyPurchaseOrderEdit and AuthorisePurchaseOrder also
                ' restore it after a failure.
                poMaster.poStatus = StringTable.GetString(-54306612)
                If Not poMaster.originalAuthorisationInGroup = 0 Then
                    ' A zero originalAuthorisationInGroup means no group was recorded at first
                    ' insert. In that case the current group is kept.
                    poMaster.awaitingAuthorisationInGroup = poMaster.originalAuthorisationInGroup
                End If
            End If
        Else
            If Not settings.allowNotes1And2ToBeUsable Then
                ' For orders that are not admin edits, NOTES_1 is overwritten with a prefix and
                ' the raiser's name when the settings do not allow notes to be used freely. A
                ' value longer than 60 characters keeps its first 57 characters, and the -54478321
                ' suffix is added after them.
                poMaster.NOTES_1 = StringTable.GetString(-54478308) & poMaster.raisedByName
                If poMaster.NOTES_1.Length > 60 Then
                    poMaster.NOTES_1 = poMaster.NOTES_1.Substring(0, 57) & StringTable.GetString(-54478321)
                End If
            End If
        End If

        'add the audit record
        Dim poAuth As New PurchaseOrderFunctions.PurchaseOrderAuthorisation(user.emailAddress, user.getName, user.getInitials, poMaster.awaitingAuthorisationInGroup, Now, reopeningProcessed)
        ' The first audit line records the submitting user, the current group and the text
        ' returned by ResolvePurchaseOrderVersion. The audit therefore shows whether this was a
        ' first submission or a new version.
        poMaster.addStatusAuditLine(poAuth)

        'here we check for auto-escalation or other means by which the approval group can be changed
        If poMaster.poStatus = StringTable.GetString(-54306612) Or poMaster.poStatus = StringTable.GetString(-54470069) Then
            ' IsWithinUserLimit returns False when the submitter's own limit, or the per-supplier
            ' figure, covers the order value. The order then goes straight to the status
            ' StringTable -54474359, which CompletePurchaseOrderSave treats as ready to place.
            If Not IsWithinUserLimit(poMaster, user, settings, userAccount) Then
                poMaster.poStatus = StringTable.GetString(-54474359)
                If Not settings.allowNotes1And2ToBeUsable Then
                    poMaster.NOTES_2 = StringTable.GetString(-54478215)
                End If
            Else
                ' The order climbs one parent group at a time until some member of the group has a
                ' limit at or above the order value. Each step adds an audit line. The loop ends
                ' at a group whose parentGroupId is -1, so an order above every limit settles at
                ' the top group instead of looping forever.
                If settings.autoEscalateIfNoApproverCanGiveFinalApproval Then
                    'we need to escalate
                    While Not HasApproverWithSufficientLimit(poMaster, settings)
                        Dim thisGroup As PurchaseOrderFunctions.PurchaseOrderAuthorisationGroup = GetAuthorisationGroup(poMaster.awaitingAuthorisationInGroup)
                        If thisGroup.parentGroupId = -1 Then
                            Exit While
                        Else
                            poMaster.awaitingAuthorisationInGroup = thisGroup.parentGroupId
                            Dim escalatedPoAuth As New PurchaseOrderFunctions.PurchaseOrderAuthorisation(user.emailAddress, user.getName, user.getInitials, poMaster.awaitingAuthorisationInGroup, Now, StringTable.GetString(-54478238))
                            poMaster.addStatusAuditLine(escalatedPoAuth)
                        End If
                    End While
                End If
            End If
        End If

        If poMaster.poStatus = StringTable.GetString(-54474359) Then
            ' A second audit line marks the direct approval, so the audit shows the approval as
            ' well as the submission.
            Dim poAuth1 As New PurchaseOrderFunctions.PurchaseOrderAuthorisation(user.emailAddress, user.getName, user.getInitials, poMaster.awaitingAuthorisationInGroup, Now, StringTable.GetString(-54474359))
            poMaster.addStatusAuditLine(poAuth1)
        End If

        'here is where we insert or update
        If poMaster.poVersion = 1 Then
            ' Only a genuinely new order, still at version 1 after ResolvePurchaseOrderVersion,
            ' records its starting group and is inserted. For example, a version-1 order whose
            ' ORDER_NUMBER matches a stored version-2 order has become version 3 here, so it is
            ' updated instead.
            poMaster.originalAuthorisationInGroup = poMaster.awaitingAuthorisationInGroup
            result._succeeded = InsertPurchaseOrder(poMaster, user, userAccount)
        Else
            result._succeeded = UpdatePurchaseOrder(poMaster, Nothing, userAccount)
        End If

        If result._succeeded Then
            ' Budget checks, the workflow start and emails run only after the order row was saved
            ' successfully. A failed save returns only the -54478254 message.
            ApplyPurchaseOrderEdit(poMaster, existingPo, settings, userAccount)
        Else
            result._message = StringTable.GetString(-54478254)
        End If

        Return result
    End Function

    Private Function RequiresReapproval(Before As PurchaseOrderFunctions.PurchaseOrder, After As PurchaseOrderFunctions.PurchaseOrder, user As PurchaseOrderFunctions.PurchaseOrderUserRights, settings As PurchaseOrderFunctions.PocSystemSettings, userAccount As Integer) As Boolean
        Dim returnValue As Boolean = False

        ' Lines whose STOCK_CODE equals the StringTable -54300198 entry are left out of the
        ' comparison. Adding, removing or changing such lines never triggers re-approval by
        ' position or count.
        Dim linesBefore As List(Of LineItemFunctions.LineItem) = Before.lineItems.Where(Function(cc) cc.STOCK_CODE <> StringTable.GetString(-54300198)).ToList
        Dim linesAfter As List(Of LineItemFunctions.LineItem) = After.lineItems.Where(Function(cc) cc.STOCK_CODE <> StringTable.GetString(-54300198)).ToList

        ' The first argument holds the new order. The test is therefore true when the new gross
        ' total (ITEMS_NET + ITEMS_TAX) exceeds the stored one. For example, a new total of 1200
        ' against a stored 1000 requires re-approval if requireReapprovalWhenValueIncreases is
        ' set.
        If Before.ITEMS_NET + Before.ITEMS_TAX > After.ITEMS_NET + After.ITEMS_TAX AndAlso settings.requireReapprovalWhenValueIncreases Then
            returnValue = True
        ElseIf linesBefore.Count > linesAfter.Count AndAlso settings.requireReapprovalWhenLinesAreAdded Then
            returnValue = True
        Else
            Dim i As Integer

            ' Lines are paired by position only up to the shorter list. Extra lines in the new
            ' order were already handled by the count check, and lines that are only in the stored
            ' order are not compared.
            For i = 0 To linesAfter.Count - 1
                If i >= linesBefore.Count Then
                    Exit For
                End If

                Dim lineBefore As LineItemFunctions.LineItem = linesBefore(i)
                Dim lineAfter As LineItemFunctions.LineItem = linesAfter(i)

                'check for line product change
                If lineBefore.STOCK_CODE <> lineAfter.STOCK_CODE AndAlso settings.requireReapprovalWhenProductsChange Then
                    returnValue = True
                    Exit For
                End If
                'check for line value increase
                If lineBefore.NET_AMOUNT > lineAfter.NET_AMOUNT AndAlso settings.requireReapprovalWhenValueIncreases Then
                    returnValue = True
                    Exit For
                End If
            Next
        End If

        If returnValue Then
            ' A detected change still needs re-approval only when IsWithinUserLimit says the
            ' editing user's own limits do not cover the new order value.
            returnValue = IsWithinUserLimit(Before, user, settings, userAccount)
        End If

        Return returnValue
    End Function

    Private Function HasApproverWithSufficientLimit(po As PurchaseOrderFunctions.PurchaseOrder, settings As PurchaseOrderFunctions.PocSystemSettings) As Boolean
        Dim returnValue As Boolean = False

        ' The members of the group waiting to approve are loaded. ItemSummary.GetValue is compared
        ' as each member's approval limit. An empty group returns False, so the escalation loop
        ' moves on to the parent group.
        Dim allAuthorisationsInApprovalGroup As List(Of PurchaseOrderFunctions.ItemSummary) = LoadPurchaseOrderUsers(po.awaitingAuthorisationInGroup, 0)

        ' Gross or net base value is chosen by useNetAmountForApprovalThresholds. The same choice
        ' is made in IsWithinUserLimit and AuthorisePurchaseOrder, so all three compare like with
        ' like.
        Dim poValueAndCheck As Decimal = po.baseGrossTotal
        If settings.useNetAmountForApprovalThresholds Then
            poValueAndCheck = po.BASE_TOT_NET
        End If

        For Each permission As PurchaseOrderFunctions.ItemSummary In allAuthorisationsInApprovalGroup
            If permission.GetValue() >= poValueAndCheck Then
                returnValue = True
                Exit For
            End If
        Next

        Return returnValue
    End Function

    Private Function IsWithinUserLimit(po As PurchaseOrderFunctions.PurchaseOrder, user As PurchaseOrderFunctions.PurchaseOrderUserRights, settings As PurchaseOrderFunctions.PocSystemSettings, userAccount As Integer) As Boolean
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54478165), 52825, 0, 0)
        ' True means the order needs someone else's approval. It becomes False when the user's
        ' unauthorised limit, or the supplier's stored figure, covers the order value. For
        ' example, with a user maximum of 500 and an order of 800, the result stays True unless
        ' the supplier entry is 800 or more.
        Dim returnValue As Boolean = True

        Dim poValueAndCheck As Decimal = po.baseGrossTotal
        If settings.useNetAmountForApprovalThresholds Then
            poValueAndCheck = po.BASE_TOT_NET
        End If
        If user.maxUnauthorisedPurchaseOrderValue >= poValueAndCheck Then
            returnValue = False
        End If
        If returnValue Then

            Try
                ' A JSON dictionary keyed by supplier account reference is read. The value stored
                ' for this order's ACCOUNT_REF acts as a further threshold at or above the order
                ' value.
                Dim approverApprovedTimes As Dictionary(Of String, Double) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Double))(ResolveAccountReference(StringTable.GetString(-54470364), userAccount), JsonSettings.DefaultOptions)
                Dim myApprovalCount As Double = approverApprovedTimes(po.ACCOUNT_REF)
                If myApprovalCount >= poValueAndCheck Then
                    returnValue = False
                End If
            Catch ex As KeyNotFoundException
                'do nothing because the corresponding record simply has not yet been set up
            End Try

        End If
        ' A sensitive supplier overrides both limits. The order always needs approval.
        If po.isSensitiveSupplier Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54478104) & po.ACCOUNT_REF & StringTable.GetString(-54478113), 52823, 0, 0)
            returnValue = True
        End If

        If Not returnValue Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54478572), 52824, 0, 0)
        End If

        Return returnValue
    End Function

#Region "ProcessPurchaseOrder parts"

    Private Function ApplyPurchaseOrderEdit(po As PurchaseOrderFunctions.PurchaseOrder, existingPo As PurchaseOrderFunctions.PurchaseOrder, settings As PurchaseOrderFunctions.PocSystemSettings, userAccount As Integer) As ServerMessaging.Outcome
        Dim result As New ServerMessaging.Outcome
        Dim newPurchaseWarnings As List(Of String)

        Try
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54478482), 52746, 2, userAccount)
            ' CheckBudgetLimits throws ValidationException when a budget would be exceeded and
            ' exceeding is not allowed. Otherwise it returns warning strings, which are appended
            ' to the outcome message after the save completes.
            newPurchaseWarnings = CheckBudgetLimits(po, userAccount, False)

            result = CompletePurchaseOrderSave(po, userAccount)

            If newPurchaseWarnings.Count > 0 Then
                result._message &= StringTable.GetString(-54478513)
                For Each budgetWarning As String In newPurchaseWarnings
                    result._message &= StringTable.GetString(-54354758) & budgetWarning
                Next
            End If
        Catch ex As ValidationException
            ' On a budget violation, the order is put back to the awaiting status, NOTES_2 is
            ' cleared when notes are not freely usable, and the order is saved again. The outcome
            ' still reports success, with the violation text as its message, so the caller sees
            ' the reason without an error.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54478445) & ex.Message, 52747, 0, 0)
            po.poStatus = StringTable.GetString(-54306612)
            If Not settings.allowNotes1And2ToBeUsable Then
                po.NOTES_2 = String.Empty
            End If
            UpdatePurchaseOrder(po, Nothing, userAccount)
            result._succeeded = True
            result._message = ex.Message
        End Try

        Return result
    End Function

    Private Function ResolvePurchaseOrderVersion(ByRef po As PurchaseOrderFunctions.PurchaseOrder, ByVal userAccount As Integer) As String
        Dim auditText As String = Nothing

        ' A version-1 order with a non-zero ORDER_NUMBER that matches a stored record is treated
        ' as reopening that record. It takes over the stored id, moves to the next version number,
        ' and inherits authorisations, deliveries and documents. The returned audit text then
        ' changes from the new-order text to the reopened text.
        If po.poVersion = 1 Then
            auditText = StringTable.GetString(-54306612)
            ' ORDER_NUMBER is converted with CDbl and CInt, so it must hold a numeric value. Zero
            ' means the order has no earlier record.
            If CDbl(po.ORDER_NUMBER) <> 0 Then
                Dim previousPo As PurchaseOrderFunctions.PurchaseOrder = LoadPurchaseOrderRecord(CInt(po.ORDER_NUMBER), userAccount)
                If previousPo IsNot Nothing Then
                    auditText = StringTable.GetString(-54478807)
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54478809) & po.ORDER_NUMBER, 52748, 2, userAccount)
                    po.id = previousPo.id
                    po.poVersion = previousPo.poVersion + 1
                    po.copyAuthorisationsDeliveriesAndDocumentsFromPreviousVersionOfPo(previousPo)
                    ' Control web links for the replaced version are notified with False, the same
                    ' flag that AuthorisePurchaseOrder uses when escalating rather than approving.
                    NotifyControlWebLinks(previousPo, False)
                End If
            End If
        Else
            auditText = StringTable.GetString(-54478807)
            ' Later versions are always labelled with the reopened audit text. They copy
            ' authorisations, deliveries and documents from the stored order when one is found by
            ' id.
            Dim currentPo As PurchaseOrderFunctions.PurchaseOrder = GetPurchaseOrderById(po.id, userAccount)
            If currentPo IsNot Nothing Then
                po.copyAuthorisationsDeliveriesAndDocumentsFromPreviousVersionOfPo(currentPo)
                NotifyControlWebLinks(currentPo, False)
            End If
        End If

        Return auditText
    End Function

    Private Function CompletePurchaseOrderSave(po As PurchaseOrderFunctions.PurchaseOrder, userAccount As Integer) As ServerMessaging.Outcome
        Dim result As New ServerMessaging.Outcome
        Dim settings As PurchaseOrderFunctions.PocSystemSettings = GetSystemSettings()

        ' The order is reloaded from storage, so the decisions below use the saved state and not
        ' the caller's object. Callers must save first. Reassigning the ByVal parameter leaves the
        ' caller's reference unchanged.
        po = GetPurchaseOrderById(po.id, userAccount)

        ' Two kinds of order go on to be placed, have the workflow started and get an approval
        ' email. The first is an order with the status from StringTable -54474359. The second is
        ' an admin edit whose status is neither awaiting status. Every other order only gets a
        ' queued request email.
        If po.poStatus = StringTable.GetString(-54474359) Or
            (po.isAdminEdit And
            (Not po.poStatus = StringTable.GetString(-54306612) And
            Not po.poStatus = StringTable.GetString(-54470069))) Then

            If po.isAdminEdit Then
                ' An admin edit with no outstanding items is marked complete. It receives the
                ' status from StringTable -54475075 together with numeric STATUS 8.
                If Not po.hasOutstandingItems Then
                    po.orderComplete = True
                End If
                'here we need to check for whether the order is complete or not.
                If po.orderComplete Then
                    po.poStatus = StringTable.GetString(-54475075)
                    po.STATUS = 8
                ElseIf po.deliveries Is Nothing Then
                    If settings.automaticallyOrderNewPOs Then
                        po.placeOnOrder()
                    End If
                ElseIf Not po.deliveries.Last.isCancelled Then
                    po.poStatus = StringTable.GetString(-54475091)
                    po.STATUS = 6
                End If
            Else
                If settings.overwriteOrderDateWithCreationDate Then
                    po.ORDER_DATE = Today
                End If
                If settings.automaticallyOrderNewPOs Then
                    po.placeOnOrder()
                End If
            End If

            ' The decisions above are persisted before the workflow starts, so the workflow reads
            ' the final status.
            UpdatePurchaseOrder(po, Nothing, userAccount)

            Try
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54478736), 52749, 2, userAccount)
                ' The outcome's success follows the workflow state's GetEnabled value. A
                ' RecoverableException and any other exception both give a failed outcome with the
                ' same message. Only the general case is logged with full exception details.
                Dim workflowState As ServiceState = StartPurchaseOrderWorkflow(po, True, userAccount)
                result._succeeded = workflowState.GetEnabled()
                result._message = StringTable.GetString(-54478763)

            Catch ex As AdvantageCommonCode.RecoverableException
                result._succeeded = False
                result._message = StringTable.GetString(-54478711)
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54479043) & ex.ToString, 52750, 2, userAccount)
                result._succeeded = False
                result._message = StringTable.GetString(-54478711)
            End Try

            Dim requestSendSuccess As Boolean = result._succeeded
            If requestSendSuccess Then
                ' The approval email is sent only when the workflow started. Its result then
                ' replaces the success flag, so a failed email makes the whole outcome fail.
                requestSendSuccess = SendPurchaseOrderEmail(po, PurchaseOrderFunctions.PurchaseOrderEmailType.APPROVE_EMAIL, userAccount, Nothing, Nothing)
                result._succeeded = requestSendSuccess
            End If

        Else
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54479093), 52751, 2, userAccount)

            result._succeeded = True
            result._message = StringTable.GetString(-54479003)

            'send an email to the purchaser and the original group if the poStatus permits
            Dim requestText As String = Newtonsoft.Json.JsonConvert.SerializeObject(New PurchaseOrderFunctions.PurchaseOrderEmail() With {.po = po, .emailType = PurchaseOrderFunctions.PurchaseOrderEmailType.REQUEST_EMAIL})
            Dim request As New ScheduledTask(StringTable.GetString(-54318767),
                                                requestText,
                                                ModuleNameHelper.ToModuleKind(AdvantageCommonCode.Licencing.OperationId.PURCHASE_ORDER_PROCESSING)
                                            )
            ' The request email is queued as a scheduled task instead of being sent inline, and
            ' the outcome reports success immediately. The task is dispatched with account 0, not
            ' the caller's userAccount.
            request.Dispatch(True, 0)

        End If

        Return result
    End Function

#End Region

#Region "AuthorisePurchaseOrder"

    Friend Function AuthorisePurchaseOrder(po As PurchaseOrderFunctions.PurchaseOrder, user As String, userAccount As Integer) As ServerMessaging.Outcome
        Dim result As New ServerMessaging.Outcome

        Dim currentPo As PurchaseOrderFunctions.PurchaseOrder = GetPurchaseOrderById(po.id, userAccount)
        If currentPo Is Nothing Then
            ' A missing stored order raises RecoverableException. A stored order whose version
            ' differs from the submitted one raises ValidationException, so an approval made
            ' against an out-of-date version is rejected before anything is saved.
            Throw New AdvantageCommonCode.RecoverableException(StringTable.GetString(-54478915))
        End If
        If Not po.poVersion = currentPo.poVersion Then
            Throw New ValidationException(StringTable.GetString(-54478863))
        End If

        Dim authorisingUser As New PurchaseOrderFunctions.PurchaseOrderUserRights
        authorisingUser.emailAddress = user
        ' Only the email address is filled in before LoadUserRights. That method returns the full
        ' rights object used for the name and initials on the audit lines.
        authorisingUser = LoadUserRights(authorisingUser, user, userAccount)

        ' The approver's permission is looked up for the group the order is currently waiting in.
        ' An approver who is active in a different group cannot act here.
        Dim groupPermission As PurchaseOrderFunctions.PurchaseOrderAuthoriser = LoadAuthoriser(authorisingUser.emailAddress, po.awaitingAuthorisationInGroup, userAccount)
        Dim poAuth As New PurchaseOrderFunctions.PurchaseOrderAuthorisation(authorisingUser.emailAddress, authorisingUser.getName, authorisingUser.getInitials, po.awaitingAuthorisationInGroup, Now, StringTable.GetString(-54474359))
        Dim poAuth2 As PurchaseOrderFunctions.PurchaseOrderAuthorisation = Nothing
        Dim listOfBudgetWarningsAreadyExceeded As New List(Of String)
        Dim settings As PurchaseOrderFunctions.PocSystemSettings = GetSystemSettings()

        If groupPermission.active Then

            ' Budget limits are checked before any status change. A ValidationException thrown
            ' here propagates with the order unchanged and unsaved.
            listOfBudgetWarningsAreadyExceeded = CheckBudgetLimits(po, userAccount, False)

            Dim poValueAndCheck As Decimal = po.baseGrossTotal
            If settings.useNetAmountForApprovalThresholds Then
                poValueAndCheck = po.BASE_TOT_NET
            End If

            'if user has approval rights
            If groupPermission.authorisationLimit >= poValueAndCheck Then

                ' An approver whose group limit is at or above the order value approves it
                ' outright. Control web links are notified with True.
                NotifyControlWebLinks(po, True)

                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54479183), 52752, 2, userAccount)
                'approve the purchase order fully
                po.poStatus = StringTable.GetString(-54474359)
                If Not settings.allowNotes1And2ToBeUsable Then
                    po.NOTES_2 = StringTable.GetString(-54479119) & authorisingUser.getName
                    ' A NOTES_2 value longer than 60 characters keeps its first 57 characters and
                    ' gets the -54478321 suffix, the same rule used for NOTES_1.
                    If po.NOTES_2.Length > 60 Then
                        po.NOTES_2 = po.NOTES_2.Substring(0, 57) & StringTable.GetString(-54478321)
                    End If
                End If
                result._message = StringTable.GetString(-54479134)
            ElseIf Not groupPermission.parentGroupId = -1 Then

                'escalate the purchase order to the next level of authorisation
                NotifyControlWebLinks(po, False)

                'Check if high Value approval is turned on and over threshold 
                If settings.useHighValueApprovalTeam AndAlso Not po.highValueEscalationDone AndAlso poValueAndCheck > CDec(settings.highValueThreshold) Then
                    'if already second or subsequent level of escalation is for High Value approval, then just use parent group,
                    'Otherwise use High Value Approval.
                    If po.awaitingAuthorisationInGroup = settings.highValuesApprovalTeamId Then
                        ' High-value routing happens once per order. With a threshold of 10000, a
                        ' 25000 order in an ordinary group moves to highValuesApprovalTeamId, and
                        ' highValueEscalationDone is set. Later escalations then follow
                        ' parentGroupId. An order already waiting in the high-value team without
                        ' the flag set goes straight to the parent group.
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54479561) & CStr(settings.highValuesApprovalTeamId) & StringTable.GetString(-54479495), 52753, 0, 0)
                        po.awaitingAuthorisationInGroup = groupPermission.parentGroupId
                    Else
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54479439) & CStr(settings.highValuesApprovalTeamId) & StringTable.GetString(-54298159), 52754, 0, 0)
                        po.awaitingAuthorisationInGroup = settings.highValuesApprovalTeamId
                        po.highValueEscalationDone = True
                    End If
                Else
                    po.awaitingAuthorisationInGroup = groupPermission.parentGroupId
                End If

                ' On escalation, a second audit line records the new group with the escalation
                ' text from StringTable -54478238. This matches the text that auto-escalation in
                ' ProcessPurchaseOrder uses.
                result._message = StringTable.GetString(-54479473)

                poAuth2 = New PurchaseOrderFunctions.PurchaseOrderAuthorisation(
                    authorisingUser.emailAddress,
                    authorisingUser.getName,
                    authorisingUser.getInitials,
                    po.awaitingAuthorisationInGroup,
                    Now,
                    StringTable.GetString(-54478238)
                )
            Else
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54479865), 52755, 0, 0)
                ' The approver's limit is too low and no parent group exists to escalate to, so
                ' the approval is refused with ValidationException and nothing is saved.
                Throw New ValidationException(StringTable.GetString(-54479682))
            End If

            ' NOTES_1 is filled only when it is empty, so an existing note is kept. It uses the
            ' same prefix and 60-character rule as ProcessPurchaseOrder.
            If Not settings.allowNotes1And2ToBeUsable AndAlso po.NOTES_1 = String.Empty Then
                po.NOTES_1 = StringTable.GetString(-54478308) & po.raisedByName
                If po.NOTES_1.Length > 60 Then
                    po.NOTES_1 = po.NOTES_1.Substring(0, 57) & StringTable.GetString(-54478321)
                End If
            End If

            ' The approver's audit line is always added, and it always carries the approved-status
            ' text. For an escalation, the second line then records the group the order moved to.
            po.addStatusAuditLine(poAuth)
            If Not poAuth2 Is Nothing Then
                po.addStatusAuditLine(poAuth2)
            End If

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54479627), 52756, 2, userAccount)
            'update the po in sql

            result._succeeded = UpdatePurchaseOrder(po, poAuth.userEmailAddress, userAccount)

            ' The update records the approver's email. CompletePurchaseOrderSave then reloads the
            ' order and places it or sends emails. If that fails after a full approval, the
            ' caller's object is put back to the awaiting status and saved again, so the order
            ' does not stay approved when its workflow or email did not go out.
            If result._succeeded Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54479661), 52757, 2, userAccount)
                result = CompletePurchaseOrderSave(po, userAccount)
                If Not result._succeeded And po.poStatus = StringTable.GetString(-54474359) Then
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54480079), 52758, 2, userAccount)
                    po.poStatus = StringTable.GetString(-54306612)
                    'carry out another save
                    If Not settings.allowNotes1And2ToBeUsable Then
                        po.NOTES_2 = String.Empty
                    End If
                    UpdatePurchaseOrder(po, Nothing, userAccount)
                End If
            End If

        Else
            'no rights to authorise this order
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54480124), 52759, 2, userAccount)
            Throw New ValidationException(StringTable.GetString(-54480044))
        End If

        'add any previously unnoticed budget warning to the result text
        If listOfBudgetWarningsAreadyExceeded.Count > 0 And Not settings.suppressWarningsWhenBudgetsAreExceeded Then
            ' Budget warnings are appended even when the outcome failed. Setting
            ' suppressWarningsWhenBudgetsAreExceeded hides them.
            result._message &= StringTable.GetString(-54479919)
            For Each budgetWarning As String In listOfBudgetWarningsAreadyExceeded
                result._message &= StringTable.GetString(-54354758) & budgetWarning
            Next
        End If

        Return result
    End Function

    Friend Sub UpdateBudgetCommitments(purchaseOrder As PurchaseOrderFunctions.PurchaseOrder, deduction As Integer, userAccount As Integer)
        ' The budget record is loaded, adjusted and saved within this call. deduction multiplies
        ' each line's BASE_NET, so 1 adds a line's value to actuals and -1 removes it, as
        ' ProcessPurchaseOrder does for orders awaiting authorisation.
        Dim budget As PurchaseOrderFunctions.PocBudget = Newtonsoft.Json.JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PocBudget)(ResolveAccountReference(StringTable.GetString(-54470340), userAccount), JsonSettings.DefaultOptions)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54480348) & CStr(purchaseOrder.id), 52760, 2, userAccount)
        For Each line As LineItemFunctions.LineItem In purchaseOrder.lineItems
            Dim budgetDetail As PurchaseOrderFunctions.PocBudgetDetail = Nothing
            Try
                ' A line with no matching department and nominal budget record is logged and
                ' skipped, and the other lines are still processed.
                budgetDetail = budget.findBudgetDetailRecord(line.DEPT_NUMBER, line.NOMINAL_CODE)
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54480264), 52761, 2, userAccount)
                Continue For
            End Try

            'now modify the budget according to the amounts
            Dim period As TaxFunctions.ReservedTaxFields = SetupDataFunctions.SetupData.getPeriodFromDate(purchaseOrder.ORDER_DATE)

            ' The period always comes from ORDER_DATE here. A missing financial year gets a new
            ' BudgetValues entry, so the array updates below have a target.
            If Not budgetDetail.FinancialYears.ContainsKey(period.glYear) Then
                budgetDetail.FinancialYears(period.glYear) = New PurchaseOrderFunctions.BudgetValues(True)
            End If
            Dim amountDeducted As Decimal = line.BASE_NET * deduction
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54480205) & CStr(amountDeducted), 52762, 2, userAccount)
            ' The same amount goes into the month slot selected by periodNumber and into the year
            ' total, so the two stay consistent.
            budgetDetail.FinancialYears(period.glYear).MonthlyActuals(period.periodNumber) += amountDeducted
            budgetDetail.FinancialYears(period.glYear).YearActuals += amountDeducted
        Next

        SaveAndAuditRecord(StringTable.GetString(-54470340), budget, Nothing, userAccount)
    End Sub

    Friend Function CheckBudgetLimits(ByVal po As PurchaseOrderFunctions.PurchaseOrder, ByVal userAccount As Integer, ByVal forHtml As Boolean) As List(Of String)
        Dim listOfWarnings As New List(Of String)

        Dim currencySymbol As String = Nothing
        If forHtml Then
            currencySymbol = CurrencyFunctions.Currency.getHtmlForCurrencySymbol(CurrencyFunctions.Currency.getBaseCurrency().SYMBOL)
        Else
            currencySymbol = CurrencyFunctions.Currency.getBaseCurrency().SYMBOL
        End If

        ' The budget and the settings are deserialised fresh on every call, and this function
        ' never saves them. The actuals it adds only affect this check. Lines in the same
        ' department, nominal code and period do accumulate against each other during one call.
        Dim budget As PurchaseOrderFunctions.PocBudget = Newtonsoft.Json.JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PocBudget)(ResolveAccountReference(StringTable.GetString(-54470340), userAccount), JsonSettings.DefaultOptions)
        Dim purchaseOrderSettings As PurchaseOrderFunctions.PocSystemSettings = Newtonsoft.Json.JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PocSystemSettings)(ResolveAccountReference(StringTable.GetString(-54510781), userAccount), JsonSettings.DefaultOptions)
        ' If the settings record is missing, a default PocSystemSettings is used. The date option
        ' and allowBudgetsToBeExceeded then take their default values.
        If purchaseOrderSettings Is Nothing Then purchaseOrderSettings = New PurchaseOrderFunctions.PocSystemSettings

        For Each line As LineItemFunctions.LineItem In po.lineItems
            Dim budgetDetail As PurchaseOrderFunctions.PocBudgetDetail = Nothing
            Try
                budgetDetail = budget.findBudgetDetailRecord(line.DEPT_NUMBER, line.NOMINAL_CODE)
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54480264), 52763, 2, userAccount)
                Continue For
            End Try

            'now modify the budget according to the amounts
            Dim budgetDate As Date = po.ORDER_DATE
            ' actualsDate chooses which date decides the budget period. Each option falls back to
            ' ORDER_DATE when its date is unset. The line-due-date option tries the line's
            ' DUE_DATE first, then the order's DUE_DATE.
            Select Case purchaseOrderSettings.actualsDate
                Case PurchaseOrderFunctions.PocSystemSettingsActualsDateOption.LINE_ITEM_DUE_DATE
                    If line.DUE_DATE <> Nothing Then
                        budgetDate = line.DUE_DATE
                    ElseIf po.DUE_DATE <> Nothing Then
                        budgetDate = po.DUE_DATE
                    End If
                Case PurchaseOrderFunctions.PocSystemSettingsActualsDateOption.OVERALL_PO_DUE_DATE
                    If Not po.DUE_DATE = Nothing Then
                        budgetDate = po.DUE_DATE
                    End If
                Case PurchaseOrderFunctions.PocSystemSettingsActualsDateOption.PAYMENT_DUE_DATE
                    If Not po.PAYMENT_DUE_DATE = Nothing Then
                        budgetDate = po.PAYMENT_DUE_DATE
                    End If
                Case PurchaseOrderFunctions.PocSystemSettingsActualsDateOption.DELIVERY_DATE
                    If Not po.DELIVERY_DATE = Nothing Then
                        budgetDate = po.DELIVERY_DATE
                    End If
                Case PurchaseOrderFunctions.PocSystemSettingsActualsDateOption.ORDER_DATE
            End Select

            Dim period As TaxFunctions.ReservedTaxFields = SetupDataFunctions.SetupData.getPeriodFromDate(budgetDate)

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54480237) & line.NOMINAL_CODE & StringTable.GetString(-54480160) & period.periodNumber + 1 & StringTable.GetString(-54480174) & period.glYear & "", 52764, 2, userAccount)

            'check if glYear exists. If not, create it
            If Not budgetDetail.FinancialYears.ContainsKey(period.glYear) Then
                ' periodNumber indexes the monthly arrays. Messages show it plus one.
                budgetDetail.FinancialYears(period.glYear) = New PurchaseOrderFunctions.BudgetValues(True)
            End If

            ' A zero monthly budget means no monthly limit, so the line's amount is neither added
            ' nor checked for that month. For example, with a budget of 1000 and actuals of 900, a
            ' line of 150 reaches 1050 and triggers the warning or exception.
            If budgetDetail.FinancialYears(period.glYear).MonthlyBudgets(period.periodNumber) <> 0 Then
                budgetDetail.FinancialYears(period.glYear).MonthlyActuals(period.periodNumber) += line.NET_AMOUNT
                Dim budgetForThisPeriod As Decimal = budgetDetail.FinancialYears(period.glYear).MonthlyBudgets(period.periodNumber)
                Dim amountWithAddition As Decimal = budgetDetail.FinancialYears(period.glYear).MonthlyActuals(period.periodNumber)
                If amountWithAddition > budgetForThisPeriod Then
                    Dim warning As String = StringTable.GetString(-54480580) & currencySymbol & Format(budgetForThisPeriod, StringTable.GetString(-54349890)) & StringTable.GetString(-54480633) & line.NOMINAL_CODE & StringTable.GetString(-54480160) & period.periodNumber + 1 & StringTable.GetString(-54480174) & period.glYear & StringTable.GetString(-54480542)
                    ' The first exceeded budget throws ValidationException when exceeding is not
                    ' allowed, which ends the whole check. Otherwise every exceeded month or year
                    ' adds one warning and processing continues.
                    If purchaseOrderSettings.allowBudgetsToBeExceeded Then
                        listOfWarnings.Add(warning)
                    Else
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, warning, 52765, 2, userAccount)
                        Throw New ValidationException(warning)
                    End If
                End If
            End If

            'For the full year budget (the budget per line item on the Financial Year window)
            If budgetDetail.FinancialYears(period.glYear).YearBudget <> 0 Then
                ' The year check repeats the monthly logic against YearBudget. A zero year budget
                ' means no yearly limit, and the line is then not added to YearActuals either.
                budgetDetail.FinancialYears(period.glYear).YearActuals += line.NET_AMOUNT
                Dim budgetForThisYear As Decimal = budgetDetail.FinancialYears(period.glYear).YearBudget
                Dim amountForThisYearWithAddition As Decimal = budgetDetail.FinancialYears(period.glYear).YearActuals
                If amountForThisYearWithAddition > budgetForThisYear Then
                    Dim warning As String = StringTable.GetString(-54480568) & currencySymbol & Format(budgetForThisYear, StringTable.GetString(-54349890)) & StringTable.GetString(-54480633) & line.NOMINAL_CODE & StringTable.GetString(-54480496) & period.glYear & StringTable.GetString(-54480542)
                    If purchaseOrderSettings.allowBudgetsToBeExceeded Then
                        listOfWarnings.Add(warning)
                    Else
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, warning, 52766, 2, userAccount)
                        Throw New ValidationException(warning)
                    End If
                End If
            End If
        Next

        Return listOfWarnings
    End Function

#End Region

End Module
