' Expands one split record into the balancing nominal postings it implies, one SplitDetails per
' posting. createSplitDetails takes a posting template for the split's numeric type from
' getPostingsForTransactionType and copies the split's shared fields into each new record. It then
' sets each record's signed amount from the template, fills the derived date fields and resolves
' the nominal account. Control account codes come from lookupControlNominalAccountRef, which reads
' control data and nominal records again on every call. Bank postings whose account comes from
' header data may be saved straight to the database instead of returned, so the list can hold
' fewer records than the template has entries.
Imports ZenneRo.TaxFunctions
Imports ZenneRo.NominalFunctions
Imports ZenneRo.SetupDataFunctions
Imports ZenneRo.TaxFunctions.ControlData

''' <summary>
''' One nominal posting derived from a split: most fields are copied from SplitData, the two amount
''' fields are set per posting, and the date-part fields are derived.
''' </summary>
<System.Serializable()>
<System.Reflection.Obfuscation(Feature:="renaming", ApplyToMembers:=True, Exclude:=True, StripAfterObfuscation:=False)>
Public Class SplitDetails
    Inherits SageDataObject


        ''' <summary>
        ''' Signed home-currency amount for this posting; the template entry's sign is already
        ''' applied, so postings from one split are meant to net to zero.
        ''' </summary>
        Public Property AMOUNT As Decimal
        Public Property AMOUNT_PAID As Decimal
        Public Property BANK_FLAG As UInt16
        Public Property [Date] As Date
        Public Property DELETED_FLAG As UInt16
        Public Property DEPT_NUMBER As UInt16
        Public Property DETAILS As String
        Public Property DISPUTE_TYPE As UInt16
        Public Property FOREIGN_AMOUNT_PAID As Decimal
        Public Property FOREIGN_AMOUNT As Decimal
        Public Property HEADER_NUMBER As Integer
        Public Property INTERNAL_REF As String
        ''' <summary>
        ''' First copied from the split, then replaced by the resolved posting account, except on
        ''' bank postings saved early, which keep the split's own code.
        ''' </summary>
        Public Property NOMINAL_CODE_AS_INTEGER As Integer
        Public Property PAID_FLAG As UInt16
        Public Property POSTED_DATE As Date
        Public Property PROJECT_ID As UInt16
        Public Property STATUS As UInt16
        Public Property TAX_CODE As UInt16
        Public Property TRAN_NUMBER As Integer
        Public Property typeCode As String
        ''' <summary>
        ''' Numeric transaction type that selects the posting template; typeCode keeps the split's
        ''' type text alongside it.
        ''' </summary>
        Public Property TYPE As UInt16
        Public Property typeName As String
        Public Property UNIQUE_REF As Integer
        Public Property VAT_FLAG As UInt16
        Public Property VAT_RECONCILED_DATE As Date
        Public Property VAT_RETURN_ID As Integer

    ''' <summary>
    ''' These date parts and the two financial years are zero until setDerivedProperties runs, which
    ''' happens only for postings that pass the zero-amount skip.
    ''' </summary>
    Public Property tranDateDay As Short
    Public Property tranDateMonth As Short
    Public Property tranDateYear As Short
    Public Property postDateDay As Short
    Public Property postDateMonth As Short
    Public Property postDateYear As Short
    Public Property tranFinYear As Short
    Public Property postFinYear As Short

    Friend Overrides Function getRecordNumber() As Integer
        Throw New NotImplementedException
    End Function


    ''' <summary>
    ''' Returns the postings for one split in template order; theCompanyId is not read here.
    ''' </summary>
    Public Shared Function createSplitDetails(aSplitData As SplitData, theCompanyId As Integer, forceSavingOfBankTransactionsUntilHeaderDataIsLoaded As Boolean) As List(Of SplitDetails)
        Dim newSplitDetails As SplitDetails
        Dim splitDetailsList As New List(Of SplitDetails)

        With aSplitData

            ' A type with no template gives an empty list, so the loop is skipped and an empty
            ' list is returned.
            Dim postingsRequired As List(Of WorkItem) = getPostingsForTransactionType(.typeAsSdoInteger)

            For Each postingRec As WorkItem In postingsRequired
                ' A fresh object per template entry, so changes to one posting never affect
                ' another in the list.
                newSplitDetails = New SplitDetails
                newSplitDetails.copyPropertiesFromSplitData(aSplitData)

                Select Case postingRec.GetAmountType()

                    Case sPostingAmountType.NET_AMOUNT
                        ' GetSign is used as the sign multiplier. For example, net 100 and
                        ' tax 20 with NET_AND_TAX_AMOUNT and a multiplier of -1 gives AMOUNT =
                        ' -120. If no case matches, AMOUNT stays 0 and reaches the zero test
                        ' below.
                        newSplitDetails.AMOUNT = aSplitData.netAmount * postingRec.GetSign()
                        ' The foreign amount takes the same sign as the home amount, so both
                        ' currencies stay in step.
                        newSplitDetails.FOREIGN_AMOUNT = aSplitData.foreignNetAmount * postingRec.GetSign()
                    Case sPostingAmountType.TAX_AMOUNT
                        newSplitDetails.AMOUNT = aSplitData.taxAmount * postingRec.GetSign()
                        newSplitDetails.FOREIGN_AMOUNT = aSplitData.foreignTaxAmount * postingRec.GetSign()
                    Case sPostingAmountType.NET_AND_TAX_AMOUNT
                        newSplitDetails.AMOUNT = (aSplitData.netAmount + aSplitData.taxAmount) * postingRec.GetSign()
                        newSplitDetails.FOREIGN_AMOUNT = (aSplitData.foreignNetAmount + aSplitData.foreignTaxAmount) * postingRec.GetSign()

                End Select

                'Under some circumstances, a nominal posting is not required.
                If newSplitDetails.AMOUNT = 0 AndAlso postingRec.GetSkipWhenZero() = True Then
                    ' A skipped posting is neither saved nor returned. The test looks only at
                    ' AMOUNT, so a posting with zero home amount but a nonzero foreign amount is
                    ' still dropped.
                    Continue For

                End If

                'Work out nominal account
                newSplitDetails.setDerivedProperties()

                ' -1 in the template means post to the split's own nominal account; -2 means the
                ' bank account from the split's header.
                If postingRec.GetNominalCode() = -1 Then
                    newSplitDetails.NOMINAL_CODE_AS_INTEGER = aSplitData.NOMINAL_CODE_AS_INTEGER

                ElseIf postingRec.GetNominalCode() = -2 Then
                    'This will need to be pulled in from the bank data 
                    If forceSavingOfBankTransactionsUntilHeaderDataIsLoaded = True Then
                        ' Saved at this point with the split's own nominal code still in place
                        ' from the copy, and left out of the returned list.
                        Database.SaveSplitDetails(newSplitDetails)
                        Continue For
                    End If

                    'We will try and look if already there
                    Try
                        ' The header is looked up by its number as text. A thrown lookup, or a
                        ' Nothing result that then fails on the next line, both fall into the
                        ' Catch, which saves the posting and leaves it out of the list.
                        Dim hd As HeaderData = Database.GetRecord(Of HeaderData)("HEADER_NUMBER", CStr(aSplitData.HEADER_NUMBER))
                        newSplitDetails.NOMINAL_CODE_AS_INTEGER = hd.BANK_CODE_AS_INTEGER
                    Catch
                        Database.SaveSplitDetails(newSplitDetails)
                        Continue For
                    End Try

                Else
                    ' Any other value is already a resolved control account code from
                    ' lookupControlNominalAccountRef.
                    newSplitDetails.NOMINAL_CODE_AS_INTEGER = postingRec.GetNominalCode()

                End If

                ' Only postings with a resolved account reach the list.
                splitDetailsList.Add(newSplitDetails)

            Next

        End With

        Return splitDetailsList

    End Function


    ''' <summary>
    ''' Builds the posting template for a numeric transaction type. Each entry gives a nominal code
    ''' or a -1 or -2 marker, a sign, the amount to post, and whether to skip the posting when it is
    ''' zero. Control account codes are looked up while the list is built.
    ''' </summary>
    Private Shared Function getPostingsForTransactionType(typeAsSdoInteger As Integer) As List(Of WorkItem)
        Dim postingDefinitionList As New List(Of WorkItem)

        Select Case typeAsSdoInteger


            ' Example with net 100 and tax 20: the split's account gets -100, the debtors control
            ' gets +120 and sales tax gets -20. These net to zero, and the tax line is dropped
            ' when the tax is 0.
            Case 1 'SI
                postingDefinitionList.Add(New WorkItem(-1, -1, sPostingAmountType.NET_AMOUNT, False))
                postingDefinitionList.Add(New WorkItem(lookupControlNominalAccountRef(ControlAccount.DEBTORS), 1, sPostingAmountType.NET_AND_TAX_AMOUNT, False))
                postingDefinitionList.Add(New WorkItem(lookupControlNominalAccountRef(ControlAccount.SALES_TAX), -1, sPostingAmountType.TAX_AMOUNT, True))

            Case 2
                postingDefinitionList.Add(New WorkItem(-1, 1, sPostingAmountType.NET_AMOUNT, False))
                postingDefinitionList.Add(New WorkItem(lookupControlNominalAccountRef(ControlAccount.DEBTORS), -1, sPostingAmountType.NET_AND_TAX_AMOUNT, False))
                postingDefinitionList.Add(New WorkItem(lookupControlNominalAccountRef(ControlAccount.SALES_TAX), 1, sPostingAmountType.TAX_AMOUNT, True))

            Case 3
                postingDefinitionList.Add(New WorkItem(-1, 1, sPostingAmountType.NET_AND_TAX_AMOUNT, False))
                postingDefinitionList.Add(New WorkItem(lookupControlNominalAccountRef(ControlAccount.DEBTORS), -1, sPostingAmountType.NET_AND_TAX_AMOUNT, False))

            Case 4
                postingDefinitionList.Add(New WorkItem(-1, 1, sPostingAmountType.NET_AND_TAX_AMOUNT, False))
                postingDefinitionList.Add(New WorkItem(lookupControlNominalAccountRef(ControlAccount.DEBTORS), -1, sPostingAmountType.NET_AND_TAX_AMOUNT, False))

            Case 5
                postingDefinitionList.Add(New WorkItem(-1, 1, sPostingAmountType.NET_AMOUNT, False))
                postingDefinitionList.Add(New WorkItem(lookupControlNominalAccountRef(ControlAccount.DEBTORS), -1, sPostingAmountType.NET_AND_TAX_AMOUNT, False))
                postingDefinitionList.Add(New WorkItem(lookupControlNominalAccountRef(ControlAccount.SALES_TAX), 1, sPostingAmountType.TAX_AMOUNT, True))

            Case 6
                postingDefinitionList.Add(New WorkItem(-1, 1, sPostingAmountType.NET_AMOUNT, False))
                postingDefinitionList.Add(New WorkItem(lookupControlNominalAccountRef(ControlAccount.CREDITORS), -1, sPostingAmountType.NET_AND_TAX_AMOUNT, False))
                postingDefinitionList.Add(New WorkItem(lookupControlNominalAccountRef(ControlAccount.PURCHASE_TAX), 1, sPostingAmountType.TAX_AMOUNT, True))

            Case 7
                postingDefinitionList.Add(New WorkItem(-1, -1, sPostingAmountType.NET_AMOUNT, False))
                postingDefinitionList.Add(New WorkItem(lookupControlNominalAccountRef(ControlAccount.CREDITORS), 1, sPostingAmountType.NET_AND_TAX_AMOUNT, False))
                postingDefinitionList.Add(New WorkItem(lookupControlNominalAccountRef(ControlAccount.PURCHASE_TAX), -1, sPostingAmountType.TAX_AMOUNT, True))

            Case 8
                postingDefinitionList.Add(New WorkItem(-1, -1, sPostingAmountType.NET_AND_TAX_AMOUNT, False))
                postingDefinitionList.Add(New WorkItem(lookupControlNominalAccountRef(ControlAccount.CREDITORS), 1, sPostingAmountType.NET_AND_TAX_AMOUNT, False))

            Case 9
                postingDefinitionList.Add(New WorkItem(-1, -1, sPostingAmountType.NET_AND_TAX_AMOUNT, False))
                postingDefinitionList.Add(New WorkItem(lookupControlNominalAccountRef(ControlAccount.CREDITORS), 1, sPostingAmountType.NET_AND_TAX_AMOUNT, False))

            Case 10
                postingDefinitionList.Add(New WorkItem(-1, -1, sPostingAmountType.NET_AMOUNT, False))
                postingDefinitionList.Add(New WorkItem(lookupControlNominalAccountRef(ControlAccount.CREDITORS), 1, sPostingAmountType.NET_AND_TAX_AMOUNT, False))
                postingDefinitionList.Add(New WorkItem(lookupControlNominalAccountRef(ControlAccount.PURCHASE_TAX), -1, sPostingAmountType.TAX_AMOUNT, True))


            ' Example with net 100 and tax 20: the header's bank account gets -120, the split's
            ' account gets +100 and purchase tax gets +20.
            Case 11 'bank pay
                postingDefinitionList.Add(New WorkItem(-2, -1, sPostingAmountType.NET_AND_TAX_AMOUNT, False))
                postingDefinitionList.Add(New WorkItem(-1, 1, sPostingAmountType.NET_AMOUNT, False))
                postingDefinitionList.Add(New WorkItem(lookupControlNominalAccountRef(ControlAccount.PURCHASE_TAX), 1, sPostingAmountType.TAX_AMOUNT, True))

            Case 12 'bank receipt
                postingDefinitionList.Add(New WorkItem(-2, 1, sPostingAmountType.NET_AND_TAX_AMOUNT, False))
                postingDefinitionList.Add(New WorkItem(-1, -1, sPostingAmountType.NET_AMOUNT, False))
                postingDefinitionList.Add(New WorkItem(lookupControlNominalAccountRef(ControlAccount.SALES_TAX), -1, sPostingAmountType.TAX_AMOUNT, True))

            Case 13 'bank pay
                postingDefinitionList.Add(New WorkItem(-2, -1, sPostingAmountType.NET_AND_TAX_AMOUNT, False))
                postingDefinitionList.Add(New WorkItem(-1, 1, sPostingAmountType.NET_AMOUNT, False))
                postingDefinitionList.Add(New WorkItem(lookupControlNominalAccountRef(ControlAccount.PURCHASE_TAX), 1, sPostingAmountType.TAX_AMOUNT, True))

            Case 14 'bank receipt
                postingDefinitionList.Add(New WorkItem(-2, 1, sPostingAmountType.NET_AND_TAX_AMOUNT, False))
                postingDefinitionList.Add(New WorkItem(-1, -1, sPostingAmountType.NET_AMOUNT, False))
                postingDefinitionList.Add(New WorkItem(lookupControlNominalAccountRef(ControlAccount.SALES_TAX), -1, sPostingAmountType.TAX_AMOUNT, True))

            ' A single posting to the split's own account, with no balancing entry in this
            ' template.
            Case 15 'Manual Bank receipt
                postingDefinitionList.Add(New WorkItem(-1, 1, sPostingAmountType.NET_AND_TAX_AMOUNT, False))

            Case 16 'Manual bank pay
                postingDefinitionList.Add(New WorkItem(-1, -1, sPostingAmountType.NET_AND_TAX_AMOUNT, False))

            Case 17
                postingDefinitionList.Add(New WorkItem(-2, -1, sPostingAmountType.NET_AND_TAX_AMOUNT, False))
                postingDefinitionList.Add(New WorkItem(-1, 1, sPostingAmountType.NET_AMOUNT, False))
                postingDefinitionList.Add(New WorkItem(lookupControlNominalAccountRef(ControlAccount.PURCHASE_TAX), 1, sPostingAmountType.TAX_AMOUNT, True))

            Case 18
                postingDefinitionList.Add(New WorkItem(-2, 1, sPostingAmountType.NET_AND_TAX_AMOUNT, False))
                postingDefinitionList.Add(New WorkItem(-1, -1, sPostingAmountType.NET_AMOUNT, False))
                postingDefinitionList.Add(New WorkItem(lookupControlNominalAccountRef(ControlAccount.SALES_TAX), -1, sPostingAmountType.TAX_AMOUNT, True))

            ' Posts the gross amount against the debtors control, with no separate tax posting.
            Case 24 'interco
                postingDefinitionList.Add(New WorkItem(-1, -1, sPostingAmountType.NET_AND_TAX_AMOUNT, False))
                postingDefinitionList.Add(New WorkItem(lookupControlNominalAccountRef(ControlAccount.DEBTORS), 1, sPostingAmountType.NET_AND_TAX_AMOUNT, False))

            Case 25 'interco
                postingDefinitionList.Add(New WorkItem(-1, 1, sPostingAmountType.NET_AND_TAX_AMOUNT, False))
                postingDefinitionList.Add(New WorkItem(lookupControlNominalAccountRef(ControlAccount.CREDITORS), -1, sPostingAmountType.NET_AND_TAX_AMOUNT, False))

        End Select

        ' Types not listed, such as 19 to 23, return an empty list.
        Return postingDefinitionList

    End Function


    ''' <summary>
    ''' Maps a control account kind to the account code of its nominal record, via the record number
    ''' stored in control data.
    ''' </summary>
    Private Shared Function lookupControlNominalAccountRef(controlAccountType As ControlData.ControlAccount) As Integer
        ' Stays 0 if the kind matches no case below, and 0 is then used as the record number.
        Dim refNo As Integer = 0
        ' Control data is fetched again on every call, and a single template can make up to two
        ' calls.
        Dim ctrlData As ControlData = ControlData.getControlData(10, False)

        Select Case controlAccountType
            Case ControlAccount.ACCRUALS : refNo = ctrlData.ACCRUALS_NO
            Case ControlAccount.BAD_DEBTS : refNo = ctrlData.BADDEBTS_NO
            Case ControlAccount.CREDITORS : refNo = ctrlData.CREDITORS_NO
            Case ControlAccount.DEBTORS : refNo = ctrlData.DEBTORS_NO
            Case ControlAccount.BANK : refNo = ctrlData.DEFBANK_NO
            Case ControlAccount.FINANCE : refNo = ctrlData.DEFFINANCE_NO
            Case ControlAccount.REVALUE : refNo = ctrlData.DEFREVALUE_NO
            Case ControlAccount.SALES : refNo = ctrlData.DEFSALES_NO
            Case ControlAccount.MANUAL_ADJ : refNo = ctrlData.MANUALADJUSTMENTS_NO
            Case ControlAccount.MISPOSTING : refNo = ctrlData.MISPOSTINGS_NO
            Case ControlAccount.PURCHASE_DISCOUNT : refNo = ctrlData.PDISCOUNT_NO
            Case ControlAccount.ACCRUAL_AC : refNo = ctrlData.PLYEARAC_NO
            Case ControlAccount.PREPAYMENT : refNo = ctrlData.PREPAYMENTS_NO
            Case ControlAccount.PURCHASE_TAX : refNo = ctrlData.PTAX_NO
            Case ControlAccount.SALES_DISCOUNT : refNo = ctrlData.SDISCOUNT_NO
            Case ControlAccount.SALES_TAX : refNo = ctrlData.STAX_NO
            Case ControlAccount.SUSPENSE : refNo = ctrlData.SUSPENSE_NO
            Case ControlAccount.VAT_LIABILITY : refNo = ctrlData.VATLIABILITY_NO
        End Select

        Dim ncode As NominalCode = Nothing

        Try
            ' The control data holds a record number, not an account code, so the nominal record
            ' must be read to get the code.
            ncode = NominalCode.getNominalAccountByRecordNumber(refNo)
        Catch ex As RecordExceptions.RecordFormatException
            ' Called before the retry for its effect only; its result is not used.
            NominalCode.getNominalCodes(1, True, False, Nothing)
            Try
                ncode = NominalCode.getNominalAccountByRecordNumber(refNo)
            Catch ex2 As RecordExceptions.RecordFormatException
                ' If the retry fails too, the error is logged and a new empty NominalCode is used,
                ' so the caller gets that object's account code instead of an exception.
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Unable to find a control nominal account acc ID " & refNo.ToString, 29005, 0, 0)
                ncode = New NominalCode
            End Try
        End Try

        ' The result feeds the first argument of a template entry in
        ' getPostingsForTransactionType.
        Return ncode.ACCOUNT_REF_AS_INTEGER

    End Function


    ''' <summary>
    ''' Copies the fields every posting shares. AMOUNT and FOREIGN_AMOUNT are left for the caller to
    ''' set per posting.
    ''' </summary>
    Private Sub copyPropertiesFromSplitData(aSplitData As SplitData)

        AMOUNT_PAID = aSplitData.amountPaid
        BANK_FLAG = aSplitData.BANK_FLAG
        [Date] = aSplitData.transactionDate
        DELETED_FLAG = aSplitData.DELETED_FLAG
        DEPT_NUMBER = aSplitData.departmentCode
        DETAILS = aSplitData.details
        DISPUTE_TYPE = aSplitData.DISPUTE_TYPE
        FOREIGN_AMOUNT_PAID = aSplitData.foreignAmountPaid
        HEADER_NUMBER = aSplitData.HEADER_NUMBER
        INTERNAL_REF = aSplitData.extraRef
        NOMINAL_CODE_AS_INTEGER = aSplitData.NOMINAL_CODE_AS_INTEGER
        PAID_FLAG = aSplitData.PAID_FLAG
        POSTED_DATE = aSplitData.POSTED_DATE
        PROJECT_ID = aSplitData.projectId
        STATUS = aSplitData.STATUS
        TAX_CODE = aSplitData.taxCode
        TRAN_NUMBER = aSplitData.TRAN_NUMBER
        ' Integer to UInt16 conversion, which throws OverflowException for a negative or
        ' out-of-range type.
        TYPE = aSplitData.typeAsSdoInteger
        typeCode = aSplitData.type
        typeName = aSplitData.typeName
        UNIQUE_REF = aSplitData.UNIQUE_REF
        VAT_FLAG = aSplitData.VAT_FLAG
        ' The split holds this date as a day number, which is turned into a Date here.
        VAT_RECONCILED_DATE = Sage50FileLayout.DateFromDayNumber(aSplitData.VAT_RECONCILED_DATE)

    End Sub

    ''' <summary>
    ''' Splits the transaction and posted dates into parts and works out a financial year for each.
    ''' A month after the financial-year month counts toward the next year.
    ''' </summary>
    Private Sub setDerivedProperties()
        tranDateDay = [Date].Day
        tranDateMonth = [Date].Month
        tranDateYear = [Date].Year
        postDateDay = POSTED_DATE.Day
        postDateMonth = POSTED_DATE.Month
        postDateYear = POSTED_DATE.Year
        tranFinYear = tranDateYear
        postFinYear = postDateYear

        ' A financial-year month of 0 skips the adjustment, so both financial years stay equal to
        ' their calendar years.
        Dim finYearMth As Short = SetupData.getSetupData(0, False).FINYEAR_MONTH
        If finYearMth <> 0 Then
            ' Example with a financial-year month of 3: a transaction in April 2023 gives
            ' financial year 2024, while March 2023 stays 2023. With a month of 12 the test never
            ' passes, since no month exceeds 12.
            If tranDateMonth >= (finYearMth + 1) Then
                tranFinYear += 1
            End If
            If postDateMonth >= (finYearMth + 1) Then
                postFinYear += 1
            End If
        End If
    End Sub


    ''' <summary>
    ''' The transaction number, converted implicitly to text, serves as the record's code.
    ''' </summary>
    Public Overrides Function toCode() As String
        Return TRAN_NUMBER
    End Function

End Class
