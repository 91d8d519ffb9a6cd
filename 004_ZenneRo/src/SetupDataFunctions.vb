''' <summary>
''' The company's setup record of the accounting data: name and address, defaults for new stock,
''' decimal places, financial year and VAT scheme.
''' </summary>
Friend Module SetupDataFunctions

    ''' <summary>
    ''' One setup record per data set, held in a shared field. Every shared getter below goes
    ''' through current(), so the first call to any of them loads the record.
    ''' </summary>
    <Serializable>
    <System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class SetupData
        Inherits SageDataObject

        ''' <summary>Currencies of the data cache; callers add their own conditions with AND.</summary>
        Friend Const STRING_SQL_CURRENCIES As String = "SELECT * FROM Currency WHERE 1 = 1"

        ''' <summary>
        ''' Holds the single setup record. It is written by setSetupData and read by getSetupData,
        ''' both under setupDataLock.
        ''' </summary>
        Private Shared theSetupData As SetupData = Nothing
        ''' <summary>
        ''' Once this is True, getSetupData skips the version loader unless forceReload is passed.
        ''' </summary>
        Private Shared setupDataLoaded As Boolean = False
        Private Shared ReadOnly setupDataLock As New Object

        Public Property MAJOR_VERSION As Byte
        Public Property NAME As String
        Public Property ADDRESS_1 As String
        Public Property ADDRESS_2 As String
        Public Property ADDRESS_3 As String
        Public Property ADDRESS_4 As String
        Public Property ADDRESS_5 As String
        Public Property SALES_NOMINAL As String
        Public Property DISCOUNT_THRESHOLD_1 As Decimal
        Public Property DISCOUNT_THRESHOLD_2 As Decimal
        Public Property DISCOUNT_THRESHOLD_3 As Decimal
        Public Property DISCOUNT_THRESHOLD_4 As Decimal
        Public Property DISCOUNT_THRESHOLD_5 As Decimal
        Public Property DISCOUNT_THRESHOLD_6 As Decimal
        Public Property DISCOUNT_THRESHOLD_7 As Decimal
        Public Property DISCOUNT_THRESHOLD_8 As Decimal
        Public Property DISCOUNT_THRESHOLD_9 As Decimal
        Public Property DISCOUNT_THRESHOLD_10 As Decimal
        Public Property DISCOUNT_PERCENTAGE_1 As Decimal
        Public Property DISCOUNT_PERCENTAGE_2 As Decimal
        Public Property DISCOUNT_PERCENTAGE_3 As Decimal
        Public Property DISCOUNT_PERCENTAGE_4 As Decimal
        Public Property DISCOUNT_PERCENTAGE_5 As Decimal
        Public Property DISCOUNT_PERCENTAGE_6 As Decimal
        Public Property DISCOUNT_PERCENTAGE_7 As Decimal
        Public Property DISCOUNT_PERCENTAGE_8 As Decimal
        Public Property DISCOUNT_PERCENTAGE_9 As Decimal
        Public Property DISCOUNT_PERCENTAGE_10 As Decimal
        Public Property PURCHASE_NOMINAL As String
        Public Property PURCHASE_DEPARTMENT As Short
        Public Property PURCHASE_TAXCODE As Short
        Public Property STOCK_NOMINAL As String
        Public Property STOCK_UNITS As String
        Public Property STOCK_DEPARTMENT As Short
        Public Property STOCK_TAXCODE As Short
        Public Property STOCK_CATEGORY As Short
        Public Property STOCK_PURCHASE_NOMINAL As String
        ''' <summary>
        ''' STOCK_UNITDP and STOCK_QTYDP give the decimal places that getUnitPriceFormat and
        ''' getQuantityFormat turn into format patterns.
        ''' </summary>
        Public Property STOCK_UNITDP As Short
        Public Property STOCK_QTYDP As Short
        Public Property ITEM_AMENDABLE As Short
        Public Property DEFAULT_CHART As Short
        ''' <summary>
        ''' getPeriodFromDate reads FINYEAR_MONTH modulo 12, so 0 and 12 both give a year that runs
        ''' from January to December.
        ''' </summary>
        Public Property FINYEAR_MONTH As Byte
        Public Property FINYEAR_YEAR As Short
        ''' <summary>
        ''' isVatCashAccountingScheme treats any non-zero value as the cash scheme.
        ''' </summary>
        Public Property VAT_CASH_FLAG As Byte
        Public Property VAT_SCHEME_FLAG As Byte
        Public Property S1_TAX_CODE As Short
        Public Property S2_TAX_CODE As Short
        Public Property S3_TAX_CODE As Short
        Public Property INVOICE_ANALYSIS_1_LABEL As String
        Public Property INVOICE_ANALYSIS_2_LABEL As String
        Public Property INVOICE_ANALYSIS_3_LABEL As String
        Public Property PO_ANALYSIS_1_LABEL As String
        Public Property PO_ANALYSIS_2_LABEL As String
        Public Property PO_ANALYSIS_3_LABEL As String
        Public Property NON_VATABLE_TAX_CODE As Short
        Public Property VAT_REGISTERED_FLAG As Byte
        Public Property TELEPHONE As String
        Public Property VAT_REG_NUMBER As String
        Public Property E_MAIL As String
        Public Property PROGRAM_TYPE As Short
        Public Property BASE_CURRENCY As Short
        Public Property ALLOW_NEGATIVE_STOCK As Short
        Public Property DEPARTMENTS_LABEL As String
        Public Property COUNTRY_CODE As String
        Public Property CHARITY_ENABLED As Byte
        Public Property BUDGETING_TYPE As Short
        Public Property FLAT_RATE_VAT_PERCENT As Decimal
        Public Property CLOSED_LEDGER_DATE_CONTROL_ENABLED As Byte
        Public Property CLOSED_LEDGER_CHECK_DATE As Date
        ''' <summary>
        ''' This value is returned by getRecordNumber.
        ''' </summary>
        Public Property RecordNumber As Integer

        Public Overrides Function toCode() As String
            Return NAME
        End Function

        Friend Overrides Function getRecordNumber() As Integer
            Return RecordNumber
        End Function

        Friend Shared Function isSetupDataLoaded() As Boolean
            Return setupDataLoaded
        End Function

        Friend Shared Sub setSetupData(ByVal newSetupData As SetupData)
            SyncLock setupDataLock
                theSetupData = newSetupData
            End SyncLock
            ' The flag is set even when newSetupData is Nothing. Later getSetupData calls then
            ' return Nothing without reading the file until forceReload is passed.
            setupDataLoaded = True
        End Sub

        ''' <summary>
        ''' The setup record, read from the accounts data first (by the product's record layout) when
        ''' none is held or forceReload is set.
        ''' </summary>
        Friend Shared Function getSetupData(ByVal connectionMode As Constants.ConnectionMode, ByVal forceReload As Boolean) As SetupData
            ' Or evaluates both sides. Either a forced reload or the first call runs the loader
            ' for the product version.
            If forceReload Or Not setupDataLoaded Then
                ' Codes with no case, such as 19 or 20, read nothing, and the value already held
                ' comes back, which may be Nothing.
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
                End Select
            End If
            ' Returns whatever theSetupData holds after the loader ran, read under the same lock
            ' that setSetupData writes under.
            SyncLock setupDataLock
                Return theSetupData
            End SyncLock
        End Function

        Private Shared Function current() As SetupData
            ' Uses the Default connection mode and never forces a reload, so the record is read
            ' from the file at most once unless someone else forces a reload.
            Return getSetupData(Constants.ConnectionMode.Default, False)
        End Function

        Friend Shared Function getQuantityDecimalPlaces() As Integer
            Return current().STOCK_QTYDP
        End Function

        Friend Shared Function getUnitPriceDecimalPlaces() As Integer
            Return current().STOCK_UNITDP
        End Function

        ''' <summary>A Format pattern with the quantity decimal places, e.g. "0.00" for 2.</summary>
        Friend Shared Function getQuantityFormat() As String
            Return decimalFormat(getQuantityDecimalPlaces())
        End Function

        Friend Shared Function getUnitPriceFormat() As String
            Return decimalFormat(getUnitPriceDecimalPlaces())
        End Function

        Private Shared Function decimalFormat(places As Integer) As String
            ' Builds the pattern from the number of places: 3 gives "0.000", and 0 or a negative
            ' count gives "0", which means whole numbers.
            Return If(places > 0, "0." & New String("0"c, places), "0")
        End Function

        Friend Shared Function getBaseCurrencyId() As Short
            Return current().BASE_CURRENCY
        End Function

        Friend Shared Function getDefaultCountryCode() As String
            Return current().COUNTRY_CODE
        End Function

        Friend Shared Function getDefaultChartOfAccounts() As Short
            Return current().DEFAULT_CHART
        End Function

        Friend Shared Function isVatCashAccountingScheme() As Boolean
            Return current().VAT_CASH_FLAG <> 0
        End Function

        ''' <summary>
        ''' The financial year and period (0 to 11) of a date. FINYEAR_MONTH months of the calendar year
        ''' come before the year's start, and a year that starts after January is named by the calendar
        ''' year it ends in, as SplitDetails counts it: with 3, April 2020 to March 2021 is year 2021.
        ''' </summary>
        Friend Shared Function getPeriodFromDate(ByVal theDate As Date) As TaxFunctions.ReservedTaxFields
            ' For example, with FINYEAR_MONTH 3, 10 March 2021 has month 3, which is not greater
            ' than 3, so the year stays 2021 and the period is (3 - 1 - 3 + 12) Mod 12 = 11, the
            ' last period.
            Dim monthsBefore As Integer = current().FINYEAR_MONTH Mod 12
            Dim year As Integer = theDate.Year
            ' The year moves forward only for months after the start offset. With monthsBefore 0
            ' it stays the calendar year.
            If monthsBefore <> 0 AndAlso theDate.Month > monthsBefore Then year += 1
            ' Adding 12 keeps the value from going negative before Mod. With FINYEAR_MONTH 3,
            ' April gives 0; with 0, January gives 0 and December gives 11.
            Return New TaxFunctions.ReservedTaxFields With {.glYear = year, .periodNumber = (theDate.Month - 1 - monthsBefore + 12) Mod 12}
        End Function

        ''' <summary>The financial year that today falls in.</summary>
        Friend Shared Function getFinancialYear() As Integer
            ' Date.Today is the local date, so the result can change at local midnight on the
            ' first day of a new financial year.
            Return getPeriodFromDate(Date.Today).glYear
        End Function

    End Class

End Module
