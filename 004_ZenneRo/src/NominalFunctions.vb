' Holds nominal ledger accounts as NominalCode objects and keeps one shared cache of them: a list
' plus dictionaries keyed by account ref and by record number, guarded by nominalLock. The cache
' is filled on first use, or on a forced reload, by loadNominalCodes. For product codes 21 to 31
' it parses the raw index and data files through a version-specific parser; otherwise it walks the
' session's NominalData object. Both routes end in setNominalCodes, which swaps in the new list
' and rebuilds the dictionaries. Every lookup loads the cache itself when it is not loaded, so
' callers need no set-up call. calculate picks the nominal code for a document line, and update
' and updatePriorYearValues write a record's values back through an editable NominalData object.
Option Explicit On

Module NominalFunctions

    Partial Friend NotInheritable Class SortKey
        Implements IComparable(Of SortKey)

        Private _part1 As Integer
        Private _part2 As Integer
        Private _part3 As Integer
        Private _part4 As Integer
        Private _part5 As Integer
        Private _part6 As Integer

        ''' <summary>
        ''' Orders keys by comparing the values their GetSortValue calls return; c is used without a
        ''' check, so comparing against Nothing raises a NullReferenceException.
        ''' </summary>
        Public Function CompareTo(c As SortKey) As Integer Implements IComparable(Of SortKey).CompareTo

            Return GetSortValue().CompareTo(c.GetSortValue())

        End Function

    End Class

    ''' <summary>
    ''' One nominal account as read from the accounts data, plus editable copies of its ref, name
    ''' and inactive flag (the new_ properties) and the shared cache of all accounts. Marked
    ''' Serializable so instances can go through .NET serialization; the Shared cache fields belong
    ''' to the type, not to an instance's serialized state.
    ''' </summary>
    <System.Serializable> _
       <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False, Feature:="renaming")> _
    Public Class NominalCode
        Inherits SageDataObject

        ''' <summary>
        ''' Cache behind ACCOUNT_REF_AS_INTEGER; 0 means either not parsed yet or not numeric.
        ''' </summary>
        Private _accountRefAsInteger As Integer

        Public Property ACCOUNT_REF As String
        Public Property ACCOUNT_TYPE As NominalAccountType
        Public Property BALANCE As Decimal
        Public Property BALANCE_BF As Decimal
        Public Property BALANCE_FUTURE As Decimal
        Public Property BALANCE_MTH1 As Decimal
        Public Property BALANCE_MTH10 As Decimal
        Public Property BALANCE_MTH11 As Decimal
        Public Property BALANCE_MTH12 As Decimal
        Public Property BALANCE_MTH2 As Decimal
        Public Property BALANCE_MTH3 As Decimal
        Public Property BALANCE_MTH4 As Decimal
        Public Property BALANCE_MTH5 As Decimal
        Public Property BALANCE_MTH6 As Decimal
        Public Property BALANCE_MTH7 As Decimal
        Public Property BALANCE_MTH8 As Decimal
        Public Property BALANCE_MTH9 As Decimal
        Public Property BUDGET_MTH1 As Decimal
        Public Property BUDGET_MTH2 As Decimal
        Public Property BUDGET_MTH3 As Decimal
        Public Property BUDGET_MTH4 As Decimal
        Public Property BUDGET_MTH5 As Decimal
        Public Property BUDGET_MTH6 As Decimal
        Public Property BUDGET_MTH7 As Decimal
        Public Property BUDGET_MTH8 As Decimal
        Public Property BUDGET_MTH9 As Decimal
        Public Property BUDGET_MTH10 As Decimal
        Public Property BUDGET_MTH11 As Decimal
        Public Property BUDGET_MTH12 As Decimal
        Public Property CREDIT_BF As Decimal
        Public Property CREDIT_FUTURE As Decimal
        Public Property CREDIT_MTH1 As Decimal
        Public Property CREDIT_MTH2 As Decimal
        Public Property CREDIT_MTH3 As Decimal
        Public Property CREDIT_MTH4 As Decimal
        Public Property CREDIT_MTH5 As Decimal
        Public Property CREDIT_MTH6 As Decimal
        Public Property CREDIT_MTH7 As Decimal
        Public Property CREDIT_MTH8 As Decimal
        Public Property CREDIT_MTH9 As Decimal
        Public Property CREDIT_MTH10 As Decimal
        Public Property CREDIT_MTH11 As Decimal
        Public Property CREDIT_MTH12 As Decimal
        Public Property DEBIT_BF As Decimal
        Public Property DEBIT_FUTURE As Decimal
        Public Property DEBIT_MTH1 As Decimal
        Public Property DEBIT_MTH10 As Decimal
        Public Property DEBIT_MTH11 As Decimal
        Public Property DEBIT_MTH12 As Decimal
        Public Property DEBIT_MTH2 As Decimal
        Public Property DEBIT_MTH3 As Decimal
        Public Property DEBIT_MTH4 As Decimal
        Public Property DEBIT_MTH5 As Decimal
        Public Property DEBIT_MTH6 As Decimal
        Public Property DEBIT_MTH7 As Decimal
        Public Property DEBIT_MTH8 As Decimal
        Public Property DEBIT_MTH9 As Decimal
        Public Property INACTIVE_FLAG As Short
        ''' <summary>
        ''' Written to the NO_OF_SPLIT field by updateNominalDataRecordValues; loadNominalCodes does
        ''' not read it, so on that path it stays 0 unless a caller assigns it.
        ''' </summary>
        Friend Property NO_OF_SPLIT As Integer
        Public Property PRIOR_YR_MTH1 As Decimal
        Public Property PRIOR_YR_MTH2 As Decimal
        Public Property PRIOR_YR_MTH3 As Decimal
        Public Property PRIOR_YR_MTH4 As Decimal
        Public Property PRIOR_YR_MTH5 As Decimal
        Public Property PRIOR_YR_MTH6 As Decimal
        Public Property PRIOR_YR_MTH7 As Decimal
        Public Property PRIOR_YR_MTH8 As Decimal
        Public Property PRIOR_YR_MTH9 As Decimal
        Public Property PRIOR_YR_MTH10 As Decimal
        Public Property PRIOR_YR_MTH11 As Decimal
        Public Property PRIOR_YR_MTH12 As Decimal
        Public Property PRIOR_YR2_MTH1 As Decimal
        Public Property PRIOR_YR2_MTH2 As Decimal
        Public Property PRIOR_YR2_MTH3 As Decimal
        Public Property PRIOR_YR2_MTH4 As Decimal
        Public Property PRIOR_YR2_MTH5 As Decimal
        Public Property PRIOR_YR2_MTH6 As Decimal
        Public Property PRIOR_YR2_MTH7 As Decimal
        Public Property PRIOR_YR2_MTH8 As Decimal
        Public Property PRIOR_YR2_MTH9 As Decimal
        Public Property PRIOR_YR2_MTH10 As Decimal
        Public Property PRIOR_YR2_MTH11 As Decimal
        Public Property PRIOR_YR2_MTH12 As Decimal
        Public Property PRIOR_YR3_MTH1 As Decimal
        Public Property PRIOR_YR3_MTH2 As Decimal
        Public Property PRIOR_YR3_MTH3 As Decimal
        Public Property PRIOR_YR3_MTH4 As Decimal
        Public Property PRIOR_YR3_MTH5 As Decimal
        Public Property PRIOR_YR3_MTH6 As Decimal
        Public Property PRIOR_YR3_MTH7 As Decimal
        Public Property PRIOR_YR3_MTH8 As Decimal
        Public Property PRIOR_YR3_MTH9 As Decimal
        Public Property PRIOR_YR3_MTH10 As Decimal
        Public Property PRIOR_YR3_MTH11 As Decimal
        Public Property PRIOR_YR3_MTH12 As Decimal
        Public Property PRIOR_YR4_MTH1 As Decimal
        Public Property PRIOR_YR4_MTH2 As Decimal
        Public Property PRIOR_YR4_MTH3 As Decimal
        Public Property PRIOR_YR4_MTH4 As Decimal
        Public Property PRIOR_YR4_MTH5 As Decimal
        Public Property PRIOR_YR4_MTH6 As Decimal
        Public Property PRIOR_YR4_MTH7 As Decimal
        Public Property PRIOR_YR4_MTH8 As Decimal
        Public Property PRIOR_YR4_MTH9 As Decimal
        Public Property PRIOR_YR4_MTH10 As Decimal
        Public Property PRIOR_YR4_MTH11 As Decimal
        Public Property PRIOR_YR4_MTH12 As Decimal
        Public Property PRIOR_YR5_MTH1 As Decimal
        Public Property PRIOR_YR5_MTH2 As Decimal
        Public Property PRIOR_YR5_MTH3 As Decimal
        Public Property PRIOR_YR5_MTH4 As Decimal
        Public Property PRIOR_YR5_MTH5 As Decimal
        Public Property PRIOR_YR5_MTH6 As Decimal
        Public Property PRIOR_YR5_MTH7 As Decimal
        Public Property PRIOR_YR5_MTH8 As Decimal
        Public Property PRIOR_YR5_MTH9 As Decimal
        Public Property PRIOR_YR5_MTH10 As Decimal
        Public Property PRIOR_YR5_MTH11 As Decimal
        Public Property PRIOR_YR5_MTH12 As Decimal
        ''' <summary>
        ''' getFirstSplitForNominal returns this value, except for bank and control accounts, where
        ''' it returns 1.
        ''' </summary>
        Public Property FIRST_SPLIT As Integer
        Public Property LAST_SPLIT As Integer
        Public Property NAME As String
        ''' <summary>
        ''' On the NominalData path this holds GetRecPos. On the direct-file path it holds the
        ''' data-file row number. update, updatePriorYearValues and nominalCodesByRecordNumber all
        ''' key on it.
        ''' </summary>
        Public Property RecordNumber As Integer
        ''' <summary>
        ''' getFirstSplitForNominal sets these to True when the record matches the corresponding
        ''' control-data number or is a bank account. Nothing in this class sets them back to False,
        ''' and isSpecialAccount ORs all five.
        ''' </summary>
        Friend Property isDebtorsControlAccount As Boolean = False
        Friend Property isBankAccount As Boolean = False
        Friend Property isCreditorsControlAccount As Boolean = False
        Friend Property isSalesTaxControlAccount As Boolean = False
        Friend Property isPurchaseTaxControlAccount As Boolean = False

        ''' <summary>
        ''' Parses ACCOUNT_REF once and caches the result: "4000" gives 4000, and later reads use
        ''' the cache. A non-numeric ref, or "0", leaves the cache at 0, so every read parses again
        ''' and returns 0. Once a non-zero value is cached, later changes to ACCOUNT_REF no longer
        ''' change what this returns.
        ''' </summary>
        Public ReadOnly Property ACCOUNT_REF_AS_INTEGER() As Integer
            Get
                If (_accountRefAsInteger = 0) Then
                    Integer.TryParse(ACCOUNT_REF, _accountRefAsInteger)
                End If
                Return _accountRefAsInteger
            End Get
        End Property

        ''' <summary>
        ''' Looks ACCOUNT_TYPE up in the shared name dictionary. A type other than Normal, Bank or
        ''' Control has no entry, so the indexer throws instead of returning a text such as the
        ''' "Unknown" that nominalAccountTypeToString gives.
        ''' </summary>
        Public ReadOnly Property accountTypeName As String

            Get
                Return _accountTypeNamesByAccountType(ACCOUNT_TYPE)

            End Get

        End Property

        ''' <summary>
        ''' Keyed by the Integer values of NominalAccountType (1, 2 and 4). It is declared As
        ''' Object, so accountTypeName indexes it late-bound, and the Shared property converts it
        ''' back to the typed dictionary.
        ''' </summary>
        Private Shared _accountTypeNamesByAccountType As Object = New Dictionary(Of Integer, String) From {
                                    {NominalAccountType.sdoTypeNormal, "Normal"}, {NominalAccountType.sdoTypeBank, "Bank"}, {NominalAccountType.sdoTypeControl, "Control"}
                            }

        ''' <summary>
        ''' Returns the shared dictionary itself, so a change made by a caller affects
        ''' accountTypeName for every instance.
        ''' </summary>
        Public Shared ReadOnly Property accountTypeNamesByAccountType As Dictionary(Of Integer, String)

            Get
                Return _accountTypeNamesByAccountType

            End Get
        End Property

        ''' <summary>
        ''' True when any of the five role flags is set. getFirstSplitForNominal is what sets those
        ''' flags here, so for a record loaded through the NominalData path this stays False until
        ''' that method has run.
        ''' </summary>
        Friend Function isSpecialAccount() As Boolean

            Return _
                isDebtorsControlAccount Or
                isBankAccount Or
                isCreditorsControlAccount Or
                isSalesTaxControlAccount Or
                isPurchaseTaxControlAccount

        End Function

        ''' <summary>
        ''' On the NominalData load path this is filled for bank-type accounts through
        ''' loadBankRecordByAccountRef; for every other account it stays Nothing.
        ''' </summary>
        Public Property bankRecord As BankFunctions.BankCode = Nothing
        Friend Property codeGridRowNumber As Integer
        ''' <summary>
        ''' Seeded from ACCOUNT_REF and NAME by loadNominalCodes. update writes ACCOUNT_REF and
        ''' NAME, not these copies, so edited values must be copied across before calling it.
        ''' </summary>
        Friend Property new_ACCOUNT_REF As String
        Friend Property new_NAME As String
        Friend Property new_INACTIVE_FLAG As Short

        Friend Overrides Function getRecordNumber() As Integer

            Return RecordNumber

        End Function

        ''' <summary>
        ''' setNominalCodes and the final read in getNominalCodes take this lock; the other lookups
        ''' read the collections without it.
        ''' </summary>
        Private Shared nominalLock As Object = New Object

        ''' <summary>
        ''' The cached list is shared: getNominalCodes without restrict hands out this same
        ''' instance, and resetList clears it in place when the cache is replaced.
        ''' </summary>
        Private Shared nominalCodes As List(Of NominalCode) = Nothing
        ''' <summary>
        ''' Both dictionaries are built from nominalCodes by setNominalCodes. If building one fails,
        ''' that dictionary is left empty while the list stays full.
        ''' </summary>
        Private Shared nominalCodesLookup As Dictionary(Of String, NominalCode) = Nothing
        Private Shared nominalCodesByRecordNumber As Dictionary(Of Integer, NominalCode) = Nothing
        ''' <summary>
        ''' Set to True by setNominalCodes and cleared by resetList; each lookup loads the cache
        ''' while this is False.
        ''' </summary>
        Private Shared nominalCodesLoaded As Boolean = False

        ''' <summary>
        ''' Chooses the nominal code for a document line in this order. First, an overridden code on
        ''' the line. Next, the customer or supplier default when its OVERRIDE_PRODUCT_NOMINAL is 1
        ''' or the product gives no code. Then the product's sales or purchase code. For special
        ''' products, and for any result still empty, the setup data's SALES_NOMINAL or
        ''' PURCHASE_NOMINAL. The document's account type decides sales versus purchase throughout.
        ''' </summary>
        Friend Shared Function calculate(lineItem As LineItemFunctions.LineItem) As String

            Dim result As String = String.Empty

            ' -1 marks a line with no parent document. With that value every branch that needs the
            ' account type throws, including the final fallback, so such a line succeeds only when
            ' its overridden code is non-empty.
            Dim ThisAccountType As Constants.AccountType =
                CType(-1, Constants.AccountType)

            If Not lineItem.parentDocument Is Nothing Then

                ThisAccountType = lineItem.parentDocument.getAccountType

            End If

            ' An overridden line keeps its own code without consulting product or account
            ' defaults. If that code is empty, the setup-data fallback below still applies.
            If lineItem.nominalCodeIsOverridden Then

                result = lineItem.NOMINAL_CODE

            Else

                Dim productNominalCode As String = Nothing
                Dim customerDefaultNominalCode As CustomerFunctions.Customer = Nothing
                Dim customerNominalCode As String = Nothing
                Dim supplierDefaultNominalCode As SupplierFunctions.SupplierCode = Nothing
                Dim supplierNominalCode As String = Nothing

                ' The presence test reads NOMINAL_CODE for both account types. So on a supplier
                ' document, PURCHASE_NOMINAL_CODE is taken only when NOMINAL_CODE is also set, and
                ' the purchase code taken may itself be empty.
                If Not String.IsNullOrEmpty(lineItem.lineProduct.NOMINAL_CODE) Then

                    If ThisAccountType = Constants.AccountType.DocumentAccountCustomer Then

                        productNominalCode = lineItem.lineProduct.NOMINAL_CODE

                    ElseIf ThisAccountType = Constants.AccountType.DocumentAccountSupplier Then

                        productNominalCode = lineItem.lineProduct.PURCHASE_NOMINAL_CODE

                    Else

                        ' Reached when the product has a code but the document is neither customer
                        ' nor supplier, which includes the no-parent case; all four throws in this
                        ' function share this message text.
                        Throw New Exception( _
                            "TAX CODE : document account type has unHandle case. Must be customer or vendor" _
                            )

                    End If

                End If

                ' Account defaults are looked up only when the document has a non-empty
                ' ACCOUNT_REF; otherwise both default variables stay Nothing and the product or
                ' setup code is used.
                If Not lineItem.parentDocument Is Nothing AndAlso
                    Not String.IsNullOrEmpty(lineItem.parentDocument.ACCOUNT_REF) Then

                    If ThisAccountType = Constants.AccountType.DocumentAccountCustomer Then

                        ' customerDefaultNominalCode holds the customer record itself, not a code;
                        ' customerNominalCode receives its DEF_NOM_CODE only when that is
                        ' non-empty.
                        customerDefaultNominalCode = lineItem.parentDocument.getCustomer
                        If Not customerDefaultNominalCode Is Nothing Then

                            If Not String.IsNullOrEmpty(customerDefaultNominalCode.DEF_NOM_CODE) Then

                                customerNominalCode = customerDefaultNominalCode.DEF_NOM_CODE

                            End If

                        End If

                    ElseIf ThisAccountType = Constants.AccountType.DocumentAccountSupplier Then

                        supplierDefaultNominalCode = lineItem.parentDocument.getSupplier
                        If Not supplierDefaultNominalCode Is Nothing Then

                            If Not String.IsNullOrEmpty(supplierDefaultNominalCode.DEF_NOM_CODE) Then

                                supplierNominalCode = supplierDefaultNominalCode.DEF_NOM_CODE

                            End If

                        End If

                    Else

                        Throw New Exception( _
                            "TAX CODE : document account type has unHandle case. Must be customer or vendor" _
                            )

                    End If

                End If

                'If a customer or a vendor default nominal is present

                If Not customerDefaultNominalCode Is Nothing AndAlso Not customerNominalCode Is Nothing AndAlso
                    (customerDefaultNominalCode.OVERRIDE_PRODUCT_NOMINAL = 1 OrElse productNominalCode Is Nothing) Then

                    ' Worked example for a customer document with product code "4000" and customer
                    ' DEF_NOM_CODE "4010". With OVERRIDE_PRODUCT_NOMINAL = 1 the result is "4010".
                    ' With 0 it falls through to the product branch and gives "4000". If the
                    ' product had no NOMINAL_CODE, productNominalCode is Nothing and "4010" wins
                    ' either way. Only one of the customer and supplier pairs can be filled, since
                    ' both depend on the same account type.
                    result = customerNominalCode

                ElseIf Not supplierDefaultNominalCode Is Nothing AndAlso Not supplierNominalCode Is Nothing AndAlso
                    (supplierDefaultNominalCode.OVERRIDE_PRODUCT_NOMINAL = 1 OrElse productNominalCode Is Nothing) Then

                    ' productNominalCode is tested against Nothing, not against empty. An empty
                    ' PURCHASE_NOMINAL_CODE therefore counts as a product code here, so the
                    ' supplier default wins only with OVERRIDE_PRODUCT_NOMINAL = 1. Otherwise the
                    ' empty product code passes through to the setup-data default below.
                    result = supplierNominalCode

                ElseIf Not lineItem.lineProduct.isNullObject AndAlso Not productNominalCode Is Nothing Then

                    ' Needs a real product rather than its null object, plus a product code chosen
                    ' above.
                    result = productNominalCode

                ElseIf ProductFunctions.ProductCode.isSpecialProduct(lineItem.lineProduct.STOCK_CODE) Then

                    ' Special stock codes with no other code take the setup default here. These
                    ' are the same setup values the empty-result fallback below reads.
                    If ThisAccountType = Constants.AccountType.DocumentAccountCustomer Then

                        result = SetupDataFunctions.SetupData.getSetupData(Constants.ConnectionMode.sdoReadOnly, False).SALES_NOMINAL

                    ElseIf ThisAccountType = Constants.AccountType.DocumentAccountSupplier Then

                        result = SetupDataFunctions.SetupData.getSetupData(Constants.ConnectionMode.sdoReadOnly, False).PURCHASE_NOMINAL

                    Else

                        Throw New Exception( _
                            "TAX CODE : document account type has unHandle case. Must be customer or vendor" _
                            )

                    End If

                End If

            End If

            'If there is no result at all, assign a default from setup data

            If String.IsNullOrEmpty(result) Then

                ' Covers every path that left result empty, including an overridden line whose
                ' NOMINAL_CODE is empty. If the setup value is itself empty, it is returned as it
                ' is.
                If ThisAccountType = Constants.AccountType.DocumentAccountCustomer Then

                    result = SetupDataFunctions.SetupData.getSetupData(Constants.ConnectionMode.sdoReadOnly, False).SALES_NOMINAL

                ElseIf ThisAccountType = Constants.AccountType.DocumentAccountSupplier Then

                    result = SetupDataFunctions.SetupData.getSetupData(Constants.ConnectionMode.sdoReadOnly, False).PURCHASE_NOMINAL

                Else

                    Throw New Exception( _
                        "TAX CODE : document account type has unHandle case. Must be customer or vendor" _
                        )

                End If

            End If

            Return result

        End Function

        ''' <summary>
        ''' Reports the flag only; it does not trigger a load.
        ''' </summary>
        Friend Shared Function isNominalListLoaded() As Boolean

            Return nominalCodesLoaded

        End Function

        ''' <summary>
        ''' Clears the collections in place before dropping them, so any list or dictionary already
        ''' handed to a caller becomes empty too. It takes no lock itself; setNominalCodes calls it
        ''' while holding nominalLock.
        ''' </summary>
        Friend Shared Sub resetList()

            If Not nominalCodes Is Nothing Then

                nominalCodes.Clear()

            End If

            If Not nominalCodesLookup Is Nothing Then

                nominalCodesLookup.Clear()

            End If

            If Not nominalCodesByRecordNumber Is Nothing Then

                nominalCodesByRecordNumber.Clear()

            End If


            nominalCodes = Nothing
            nominalCodesLookup = Nothing
            nominalCodesByRecordNumber = Nothing
            nominalCodesLoaded = False

        End Sub

        ''' <summary>
        ''' Replaces the whole cache under nominalLock, and a Nothing list is ignored so the old
        ''' cache stays. ToDictionary throws on a duplicate or Nothing key. In that case the
        ''' affected lookup is set empty and the error is logged, but the loaded flag is still set.
        ''' Later lookups through that dictionary then throw LookupException for every key, while
        ''' the list itself stays usable.
        ''' </summary>
        Friend Shared Sub setNominalCodes(newNominalCodes As List(Of NominalCode))

            If newNominalCodes Is Nothing Then Exit Sub

            SyncLock nominalLock

                resetList()

                ' The caller's list becomes the cache itself, not a copy.
                nominalCodes = newNominalCodes

                Try

                    nominalCodesLookup = nominalCodes.ToDictionary(Function(c) c.ACCOUNT_REF)

                Catch ex As Exception

                    nominalCodesLookup = _
                        New Dictionary(Of String, NominalCode)
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, _
                        "setNominalCodes - caught exception trying to create lookup from list. Exception message : " _
                        & ex.Message, 36537US, 0S, 0 _
                        )

                End Try

                Try

                    nominalCodesByRecordNumber = nominalCodes.ToDictionary(Function(c) c.RecordNumber)

                Catch ex As Exception

                    nominalCodesByRecordNumber = _
                        New Dictionary(Of Integer, NominalCode)
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, _
                        "setNominalCodes - caught exception trying to create lookup from list. Exception message : " _
                        & ex.Message, 36538US, 0S, 0 _
                        )

                End Try

                nominalCodesLoaded = True

            End SyncLock

        End Sub

        ''' <summary>
        ''' Returns the cached list itself without restrict, so a caller's changes show in every
        ''' later list-based lookup, and a reload empties it. With restrict it returns a new
        ''' filtered list, and an allowedList of Nothing gives an empty list.
        ''' </summary>
        Friend Shared Function getNominalCodes(connectionMode As Constants.ConnectionMode, _
                                        forceReload As Boolean, _
                                        Optional restrict As Boolean = False, _
                                        Optional allowedList As List(Of String) = Nothing _
                                        ) As List(Of NominalCode)

            ' Uses Or, so forceReload reloads even a loaded cache. The load runs before
            ' nominalLock is taken.
            If forceReload Or Not nominalCodesLoaded Then

                loadNominalCodes(connectionMode)

            End If

            SyncLock nominalLock

                If restrict Then

                    Return restrictByAllowedList(allowedList)

                Else

                    Return nominalCodes

                End If

            End SyncLock

        End Function

        ''' <summary>
        ''' Keeps accounts whose numeric ref lies in an inclusive range, in cache order. For
        ''' example, low "4000" and high "4999" keep "4100" and "4999" but not "5000". Integer.Parse
        ''' throws FormatException if low, high or any cached ACCOUNT_REF is not an integer, so one
        ''' non-numeric ref makes every call fail.
        ''' </summary>
        Friend Shared Function getNominalCodesInRange(
                                              low As String,
                                              high As String) _
                     As List(Of NominalCode)

            Dim resultList As New List(Of NominalCode)

            Dim lowValue As Integer = Integer.Parse(low)

            Dim highValue As Integer = Integer.Parse(high)

            For Each n As NominalCode In getNominalCodes(Constants.ConnectionMode.sdoReadOnly, False)

                Dim n_val As Integer = Integer.Parse(n.ACCOUNT_REF)

                If n_val >= lowValue And n_val <= highValue Then

                    resultList.Add(n)

                End If

            Next

            Return resultList

        End Function

        ''' <summary>
        ''' ctl is late bound: any object with an Items.Add method works, and the NominalCode
        ''' objects themselves are added.
        ''' </summary>
        Friend Shared Sub populateDropdown(ctl As Object)

            For Each n As NominalCode In getNominalCodes(Constants.ConnectionMode.sdoReadOnly, False)

                ctl.Items.Add(n)

            Next

        End Sub

        ''' <summary>
        ''' Adds the "ref ~ name" text rather than the objects;
        ''' getNominalAccountInfoFromListByAccountRefAndName turns such a string back into the
        ''' object.
        ''' </summary>
        Friend Shared Sub populateColumnList(col As Object)

            For Each n As NominalCode In getNominalCodes(Constants.ConnectionMode.sdoReadOnly, False)

                col.Items.Add(n.ToString)

            Next

        End Sub

        ''' <summary>
        ''' Gives the same three names as the shared dictionary, but any other value yields
        ''' "Unknown" instead of an exception.
        ''' </summary>
        Friend Shared Function nominalAccountTypeToString(theNominalAccountType As NominalAccountType) As String

            Select Case theNominalAccountType
                Case NominalAccountType.sdoTypeNormal
                    Return "Normal"
                Case NominalAccountType.sdoTypeBank
                    Return "Bank"
                Case NominalAccountType.sdoTypeControl
                    Return "Control"

                Case Else
                    Return "Unknown"

            End Select

        End Function

        ''' <summary>
        ''' Returns FIRST_SPLIT, or 1 when the account type is Bank or the record number equals the
        ''' control data's DEBTORS_NO, CREDITORS_NO, STAX_NO or PTAX_NO. Each match also sets the
        ''' matching flag. For example, FIRST_SPLIT 57 on the record numbered CREDITORS_NO gives 1
        ''' and sets isCreditorsControlAccount to True; an ordinary Normal account gives 57.
        ''' getControlData is called once per check, four times in all.
        ''' </summary>
        Friend Function getFirstSplitForNominal() As Integer

            Dim result As Integer = FIRST_SPLIT

            If RecordNumber = TaxFunctions.ControlData.getControlData(Constants.ConnectionMode.sdoReadOnly, False).DEBTORS_NO Then

                isDebtorsControlAccount = True

                result = 1

            End If

            If Me.ACCOUNT_TYPE = NominalAccountType.sdoTypeBank Then

                isBankAccount = True

                result = 1

            End If

            If RecordNumber = TaxFunctions.ControlData.getControlData(Constants.ConnectionMode.sdoReadOnly, False).CREDITORS_NO Then

                isCreditorsControlAccount = True

                result = 1

            End If

            If RecordNumber = TaxFunctions.ControlData.getControlData(Constants.ConnectionMode.sdoReadOnly, False).STAX_NO Then

                isSalesTaxControlAccount = True

                result = 1

            End If

            If RecordNumber = TaxFunctions.ControlData.getControlData(Constants.ConnectionMode.sdoReadOnly, False).PTAX_NO Then

                isPurchaseTaxControlAccount = True

                result = 1

            End If

            Return result

        End Function

        ''' <summary>
        ''' Unless the USE_TEST_CLASS setting is True, product codes 21 to 31 go to the direct-file
        ''' reader and return early. Any other code, or the test setting, uses the NominalData
        ''' object. Both paths end in setNominalCodes.
        ''' </summary>
        Private Shared Sub loadNominalCodes(connectionMode As Constants.ConnectionMode)

            If Not AdvantageCommonCode.Settings.getBooleanValue("USE_TEST_CLASS") Then

                Dim sageVersion As Integer = SageAccountsSession.GetProductCode()

                Select Case sageVersion

                    Case 21 To 31

                        loadNominalsByDirectFileAccess(connectionMode, sageVersion)

                        Return

                End Select

            End If

            Dim resultList As New List(Of NominalCode)

            ' The first GetHandle argument is True for any mode other than sdoReadOnly. On this
            ' path only the reference, type, balance, split range, name and record position are
            ' read, so the monthly, budget and prior-year properties stay 0.
            Dim setupDataSDOB As Object = SageAccountsSession.GetHandle(connectionMode <> Constants.ConnectionMode.sdoReadOnly, False).CreateObject("NominalData")

            setupDataSDOB.MoveFirst()

            ' The body runs before MoveNext is tested, so the record MoveFirst lands on is read
            ' first, and MoveNext returning False ends the loop.
            Do

                Dim nominalData As New NominalCode

                nominalData.ACCOUNT_REF = _
                    CStr(setupDataSDOB.Fields.Item("ACCOUNT_REF").Value)

                nominalData.ACCOUNT_TYPE = _
                    CInt(setupDataSDOB.Fields.Item("ACCOUNT_TYPE").Value)

                nominalData.BALANCE = _
                    CDec(setupDataSDOB.Fields.Item("BALANCE").Value)

                nominalData.FIRST_SPLIT = _
                    CInt(setupDataSDOB.Fields.Item("FIRST_SPLIT").Value)

                nominalData.LAST_SPLIT = _
                    CInt(setupDataSDOB.Fields.Item("LAST_SPLIT").Value)

                nominalData.NAME = _
                    CStr(setupDataSDOB.Fields.Item("NAME").Value)

                nominalData.RecordNumber = _
                    CInt(setupDataSDOB.GetRecPos)

                If nominalData.ACCOUNT_TYPE = NominalAccountType.sdoTypeBank Then

                    nominalData.bankRecord = BankFunctions.BankCode.loadBankRecordByAccountRef(connectionMode, nominalData.ACCOUNT_REF)

                End If

                ' Seeds the edit copies. INACTIVE_FLAG and new_INACTIVE_FLAG are not read on this
                ' path and stay 0.
                nominalData.new_ACCOUNT_REF = nominalData.ACCOUNT_REF
                nominalData.new_NAME = nominalData.NAME

                resultList.Add(nominalData)

            Loop _
            Until Not setupDataSDOB.MoveNext

            setNominalCodes(resultList)

        End Sub

        ''' <summary>
        ''' Logs only after setNominalCodes has replaced the cache with the parsed list.
        ''' </summary>
        Private Shared Sub loadNominalsByDirectFileAccess(connectionMode As Constants.ConnectionMode, sageVersion As Integer)

            setNominalCodes(loadNominalCodesDirect(connectionMode, sageVersion))

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "NominalFunctions.loadNominalsByDirectFileAccess - nominal codes were loaded via direct file access", _
                                36536US, 36S, 0)

        End Sub

        ''' <summary>
        ''' Reads every index record and every data record into memory, then walks the index. Each
        ''' entry gives an account ref and a 1-based row number into the data file, and that row
        ''' goes to the parser for sageVersion. Results follow index order. RecordNumber is set to
        ''' the row number, the same value loadRecordByDirectFileAccess passes to
        ''' loadRecordByRecNumDirectFileAccess.
        ''' </summary>
        Friend Shared Function loadNominalCodesDirect(connectionMode As Constants.ConnectionMode, _
                                               sageVersion As Integer) As List(Of NominalCode)

            Dim resultList As New List(Of NominalCode)

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "loadNominalCodesDirect - loading nominal codes via direct file access", 36532US, 36S, 0)

            Dim indexFileContents As List(Of Byte()) = _
                   RecordFile.OpenRecords("loadNominalCodesThroughDirectAccess", _
                                        Sage50FileLayout.Sage50AccountsDtaFile.NOMINDEX, -1, -1)

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "loadNominalCodesDirect - nom index loaded", 36533US, 36S, 0)

            Dim dataFileContents As List(Of Byte()) = _
                   RecordFile.OpenRecords("NOMINAL.DTA", _
                   Sage50FileLayout.Sage50AccountsDtaFile.NOMINAL, -1, -1)

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "loadNominalCodesDirect - nom data loaded", 36534US, 36S, 0)

            Dim indexAccountRef As String

            Dim indexdataRowNumber As Integer

            Dim dataFileRow As Byte()

            For i As Integer = 0 To indexFileContents.Count - 1

                ' The account ref is the 8-character field at the start of each index record,
                ' trimmed.
                indexAccountRef = _
                    Sage50FileLayout.ReadCp1252String(indexFileContents(i), 0, 8).Trim

                ' Entries whose ref contains Chr(255) or is blank are skipped and produce no
                ' account.
                If indexAccountRef.Contains(Chr(255)) Or
                    indexAccountRef.Equals(String.Empty) Then

                    Continue For

                End If

                ' The row number is read as a 32-bit integer at offset 9 of the index record.
                indexdataRowNumber = _
                    Sage50FileLayout.ReadInt32(indexFileContents(i), 9)

                ' Row numbers are 1-based: row n is dataFileContents(n - 1). With 120 data rows, 1
                ' reads the first row and 120 the last, while 0 or 121 are skipped rather than
                ' raising.
                If indexdataRowNumber < 1 Or indexdataRowNumber > dataFileContents.Count Then

                    Continue For

                End If

                dataFileRow = dataFileContents(indexdataRowNumber - 1)

                Dim nominalData As NominalCode = Nothing

                ' Only versions 21 to 31 have a parser. Any other sageVersion leaves nominalData
                ' Nothing, and the RecordNumber assignment below then fails with a
                ' NullReferenceException; loadNominalCodes calls this only for 21 to 31.
                ' getNominalFromDtaRecord repeats the same mapping, so a new version must be added
                ' to both.
                Select Case sageVersion
                    Case 21
                        nominalData = _
                            SageRecordParser3.ParseNominalCode( _
                                dataFileRow, _
                                indexAccountRef, _
                                connectionMode _
                            )
                    Case 22
                        nominalData = _
                            RecordParser.ParseNominalCode( _
                                dataFileRow, _
                                indexAccountRef, _
                                connectionMode _
                            )
                    Case 23
                        nominalData = _
                            SageRecordParser4.ParseNominalCode( _
                                dataFileRow, _
                                indexAccountRef, _
                                connectionMode _
                            )
                    Case 24
                        nominalData = _
                            RecordParsers.ParseNominalCode( _
                                dataFileRow, _
                                indexAccountRef, _
                                connectionMode _
                            )
                    Case 25
                        nominalData = _
                            SageRecordParser2.ParseNominalCode( _
                                dataFileRow, _
                                indexAccountRef, _
                                connectionMode _
                            )
                    Case 26
                        nominalData = _
                            SageRecordReader.BuildNominalCode( _
                                dataFileRow, _
                                indexAccountRef, _
                                connectionMode _
                            )
                    Case 27
                        nominalData = _
                            SageRecordMapper.MapNominalCode( _
                                dataFileRow, _
                                indexAccountRef, _
                                connectionMode _
                            )
                    Case 28
                        nominalData = _
                            RecordMapper.ReadNominal( _
                                dataFileRow, _
                                indexAccountRef, _
                                connectionMode _
                            )
                    Case 29
                        nominalData = _
                            RecordLoader.LoadNominal( _
                                dataFileRow, _
                                indexAccountRef, _
                                connectionMode _
                            )
                    Case 30
                        nominalData = _
                            SageRecordMapper2.ParseNominalCode( _
                                dataFileRow, _
                                indexAccountRef, _
                                connectionMode _
                            )
                    Case 31
                        nominalData = _
                            RecordParser2.ParseNominalCode( _
                                dataFileRow, _
                                indexAccountRef, _
                                connectionMode _
                            )
                End Select

                nominalData.RecordNumber = indexdataRowNumber

                resultList.Add(nominalData)

            Next

            Return resultList

        End Function

        ''' <summary>
        ''' Searches the index linearly for an exact match on the trimmed ref, stopping at the first
        ''' hit, and returns Nothing when none matches. Unlike loadNominalCodesDirect, it does not
        ''' skip Chr(255) entries.
        ''' </summary>
        Public Shared Function loadRecordByDirectFileAccess(accountRef As String) As NominalCode

            Dim result As NominalCode = Nothing

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "loadNominalCodesDirect - loading nominal codes via direct file access", _
                   36532US, 36S, 0)

            Dim indexFileContents As List(Of Byte()) = _
                   RecordFile.OpenRecords("loadNominalCodesThroughDirectAccess", _
                                        Sage50FileLayout.Sage50AccountsDtaFile.NOMINDEX, -1, -1)

            Dim nomFound As Boolean = False
            Dim i As Integer = 0
            Dim indexRecord As Byte() = Nothing

            ' The loop ends either at a match, leaving i and indexRecord on that entry, or after
            ' the last entry.
            Do While Not (nomFound Or i >= indexFileContents.Count)

                indexRecord = indexFileContents(i)

                Dim thisAccountRef As String = _
                            Sage50FileLayout.ReadCp1252String(indexRecord, 0, 8).Trim

                If thisAccountRef = accountRef Then

                    nomFound = True

                Else

                    i += 1

                End If

            Loop

            If nomFound Then

                ' The index entry's integer at offset 9 becomes the data record number, the same
                ' value loadNominalCodesDirect stores in RecordNumber.
                result = _
                    loadRecordByRecNumDirectFileAccess(Sage50FileLayout.ReadInt32(indexRecord, 9))

            End If

            Return result

        End Function

        ''' <summary>
        ''' Reads one record from NOMINAL.DTA in the data directory, bypassing the cache, and
        ''' returns Nothing unless LoadWithRetry yields exactly one row. The directory string is
        ''' joined straight onto the file name, so it must end with a path separator.
        ''' </summary>
        Public Shared Function loadRecordByRecNumDirectFileAccess(recordNumber As Integer) As NominalCode

            Dim result As NominalCode = Nothing

            Dim sageVersion As Integer = SageAccountsSession.GetProductCode()

            Dim directDataFilesPath As String = _
                RecordFile.GetDataDirectory()

            Dim nominalDirectAccessFile As New RecordFile(directDataFilesPath & "NOMINAL.DTA", Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.NOMINAL))

            Dim row As List(Of Byte()) = nominalDirectAccessFile.LoadWithRetry(recordNumber, 1)

            If Not row Is Nothing AndAlso row.Count = 1 Then

                Dim dataFileRow As Byte() = row.First 'data row found

                ' No index entry was read, so the index ref is passed as an empty string;
                ' getNominalFromDtaRecord sets the parsed record's RecordNumber to recordNumber.
                result = CType(getNominalFromDtaRecord(sageVersion, dataFileRow, String.Empty, recordNumber, Constants.ConnectionMode.sdoReadOnly), NominalCode)

            End If

            Return result

        End Function

        ''' <summary>
        ''' Single-record form of the parser switch in loadNominalCodesDirect, returned as
        ''' SageDataObject. A version outside 21 to 31 leaves result Nothing, and the RecordNumber
        ''' line then throws.
        ''' </summary>
        Friend Shared Function getNominalFromDtaRecord(sageVersion As Integer, _
                                                dataFileRow As Byte(), _
                                                indexAccountRef As String, _
                                                dataFileRecordNumber As Integer, _
                                                connectionMode As Constants.ConnectionMode) _
                                            As SageDataObject

            Dim result As NominalCode = Nothing

            Select Case sageVersion
                Case 21
                    result = _
                        SageRecordParser3.ParseNominalCode( _
                            dataFileRow, _
                            indexAccountRef, _
                            connectionMode _
                        )
                Case 22
                    result = _
                        RecordParser.ParseNominalCode( _
                            dataFileRow, _
                            indexAccountRef, _
                            connectionMode _
                        )
                Case 23
                    result = _
                        SageRecordParser4.ParseNominalCode( _
                            dataFileRow, _
                            indexAccountRef, _
                            connectionMode _
                        )
                Case 24
                    result = _
                        RecordParsers.ParseNominalCode( _
                            dataFileRow, _
                            indexAccountRef, _
                            connectionMode _
                        )
                Case 25
                    result = _
                        SageRecordParser2.ParseNominalCode( _
                            dataFileRow, _
                            indexAccountRef, _
                            connectionMode _
                        )
                Case 26
                    result = _
                        SageRecordReader.BuildNominalCode( _
                            dataFileRow, _
                            indexAccountRef, _
                            connectionMode _
                        )
                Case 27
                    result = _
                        SageRecordMapper.MapNominalCode( _
                            dataFileRow, _
                            indexAccountRef, _
                            connectionMode _
                        )
                Case 28
                    result = _
                        RecordMapper.ReadNominal( _
                            dataFileRow, _
                            indexAccountRef, _
                            connectionMode _
                        )
                Case 29
                    result = _
                        RecordLoader.LoadNominal( _
                            dataFileRow, _
                            indexAccountRef, _
                            connectionMode _
                        )
                Case 30
                    result = _
                        SageRecordMapper2.ParseNominalCode( _
                            dataFileRow, _
                            indexAccountRef, _
                            connectionMode _
                        )
                Case 31
                    result = _
                        RecordParser2.ParseNominalCode( _
                            dataFileRow, _
                            indexAccountRef, _
                            connectionMode _
                        )
            End Select

            result.RecordNumber = dataFileRecordNumber

            Return result

        End Function

        ''' <summary>
        ''' Scans the cached list linearly for an exact ACCOUNT_REF. Unlike
        ''' getNominalAccountInfoFromList, it still works when the ref dictionary could not be
        ''' built.
        ''' </summary>
        Friend Shared Function nominalCodeListContainsAccountRef(accountRefToFind As String) As Boolean

            If Not nominalCodesLoaded Then

                loadNominalCodes(Constants.ConnectionMode.sdoReadOnly)

            End If

            Dim result As Boolean = False

            For Each n As NominalCode In nominalCodes

                If n.ACCOUNT_REF = accountRefToFind Then

                    result = True

                    Exit For

                End If

            Next

            Return result

        End Function

        ''' <summary>
        ''' Looks the ref up in the dictionary. A missing ref throws LookupException rather than
        ''' returning Nothing, so a caller that may miss can test nominalCodeListContainsAccountRef
        ''' first.
        ''' </summary>
        Friend Shared Function getNominalAccountInfoFromList(accountRefToFind As String) As NominalCode

            If Not nominalCodesLoaded Then

                loadNominalCodes(Constants.ConnectionMode.sdoReadOnly)

            End If

            If nominalCodesLookup.ContainsKey(accountRefToFind) Then

                'Load data from the static list (fast)

                Return nominalCodesLookup.Item(accountRefToFind)

            Else

                Throw New Lookups.LookupException("No entry was found in the Nominal Codes List for Account Ref " & accountRefToFind & ".")

            End If

        End Function

        ''' <summary>
        ''' Works the same way but keyed by RecordNumber. A first load here uses sdoAdmin, which on
        ''' the NominalData path opens the handle with its first GetHandle argument True.
        ''' </summary>
        Friend Shared Function getNominalAccountByRecordNumber(nominalAccountRecordNumber As Integer) As NominalCode

            If Not nominalCodesLoaded Then

                loadNominalCodes(Constants.ConnectionMode.sdoAdmin)

            End If

            If nominalCodesByRecordNumber.ContainsKey(nominalAccountRecordNumber) Then

                'Load data from the static list (fast)

                Return nominalCodesByRecordNumber.Item(nominalAccountRecordNumber)

            Else

                Throw New Lookups.LookupException("No entry was found in the Nominal Codes List for Account Record Number " & nominalAccountRecordNumber & ".")

            End If

        End Function

        ''' <summary>
        ''' Matches the ToString form, such as "4000 ~ Sales", so only a string built the same way,
        ''' as populateColumnList does, is found. The first match wins, and no match throws
        ''' LookupException.
        ''' </summary>
        Friend Shared Function getNominalAccountInfoFromListByAccountRefAndName(accountRefAndNameToFind As String) As NominalCode

            If Not nominalCodesLoaded Then

                loadNominalCodes(Constants.ConnectionMode.sdoReadOnly)

            End If

            For Each n As NominalCode In nominalCodes

                If n.ToString = _
                       accountRefAndNameToFind Then

                    Return n

                End If

            Next

            Throw New Lookups.LookupException("No entry was found in the Nominal Codes List for Account Ref " & accountRefAndNameToFind & ".")

        End Function

        ''' <summary>
        ''' Keeps cached accounts whose ACCOUNT_REF is in the allowed list, in cache order. Matching
        ''' is exact, and Nothing yields an empty list.
        ''' </summary>
        Friend Shared Function restrictByAllowedList(allowedNominalCodes As List(Of String)) As List(Of NominalCode)

            If Not nominalCodesLoaded Then

                loadNominalCodes(Constants.ConnectionMode.sdoReadOnly)

            End If

            Dim result As New List(Of NominalCode)

            If Not allowedNominalCodes Is Nothing Then

                For Each n As NominalCode In nominalCodes

                    If allowedNominalCodes.Contains(n.ACCOUNT_REF) Then

                        result.Add(n)

                    End If

                Next

            End If

            Return result

        End Function

        ''' <summary>
        ''' nominalCode must parse as an Integer, or a FormatException is thrown. A category of -1
        ''' from getNominalCategoryForNominalCode gives False without asking whether it is a profit
        ''' and loss category.
        ''' </summary>
        Friend Shared Function isNominalAProfitAndLossAccount(nominalCode As String, chartOfAccountsNumber As Short) As Boolean

            Dim result As Boolean = False

            Dim nominalCodeCategory As Constants.NominalCategory = CategoryFunctions.Category.getNominalCategoryForNominalCode(Integer.Parse(nominalCode), chartOfAccountsNumber)

            If Not nominalCodeCategory = CType(-1, Constants.NominalCategory) Then

                result = CategoryFunctions.Category.isNominalCategoryProfitAndLossCategory(nominalCodeCategory)

            End If

            Return result

        End Function

        ''' <summary>
        ''' Writes this object back to its record. MoveTo and Edit must both succeed on
        ''' RecordNumber, or an InvalidRecordException naming the number is thrown. Only the fields
        ''' set in updateNominalDataRecordValues are written; budgets, prior-year values,
        ''' INACTIVE_FLAG and the new_ copies are not.
        ''' </summary>
        Friend Sub update()

            Dim setupDataToUpdate As Object = SageAccountsSession.GetHandle(False, False).CreateObject("NominalData")

            If setupDataToUpdate.MoveTo(RecordNumber) Then

                If setupDataToUpdate.Edit(RecordNumber) Then

                    updateNominalDataRecordValues(setupDataToUpdate)

                Else

                    Throw New InvalidRecordException("Unable to update Nominal Code record in file. Nominal Code was " & RecordNumber & ".")

                End If

            Else

                Throw New InvalidRecordException("Unable to update Nominal Code. Record was not found. Nominal Code was " & RecordNumber & ".")

            End If

        End Sub

        ''' <summary>
        ''' Copies the header, the split range and the twelve balance, debit and credit month values
        ''' into the record being edited, then commits with Update. The brought-forward and future
        ''' values are not written, and an Update returning False throws InvalidRecordException.
        ''' </summary>
        Private Sub updateNominalDataRecordValues(ByRef nominalDataToUpdate As Object)

            nominalDataToUpdate.Fields.Item("ACCOUNT_REF").Value = Me.ACCOUNT_REF
            nominalDataToUpdate.Fields.Item("ACCOUNT_TYPE").Value = Me.ACCOUNT_TYPE
            nominalDataToUpdate.Fields.Item("BALANCE").Value = Me.BALANCE
            nominalDataToUpdate.Fields.Item("NAME").Value = Me.NAME
            nominalDataToUpdate.Fields.Item("NO_OF_SPLIT").Value = Me.NO_OF_SPLIT
            nominalDataToUpdate.Fields.Item("FIRST_SPLIT").Value = Me.FIRST_SPLIT
            nominalDataToUpdate.Fields.Item("LAST_SPLIT").Value = Me.LAST_SPLIT
            nominalDataToUpdate.Fields.Item("BALANCE_MTH1").Value = Me.BALANCE_MTH1
            nominalDataToUpdate.Fields.Item("BALANCE_MTH2").Value = Me.BALANCE_MTH2
            nominalDataToUpdate.Fields.Item("BALANCE_MTH3").Value = Me.BALANCE_MTH3
            nominalDataToUpdate.Fields.Item("BALANCE_MTH4").Value = Me.BALANCE_MTH4
            nominalDataToUpdate.Fields.Item("BALANCE_MTH5").Value = Me.BALANCE_MTH5
            nominalDataToUpdate.Fields.Item("BALANCE_MTH6").Value = Me.BALANCE_MTH6
            nominalDataToUpdate.Fields.Item("BALANCE_MTH7").Value = Me.BALANCE_MTH7
            nominalDataToUpdate.Fields.Item("BALANCE_MTH8").Value = Me.BALANCE_MTH8
            nominalDataToUpdate.Fields.Item("BALANCE_MTH9").Value = Me.BALANCE_MTH9
            nominalDataToUpdate.Fields.Item("BALANCE_MTH10").Value = Me.BALANCE_MTH10
            nominalDataToUpdate.Fields.Item("BALANCE_MTH11").Value = Me.BALANCE_MTH11
            nominalDataToUpdate.Fields.Item("BALANCE_MTH12").Value = Me.BALANCE_MTH12
            nominalDataToUpdate.Fields.Item("DEBIT_MTH1").Value = Me.DEBIT_MTH1
            nominalDataToUpdate.Fields.Item("DEBIT_MTH2").Value = Me.DEBIT_MTH2
            nominalDataToUpdate.Fields.Item("DEBIT_MTH3").Value = Me.DEBIT_MTH3
            nominalDataToUpdate.Fields.Item("DEBIT_MTH4").Value = Me.DEBIT_MTH4
            nominalDataToUpdate.Fields.Item("DEBIT_MTH5").Value = Me.DEBIT_MTH5
            nominalDataToUpdate.Fields.Item("DEBIT_MTH6").Value = Me.DEBIT_MTH6
            nominalDataToUpdate.Fields.Item("DEBIT_MTH7").Value = Me.DEBIT_MTH7
            nominalDataToUpdate.Fields.Item("DEBIT_MTH8").Value = Me.DEBIT_MTH8
            nominalDataToUpdate.Fields.Item("DEBIT_MTH9").Value = Me.DEBIT_MTH9
            nominalDataToUpdate.Fields.Item("DEBIT_MTH10").Value = Me.DEBIT_MTH10
            nominalDataToUpdate.Fields.Item("DEBIT_MTH11").Value = Me.DEBIT_MTH11
            nominalDataToUpdate.Fields.Item("DEBIT_MTH12").Value = Me.DEBIT_MTH12
            nominalDataToUpdate.Fields.Item("CREDIT_MTH1").Value = Me.CREDIT_MTH1
            nominalDataToUpdate.Fields.Item("CREDIT_MTH2").Value = Me.CREDIT_MTH2
            nominalDataToUpdate.Fields.Item("CREDIT_MTH3").Value = Me.CREDIT_MTH3
            nominalDataToUpdate.Fields.Item("CREDIT_MTH4").Value = Me.CREDIT_MTH4
            nominalDataToUpdate.Fields.Item("CREDIT_MTH5").Value = Me.CREDIT_MTH5
            nominalDataToUpdate.Fields.Item("CREDIT_MTH6").Value = Me.CREDIT_MTH6
            nominalDataToUpdate.Fields.Item("CREDIT_MTH7").Value = Me.CREDIT_MTH7
            nominalDataToUpdate.Fields.Item("CREDIT_MTH8").Value = Me.CREDIT_MTH8
            nominalDataToUpdate.Fields.Item("CREDIT_MTH9").Value = Me.CREDIT_MTH9
            nominalDataToUpdate.Fields.Item("CREDIT_MTH10").Value = Me.CREDIT_MTH10
            nominalDataToUpdate.Fields.Item("CREDIT_MTH11").Value = Me.CREDIT_MTH11
            nominalDataToUpdate.Fields.Item("CREDIT_MTH12").Value = Me.CREDIT_MTH12

            If Not nominalDataToUpdate.Update(RecordNumber) Then

                Throw New InvalidRecordException("Unable to update Nominal Code record in file.")

            End If


        End Sub

        ''' <summary>
        ''' priorYearValues is read at indexes 1 to 5, so the array needs at least six elements and
        ''' element 0 is ignored. Each entry maps an account ref to that year's month values. Record
        ''' lookup and edit failures throw as in update.
        ''' </summary>
        Friend Sub updatePriorYearValues(priorYearValues() As Dictionary(Of String, Decimal()))

            Dim nominalDataToUpdate As Object = SageAccountsSession.GetHandle(False, False).CreateObject("NominalData")

            If nominalDataToUpdate.MoveTo(RecordNumber) Then

                If nominalDataToUpdate.Edit(RecordNumber) Then

                    updateNominalDataPriorYearRecordValues(nominalDataToUpdate, priorYearValues)

                Else

                    Throw New InvalidRecordException("Unable to update Nominal Code record in file. Nominal Code was " & RecordNumber & ".")

                End If

            Else

                Throw New InvalidRecordException("Unable to update Nominal Code. Record was not found. Nominal Code was " & RecordNumber & ".")

            End If

        End Sub

        Private Sub updateNominalDataPriorYearRecordValues(ByRef nominalDataToUpdate As Object, _
                                                           priorYearValues() As Dictionary(Of String, Decimal()) _
                                                           )

            Dim updateNeeded As Boolean = False

            For i As Integer = 1 To 5

                If Not priorYearValues(i) Is Nothing AndAlso priorYearValues(i).ContainsKey(Me.ACCOUNT_REF) Then

                    'This nominal account has info for this year
                    Dim columnNamePrefix As String = Nothing

                    ' Year 1 uses the PRIOR_YR_MTH prefix and years 2 to 5 use PRIOR_YR plus the
                    ' year plus _MTH. Years with a Nothing dictionary or with no entry for this
                    ' ACCOUNT_REF are left untouched.
                    If i = 1 Then

                        columnNamePrefix = "PRIOR_YR_MTH"

                    Else

                        columnNamePrefix = "PRIOR_YR" & i & "_MTH"

                    End If

                    ' we are updating column PRIOR_YR_MTH, PRIOR_YR2_MTH, PRIOR_YR3_MTH, PRIOR_YR4_MTH or PRIOR_YR5_MTH 1 to 12

                    For j As Integer = 1 To 12

                        ' Month j reads element j of the value array, so each array needs at least
                        ' 13 elements and element 0 is unused. For example, i = 3 and j = 7 writes
                        ' PRIOR_YR3_MTH7 from element 7.
                        nominalDataToUpdate.Fields.Item(columnNamePrefix & j).Value = priorYearValues(i).Item(Me.ACCOUNT_REF)(j)

                    Next

                    updateNeeded = True

                End If

            Next

            ' Update is called only when at least one year was written.
            If updateNeeded Then

                If Not nominalDataToUpdate.Update(RecordNumber) Then

                    Throw New InvalidRecordException("Unable to update Nominal Code record in file.")

                End If

            End If

        End Sub

        ''' <summary>
        ''' With ref "4000" and name "Sales" this gives "4000 ~ Sales"; an empty name gives "4000 ~"
        ''' after Trim. getNominalAccountInfoFromListByAccountRefAndName depends on this exact
        ''' format.
        ''' </summary>
        Public Overrides Function ToString() As String

            Return (ACCOUNT_REF & " ~ " & NAME).Trim

        End Function

        Public Overrides Function toCode() As String

            Return ACCOUNT_REF

        End Function

        ''' <summary>
        ''' Opens a read-only session and calls Read(9) on a NominalData object. It returns that
        ''' record's ACCOUNT_REF, or an empty string when Read returns False, then releases the
        ''' session.
        ''' </summary>
        Friend Shared Function getprofitAndLossAccountRef() As String

            Dim result As String = String.Empty

            SageAccountsSession.ConnectSession(Constants.ConnectionMode.sdoReadOnly, False, 0S, 0, False, False)

            Dim nominalCodeData As Object = SageAccountsSession.GetHandle(False, False).CreateObject("NominalData")

            If nominalCodeData.Read(9) Then

                result = CStr(nominalCodeData.Fields.Item("ACCOUNT_REF").Value)

            End If

            SageAccountsSession.ReleaseSession(False, True, False)

            Return result

        End Function

    End Class

    ''' <summary>
    ''' accountTypeName and nominalAccountTypeToString each map these three values, so a new member
    ''' needs an entry in both to get a name.
    ''' </summary>
    Public Enum NominalAccountType ' Modifed to be compatible with the DLL Enums.
        sdoTypeNormal = 1 ' Type of nominal account.
        sdoTypeBank = 2 ' Type of nominal account.
        sdoTypeControl = 4 ' Type of nominal account.
    End Enum

End Module
