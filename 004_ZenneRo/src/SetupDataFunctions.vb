Module SetupDataFunctions

    ''' <summary>
    ''' The company's setup record: name, address, financial year, defaults and VAT scheme.
    ''' </summary>
    <Serializable()>
    Public Class SetupData
        Inherits SageDataObject

        Public Property ADDRESS_1 As String
        Public Property ADDRESS_2 As String
        Public Property ADDRESS_3 As String
        Public Property ADDRESS_4 As String
        Public Property ADDRESS_5 As String
        Public Property ALLOW_NEGATIVE_STOCK As Integer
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
        Public Property PURCHASE_TAXCODE As Integer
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
        Public Property RecordNumber As Integer
        Friend Property fullyLoaded As Boolean

        Private Shared setupDataLock As New Object
        Private Shared theSetupData As SetupData = Nothing

        ''' <summary>
        ''' Publishes the setup record read from the data file, replacing any earlier one.
        ''' </summary>
        Friend Shared Sub setSetupData(ByVal newSetupData As SetupData)
            SyncLock setupDataLock
                theSetupData = newSetupData
            End SyncLock
        End Sub

        ''' <summary>
        ''' The setup record, read through the parser of the data version when none is held yet or
        ''' when forceReload asks for it again.
        ''' </summary>
        Friend Shared Function getSetupData(ByVal connectionMode As Constants.ConnectionMode, ByVal forceReload As Boolean) As SetupData
            If forceReload OrElse theSetupData Is Nothing Then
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
            SyncLock setupDataLock
                Return theSetupData
            End SyncLock
        End Function

        Public Overrides Function toCode() As String
            Return NAME
        End Function

        Friend Overrides Function getRecordNumber() As Integer
            Return RecordNumber
        End Function

    End Class

End Module
