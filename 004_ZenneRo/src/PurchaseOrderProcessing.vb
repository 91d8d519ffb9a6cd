Imports System.Threading
Imports AdvantageCommonCode

Partial Module PurchaseOrderProcessing
    Private _initialised As Boolean = False
    Private _cachedSystemSettings As PurchaseOrderFunctions.PocSystemSettings = Nothing
    Friend Function GetSystemSettings() As PurchaseOrderFunctions.PocSystemSettings
        If _cachedSystemSettings Is Nothing Then _cachedSystemSettings = Newtonsoft.Json.JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PocSystemSettings)(ResolveAccountReference("PURCHASE_ORDER_PROCESSING_SYSTEM_SETTINGS", 0), JsonSettings.DefaultOptions)
        If _cachedSystemSettings Is Nothing Then _cachedSystemSettings = New PurchaseOrderFunctions.PocSystemSettings

        Return _cachedSystemSettings
    End Function
    Friend Sub SetSystemSettings(c As PurchaseOrderFunctions.PocSystemSettings)
        If c Is Nothing Then c = New PurchaseOrderFunctions.PocSystemSettings

        _cachedSystemSettings = c
    End Sub

    Friend Function ProcessPurchaseOrderMessage(c As PurchaseOrderFunctions.PurchaseOrderMessage, e As Integer) As PurchaseOrderFunctions.PurchaseOrderMessage
        Dim m As New PurchaseOrderFunctions.PurchaseOrderMessage
        Dim n As Boolean = True

        If c Is Nothing Then c = New PurchaseOrderFunctions.PurchaseOrderMessage
        If c.command Is Nothing OrElse ExtensionMethods.isNullEmptyOrWhiteSpace(c.command) Then c.command = String.Empty

        If Not _initialised Then
            DataCacheRefresher.LoadProcessTables(ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING)
            _initialised = True
        End If

        BackgroundServiceManagement.EnableService("ADVNATAGE_SERVICES_HUB_SERVICE_FLAG", True, e)

        Select Case c.command
            Case "POC_BEGIN"
                m.userRights = LoadUserRights(c.userRights, c.emailAddress, e)
            Case "POC_GET_USERS"
                With c
                    If .userRightsList.Count = 1 AndAlso
                    (.userRightsList(0).name = "POC_GET_USERS" And
                    .userRightsList(0).emailAddress = "advanceSynchJsonDataService@caltavan.co.uk") Then   'This is to avoid the psuedo user being included in the user list
                        m.userRightsList = GetUserRightsList(e)
                    Else
                        Dim userRightsList As New List(Of PurchaseOrderFunctions.PurchaseOrderUserRights)
                        For Each x In .userRightsList
                            x = LoadUserRights(x, .emailAddress, e)
                            If Not x.userRightsSet Then x.poAccess = PurchaseOrderFunctions.PurchaseOrderAccessLevel.OWN
                            userRightsList.Add(x)
                        Next
                        m.userRightsList = userRightsList
                        'the update of the users can be done after we have set m.userRightsList so the user doesn't have to wait.
                        If .userListIsUpToDate Then UpdateUserEmailList(c.userRightsList, e)
                    End If
                End With
            Case "POC_ENSURE_USERS_RIGHTS_ARE_UP_TO_DATE"
                m.userRightsList = GetSortedUserRightsList(e)
            Case "POC_START_CHECKOUT"
                n = SaveUserRights(c.userRights, c.emailAddress)
            Case "GET_POC_BUDGET_DETAIL"
                n = DeleteUserRights(c.userRights, e)
            Case "POC_CHECKOUT_DATA_FIELD"
                n = CreateUserRights(c.userRights, c.emailAddress, e)
            Case "POC_GET_GROUPS"
                m.poaGroups = GetAuthorisationGroups(e)
            Case "POC_GET_GROUP"
                With CreateAuthorisationGroup(c.poaGroup, Nothing)
                    n = ._succeeded
                    m.poaGroup = c.poaGroup
                    m.poaGroup.id = ._code
                End With
            Case "POC_GET_APP_GROUP"
                n = UpdateAuthorisationGroup(c.poaGroup, c.emailAddress, e)
            Case "POC_SAVE_GROUP"
                With DeleteAuthorisationGroup(c.poaGroup, e)
                    n = ._succeeded
                    m.message = ._message
                End With
            Case "POC_GET_LIST"
                m.purchaseOrders = GetMemorisedPurchaseOrders(c.emailAddress, e)
            Case "POC_SEARCH"
                With SaveMemorisedPurchaseOrder(c.po, c.emailAddress, e)
                    n = ._succeeded
                    m.po = c.po
                    m.po.id = ._code
                End With
            Case "POC_GET_HEADER_ROWS"
                n = DeletePurchaseOrder(c.po, e)
            Case "POC_GET_HEADER"
                n = SubmitPurchaseOrder(c.po, e)
            Case "POC_CHECKOUT", "POC_SAVE"
                With ProcessPurchaseOrder(c.po, c.userRights, e)
                    n = ._succeeded
                    m.message = ._message
                End With
            Case "POC_LOADS_BASKETS"
                n = UpdatePurchaseOrder(c.po, Nothing, e)
            Case "POC_GET_POS"
                Dim emailAddress As String = c.emailAddress.ToLower
                Dim raisedInTeam As String = c.raisedInTeamString
                If String.IsNullOrEmpty(raisedInTeam) Then raisedInTeam = CStr(c.raisedInTeam)
                m.purchaseOrders = SearchPurchaseOrders(emailAddress, raisedInTeam, c.po.poStatus, c.purchaseOrderListSize, c.purchaseOrderListOffset, c.purchaseOrderListOrderByColumn, c.purchaseOrderListOrderByDirection, c.filterText, c.filterby, e)
            Case "POC_GET_APPROVERS_POS"
                m.purchaseOrders = GetPurchaseOrdersForUser(c.emailAddress.ToLower, e)
            Case "POC_REAPPROVE"
                Dim emailAddress As String = c.emailAddress.ToLower
                Try
                    With AuthorisePurchaseOrder(c.po, emailAddress, e)
                        n = ._succeeded
                        m.message = ._message
                    End With
                Catch ex As ValidationException
                    n = False
                    m.message = ex.Message
                End Try
            Case "POC_SET_UP_APPROVAL_PROCESS"
                n = ChangePurchaseOrderStatus(c.po, c.emailAddress.ToLower, c.userRights, "", e)
            Case "POC_APPROVE"
                n = ChangePurchaseOrderStatus(c.po, c.emailAddress.ToLower, c.userRights, "APPROVE", e)
            Case "POC_REJECT"
                Dim emailAddress As String = c.emailAddress.ToLower
                If PurchaseOrderFunctions.AwaitingAuthorisationStatuses.ShortColumnNames.Contains(c.po.poStatus) Then
                    n = ChangePurchaseOrderStatus(c.po, emailAddress, c.userRights, "REJECT", e)
                Else
                    m.message = "This purchase order is not awaiting authorisation."
                    n = False
                End If
            Case "POC_EXTERNAL_CHANGE_QUOTE_TO_ON_ORDER"
                m = LoadPurchaseOrderMessageData(m, e)
                n = m.operationSucceeded
                m.logJsonString = False
            Case "POC_GET_FLUX_CAPACIATOR"
                m.poaObject = BuildBudgetJson(c.poaObjectName, c.actionToTake, c.emailAddress, e)
            Case "POC_SAVE_FLUX_CAPACIATOR"
                Dim temp = DeserializeAuthorisationObject(c.poaObjectName, c.poaObject, e)
                n = SaveAndAuditRecord(c.poaObjectName, temp, c.emailAddress, e)
            Case "POC_PRINT"
                With DeliverPurchaseOrder(c.po, c.delivery, c.userRights, e)
                    n = ._succeeded
                    m.message = ._message
                End With
            Case "POC_EMAIL"
                With CancelDeliveries(c.po, c.userRights, e)
                    n = ._succeeded
                    m.message = ._message
                End With
            Case "POC_DUPLICATE"
                n = UpdatePurchaseOrder(c.po, c.emailAddress.ToLower, c.userRights, e)
            Case "POC_MARK_FINALISED"
                n = UncancelPurchaseOrder(c.po, c.emailAddress.ToLower, c.userRights, e)
            Case "POC_GET_EMAIL_TEMPLATE"
                m.theEmailTemplate = LoadEmailTemplate(c.templateType, e)
            Case "POC_UPDATE_EMAIL"
                n = SaveEmailTemplate(c.theEmailTemplate, False, e)
            Case "POC_PO_PDF_CONTENT"
                m.pdfContent = RenderPurchaseOrderPdf(c.po, c.userRights, c.poDocType, e)
            Case "POC_PO_PDF_EMAIL"
                With EmailPurchaseOrder(c.po, c.userRights, c.poDocType, e)
                    n = ._succeeded
                    m.message = ._message
                End With
            Case "POC_PO_PDF_EMAIL_TO_SUPPLIER"
                With SendPurchaseOrderEmail(GetPurchaseOrderById(c.po.id, e), c.userRights, CreditControllerFunctions.EmailTarget.SUPPLIER, c.poDocType, False, e)
                    n = ._succeeded
                    m.message = ._message
                End With
            Case "POC_PO_PDF_EMAIL_TO_SELF"
                With SendPurchaseOrderEmail(GetPurchaseOrderById(c.po.id, e), c.userRights, CreditControllerFunctions.EmailTarget.INTERNAL, c.poDocType, False, e)
                    n = ._succeeded
                    m.message = ._message
                End With
            Case "POC_GET_PROJECT_DATA_COLLECTION_STATUS"
                Select Case Settings.getValue("PURCHASE_ORDER_PROCESSING_PROJECT_COLLECTION_STATUS" & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
                    Case "REQUIRED"
                        StartBackgroundRestart()
                        n = False
                        m.message = "Project costs collection is beginning."
                    Case "COLLECTING"
                        n = False
                        m.message = "Collection is already in progress"
                    Case "COMPLETE"
                        Try
                            m.projectCostAnalysisList = LoadProjectCostAnalyses(c.includeClosedProjects, e)
                        Catch ex As Exception
                            n = False
                            m.message = ex.Message
                        End Try
                End Select
            Case "POC_RESET_PROJECT_DATA_COLLECTION"
                Settings.setValue("PURCHASE_ORDER_PROCESSING_PROJECT_COLLECTION_STATUS" & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()), "REQUIRED")
                Globals.Database.ClearCompanyTables()
                StartBackgroundRestart()
                n = True
                m.message = "Project costs collection is beginning."
            Case "POC_GET_PO"
                m.responseFlag = PurchaseOrderExists(c.po.id, e)
            Case Else
                n = False
                m.message = "You don't have permission."
        End Select

        m.operationSucceeded = n
        Return m
    End Function

    Private Function PurchaseOrderExists(orderId As Integer, v As Integer) As Boolean
        Dim result As Boolean = False

        If Globals.Database.GetRecord(Of PurchaseOrderFunctions.PurchaseOrder)("ID", orderId) IsNot Nothing Then result = True

        Return result
    End Function

    Private Sub StartBackgroundRestart()
        Settings.setValue("PURCHASE_ORDER_PROCESSING_PROJECT_COLLECTION_STATUS" & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()), "COLLECTING")
        Settings.saveSettings()
        Dim tempThread As New Thread(AddressOf RebuildProjectCostCache)
        tempThread.Name = "Project Costs Analysis Job"
        tempThread.Start()
    End Sub

    Friend Function BuildBudgetJson(poaObjectName As String, actionToTake As String, emailAddress As String, e As Integer) As String
        Dim returnString As String = Nothing

        Select Case poaObjectName
            Case "PURCHASE_ORDER_PROCESSING_SYSTEM_SETTINGS"
                returnString = ResolveAccountReference(poaObjectName, e)
            Case "PURCHASE_ORDER_PROCESSING_BUDGET"
                returnString = ResolveAccountReference(poaObjectName, e)
                If actionToTake = "GetBudget" Then
                    Dim theBudget = Newtonsoft.Json.JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PocBudget)(returnString, JsonSettings.DefaultOptions)
                    ApplyBudgetingMode(theBudget)
                    SaveAndAuditRecord(poaObjectName, theBudget, emailAddress, e)
                    returnString = Newtonsoft.Json.JsonConvert.SerializeObject(theBudget, JsonSettings.DefaultOptions)
                End If
            Case "PURCHASE_ORDER_PROCESSING_APPROVAL_SETTINGS"
                returnString = ResolveAccountReference(poaObjectName, e)
        End Select

        Return returnString
    End Function

    Private Sub ApplyBudgetingMode(ByRef b As PurchaseOrderFunctions.PocBudget)
        Dim setupData = SetupDataFunctions.SetupData.getSetupData(CType(0, Constants.ConnectionMode), False)

        b.budgetType = setupData.BUDGETING_TYPE

        Select Case b.budgetType
            Case Constants.SdoBudgetingType.sdoNominalStandard
                FillStandardBudgets(b)
            Case Constants.SdoBudgetingType.sdoNominalAdvanced
                FillAdvancedBudgets(b)
            Case Constants.SdoBudgetingType.sdoDepartment
                ApplyDepartmentBudget(b)
            Case Constants.SdoBudgetingType.sdoDepartmentAndNominal
                PopulateAdvancedBudgets(b)
        End Select
    End Sub

    Private Sub FillStandardBudgets(ByRef b As PurchaseOrderFunctions.PocBudget)
        Dim financialYear As Integer
        financialYear = SetupDataFunctions.SetupData.getFinancialYear

        If b.standardBudgetList Is Nothing Then b.standardBudgetList = New Dictionary(Of String, PurchaseOrderFunctions.PocBudgetDetail)

        For Each i In NominalFunctions.NominalCode.getNominalCodes(CType(0, Constants.ConnectionMode), False, False, Nothing)
            If Not b.standardBudgetList.ContainsKey(i.ACCOUNT_REF) Then
                b.standardBudgetList(i.ACCOUNT_REF) = New PurchaseOrderFunctions.PocBudgetDetail
            End If

            b.standardBudgetList(i.ACCOUNT_REF).setBudgetForMonth(financialYear, 0, Convert.ToDouble(i.BUDGET_MTH1))
            b.standardBudgetList(i.ACCOUNT_REF).setBudgetForMonth(financialYear, 1, Convert.ToDouble(i.BUDGET_MTH2))
            b.standardBudgetList(i.ACCOUNT_REF).setBudgetForMonth(financialYear, 2, Convert.ToDouble(i.BUDGET_MTH3))
            b.standardBudgetList(i.ACCOUNT_REF).setBudgetForMonth(financialYear, 3, Convert.ToDouble(i.BUDGET_MTH4))
            b.standardBudgetList(i.ACCOUNT_REF).setBudgetForMonth(financialYear, 4, Convert.ToDouble(i.BUDGET_MTH5))
            b.standardBudgetList(i.ACCOUNT_REF).setBudgetForMonth(financialYear, 5, Convert.ToDouble(i.BUDGET_MTH6))
            b.standardBudgetList(i.ACCOUNT_REF).setBudgetForMonth(financialYear, 6, Convert.ToDouble(i.BUDGET_MTH7))
            b.standardBudgetList(i.ACCOUNT_REF).setBudgetForMonth(financialYear, 7, Convert.ToDouble(i.BUDGET_MTH8))
            b.standardBudgetList(i.ACCOUNT_REF).setBudgetForMonth(financialYear, 8, Convert.ToDouble(i.BUDGET_MTH9))
            b.standardBudgetList(i.ACCOUNT_REF).setBudgetForMonth(financialYear, 9, Convert.ToDouble(i.BUDGET_MTH10))
            b.standardBudgetList(i.ACCOUNT_REF).setBudgetForMonth(financialYear, 10, Convert.ToDouble(i.BUDGET_MTH11))
            b.standardBudgetList(i.ACCOUNT_REF).setBudgetForMonth(financialYear, 11, Convert.ToDouble(i.BUDGET_MTH12))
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
            b.standardBudgetList(i.ACCOUNT_REF).setBudgetForYear(financialYear, Convert.ToDouble(budge))
        Next
    End Sub

    Private Sub FillAdvancedBudgets(ByRef b As PurchaseOrderFunctions.PocBudget)
        Dim financialYear As Integer
        financialYear = SetupDataFunctions.SetupData.getFinancialYear
        If b.standardBudgetList Is Nothing Then b.standardBudgetList = New Dictionary(Of String, PurchaseOrderFunctions.PocBudgetDetail)

        For Each i In NominalFunctions.NominalCode.getNominalCodes(CType(0, Constants.ConnectionMode), False, False, Nothing)
            Dim annualBudget As Decimal = 0
            For a As Integer = 0 To 11
                Dim budgetFilter = CStr(0) & "|" & i.ACCOUNT_REF & "|" & CStr(a + 1) & "|" & CStr(financialYear)
                Dim budget = Globals.Database.GetRecord(Of FinancialBudgetFunctions.FinancialBudget)("BUDGET_FILTER", budgetFilter)
                If budget IsNot Nothing Then
                    Dim monthlyBudget As Decimal = budget.Budget
                    If monthlyBudget > 0 Then
                        If Not b.standardBudgetList.ContainsKey(i.ACCOUNT_REF) Then
                            b.standardBudgetList(i.ACCOUNT_REF) = New PurchaseOrderFunctions.PocBudgetDetail
                        End If
                        b.standardBudgetList(i.ACCOUNT_REF).setBudgetForMonth(financialYear, a, Convert.ToDouble(monthlyBudget))
                        annualBudget += b.standardBudgetList(i.ACCOUNT_REF).getBudgetForMonth(financialYear, a).Item1
                    End If
                End If
            Next
            If annualBudget > 0 Then
                b.standardBudgetList(i.ACCOUNT_REF).setBudgetForYear(financialYear, Convert.ToDouble(annualBudget))
            End If
        Next
    End Sub

    Private Sub ApplyDepartmentBudget(ByRef b As PurchaseOrderFunctions.PocBudget)
        Throw New NotImplementedException("Department budgets are not supported.")
    End Sub
End Module
