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
