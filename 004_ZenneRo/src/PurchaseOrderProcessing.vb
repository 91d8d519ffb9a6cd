Imports System.Threading
Imports AdvantageCommonCode

Partial Module PurchaseOrderProcessing
    ''' <summary>
    ''' Module-level flag, set by the first call to ProcessPurchaseOrderMessage so the process
    ''' tables load once for the life of the process rather than once per message or per client.
    ''' </summary>
    Private _initialised As Boolean = False
    ''' <summary>
    ''' Holds one settings object for the whole module, shared by every caller whatever its
    ''' clientId; it stays Nothing until GetSystemSettings first runs or SetSystemSettings assigns
    ''' it.
    ''' </summary>
    Private _cachedSystemSettings As PurchaseOrderFunctions.PocSystemSettings = Nothing
    Friend Function GetSystemSettings() As PurchaseOrderFunctions.PocSystemSettings
        ' Reads the stored JSON only while the cache is empty, looking it up with clientId 0
        ' rather than a caller's client, so later calls reuse the first result without reading
        ' storage again.
        If _cachedSystemSettings Is Nothing Then _cachedSystemSettings = Newtonsoft.Json.JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PocSystemSettings)(ResolveAccountReference("PURCHASE_ORDER_PROCESSING_SYSTEM_SETTINGS", 0), JsonSettings.DefaultOptions)
        ' If the stored JSON is missing or deserializes to Nothing, a default settings object is
        ' cached instead, so callers never receive Nothing.
        If _cachedSystemSettings Is Nothing Then _cachedSystemSettings = New PurchaseOrderFunctions.PocSystemSettings

        Return _cachedSystemSettings
    End Function
    ''' <summary>
    ''' Replaces the cached settings directly; once set, GetSystemSettings returns this object and
    ''' never reads storage again. A Nothing argument is stored as a fresh default object, so the
    ''' cache stays non-null.
    ''' </summary>
    Friend Sub SetSystemSettings(systemSettings As PurchaseOrderFunctions.PocSystemSettings)
        If systemSettings Is Nothing Then systemSettings = New PurchaseOrderFunctions.PocSystemSettings

        _cachedSystemSettings = systemSettings
    End Sub

    ''' <summary>
    ''' Dispatches one request on its command string and returns a new response. The succeeded flag
    ''' starts True and ends up in operationSucceeded, so a branch that only fills data reports
    ''' success unless it sets the flag itself. An unrecognised command reports failure with a
    ''' permission message.
    ''' </summary>
    Friend Function ProcessPurchaseOrderMessage(request As PurchaseOrderFunctions.PurchaseOrderMessage, clientId As Integer) As PurchaseOrderFunctions.PurchaseOrderMessage
        Dim response As New PurchaseOrderFunctions.PurchaseOrderMessage
        Dim succeeded As Boolean = True

        ' A null request becomes an empty message, so the later member accesses do not fail before
        ' the command check.
        If request Is Nothing Then request = New PurchaseOrderFunctions.PurchaseOrderMessage
        ' A null, empty or whitespace command becomes the empty string, which matches no Case and
        ' falls through to the failure branch.
        If request.command Is Nothing OrElse ExtensionMethods.isNullEmptyOrWhiteSpace(request.command) Then request.command = String.Empty

        ' The first message, whatever its command, triggers the table load; later messages skip it
        ' because the flag stays True.
        If Not _initialised Then
            DataCacheRefresher.LoadProcessTables(ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING)
            _initialised = True
        End If

        ' Runs before dispatch on every message, including ones with unknown commands, enabling
        ' the named service flag for this client.
        BackgroundServiceManagement.EnableService("ADVNATAGE_SERVICES_HUB_SERVICE_FLAG", True, clientId)

        Select Case request.command
            Case "POC_BEGIN"
                response.userRights = LoadUserRights(request.userRights, request.emailAddress, clientId)
            Case "POC_GET_USERS"
                With request
                    ' A single entry matching the marker name and address returns the full stored
                    ' list instead of resolving entries one by one.
                    If .userRightsList.Count = 1 AndAlso
                    (.userRightsList(0).name = "POC_GET_USERS" And
                    .userRightsList(0).emailAddress = "advanceSynchJsonDataService@caltavan.co.uk") Then   'This is to avoid the psuedo user being included in the user list
                        response.userRightsList = GetUserRightsList(clientId)
                    Else
                        Dim userRightsList As New List(Of PurchaseOrderFunctions.PurchaseOrderUserRights)
                        ' Each entry is replaced by the object LoadUserRights returns, resolved in
                        ' the context of the request's email address.
                        For Each x In .userRightsList
                            x = LoadUserRights(x, .emailAddress, clientId)
                            ' Users whose rights were never set get OWN access by default, so
                            ' every returned entry has a defined access level.
                            If Not x.userRightsSet Then x.poAccess = PurchaseOrderFunctions.PurchaseOrderAccessLevel.OWN
                            userRightsList.Add(x)
                        Next
                        response.userRightsList = userRightsList
                        'the update of the users can be done after we have set response.userRightsList so the user doesn't have to wait.
                        If .userListIsUpToDate Then UpdateUserEmailList(request.userRightsList, clientId)
                    End If
                End With
            Case "POC_ENSURE_USERS_RIGHTS_ARE_UP_TO_DATE"
                response.userRightsList = GetSortedUserRightsList(clientId)
            Case "POC_START_CHECKOUT"
                succeeded = SaveUserRights(request.userRights, request.emailAddress)
            Case "GET_POC_BUDGET_DETAIL"
                succeeded = DeleteUserRights(request.userRights, clientId)
            Case "POC_CHECKOUT_DATA_FIELD"
                succeeded = CreateUserRights(request.userRights, request.emailAddress, clientId)
            Case "POC_GET_GROUPS"
                response.poaGroups = GetAuthorisationGroups(clientId)
            Case "POC_GET_GROUP"
                ' The group is returned to the caller as sent, with its id replaced by the code
                ' the create call produced.
                With CreateAuthorisationGroup(request.poaGroup, Nothing)
                    succeeded = ._succeeded
                    response.poaGroup = request.poaGroup
                    response.poaGroup.id = ._code
                End With
            Case "POC_GET_APP_GROUP"
                succeeded = UpdateAuthorisationGroup(request.poaGroup, request.emailAddress, clientId)
            Case "POC_SAVE_GROUP"
                With DeleteAuthorisationGroup(request.poaGroup, clientId)
                    succeeded = ._succeeded
                    response.message = ._message
                End With
            Case "POC_GET_LIST"
                response.purchaseOrders = GetMemorisedPurchaseOrders(request.emailAddress, clientId)
            Case "POC_SEARCH"
                ' Same pattern as the group branch: the order comes back as sent, with its id
                ' taken from the returned code.
                With SaveMemorisedPurchaseOrder(request.po, request.emailAddress, clientId)
                    succeeded = ._succeeded
                    response.po = request.po
                    response.po.id = ._code
                End With
            Case "POC_GET_HEADER_ROWS"
                succeeded = DeletePurchaseOrder(request.po, clientId)
            Case "POC_GET_HEADER"
                succeeded = SubmitPurchaseOrder(request.po, clientId)
            ' Both commands share one handler, which receives the order and the caller's user
            ' rights.
            Case "POC_CHECKOUT", "POC_SAVE"
                With ProcessPurchaseOrder(request.po, request.userRights, clientId)
                    succeeded = ._succeeded
                    response.message = ._message
                End With
            Case "POC_LOADS_BASKETS"
                succeeded = UpdatePurchaseOrder(request.po, Nothing, clientId)
            Case "POC_GET_POS"
                ' ToLower is called on the email address with no null check, so this branch needs
                ' a non-null email address. The same holds for the other branches that lower-case
                ' the address.
                Dim emailAddress As String = request.emailAddress.ToLower
                Dim raisedInTeam As String = request.raisedInTeamString
                ' The string form of the team filter wins; only when it is null or empty is the
                ' numeric raisedInTeam converted with CStr. For example, 5 becomes "5".
                If String.IsNullOrEmpty(raisedInTeam) Then raisedInTeam = CStr(request.raisedInTeam)
                ' Paging, ordering and filtering values pass straight from the request, and only
                ' the status is taken from the embedded order, so request.po must be non-null
                ' here.
                response.purchaseOrders = SearchPurchaseOrders(emailAddress, raisedInTeam, request.po.poStatus, request.purchaseOrderListSize, request.purchaseOrderListOffset, request.purchaseOrderListOrderByColumn, request.purchaseOrderListOrderByDirection, request.filterText, request.filterby, clientId)
            Case "POC_GET_APPROVERS_POS"
                response.purchaseOrders = GetPurchaseOrdersForUser(request.emailAddress.ToLower, clientId)
            Case "POC_REAPPROVE"
                Dim emailAddress As String = request.emailAddress.ToLower
                ' Only ValidationException becomes a failure message for the caller; any other
                ' exception propagates out of this method.
                Try
                    With AuthorisePurchaseOrder(request.po, emailAddress, clientId)
                        succeeded = ._succeeded
                        response.message = ._message
                    End With
                Catch ex As ValidationException
                    succeeded = False
                    response.message = ex.Message
                End Try
            Case "POC_SET_UP_APPROVAL_PROCESS"
                ' This call and the APPROVE branch below use the same method and differ only in
                ' the action string passed, here the empty string.
                succeeded = ChangePurchaseOrderStatus(request.po, request.emailAddress.ToLower, request.userRights, "", clientId)
            Case "POC_APPROVE"
                succeeded = ChangePurchaseOrderStatus(request.po, request.emailAddress.ToLower, request.userRights, "APPROVE", clientId)
            Case "POC_REJECT"
                Dim emailAddress As String = request.emailAddress.ToLower
                ' Rejection is allowed only while the order's status is one of the
                ' awaiting-authorisation short names; otherwise the order is left unchanged and a
                ' message explains why.
                If PurchaseOrderFunctions.AwaitingAuthorisationStatuses.ShortColumnNames.Contains(request.po.poStatus) Then
                    succeeded = ChangePurchaseOrderStatus(request.po, emailAddress, request.userRights, "REJECT", clientId)
                Else
                    response.message = "This purchase order is not awaiting authorisation."
                    succeeded = False
                End If
            Case "POC_EXTERNAL_CHANGE_QUOTE_TO_ON_ORDER"
                ' The freshly built response is handed over and replaced by the returned message,
                ' so succeeded mirrors that message's own operationSucceeded value.
                response = LoadPurchaseOrderMessageData(response, clientId)
                succeeded = response.operationSucceeded
                ' JSON logging is switched off on this response.
                response.logJsonString = False
            Case "POC_GET_FLUX_CAPACIATOR"
                response.poaObject = BuildBudgetJson(request.poaObjectName, request.actionToTake, request.emailAddress, clientId)
            Case "POC_SAVE_FLUX_CAPACIATOR"
                ' The object name decides how the incoming payload is deserialized; the result is
                ' then saved with an audit entry under the same name and email address.
                Dim temp = DeserializeAuthorisationObject(request.poaObjectName, request.poaObject, clientId)
                succeeded = SaveAndAuditRecord(request.poaObjectName, temp, request.emailAddress, clientId)
            Case "POC_PRINT"
                With DeliverPurchaseOrder(request.po, request.delivery, request.userRights, clientId)
                    succeeded = ._succeeded
                    response.message = ._message
                End With
            Case "POC_EMAIL"
                With CancelDeliveries(request.po, request.userRights, clientId)
                    succeeded = ._succeeded
                    response.message = ._message
                End With
            Case "POC_DUPLICATE"
                succeeded = UpdatePurchaseOrder(request.po, request.emailAddress.ToLower, request.userRights, clientId)
            Case "POC_MARK_FINALISED"
                succeeded = UncancelPurchaseOrder(request.po, request.emailAddress.ToLower, request.userRights, clientId)
            Case "POC_GET_EMAIL_TEMPLATE"
                response.theEmailTemplate = LoadEmailTemplate(request.templateType, clientId)
            Case "POC_UPDATE_EMAIL"
                succeeded = SaveEmailTemplate(request.theEmailTemplate, False, clientId)
            Case "POC_PO_PDF_CONTENT"
                response.pdfContent = RenderPurchaseOrderPdf(request.po, request.userRights, request.poDocType, clientId)
            Case "POC_PO_PDF_EMAIL"
                With EmailPurchaseOrder(request.po, request.userRights, request.poDocType, clientId)
                    succeeded = ._succeeded
                    response.message = ._message
                End With
            Case "POC_PO_PDF_EMAIL_TO_SUPPLIER"
                ' The order is reloaded by id, so only request.po.id is used from the request's
                ' order; the supplier and self branches differ only in the email target.
                With SendPurchaseOrderEmail(GetPurchaseOrderById(request.po.id, clientId), request.userRights, CreditControllerFunctions.EmailTarget.SUPPLIER, request.poDocType, False, clientId)
                    succeeded = ._succeeded
                    response.message = ._message
                End With
            Case "POC_PO_PDF_EMAIL_TO_SELF"
                With SendPurchaseOrderEmail(GetPurchaseOrderById(request.po.id, clientId), request.userRights, CreditControllerFunctions.EmailTarget.INTERNAL, request.poDocType, False, clientId)
                    succeeded = ._succeeded
                    response.message = ._message
                End With
            Case "POC_GET_PROJECT_DATA_COLLECTION_STATUS"
                ' The collection status is stored per company through a key suffix. REQUIRED
                ' starts a collection job and reports failure, COLLECTING reports failure, and
                ' only COMPLETE returns data. Any other value, such as an unset key, matches no
                ' case, so the call succeeds with no list.
                Select Case Settings.getValue("PURCHASE_ORDER_PROCESSING_PROJECT_COLLECTION_STATUS" & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
                    Case "REQUIRED"
                        StartBackgroundRestart()
                        succeeded = False
                        response.message = "Project costs collection is beginning."
                    Case "COLLECTING"
                        succeeded = False
                        response.message = "Collection is already in progress"
                    Case "COMPLETE"
                        Try
                            ' Any exception from loading the analyses becomes a failure message
                            ' rather than propagating.
                            response.projectCostAnalysisList = LoadProjectCostAnalyses(request.includeClosedProjects, clientId)
                        Catch ex As Exception
                            succeeded = False
                            response.message = ex.Message
                        End Try
                End Select
            Case "POC_RESET_PROJECT_DATA_COLLECTION"
                ' The status is marked REQUIRED and the company tables are cleared before the job
                ' starts; StartBackgroundRestart then changes the status to COLLECTING and saves
                ' settings.
                Settings.setValue("PURCHASE_ORDER_PROCESSING_PROJECT_COLLECTION_STATUS" & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()), "REQUIRED")
                Globals.Database.ClearCompanyTables()
                StartBackgroundRestart()
                succeeded = True
                response.message = "Project costs collection is beginning."
            Case "POC_GET_PO"
                ' Reports only whether the order id exists; the flag is independent of succeeded,
                ' which stays True.
                response.responseFlag = PurchaseOrderExists(request.po.id, clientId)
            Case Else
                succeeded = False
                response.message = "You don't have permission."
        End Select

        response.operationSucceeded = succeeded
        Return response
    End Function

    ''' <summary>
    ''' True when a PurchaseOrder record with a matching ID is found; clientId takes no part in the
    ''' lookup.
    ''' </summary>
    Private Function PurchaseOrderExists(orderId As Integer, clientId As Integer) As Boolean
        Dim result As Boolean = False

        If Globals.Database.GetRecord(Of PurchaseOrderFunctions.PurchaseOrder)("ID", orderId) IsNot Nothing Then result = True

        Return result
    End Function

    ''' <summary>
    ''' The status is set to COLLECTING and saved before the thread starts, so status checks made
    ''' while the job runs see COLLECTING rather than REQUIRED. The thread is a foreground thread by
    ''' default, so the process waits for it to finish.
    ''' </summary>
    Private Sub StartBackgroundRestart()
        Settings.setValue("PURCHASE_ORDER_PROCESSING_PROJECT_COLLECTION_STATUS" & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()), "COLLECTING")
        Settings.saveSettings()
        Dim tempThread As New Thread(AddressOf RebuildProjectCostCache)
        tempThread.Name = "Project Costs Analysis Job"
        tempThread.Start()
    End Sub

    ''' <summary>
    ''' Returns the stored JSON for three known object names, and Nothing for any other name. For
    ''' the budget with action "GetBudget", the stored JSON is deserialized, refreshed from the
    ''' accounting budgets, saved with an audit entry and reserialized, so the caller gets the
    ''' refreshed copy.
    ''' </summary>
    Friend Function BuildBudgetJson(poaObjectName As String, actionToTake As String, emailAddress As String, clientId As Integer) As String
        Dim returnString As String = Nothing

        Select Case poaObjectName
            Case "PURCHASE_ORDER_PROCESSING_SYSTEM_SETTINGS"
                returnString = ResolveAccountReference(poaObjectName, clientId)
            Case "PURCHASE_ORDER_PROCESSING_BUDGET"
                returnString = ResolveAccountReference(poaObjectName, clientId)
                If actionToTake = "GetBudget" Then
                    Dim theBudget = Newtonsoft.Json.JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PocBudget)(returnString, JsonSettings.DefaultOptions)
                    ApplyBudgetingMode(theBudget)
                    ' The refreshed budget is persisted here, so every GetBudget read also writes
                    ' and audits the record.
                    SaveAndAuditRecord(poaObjectName, theBudget, emailAddress, clientId)
                    returnString = Newtonsoft.Json.JsonConvert.SerializeObject(theBudget, JsonSettings.DefaultOptions)
                End If
            Case "PURCHASE_ORDER_PROCESSING_APPROVAL_SETTINGS"
                returnString = ResolveAccountReference(poaObjectName, clientId)
        End Select

        Return returnString
    End Function

    Private Sub ApplyBudgetingMode(ByRef theBudget As PurchaseOrderFunctions.PocBudget)
        ' The budget type is overwritten from setup data on every refresh, so any budgetType held
        ' in the stored JSON is ignored.
        Dim setupData = SetupDataFunctions.SetupData.getSetupData(CType(0, Constants.ConnectionMode), False)

        theBudget.budgetType = setupData.BUDGETING_TYPE

        ' Each budget type has its own fill routine; a type not listed here leaves the budget as
        ' deserialized apart from budgetType.
        Select Case theBudget.budgetType
            Case Constants.SdoBudgetingType.sdoNominalStandard
                FillStandardBudgets(theBudget)
            Case Constants.SdoBudgetingType.sdoNominalAdvanced
                FillAdvancedBudgets(theBudget)
            Case Constants.SdoBudgetingType.sdoDepartment
                ApplyDepartmentBudget(theBudget)
            Case Constants.SdoBudgetingType.sdoDepartmentAndNominal
                PopulateAdvancedBudgets(theBudget)
        End Select
    End Sub

    ''' <summary>
    ''' Fills one entry per nominal account for the current financial year only. An existing entry
    ''' is reused, so only the values set here change.
    ''' </summary>
    Private Sub FillStandardBudgets(ByRef theBudget As PurchaseOrderFunctions.PocBudget)
        Dim financialYear As Integer
        financialYear = SetupDataFunctions.SetupData.getFinancialYear

        If theBudget.standardBudgetList Is Nothing Then theBudget.standardBudgetList = New Dictionary(Of String, PurchaseOrderFunctions.PocBudgetDetail)

        ' Month index 0 holds BUDGET_MTH1, through index 11 holding BUDGET_MTH12, so indexes run
        ' from zero while the field names run from one.
        For Each i In NominalFunctions.NominalCode.getNominalCodes(CType(0, Constants.ConnectionMode), False, False, Nothing)
            If Not theBudget.standardBudgetList.ContainsKey(i.ACCOUNT_REF) Then
                theBudget.standardBudgetList(i.ACCOUNT_REF) = New PurchaseOrderFunctions.PocBudgetDetail
            End If

            theBudget.standardBudgetList(i.ACCOUNT_REF).setBudgetForMonth(financialYear, 0, Convert.ToDouble(i.BUDGET_MTH1))
            theBudget.standardBudgetList(i.ACCOUNT_REF).setBudgetForMonth(financialYear, 1, Convert.ToDouble(i.BUDGET_MTH2))
            theBudget.standardBudgetList(i.ACCOUNT_REF).setBudgetForMonth(financialYear, 2, Convert.ToDouble(i.BUDGET_MTH3))
            theBudget.standardBudgetList(i.ACCOUNT_REF).setBudgetForMonth(financialYear, 3, Convert.ToDouble(i.BUDGET_MTH4))
            theBudget.standardBudgetList(i.ACCOUNT_REF).setBudgetForMonth(financialYear, 4, Convert.ToDouble(i.BUDGET_MTH5))
            theBudget.standardBudgetList(i.ACCOUNT_REF).setBudgetForMonth(financialYear, 5, Convert.ToDouble(i.BUDGET_MTH6))
            theBudget.standardBudgetList(i.ACCOUNT_REF).setBudgetForMonth(financialYear, 6, Convert.ToDouble(i.BUDGET_MTH7))
            theBudget.standardBudgetList(i.ACCOUNT_REF).setBudgetForMonth(financialYear, 7, Convert.ToDouble(i.BUDGET_MTH8))
            theBudget.standardBudgetList(i.ACCOUNT_REF).setBudgetForMonth(financialYear, 8, Convert.ToDouble(i.BUDGET_MTH9))
            theBudget.standardBudgetList(i.ACCOUNT_REF).setBudgetForMonth(financialYear, 9, Convert.ToDouble(i.BUDGET_MTH10))
            theBudget.standardBudgetList(i.ACCOUNT_REF).setBudgetForMonth(financialYear, 10, Convert.ToDouble(i.BUDGET_MTH11))
            theBudget.standardBudgetList(i.ACCOUNT_REF).setBudgetForMonth(financialYear, 11, Convert.ToDouble(i.BUDGET_MTH12))
            ' The yearly figure is the plain sum of the twelve monthly values, kept as Decimal and
            ' converted to Double once. For example, twelve months of 100 store a year total of
            ' 1200.
            Dim budge As Decimal = 0
            budge += i.BUDGET_MTH1
            budge += i.BUDGET_MTH2
            budge += i.BUDGET_MTH3
            budge += i.BUDGET_MTH4
            budge += i.BUDGET_MTH5
            budge += i.BUDGET_MTH6
            budge += i.BUDGET_MTH7
            budge += i.BUDGET_MTH8
            budge += i.BUDGET_MTH9
            budge += i.BUDGET_MTH10
            budge += i.BUDGET_MTH11
            budge += i.BUDGET_MTH12
            theBudget.standardBudgetList(i.ACCOUNT_REF).setBudgetForYear(financialYear, Convert.ToDouble(budge))
        Next
    End Sub

    ''' <summary>
    ''' Reads the monthly amounts from separate FinancialBudget records instead of the nominal code
    ''' fields. Only positive amounts are written, so an account with no positive month gets no new
    ''' entry.
    ''' </summary>
    Private Sub FillAdvancedBudgets(ByRef theBudget As PurchaseOrderFunctions.PocBudget)
        Dim financialYear As Integer
        financialYear = SetupDataFunctions.SetupData.getFinancialYear
        If theBudget.standardBudgetList Is Nothing Then theBudget.standardBudgetList = New Dictionary(Of String, PurchaseOrderFunctions.PocBudgetDetail)

        For Each i In NominalFunctions.NominalCode.getNominalCodes(CType(0, Constants.ConnectionMode), False, False, Nothing)
            Dim annualBudget As Decimal = 0
            For a As Integer = 0 To 11
                ' Builds the lookup key from a leading 0, the account reference, a one-based month
                ' number and the financial year. For example, account X at loop index 2 in year Y
                ' gives "0|X|3|Y".
                Dim budgetFilter = CStr(0) & "|" & i.ACCOUNT_REF & "|" & CStr(a + 1) & "|" & CStr(financialYear)
                Dim budget = Globals.Database.GetRecord(Of FinancialBudgetFunctions.FinancialBudget)("BUDGET_FILTER", budgetFilter)
                If budget IsNot Nothing Then
                    Dim monthlyBudget As Decimal = budget.Budget
                    If monthlyBudget > 0 Then
                        If Not theBudget.standardBudgetList.ContainsKey(i.ACCOUNT_REF) Then
                            theBudget.standardBudgetList(i.ACCOUNT_REF) = New PurchaseOrderFunctions.PocBudgetDetail
                        End If
                        theBudget.standardBudgetList(i.ACCOUNT_REF).setBudgetForMonth(financialYear, a, Convert.ToDouble(monthlyBudget))
                        ' The annual total sums the values read back from the entry (Item1 of the
                        ' returned tuple), not the raw record amounts.
                        annualBudget += theBudget.standardBudgetList(i.ACCOUNT_REF).getBudgetForMonth(financialYear, a).Item1
                    End If
                End If
            Next
            ' The entry is created only when some month was positive, so the positive total here
            ' guarantees the key exists before it is indexed.
            If annualBudget > 0 Then
                theBudget.standardBudgetList(i.ACCOUNT_REF).setBudgetForYear(financialYear, Convert.ToDouble(annualBudget))
            End If
        Next
    End Sub

    Private Sub ApplyDepartmentBudget(ByRef theBudget As PurchaseOrderFunctions.PocBudget)
        Throw New NotImplementedException("Department budgets are not supported.")
    End Sub
End Module
