' Holds the data classes for purchase orders, deliveries and budgets, plus a helper that moves
' stock quantities when an order is edited. PocBudget stores PocBudgetDetail records keyed by
' nominal code, or by department number and then nominal code, depending on budgetType. Each
' detail stores one BudgetValues per financial year. Its lookups and getters create missing
' records and years on demand, so reading a value can add entries that later appear in
' getFinancialYearList. getReport wraps the budget in a small holder object for each worksheet and
' hands that holder's row method to the report as a delegate. EditedPurchaseOrder backs out the
' old allocated quantities of a saved order, then applies the edited ones; PoDelivery and
' PoDeliveryLine record receipts against order lines by line number.
Partial Module PurchaseOrderFunctions

    ''' <summary>
    ''' Module-level list visible across the assembly, starting with the Standard and Blanket kinds
    ''' in that order; callers share the one instance, so adding to it changes it for every later
    ''' reader.
    ''' </summary>
    Friend DefaultStatuses As List(Of OrderKind) = New List(Of OrderKind) From {OrderKind.Standard, OrderKind.Blanket}

    Partial Public NotInheritable Class OrderKeys
        Private SequenceNumber As Integer
        Private LineNumbers As List(Of Integer)

        ''' <summary>
        ''' Initialises the two fields through their setters: the number is set to zero and the id
        ''' list to Nothing, so callers must not expect an empty list here.
        ''' </summary>
        Public Sub New()
            setGrnNumber(0)
            setAllGrnIds(Nothing)
        End Sub
    End Class

    ''' <summary>
    ''' Small holder of a code, a description and a decimal value, reached only through get/set
    ''' methods, with one method that builds a display label from them.
    ''' </summary>
    Friend NotInheritable Class ItemSummary
        Private Code As String
        Private Description As String
        Private Value As Decimal

        Friend Function GetCode() As String
            Return Code
        End Function

        Friend Sub SetCode(ByVal newCode As String)
            Code = newCode
        End Sub

        Friend Function GetDescription() As String
            Return Description
        End Function

        Friend Sub SetDescription(ByVal newDescription As String)
            Description = newDescription
        End Sub

        Friend Function GetValue() As Decimal
            Return Value
        End Function

        Friend Sub SetValue(ByVal newValue As Decimal)
            Value = newValue
        End Sub

        ''' <summary>
        ''' With includeDescription True the label is the description, a fixed string-table
        ''' fragment, the code and a closing fragment, in that order; with False it is just the
        ''' code. A Nothing code or description concatenates as empty text instead of throwing,
        ''' because the &amp; operator treats Nothing as an empty string.
        ''' </summary>
        Friend Function FormatLabel(ByVal includeDescription As Boolean) As String
            FormatLabel = Nothing
            If includeDescription Then
                FormatLabel = GetDescription() & StringTable.GetString(-54299025) & GetCode() & StringTable.GetString(-54299034)
            Else
                FormatLabel = GetCode()
            End If
        End Function
    End Class

    ''' <summary>
    ''' Base for the two report holder classes below; it only carries the PocBudget that their row
    ''' methods read, so each worksheet in getReport works from the same budget object it was built
    ''' from.
    ''' </summary>
    Private Class BudgetHolderBase
        Protected _budget As PocBudget = Nothing
    End Class

    ''' <summary>
    ''' Holder created in getReport once per department worksheet; its getDepartmentBudgetRows
    ''' method is passed to the worksheet as the row callback.
    ''' </summary>
    Private NotInheritable Class DepartmentBudgetReport
        Inherits BudgetHolderBase

        Friend Sub New(ByRef budget As PocBudget)
            _budget = budget
        End Sub
    End Class

    ''' <summary>
    ''' Shared lists of column names built from the same string-table ids. CompactColumnNames is
    ''' FullColumnNames without its fourth entry, MinimalColumnNames is the first two entries of
    ''' FullColumnNames, and SummaryColumnNames is both ShortColumnNames entries followed by the
    ''' first FullColumnNames entry. Edit the ids consistently if a column is renamed.
    ''' </summary>
    Friend NotInheritable Class AwaitingAuthorisationStatuses
        Friend Shared ShortColumnNames As List(Of String) = New List(Of String) From {StringTable.GetString(-54306612), StringTable.GetString(-54470069)}
        Friend Shared FullColumnNames As List(Of String) = New List(Of String) From {StringTable.GetString(-54475120), StringTable.GetString(-54475091), StringTable.GetString(-54475075), StringTable.GetString(-54475861), StringTable.GetString(-54475961), StringTable.GetString(-54468939)}
        Friend Shared CompactColumnNames As List(Of String) = New List(Of String) From {StringTable.GetString(-54475120), StringTable.GetString(-54475091), StringTable.GetString(-54475075), StringTable.GetString(-54475961), StringTable.GetString(-54468939)}
        Friend Shared MinimalColumnNames As List(Of String) = New List(Of String) From {StringTable.GetString(-54475120), StringTable.GetString(-54475091)}
        Friend Shared SummaryColumnNames As List(Of String) = New List(Of String) From {StringTable.GetString(-54306612), StringTable.GetString(-54470069), StringTable.GetString(-54475120)}
    End Class

    ''' <summary>
    ''' Holder created in getReport for the nominal budget types; its getStandardBudgetRows method
    ''' becomes the single worksheet's row callback.
    ''' </summary>
    Private NotInheritable Class StandardBudgetReport
        Inherits BudgetHolderBase

        Friend Sub New(ByRef budget As PocBudget)
            _budget = budget
        End Sub
    End Class

    ''' <summary>
    ''' Purchase-order error type; it adds nothing to RecoverableException except passing the
    ''' message through, so handlers written for RecoverableException also catch it.
    ''' </summary>
    Friend NotInheritable Class PurchaseOrderException
        Inherits AdvantageCommonCode.RecoverableException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Partial Friend NotInheritable Class AttachmentLink
        Private _attachedDocument As AdvantageCommonCode.TransportClasses.AttachedDocument
        Private _linkedPurchaseOrder As PurchaseOrder

        ''' <summary>
        ''' Stores the document and the order through their setter methods, so any logic in those
        ''' setters also runs on construction.
        ''' </summary>
        Friend Sub New(ByVal document As AdvantageCommonCode.TransportClasses.AttachedDocument, ByVal linkedOrder As PurchaseOrder)
            setAttachedDocument(document)
            setLinkedPurchaseOrder(linkedOrder)
        End Sub
    End Class

    ''' <summary>
    ''' Plain pairing of a document type with the purchase order it applies to, with get/set methods
    ''' for both parts.
    ''' </summary>
    Friend NotInheritable Class PurchaseOrderDocumentPair
        Private _documentType As PurchaseOrderDocumentType
        Private _purchaseOrder As PurchaseOrder

        Friend Sub New(ByVal documentType As PurchaseOrderDocumentType, ByVal order As PurchaseOrder)
            SetDocumentType(documentType)
            SetPurchaseOrder(order)
        End Sub

        Friend Function GetDocumentType() As PurchaseOrderDocumentType
            Return _documentType
        End Function

        Friend Sub SetDocumentType(ByVal documentType As PurchaseOrderDocumentType)
            _documentType = documentType
        End Sub

        Friend Function GetPurchaseOrder() As PurchaseOrder
            Return _purchaseOrder
        End Function

        Friend Sub SetPurchaseOrder(ByVal order As PurchaseOrder)
            _purchaseOrder = order
        End Sub
    End Class

    ''' <summary>
    ''' Store the monthly and yearly budget and actual values
    ''' </summary>
    <Serializable()>
    <Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class BudgetValues
        ''' <summary>
        ''' The budget per month.  Values in the list are the maximum allowed spend for that month
        ''' </summary>
        Public MonthlyBudgets As List(Of Decimal) = Nothing

        ''' <summary>
        ''' Budget for the year
        ''' </summary>
        Public YearBudget As Decimal

        ''' <summary>
        ''' The actual spends for the year by month.  Values in the list are the actual net spends for that month
        ''' </summary>
        Public MonthlyActuals As List(Of Decimal) = Nothing

        ''' <summary>
        ''' Whole financial year actual spend
        ''' </summary>
        Public YearActuals As Decimal

        ''' <summary>
        ''' Starts with empty, not null, monthly lists and zero year totals. Indexing a month on an
        ''' object built this way fails until twelve entries are added; the Boolean constructor does
        ''' that.
        ''' </summary>
        Sub New()
            MonthlyBudgets = New List(Of Decimal)
            YearBudget = 0
            MonthlyActuals = New List(Of Decimal)
            YearActuals = 0
        End Sub

        ''' <summary>
        ''' Constructor that allows you to preconfigure the object with a set of monthly values spanning a financial year
        ''' </summary>
        ''' <param name="setupEmptyPeriods">True to generate 12 empty places holders in the MonthlyBudgets and MonthlyActuals variables</param>
        Friend Sub New(ByVal setupEmptyPeriods As Boolean)
            ' Runs the parameterless constructor first, so the lists already exist before the
            ' optional twelve zero entries are appended to both. This gives valid indexes 0 to 11,
            ' which the PocBudgetDetail setters and getters rely on.
            Me.New()
            If setupEmptyPeriods Then
                For i As Integer = 0 To 11
                    Me.MonthlyBudgets.Add(0)
                    Me.MonthlyActuals.Add(0)
                Next
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Pairs the order as it is being edited with its previously saved version, so stock quantity
    ''' adjustments can be moved from one to the other.
    ''' </summary>
    <Serializable()>
    <Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class EditedPurchaseOrder
        Private _currentOrder As PurchaseOrder

        ''' <summary>
        ''' Both versions start as Nothing; poPreviousVersion must be set before
        ''' updateOnOrderQuantitiesForEditedPurchaseOrder is called, since the update reads its id,
        ''' order number and lines.
        ''' </summary>
        Public Sub New()
            CurrentPurchaseOrder = Nothing
            poPreviousVersion = Nothing
        End Sub

        Public Property CurrentPurchaseOrder As PurchaseOrder
            Get
                Return _currentOrder
            End Get
            Set(ByVal value As PurchaseOrder)
                _currentOrder = value
            End Set
        End Property

        Public Property poPreviousVersion As PurchaseOrder

        Friend Sub updateOnOrderQuantitiesForEditedPurchaseOrder()
            ' Any exception is logged and then rethrown, so the caller sees the failure.
            ' Quantity changes already applied before the exception are not undone here.
            Try
                updateOnOrderQuantitiesForEditedPurchaseOrderInner()
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54472732) & ex.ToString(), 52525, 0, 0)
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Reloads the saved order from poPreviousVersion and uses that fresh copy's STATUS, not
        ''' the edited order's, to decide whether to adjust anything. If no order comes back, a
        ''' warning is logged and nothing changes.
        ''' </summary>
        Private Sub updateOnOrderQuantitiesForEditedPurchaseOrderInner()
            Dim latestOrder As PurchaseOrder = PurchaseOrderProcessing.LoadPurchaseOrderWithLines(poPreviousVersion)
            If latestOrder Is Nothing Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54473174) & CStr(poPreviousVersion.id) & StringTable.GetString(-54473103) & poPreviousVersion.ORDER_NUMBER & StringTable.GetString(-54473116), 52538, 0, 0)
                Return
            End If

            ' For any status other than 0, 7 or 3, the previous allocations are removed first and
            ' the current ones added afterwards, so an unchanged line nets to zero. Example: a
            ' line that had 5 allocated and now has 8 moves the product field by -5 and then +8, a
            ' net +3.
            If Not (latestOrder.STATUS = 0 Or latestOrder.STATUS = 7 Or latestOrder.STATUS = 3) Then
                For i As Integer = 0 To poPreviousVersion.lineItems.Count - 1
                    Dim previousItem As LineItemFunctions.LineItem = poPreviousVersion.lineItems(i)
                    Dim previousProduct As ProductFunctions.ProductCode = Globals.Database.GetRecord(Of ProductFunctions.ProductCode)(StringTable.GetString(-54300749), previousItem.STOCK_CODE)
                    ' Only products whose ITEM_TYPE is 0 and lines with a positive allocation take
                    ' part; zero or negative allocations are skipped and no log entry is written
                    ' for them. VB's And evaluates both sides, so previousProduct is read even
                    ' when the allocation is zero.
                    If previousProduct.ITEM_TYPE = 0 And previousItem.QTY_ALLOCATED > 0 Then
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54473040) & previousProduct.STOCK_CODE & StringTable.GetString(-54473087) & CStr(previousItem.QTY_ALLOCATED), 52527, 0, 0)
                        ' Subtracts the old allocation from the named quantity field of the
                        ' product looked up by the line's stock code; this undoes what the saved
                        ' version contributed.
                        previousProduct.updateQuantityField(StringTable.GetString(-54524334), -previousItem.QTY_ALLOCATED)
                    End If
                Next

                ' When there is no edited version, only the reversal above happens, which leaves
                ' the saved order's allocations fully removed.
                If CurrentPurchaseOrder IsNot Nothing Then
                    For i As Integer = 0 To CurrentPurchaseOrder.lineItems.Count - 1
                        Dim currentItem As LineItemFunctions.LineItem = CurrentPurchaseOrder.lineItems(i)
                        Dim currentProduct As ProductFunctions.ProductCode = Globals.Database.GetRecord(Of ProductFunctions.ProductCode)(StringTable.GetString(-54300749), currentItem.STOCK_CODE)
                        If currentProduct.ITEM_TYPE = 0 And currentItem.QTY_ALLOCATED > 0 Then
                            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54472963) & currentProduct.STOCK_CODE & StringTable.GetString(-54473087) & CStr(currentItem.QTY_ALLOCATED), 52528, 0, 0)
                            ' Adds the edited line's allocation back to the same field on the
                            ' product, using the same ITEM_TYPE and positive-quantity filter as
                            ' the reversal loop so the two passes stay symmetric.
                            currentProduct.updateQuantityField(StringTable.GetString(-54524334), currentItem.QTY_ALLOCATED)
                        End If
                    Next
                End If
            End If
        End Sub
    End Class

    <Serializable()>
    <Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class PiToPoLink
        ''' <summary>
        ''' Three integer keys linking a purchase order, one of its line items and a transaction
        ''' number; the class has no behaviour of its own.
        ''' </summary>
        Public Property poId As Integer
        Public Property poItemId As Integer
        Public Property piTranNum As Integer
    End Class

    <Serializable()>
    <Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class PoDelivery
        ''' <summary>
        ''' Delivery record for one purchase order. The parameterless constructor leaves lines as
        ''' Nothing, while the full constructor gives it an empty list; code that walks lines needs
        ''' the list to exist.
        ''' </summary>
        Public deliveryId As String
        Public poId As Integer
        Public versionCounter As Integer
        Public userEmailAddress As String
        Public userFullName As String
        Public initials As String
        Public deliveryDate As Date
        Public deliveryReceivedDate As Date
        Public lines As List(Of PoDeliveryLine) = Nothing
        Public supplierGrn As String
        Public orderComplete As Boolean = False
        Public grnNumber As Integer = 0
        ''' <summary>
        ''' Defaults are zero for grnNumber and Nothing for the record-number list until a caller
        ''' fills them in.
        ''' </summary>
        Public grnRecordNumbers As List(Of Integer) = Nothing
        Public invoiceStatus As PoInvoiceStatus = PoInvoiceStatus.NONE
        Public isCancelled As Boolean = False

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Copies the order id, user details and both dates, then creates an empty lines list.
        ''' deliveryId, supplierGrn and the GRN fields are left at their defaults.
        ''' </summary>
        Public Sub New(ByVal poId As Integer, ByVal userEmailAddress As String, ByVal userFullName As String, ByVal initials As String, ByVal deliveryDate As Date, ByVal deliveryReceivedDate As Date)
            Me.poId = poId
            Me.userEmailAddress = userEmailAddress
            Me.userFullName = userFullName
            Me.initials = initials
            Me.deliveryDate = deliveryDate
            Me.deliveryReceivedDate = deliveryReceivedDate
            lines = New List(Of PoDeliveryLine)
        End Sub

        Friend Shared Function getMostRecentDeliveryInvolvingLineItem(ByVal item As LineItemFunctions.LineItem) As PoDelivery
            getMostRecentDeliveryInvolvingLineItem = Nothing
            ' The item's parentDocument must be a PurchaseOrder; DirectCast throws
            ' InvalidCastException for any other type.
            Dim parentOrder As PurchaseOrder = DirectCast(item.parentDocument, PurchaseOrder)

            For i As Integer = parentOrder.deliveries.Count - 1 To 0 Step -1
                Dim delivery As PoDelivery = parentOrder.deliveries(i)
                ' An ITEM_NUMBER of -1 matches any delivery, so the loop returns the last delivery
                ' without looking at its lines.
                If item.ITEM_NUMBER = -1 Then
                    getMostRecentDeliveryInvolvingLineItem = delivery
                    Exit For
                End If

                For Each deliveryLine As PoDeliveryLine In delivery.lines
                    If deliveryLine.line = item.ITEM_NUMBER Then
                        getMostRecentDeliveryInvolvingLineItem = delivery
                        Exit For
                    End If
                Next

                ' The Exit For inside the line loop only leaves that inner loop, so this check is
                ' what stops the outer walk once a match is found.
                If getMostRecentDeliveryInvolvingLineItem IsNot Nothing Then Exit For
            Next
        End Function

        ''' <summary>
        ''' Only sets the flag; the delivery stays in its order's list and is still found by
        ''' getMostRecentDeliveryInvolvingLineItem.
        ''' </summary>
        Friend Sub markDeliveryCancelled()
            isCancelled = True
        End Sub
    End Class

    <Serializable()>
    <Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class PoDeliveryLine
        ''' <summary>
        ''' line holds the order line number that getMostRecentDeliveryInvolvingLineItem compares
        ''' with a line item's ITEM_NUMBER. The remaining fields default to zero, False or NONE
        ''' until set.
        ''' </summary>
        Public line As Integer
        Public qty As Decimal
        Public isFinal As Boolean = False
        Public reason As Integer = 0
        Public newUnitPrice As Decimal = 0
        Public orderQuantityChanged As Boolean = False
        Public unitPriceChanged As Boolean = False
        Public qtyToTakeOffOrder As Decimal = 0
        Public qtyInvoiced As Decimal = 0
        Public invoiceStatus As PoInvoiceStatus = PoInvoiceStatus.NONE

        ''' <summary>
        ''' Only the line number and quantity are set; every price, reason and invoice field keeps
        ''' its declared default.
        ''' </summary>
        Public Sub New(ByVal line As Integer, ByVal qty As Decimal)
            Me.line = line
            Me.qty = qty
        End Sub
    End Class

    <Serializable()>
    <Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class PoInvoice
        Public invoiceId As String
    End Class

    <Serializable()>
    <Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class PoPdfEmailRequest
        ''' <summary>
        ''' Request data for emailing an order as a PDF: the order id, two flags choosing the user
        ''' and/or the supplier as recipients, the logged-on user's address and whether attachments
        ''' go too.
        ''' </summary>
        Public poId As Integer
        Public sendToUser As Boolean
        Public sendToSupplier As Boolean
        Public loggedOnUserEmailAddress As String
        Public includeAttachments As Boolean
    End Class

    ''' <summary>
    ''' Builds, updates and deletes POC budget objects
    ''' </summary>
    <Serializable()>
    <Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class PocBudget
        ''' <summary>
        ''' The way the company sets and reports it's budgets
        ''' </summary>
        Public budgetType As Constants.SdoBudgetingType = Constants.SdoBudgetingType.sdoNominalStandard

        ''' <summary>
        ''' For budget types 0 and 1, this is a collection of budgets for each nominal code, spanning multiple years
        ''' The key is the nominal code
        ''' </summary>
        Public standardBudgetList As Dictionary(Of String, PocBudgetDetail) = Nothing

        ''' <summary>
        ''' For budget type 2, this is a collection of department budgets spanning multiple years.
        ''' The key is the department number
        ''' </summary>
        Public departmentOverviewBudgetList As Dictionary(Of Short, Dictionary(Of Short, PocBudgetDetail)) = Nothing

        ''' <summary>
        ''' For budget type 3, this is a collection of budgets for each nominal code in each department, spanning multiple years
        ''' First key is the department number, second key is the nominal code
        ''' </summary>
        Public advancedBudgetList As Dictionary(Of Short, Dictionary(Of String, PocBudgetDetail)) = Nothing

        ''' <summary>
        ''' Create a new, empty budget
        ''' </summary>
        Public Sub New()
            ' All three dictionaries are created empty regardless of budget type, so the lookups
            ' below never find a null collection on a freshly built object.
            budgetType = Constants.SdoBudgetingType.sdoNominalStandard
            standardBudgetList = New Dictionary(Of String, PocBudgetDetail)
            departmentOverviewBudgetList = New Dictionary(Of Short, Dictionary(Of Short, PocBudgetDetail))
            advancedBudgetList = New Dictionary(Of Short, Dictionary(Of String, PocBudgetDetail))
        End Sub

        ''' <summary>
        ''' Get the budget detail record that matches our nominal code, department or both depending on the budget type
        ''' </summary>
        ''' <returns>PocBudgetDetail object</returns>
        Friend Function findBudgetDetailRecord(ByVal departmentNumber As Short, ByVal nominalCode As String) As PocBudgetDetail
            ' Acts as get-or-create: for the nominal types and the department-and-nominal type, a
            ' missing entry is added as a new empty PocBudgetDetail and then returned, so the
            ' result is never Nothing for those types and the dictionaries grow as a side effect.
            ' A budgetType outside the listed cases returns Nothing. A Nothing nominalCode makes
            ' the Dictionary throw ArgumentNullException.
            findBudgetDetailRecord = Nothing
            Select Case budgetType
                Case Constants.SdoBudgetingType.sdoNominalStandard, Constants.SdoBudgetingType.sdoNominalAdvanced
                    If Not standardBudgetList.ContainsKey(nominalCode) Then standardBudgetList.Item(nominalCode) = New PocBudgetDetail
                    findBudgetDetailRecord = standardBudgetList.Item(nominalCode)

                Case Constants.SdoBudgetingType.sdoDepartment
                    Throw New NotImplementedException(StringTable.GetString(-54473012))

                Case Constants.SdoBudgetingType.sdoDepartmentAndNominal
                    ' Creates the department's inner dictionary first, because the next line
                    ' indexes into it to check and add the nominal code.
                    If Not advancedBudgetList.ContainsKey(departmentNumber) Then advancedBudgetList.Item(departmentNumber) = New Dictionary(Of String, PocBudgetDetail)
                    If Not advancedBudgetList.Item(departmentNumber).ContainsKey(nominalCode) Then advancedBudgetList.Item(departmentNumber).Item(nominalCode) = New PocBudgetDetail
                    findBudgetDetailRecord = advancedBudgetList.Item(departmentNumber).Item(nominalCode)
            End Select
        End Function

        ''' <summary>
        ''' Creates a sorted list of the financial years we have budget values for
        ''' </summary>
        ''' <returns>a sorted list of the financial years we have budget values for</returns>
        Friend Function getFinancialYearList() As List(Of Integer)
            Dim financialYear As Integer
            ' Gathers the distinct year keys from every detail in the collection that matches
            ' budgetType, then sorts them ascending. Example: details holding years {2024, 2023}
            ' and {2023} give [2023, 2024]. An empty collection gives an empty list.
            getFinancialYearList = New List(Of Integer)

            Select Case budgetType
                Case Constants.SdoBudgetingType.sdoNominalStandard, Constants.SdoBudgetingType.sdoNominalAdvanced
                    For Each item As PocBudgetDetail In standardBudgetList.Values
                        For Each financialYear In item.FinancialYears.Keys
                            ' Contains keeps duplicates out, at the cost of a linear search for
                            ' each year seen.
                            If Not getFinancialYearList.Contains(financialYear) Then getFinancialYearList.Add(financialYear)
                        Next
                    Next

                Case Constants.SdoBudgetingType.sdoDepartment
                    Throw New NotImplementedException(StringTable.GetString(-54473461))

                Case Constants.SdoBudgetingType.sdoDepartmentAndNominal
                    For Each departmentAndNominalCollection As Dictionary(Of String, PocBudgetDetail) In advancedBudgetList.Values
                        For Each item As PocBudgetDetail In departmentAndNominalCollection.Values
                            For Each financialYear In item.FinancialYears.Keys
                                If Not getFinancialYearList.Contains(financialYear) Then getFinancialYearList.Add(financialYear)
                            Next
                        Next
                    Next
            End Select

            ' Keys come out in dictionary order, so the sort is what makes the result ascending.
            getFinancialYearList.Sort()
        End Function

        ''' <summary>
        ''' Take the actual spend values from a PocBudget object and add them into our actual values
        ''' </summary>
        ''' <param name="currentPoaObject"></param>
        Friend Sub mergeInActuals(ByVal currentPoaObject As PocBudget)

            Select Case budgetType
                Case Constants.SdoBudgetingType.sdoNominalStandard, Constants.SdoBudgetingType.sdoNominalAdvanced

                    ' Copies actuals only where this object and currentPoaObject both hold the
                    ' same key path (nominal code, or department then nominal code, and then
                    ' year). Keys present only in currentPoaObject are ignored and no new entries
                    ' are added here. Budget figures are left untouched. currentPoaObject itself
                    ' must not be Nothing, because it is dereferenced before the null check on its
                    ' lists.
                    If currentPoaObject.standardBudgetList Is Nothing = False Then
                        For Each nominalCode As String In standardBudgetList.Keys
                            If currentPoaObject.standardBudgetList.ContainsKey(nominalCode) Then
                                For Each financialYear As Integer In standardBudgetList(nominalCode).FinancialYears.Keys
                                    If currentPoaObject.standardBudgetList(nominalCode).FinancialYears.ContainsKey(financialYear) Then
                                        ' Assigns the other object's list reference rather than
                                        ' copying its values, so afterwards both budgets share the
                                        ' same MonthlyActuals list and a change made through one
                                        ' shows in the other.
                                        standardBudgetList(nominalCode).FinancialYears(financialYear).MonthlyActuals = currentPoaObject.standardBudgetList(nominalCode).FinancialYears(financialYear).MonthlyActuals
                                        standardBudgetList(nominalCode).FinancialYears(financialYear).YearActuals = currentPoaObject.standardBudgetList(nominalCode).FinancialYears(financialYear).YearActuals
                                    End If
                                Next
                            End If
                        Next
                    End If

                Case Constants.SdoBudgetingType.sdoDepartment
                    Throw New NotImplementedException(StringTable.GetString(-54473388))

                Case Constants.SdoBudgetingType.sdoDepartmentAndNominal
                    If currentPoaObject.advancedBudgetList Is Nothing = False Then
                        ' Same merge as the nominal branch, one level deeper: department number,
                        ' then nominal code, then financial year must all exist in both objects
                        ' before MonthlyActuals and YearActuals are taken over.
                        For Each departmentNumber As Short In advancedBudgetList.Keys
                            If currentPoaObject.advancedBudgetList.ContainsKey(departmentNumber) Then
                                For Each nominalCode As String In advancedBudgetList(departmentNumber).Keys
                                    If currentPoaObject.advancedBudgetList(departmentNumber).ContainsKey(nominalCode) Then
                                        For Each financialYear As Integer In advancedBudgetList(departmentNumber)(nominalCode).FinancialYears.Keys
                                            If currentPoaObject.advancedBudgetList(departmentNumber)(nominalCode).FinancialYears.ContainsKey(financialYear) Then
                                                advancedBudgetList(departmentNumber)(nominalCode).FinancialYears(financialYear).MonthlyActuals = currentPoaObject.advancedBudgetList(departmentNumber)(nominalCode).FinancialYears(financialYear).MonthlyActuals
                                                advancedBudgetList(departmentNumber)(nominalCode).FinancialYears(financialYear).YearActuals = currentPoaObject.advancedBudgetList(departmentNumber)(nominalCode).FinancialYears(financialYear).YearActuals
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    End If
            End Select

        End Sub

        ''' <summary>
        ''' Builds one BasicReport for the given financial year. It adds a single worksheet for the
        ''' nominal budget types, or one worksheet per department for the department-and-nominal
        ''' type. Each worksheet receives a parameter dictionary and a row callback bound to a
        ''' holder object that wraps this budget. No return type is declared, so the report comes
        ''' back typed as Object.
        ''' </summary>
        Friend Function getReport(ByVal financialYearToReportOn As Integer, ByVal restrictToPurchaseNominals As Boolean, ByVal purchaseNominals As List(Of String))

            Dim params As Dictionary(Of String, Object)
            Dim departmentCode As DepartmentFunctions.DepartmentCode
            Dim report As AdvantageCommonCode.BasicReport = New AdvantageCommonCode.BasicReport(JsonSettings.commonCodeLibrary)

            Select Case budgetType
                Case Constants.SdoBudgetingType.sdoNominalStandard, Constants.SdoBudgetingType.sdoNominalAdvanced
                    params = New Dictionary(Of String, Object)
                    params.Add(StringTable.GetString(-54473334), StringTable.GetString(-54404337))
                    ' The title text has the financial year appended to a fixed prefix; the year
                    ' is also passed on its own as a parameter, together with the purchase-nominal
                    ' filter flag and list.
                    params.Add(StringTable.GetString(-54473217), StringTable.GetString(-54473247) & financialYearToReportOn)
                    params.Add(StringTable.GetString(-54473258), financialYearToReportOn)
                    params.Add(StringTable.GetString(-54473670), restrictToPurchaseNominals)
                    params.Add(StringTable.GetString(-54473699), purchaseNominals)

                    ' The holder keeps a reference to this PocBudget, so its rows reflect the
                    ' budget's state when the worksheet runs its callback.
                    Dim standardReport As New StandardBudgetReport(Me)
                    report.addReport(New AdvantageCommonCode.ReportWorksheet(AddressOf standardReport.getStandardBudgetRows), params)

                Case Constants.SdoBudgetingType.sdoDepartment
                    Throw New NotImplementedException(StringTable.GetString(-54473388))

                Case Constants.SdoBudgetingType.sdoDepartmentAndNominal
                    ' When advancedBudgetList is Nothing, the report comes back with no
                    ' worksheets.
                    If Me.advancedBudgetList Is Nothing = False Then
                        'Add a worksheet for each department we have
                        For Each departmentNumber As Int16 In Me.advancedBudgetList.Keys
                            departmentCode = Nothing
                            Try
                                ' A department whose lookup throws is skipped, and no worksheet is
                                ' added for it.
                                departmentCode = DepartmentFunctions.DepartmentCode.getDepartmentFromList(CStr(departmentNumber))
                            Catch
                                Continue For
                            End Try

                            ' Departments with an empty NAME are also skipped. Each remaining
                            ' department gets its own parameter dictionary carrying its name, a
                            ' title built from the year, name and reference, the year, the
                            ' department reference and the nominal filter.
                            If departmentCode.NAME <> String.Empty Then
                                params = New Dictionary(Of String, Object)
                                params.Add(StringTable.GetString(-54473334), departmentCode.NAME)
                                params.Add(StringTable.GetString(-54473217), StringTable.GetString(-54473726) & financialYearToReportOn & StringTable.GetString(-54265416) & departmentCode.NAME & StringTable.GetString(-54473610) & departmentCode.DEPT_REF & StringTable.GetString(-54318096))
                                params.Add(StringTable.GetString(-54473258), financialYearToReportOn)
                                params.Add(StringTable.GetString(-54473638), departmentCode.DEPT_REF)
                                params.Add(StringTable.GetString(-54473670), restrictToPurchaseNominals)
                                params.Add(StringTable.GetString(-54473699), purchaseNominals)

                                ' A new holder is made for every department, so each worksheet's
                                ' callback is bound to its own holder instance while all holders
                                ' share this budget.
                                Dim departmentReport As New DepartmentBudgetReport(Me)
                                report.addReport(New AdvantageCommonCode.ReportWorksheet(AddressOf departmentReport.getDepartmentBudgetRows), params)
                            End If
                        Next
                    End If
            End Select

            getReport = report
        End Function
    End Class

    <Serializable()>
    <Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class PocBudgetDetail
        ''' <summary>
        ''' Department number
        ''' </summary>
        Public DepartmentNumber As Short = 0

        ''' <summary>
        ''' Nominal category
        ''' </summary>
        Public Category As Byte = 0

        ''' <summary>
        ''' Nominal code
        ''' </summary>
        Public NominalCode As String = String.Empty

        ''' <summary>
        ''' Nominal name.  Not stored with budget record but makes things easier
        ''' </summary>
        Friend name As String = String.Empty

        ''' <summary>
        ''' The budget values for this nominal code by financial year.
        ''' </summary>
        Public FinancialYears As Dictionary(Of Integer, BudgetValues)

        ''' <summary>
        ''' Starts with no years. The getters and setters below add a zeroed twelve-month
        ''' BudgetValues the first time a year is touched.
        ''' </summary>
        Sub New()
            FinancialYears = New Dictionary(Of Integer, BudgetValues)
        End Sub

        ''' <summary>
        ''' Given the financial year and month number return the budget and actual values
        ''' </summary>
        ''' <param name="financialYear">The financial year to return the budget for</param>
        ''' <param name="period">The month to return the budget for</param>
        ''' <returns>A tuple of the budget and actual values for the month</returns>
        Friend Function getBudgetForMonth(ByVal financialYear As Integer, ByVal period As Int16) As Tuple(Of Decimal, Decimal)
            ' Reading an unknown year creates it with zero values, so the result is (0, 0), but
            ' the year then exists and appears in PocBudget.getFinancialYearList. period indexes
            ' the lists directly, so it must be 0 to 11, and a year that already exists must hold
            ' that many monthly entries, or ArgumentOutOfRangeException is thrown.
            If FinancialYears.ContainsKey(financialYear) = False Then FinancialYears(financialYear) = New BudgetValues(True)

            ' Item1 of the tuple is the month's budget and Item2 is the month's actual spend.
            getBudgetForMonth = New Tuple(Of Decimal, Decimal)(FinancialYears(financialYear).MonthlyBudgets(period), FinancialYears(financialYear).MonthlyActuals(period))
        End Function

        ''' <summary>
        ''' Given the financial year return the budget and actual values for the year
        ''' </summary>
        ''' <param name="financialYear">The financial year to return the budget for</param>
        ''' <returns>A tuple of the budget and actual values for the year</returns>
        Friend Function getBudgetForYear(ByVal financialYear As Integer) As Tuple(Of Decimal, Decimal)
            ' Returns the stored year totals; these are kept separately from the monthly lists and
            ' are not summed from them, so the year figure can differ from the total of its twelve
            ' months.
            If FinancialYears.ContainsKey(financialYear) = False Then FinancialYears(financialYear) = New BudgetValues(True)

            getBudgetForYear = New Tuple(Of Decimal, Decimal)(FinancialYears(financialYear).YearBudget, FinancialYears(financialYear).YearActuals)
        End Function

        ''' <summary>
        ''' Save a budget value for a specific month.
        ''' </summary>
        ''' <param name="financialYear">The financial year to set</param>
        ''' <param name="period">The month within the financial year to set, note this is zero-based 0 to 11</param>
        ''' <param name="maximumSpendPerMonth">The maximum spend for that financial year, month and nominal code</param>
        Friend Sub setBudgetForMonth(ByVal financialYear As Integer, period As Int16, maximumSpendPerMonth As Double)

            ' The year is created on demand so that the zero-based period index below exists; a
            ' period outside 0 to 11 still throws.
            If FinancialYears.ContainsKey(financialYear) = False Then FinancialYears(financialYear) = New BudgetValues(True)

            ' The Double argument is converted to Decimal when stored in the Decimal list.
            FinancialYears(financialYear).MonthlyBudgets(period) = maximumSpendPerMonth

        End Sub

        ''' <summary>
        ''' Save a budget value for a year
        ''' </summary>
        ''' <param name="financialYear">The financial year to set</param>
        ''' <param name="maximumSpendPerYear"></param>
        Friend Sub setBudgetForYear(ByVal financialYear As Integer, maximumSpendPerYear As Double)

            ' Only YearBudget changes; the monthly budgets for the year are left as they were,
            ' including the twelve zeros of a newly created year.
            If FinancialYears.ContainsKey(financialYear) = False Then FinancialYears(financialYear) = New BudgetValues(True)

            FinancialYears(financialYear).YearBudget = maximumSpendPerYear

        End Sub
    End Class

    <Serializable()>
    <Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class PocCreateTransactionMessage
        ''' <summary>
        ''' Message data for creating transactions: a batch id, the header records, a flag for
        ''' whether to update the web app, the user's email address and the posting date.
        ''' </summary>
        Public Property batchId As String

        Public Property headers As List(Of HeaderData)

        Public Property updatePocWebapp As Boolean

        Public Property userEmailAddress As String

        ''' <summary>
        ''' Posting date
        ''' </summary>
        Public Property postingDate As Date

    End Class

    End Module
