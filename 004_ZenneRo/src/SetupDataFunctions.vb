Imports System.Reflection
Imports AdvantageCommonCode

''' <summary>
''' The company's setup record of the accounts data (one per company), read by each product
''' version's LoadSetupData, and the settings derived from it.
''' </summary>
Module SetupDataFunctions

    <Serializable()>
    <Obfuscation(Exclude:=True, Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Public Class SetupData
        Inherits SageDataObject

        ''' <summary>
        ''' The currencies of the lookup tables; callers add further conditions with AND.
        ''' </summary>
        Friend Const STRING_SQL_CURRENCIES As String = "SELECT * FROM CURRENCY WHERE CODE <> ''"

        Private Shared setupLock As New Object
        Private Shared theSetupData As SetupData = Nothing
        Private Shared setupDataLoaded As Boolean = False

        Public Property ADDRESS_1 As String
        Public Property ADDRESS_2 As String
        Public Property ADDRESS_3 As String
        Public Property ADDRESS_4 As String
        Public Property ADDRESS_5 As String
        Public Property ALLOW_NEGATIVE_STOCK As Short
        Public Property BASE_CURRENCY As Short
        Public Property BUDGETING_TYPE As Short
        Public Property CHARITY_ENABLED As Byte
        Public Property CLOSED_LEDGER_CHECK_DATE As Date
        Public Property CLOSED_LEDGER_DATE_CONTROL_ENABLED As Byte
        Public Property COUNTRY_CODE As String
        Public Property DEFAULT_CHART As Short
        Public Property DEPARTMENTS_LABEL As String
        Public Property DISCOUNT_PERCENTAGE_1 As Decimal
        Public Property DISCOUNT_PERCENTAGE_10 As Decimal
        Public Property DISCOUNT_PERCENTAGE_2 As Decimal
        Public Property DISCOUNT_PERCENTAGE_3 As Decimal
        Public Property DISCOUNT_PERCENTAGE_4 As Decimal
        Public Property DISCOUNT_PERCENTAGE_5 As Decimal
        Public Property DISCOUNT_PERCENTAGE_6 As Decimal
        Public Property DISCOUNT_PERCENTAGE_7 As Decimal
        Public Property DISCOUNT_PERCENTAGE_8 As Decimal
        Public Property DISCOUNT_PERCENTAGE_9 As Decimal
        Public Property DISCOUNT_THRESHOLD_1 As Decimal
        Public Property DISCOUNT_THRESHOLD_10 As Decimal
        Public Property DISCOUNT_THRESHOLD_2 As Decimal
        Public Property DISCOUNT_THRESHOLD_3 As Decimal
        Public Property DISCOUNT_THRESHOLD_4 As Decimal
        Public Property DISCOUNT_THRESHOLD_5 As Decimal
        Public Property DISCOUNT_THRESHOLD_6 As Decimal
        Public Property DISCOUNT_THRESHOLD_7 As Decimal
        Public Property DISCOUNT_THRESHOLD_8 As Decimal
        Public Property DISCOUNT_THRESHOLD_9 As Decimal
        Public Property E_MAIL As String
        Public Property FINYEAR_MONTH As Byte
        Public Property FINYEAR_YEAR As Short
        Public Property FLAT_RATE_VAT_PERCENT As Decimal
        Public Property INVOICE_ANALYSIS_1_LABEL As String
        Public Property INVOICE_ANALYSIS_2_LABEL As String
        Public Property INVOICE_ANALYSIS_3_LABEL As String
        Public Property ITEM_AMENDABLE As Short
        Public Property MAJOR_VERSION As Byte
        Public Property NAME As String
        Public Property NON_VATABLE_TAX_CODE As Short
        Public Property PO_ANALYSIS_1_LABEL As String
        Public Property PO_ANALYSIS_2_LABEL As String
        Public Property PO_ANALYSIS_3_LABEL As String
        Public Property PROGRAM_TYPE As Short
        Public Property PURCHASE_DEPARTMENT As Short
        Public Property PURCHASE_NOMINAL As String
        Public Property PURCHASE_TAXCODE As Short
        Public Property S1_TAX_CODE As Short
        Public Property S2_TAX_CODE As Short
        Public Property S3_TAX_CODE As Short
        Public Property SALES_NOMINAL As String
        Public Property STOCK_CATEGORY As Short
        Public Property STOCK_DEPARTMENT As Short
        Public Property STOCK_NOMINAL As String
        Public Property STOCK_PURCHASE_NOMINAL As String
        Public Property STOCK_QTYDP As Short
        Public Property STOCK_TAXCODE As Short
        Public Property STOCK_UNITDP As Short
        Public Property STOCK_UNITS As String
        Public Property TELEPHONE As String
        Public Property VAT_CASH_FLAG As Byte
        Public Property VAT_REGISTERED_FLAG As Byte
        Public Property VAT_REG_NUMBER As String
        Public Property VAT_SCHEME_FLAG As Byte

        Public Overrides Function toCode() As String
            Return NAME
        End Function

        Friend Overrides Function getRecordNumber() As Integer
            Return 1
        End Function

        Friend Shared Function isSetupDataLoaded() As Boolean
            Return setupDataLoaded
        End Function

        Friend Shared Sub setSetupData(setupData As SetupData)
            If setupData Is Nothing Then Exit Sub
            SyncLock setupLock
                theSetupData = setupData
                setupDataLoaded = True
            End SyncLock
        End Sub

        ''' <summary>
        ''' Reads the setup record on first use, or again with forceReload.
        ''' </summary>
        Friend Shared Function getSetupData(connectionMode As Constants.ConnectionMode, forceReload As Boolean) As SetupData
            If forceReload OrElse Not setupDataLoaded Then
                Select Case SageAccountsSession.GetProductCode()
                    Case 21 : SageRecordParser3.LoadSetupData()
                    Case 22 : RecordParser.LoadSetupData()
                    Case 23 : SageRecordParser4.LoadSetupData()
                    Case 24 : RecordParsers.LoadSetupData()
                    Case 25 : SageRecordParser2.LoadSetupData()
                    Case 26 : SageRecordReader.LoadSetupData()
                    Case 27 : SageRecordMapper.ImportSetupData()
                    Case 28 : RecordMapper.LoadSetupData()
                    Case 29 : RecordLoader.LoadSetupData()
                    Case 30 : SageRecordMapper2.LoadSetupData()
                    Case 31 : RecordParser2.LoadSetupData()
                    Case Else
                        Throw New RecoverableException("The setup data cannot be read from accounts version " & SageAccountsSession.GetProductCode() & ".")
                End Select
            End If
            Return theSetupData
        End Function

        Private Shared Function current() As SetupData
            Return getSetupData(Constants.ConnectionMode.defaultConnection, False)
        End Function

        Friend Shared Function getBaseCurrencyId() As Short
            Return CShort(current().BASE_CURRENCY)
        End Function

        Friend Shared Function getDefaultChartOfAccounts() As Short
            Return CShort(current().DEFAULT_CHART)
        End Function

        Friend Shared Function getDefaultCountryCode() As String
            Return current().COUNTRY_CODE
        End Function

        Friend Shared Function getQuantityDecimalPlaces() As Integer
            Return CInt(current().STOCK_QTYDP)
        End Function

        Friend Shared Function getUnitPriceDecimalPlaces() As Integer
            Return CInt(current().STOCK_UNITDP)
        End Function

        Friend Shared Function getQuantityFormat() As String
            Return numberFormat(getQuantityDecimalPlaces())
        End Function

        Friend Shared Function getUnitPriceFormat() As String
            Return numberFormat(getUnitPriceDecimalPlaces())
        End Function

        Private Shared Function numberFormat(decimalPlaces As Integer) As String
            Return If(decimalPlaces > 0, "0." & New String("0"c, decimalPlaces), "0")
        End Function

        Friend Shared Function isVatCashAccountingScheme() As Boolean
            Return current().VAT_CASH_FLAG <> 0
        End Function

        ''' <summary>
        ''' The financial year ends with month FINYEAR_MONTH. A date's period counts the months from
        ''' the year's first month (0 to 11); its year is the calendar year that month falls in.
        ''' </summary>
        Friend Shared Function getPeriodFromDate(theDate As Date) As TaxFunctions.ReservedTaxFields
            Dim firstMonth As Integer = (CInt(current().FINYEAR_MONTH) Mod 12) + 1
            Dim period As Integer = (theDate.Month - firstMonth + 12) Mod 12
            Return New TaxFunctions.ReservedTaxFields With {.periodNumber = period, .glYear = theDate.AddMonths(-period).Year}
        End Function

        Friend Shared Function getFinancialYear() As Integer
            Return getPeriodFromDate(Today).glYear
        End Function

    End Class

End Module
