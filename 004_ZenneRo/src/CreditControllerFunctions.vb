''' <summary>
''' Credit-control types: reminder patterns and reminders, credit-control customers, their contacts
''' and agencies, and the e-mail templates of reminders.
''' </summary>
Friend Module CreditControllerFunctions

    Public Enum EmailTarget
        CUSTOMER
        INTERNAL
        SUPPLIER
    End Enum

    ''' <summary>The date a reminder is counted from.</summary>
    Public Enum ReminderBasedOn
        DUE_DATE
    End Enum

    Public Enum EmailsSentAs
        EMAILS_WITH_PDF_ATTACHMENTS
    End Enum

    Public Enum StatementFrequency
        NONE
    End Enum

    Public Enum CcContactAction
        SEND_TO
    End Enum

    Public Enum TemplateTextKind
        STANDARD
        COVER
    End Enum

    ''' <summary>One reminder of a pattern: its number, templates, day offset and target.</summary>
    <Serializable>
    Public Class Reminder
        Public Property reminderNumber As Integer
        Public Property emailTemplateId As Integer
        Public Property coverEmailTemplateId As Integer
        Public Property days As Integer
        Public Property target As EmailTarget

        Public Sub New()
        End Sub

        Public Sub New(reminderNumber As Integer, emailTemplateId As Integer, coverEmailTemplateId As Integer, days As Integer, target As EmailTarget)
            Me.reminderNumber = reminderNumber
            Me.emailTemplateId = emailTemplateId
            Me.coverEmailTemplateId = coverEmailTemplateId
            Me.days = days
            Me.target = target
        End Sub
    End Class

    ''' <summary>A named set of reminders. The patterns in use are shared through reminderPatternList.</summary>
    <Serializable>
    Public Class ReminderPattern
        Friend Shared reminderPatternList As List(Of ReminderPattern) = Nothing

        Public Property id As Integer
        Public Property name As String
        Public Property baseOn As ReminderBasedOn
        Public Property reminders As List(Of Reminder)
        Public Property sendEmailsAs As EmailsSentAs
        Public Property statementEmailTemplateId As Integer
        Public Property statementCoverEmailTemplateId As Integer

        Friend Shared Sub setReminderPatternList(patterns As List(Of ReminderPattern))
            reminderPatternList = patterns
        End Sub
    End Class

    <Serializable>
    Public Class CcCustomerContact
        Public Property emailAddress As String
        Public Property contactName As String
        Public Property contactAction As CcContactAction
        ''' <summary>0 when not linked to an e-mail field of the account, else 1 to 3.</summary>
        Public Property linked As Integer
    End Class

    <Serializable>
    Public Class CcCustomer
        Public Property accountRef As String
        Public Property customerContacts As List(Of CcCustomerContact)
        Public Property NOTUSEDcontactName As String
        Public Property NOTUSEDemailAddress As String
    End Class

    <Serializable>
    Public Class CcAgency
        Public Property id As Integer
        Public Property code As String
        Public Property name As String
        Public Property reminderPattern As ReminderPattern
        Public Property sendReminders As Boolean
        Public Property sendStatements As Boolean
        Public Property sendHtmlEmails As Boolean
        Public Property statementFrequency As StatementFrequency
        Public Property externalContact As CcCustomerContact
        Public Property internalContact As CcCustomerContact
        Public Property useExternalContactForInternalEmails As Boolean
        Public Property accountRefs As List(Of String)
    End Class

    ''' <summary>
    ''' An e-mail template of the credit controller. The names of the default reminder templates
    ''' carry the reminder number and whether they are an agency's.
    ''' </summary>
    <Serializable>
    Public Class DcEmailTemplate
        Friend Shared emailTemplateList As List(Of DcEmailTemplate) = Nothing

        Public Property id As Integer
        Public Property templateType As Integer
        Public Property name As String
        Public Property subject As String
        Public Property header As String
        Public Property html As String
        Public Property footer As String

        Friend Shared Sub setEmailTemplateList(templates As List(Of DcEmailTemplate))
            emailTemplateList = templates
        End Sub

        Friend Shared Function getCustomerReminderTemplateName(reminderNumber As Integer, forAgency As Boolean) As String
            Return If(forAgency, "Agency reminder ", "Reminder ") & reminderNumber
        End Function

        Friend Shared Function getCustomerReminderCoverTemplateName(reminderNumber As Integer, forAgency As Boolean) As String
            Return getCustomerReminderTemplateName(reminderNumber, forAgency) & " cover"
        End Function

        Friend Shared Function getCustomerReminderEmailSubject(reminderNumber As Integer, forAgency As Boolean) As String
            Return getCustomerReminderTemplateName(reminderNumber, forAgency)
        End Function

        Friend Shared Function getCustomerReminderEmailTemplateText(reminderNumber As Integer, forAgency As Boolean, kind As TemplateTextKind) As String
            Return "<p>" & If(kind = TemplateTextKind.COVER, getCustomerReminderCoverTemplateName(reminderNumber, forAgency), getCustomerReminderTemplateName(reminderNumber, forAgency)) & "</p>"
        End Function

        Friend Shared Function getStandardEmailHeader() As String
            Return "<html><body>"
        End Function

        Friend Shared Function getStandardEmailFooter() As String
            Return "</body></html>"
        End Function
    End Class

    ''' <summary>
    ''' A credit-control request (message type 6, sub-type 2). command names the operation; the
    ''' other fields carry what that operation takes and stay at their defaults otherwise.
    ''' </summary>
    <Serializable>
    Public Class DebtChaserRequestMessage
        Inherits ServerJsonManipulation.BasicRequestMessage

        Public reminderPattern As ReminderPattern = Nothing
        Public ccCustomer As CcCustomer = Nothing
        Public accountRefs As List(Of String) = Nothing
        Public agencyCodes As List(Of String) = Nothing
        Public includeAll As Boolean = False

        Public Sub New()
            MyBase.New()
            messageType = AdvantageCommonCode.ServerCommunication.MessageTypes.DEBT_CHASER
        End Sub
    End Class

    ''' <summary>The answer to a DebtChaserRequestMessage: only the list its command reads is filled.</summary>
    <Serializable>
    Public Class DebtChaserResponseMessage
        Public Property reminderPatterns As List(Of ReminderPattern) = Nothing
        Public Property emailTemplates As List(Of DcEmailTemplate) = Nothing
        Public Property agencies As List(Of CcAgency) = Nothing
        Public operationSucceeded As Boolean = False
        Public errorMessage As String = Nothing
    End Class

End Module

''' <summary>
''' Credit-control operations on customers' transactions and the e-mails built for them.
''' </summary>
Friend Module CreditControllerOperations

    ''' <summary>The date a reminder for a transaction is counted from: its due date, or else its date.</summary>
    Friend Function GetReminderDate(header As HeaderData, baseOn As CreditControllerFunctions.ReminderBasedOn) As Date
        If baseOn = CreditControllerFunctions.ReminderBasedOn.DUE_DATE Then Return header.DATE_DUE
        Return header.DATE
    End Function

    ''' <summary>E-mail HTML without script blocks.</summary>
    Friend Function CleanHtml(html As String) As String
        If html Is Nothing Then Return Nothing
        Return Text.RegularExpressions.Regex.Replace(html, "<script\b[^>]*>.*?</script\s*>", String.Empty, Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Singleline)
    End Function

    ''' <summary>The amounts a reminder shows.</summary>
    Friend NotInheritable Class AgingTotals
        Private ReadOnly _pastDue As Decimal
        Private ReadOnly _nextDue As Decimal
        Private ReadOnly _inCredit As Decimal
        Private ReadOnly _creditLimit As Decimal

        Friend Sub New(pastDue As Decimal, nextDue As Decimal, inCredit As Decimal, creditLimit As Decimal)
            _pastDue = pastDue
            _nextDue = nextDue
            _inCredit = inCredit
            _creditLimit = creditLimit
        End Sub

        Friend Function GetPastDue() As Decimal
            Return _pastDue
        End Function
        Friend Function GetNextDue() As Decimal
            Return _nextDue
        End Function
        ''' <summary>What is owed on invoices: past due and coming due.</summary>
        Friend Function GetGrossDue() As Decimal
            Return _pastDue + _nextDue
        End Function
        Friend Function GetInCredit() As Decimal
            Return _inCredit
        End Function
        ''' <summary>What is owed after the credit notes.</summary>
        Friend Function GetTotalBalance() As Decimal
            Return GetGrossDue() - _inCredit
        End Function
        Friend Function GetCreditLimit() As Decimal
            Return _creditLimit
        End Function
    End Class

    ''' <summary>
    ''' Sums the outstanding amounts of the past-due and recently-due transactions and of the credit
    ''' notes; the credit limit is the customer's of the first transaction.
    ''' </summary>
    Friend Function CalculateAgingTotals(creditNotes As List(Of HeaderData), pastDue As List(Of HeaderData), recentlyDue As List(Of HeaderData), pattern As CreditControllerFunctions.ReminderPattern, reminderDate As Date) As AgingTotals
        Dim outstanding = Function(headers As List(Of HeaderData)) If(headers Is Nothing, 0D, headers.Sum(Function(h) h.outstandingAmount))
        Dim anyHeader As HeaderData = {creditNotes, pastDue, recentlyDue}.Where(Function(l) l IsNot Nothing).SelectMany(Function(l) l).FirstOrDefault()
        Dim customer As CustomerFunctions.Customer = If(anyHeader Is Nothing, Nothing, CustomerFunctions.Customer.findByAccountRef(anyHeader.ACCOUNT_REF))
        Return New AgingTotals(outstanding(pastDue), outstanding(recentlyDue), Math.Abs(outstanding(creditNotes)), If(customer Is Nothing, 0D, customer.CREDIT_LIMIT))
    End Function

End Module
