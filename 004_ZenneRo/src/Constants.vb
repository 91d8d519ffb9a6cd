Friend Module Constants

#Region "Internal Classes"
    Friend NotInheritable Class LayoutConstants
    End Class

    Friend NotInheritable Class ColumnConstants
    End Class

    ''' <summary>
    ''' A record's object type code, as DocumentFileSync reads it and the security file stores it.
    ''' </summary>
    Friend Enum StringConstants As Integer
        [Default] = 0
    End Enum

    ''' <summary>
    ''' How a call reaches the accounts data, under each caller's name for it. A zero mode is the
    ''' shared connection, a non-zero one the exclusive one (GetHandle takes CBool of it, or mode
    ''' &lt;&gt; the caller's shared name). The last six name the accounting software of a session.
    ''' </summary>
    Friend Enum ConnectionMode
        NONE = 0
        Normal = 0
        Standard = 0
        [Default] = 0
        defaultConnection = 0
        Main = 0
        BASIC = 0
        CurrentME = 0
        All = 0
        Local = 0
        odbc = 0
        live = 0
        LiveDatabase = 0
        directory = 0
        DATA = 0
        ADVANTAGE = 0
        sdoReadOnly = 0
        mdi = 0
        purchaseLedger = 0
        STKP = 0
        VBSCRIPT = 0
        act = 0
        Direct = 1
        DIRECTDATAACCESS = 1
        directFileAccess = 1
        sdoAdmin = 1
        editOrNew = 1
        Automated = 1
        sdk = 1
        SDO = 1
        SAGE_50_WEB = 2
        SAGE_50_CLOUD = 3
        SAGE_50_HOSTED = 4
        _MYOB = 5
        MINDEE = 6
        INTUIT_QBO = 7
    End Enum

    ''' <summary>
    ''' How much of a record list is loaded: the standard (index) fields or the full records.
    ''' </summary>
    Friend Enum LoadingMode
        STANDARD = 0
        Normal = 0
        LoadIndexOnly = 0
        directFile = 0
        FULL = 1
        LoadFull = 1
        All = 1
        sdo = 1
    End Enum

    ''' <summary>
    ''' The share mode a data file is open in, on the scale of OpenMode2.
    ''' </summary>
    Friend Enum ShareFlags
        READ_WRITE = OpenMode2.sdoReadWrite
        EXCLUSIVE = OpenMode2.sdoShareExclusive
        WRITE = OpenMode2.sdoShareDenyWrite
        READ = OpenMode2.sdoShareDenyRead
        [SHARED] = OpenMode2.sdoShareDenyNone
    End Enum

    ''' <summary>
    ''' The ledger side of an account: customers (sales) or suppliers (purchases).
    ''' </summary>
    Friend Enum AccountType
        CUSTOMER = 1
        sales = 1
        sdoCustomer = 1
        DocumentAccountCustomer = 1
        SUPPLIER = 2
        purchaseOrder = 2
        sdoSupplier = 2
        DocumentAccountSupplier = 2
    End Enum

    ''' <summary>
    ''' The report heading a nominal account falls under.
    ''' </summary>
    Friend Enum NominalCategory
        Sales = 0
        Sale = 0
        Purchase = 1
        CostOfSales = 1
        Expenditure = 2
        ExpenseNominals = 2
        Overheads = 3
        OverheadCosts = 3
        OtherIncome = 4
        FixedAssets = 5
        CurrentAssets = 6
        CurrentLiabilities = 7
        LongTermLiabilities = 8
        CapitalReserves = 9
        CapitalReservesLongTermLiabilities = 10
        ControlAccounts = 11
        Taxation = 12
    End Enum

    ''' <summary>
    ''' The type code a stock movement is written with.
    ''' </summary>
    Friend Enum StockMovementType As Byte
        GOODS_RECEIPT = 1
        PURCHASE_ORDER_AMENDMENT = 2
        assemblePartTo = 3
        assembleUsedTo = 4
    End Enum

    ''' <summary>
    ''' The currency cursor of the accounts data and its fields.
    ''' </summary>
    Friend NotInheritable Class CursorNames
        Friend Const zzCurrencyNames As String = "zzCurrencyNames"
    End Class

    Friend NotInheritable Class Sage50Fields
        Friend Const ZZCurrencyNames_ZSCURC As String = "ZSCURC"
        Friend Const ZZCurrencyNames_ZSRATEC As String = "ZSRATEC"
        Friend Const ZZCurrencyNames_ZSNMC As String = "ZSNMC"
        Friend Const ZZCurrencyNames_ZSSYMC As String = "ZSSYMC"
    End Class

    ''' <summary>
    ''' The group an object type code falls in.
    ''' </summary>
    Friend Enum NumericConstants As Integer
        Record
        Transaction
        Header
        Lookup
        Setup
        Posting
        Other
        Update
    End Enum

    ''' <summary>
    ''' Both fields stay Nothing until their setter is called.
    ''' </summary>
    Friend NotInheritable Class ConstantHolder
        Private _layout As StringConstants
        Private _numeric As NumericConstants

        Friend Function GetLayout() As StringConstants
            Return _layout
        End Function

        Friend Sub SetLayout(value As StringConstants)
            _layout = value
        End Sub

        Friend Function GetNumeric() As NumericConstants
            Return _numeric
        End Function

        Friend Sub SetNumeric(value As NumericConstants)
            _numeric = value
        End Sub
    End Class
#End Region

#Region "Sdo Enum Constants for Advantage"
    ''' <summary>
    ''' Access modes use 0 to 2 and share modes use 16 to 64, combined with Or. For example,
    ''' sdoReadWrite Or sdoShareDenyNone = 65. Note that sdoShareDenyRead (48) equals 16 Or 32.
    ''' </summary>
    Friend Enum OpenMode2 As Integer
        sdoRead = 0
        sdoReadWrite = 1
        sdoWrite = 2
        sdoShareExclusive = 16
        sdoShareDenyWrite = 32
        sdoShareDenyRead = 48
        sdoShareDenyNone = 64
        sdoDelete = 512
        sdoCreate = 4096
        sdoExist = 16384
    End Enum

    <Serializable(), System.Reflection.Obfuscation(Exclude:=True, Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Friend Enum SdoBudgetingType As Short
        sdoNominalStandard = 0
        sdoNominalAdvanced = 1
        sdoDepartment = 2
        sdoDepartmentAndNominal = 3
    End Enum

    <Serializable(), System.Reflection.Obfuscation(Exclude:=True, Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Friend Enum SdoContactHistoryMajorContactType As Integer
        ''' <summary>
        ''' Declaration order is not numeric order: sdoTelephone is 0.
        ''' </summary>
        sdoLetterFaxEmail = 1
        sdoMeeting = 2
        sdoTelephone = 0
    End Enum

    <Serializable(), System.Reflection.Obfuscation(Exclude:=True, Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Friend Enum SdoContactHistoryOutcome As Integer
        ''' <summary>
        ''' Values after sdoNoContact are numbered implicitly, so sdoProduced is 18. Inserting or
        ''' reordering members shifts every later stored value.
        ''' </summary>
        sdoNoContact = 0
        sdoMeeting
        sdoContactMade
        sdoCallThemBack
        sdoTheyWillCallBack
        sdoSendReminder
        sdoSendWarning
        sdoSendLegal
        sdoSendOther
        sdoReminderReceived
        sdoWarningReceived
        sdoLegalReceived
        sdoOtherReceived
        sdoSendLetter
        sdoPaymentPromised
        sdoDispute
        sdoSent
        sdoReceived
        sdoProduced
    End Enum

    <Serializable(), System.Reflection.Obfuscation(Exclude:=True, Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Friend Enum SdoContactHistorySubContactType As Integer
        ''' <summary>
        ''' Numbered implicitly from 0 up to sdoMeetingPlaced = 8. Keep the member order.
        ''' </summary>
        sdoTelephoneMade = 0
        sdoTelephoneReceived
        sdoLetterReceived
        sdoFaxReceived
        sdoEmailReceived
        sdoLetterSent
        sdoFaxSent
        sdoEmailSent
        sdoMeetingPlaced
    End Enum

    <Serializable(), System.Reflection.Obfuscation(Exclude:=True, Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Friend Enum SdoContactType As Integer
        sdoCustomerContact = 67
        sdoSupplierContact = 83
    End Enum

    <Serializable(), System.Reflection.Obfuscation(Exclude:=True, Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Friend Enum SdoPaymentType As Short
        sdoPaymentAlreadyReceived = 0
        sdoPaymentAllocatedToInvoice = 3
        sdoPaymentOnAccount = 4
    End Enum

    <Serializable(), System.Reflection.Obfuscation(Exclude:=True, Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Friend Enum SdoProgramType As Short
        ''' <summary>
        ''' Each value is a distinct power of two, so program types can be combined with Or.
        ''' </summary>
        sdoProgramFinCon = 1
        sdoProgramAccPlus = 2
        sdoProgramAccount = 4
        sdoProgramInstant = 16
        sdoProgramInstplus = 64
        sdoProgramClientMgr = 128
        sdoProgramStartUp = 1024
    End Enum

    <Serializable(), System.Reflection.Obfuscation(Exclude:=True, Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Friend Enum SdoPurchaseOrderStatus As Short
        sdoZeroAlloc = 0
        sdoFullAlloc = 2
        sdoCancelled = 3
        sdoPartFullAlloc = 6
        sdoPartCancelled = 7
        sdoComplete = 8
    End Enum

    <Serializable(), System.Reflection.Obfuscation(Exclude:=True, Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Friend Enum SdoStockItemType As Short
        sdoStockItem = 0
        sdoNonStockItem = 1
        sdoServiceItem = 2
    End Enum
#End Region

End Module
