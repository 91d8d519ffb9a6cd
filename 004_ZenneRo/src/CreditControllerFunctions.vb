Imports System.Reflection

''' <summary>
''' The credit control data: agencies, their reminder patterns and e-mail templates, and the
''' customers with their reminder contacts. The stores keep them as JSON and columns in the
''' UserSession database (CreditControllerSetup).
''' </summary>
Module CreditControllerFunctions

    Public Enum EmailTarget
        CUSTOMER
        INTERNAL
        SUPPLIER
    End Enum

    Public Enum ReminderBasedOn
        DUE_DATE
    End Enum

    Public Enum EmailsSentAs
        EMAILS_WITH_PDF_ATTACHMENTS
    End Enum

    Public Enum StatementFrequency
        None
    End Enum

    Public Enum CcContactAction
        SEND_TO
    End Enum

    Public Enum TemplateTextKind
        STANDARD
        COVER
    End Enum

    ''' <summary>
    ''' One step of a pattern: reminder number, its e-mail and cover templates, the day offset from
    ''' the date the pattern is based on, and who receives it.
    ''' </summary>
    <Serializable()>
    <Obfuscation(Exclude:=True, Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Public Class Reminder
        Public Property reminderNumber As Integer
        Public Property emailTemplateId As Integer
        Public Property coverEmailTemplateId As Integer
        Public Property daysOffset As Integer
        Public Property target As EmailTarget

        Public Sub New()
        End Sub

        Public Sub New(reminderNumber As Integer, emailTemplateId As Integer, coverEmailTemplateId As Integer, daysOffset As Integer, target As EmailTarget)
            Me.reminderNumber = reminderNumber
            Me.emailTemplateId = emailTemplateId
            Me.coverEmailTemplateId = coverEmailTemplateId
            Me.daysOffset = daysOffset
            Me.target = target
        End Sub
    End Class

    <Serializable()>
    <Obfuscation(Exclude:=True, Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Public Class ReminderPattern
        ''' <summary>
        ''' The patterns of the current company, as last loaded or created.
        ''' </summary>
        Friend Shared Property reminderPatternList As List(Of ReminderPattern) = Nothing

        Public Property id As Integer
        Public Property name As String
        Public Property baseOn As ReminderBasedOn
        Public Property sendEmailsAs As EmailsSentAs
        Public Property reminders As List(Of Reminder) = New List(Of Reminder)
        Public Property statementEmailTemplateId As Integer
        Public Property statementCoverEmailTemplateId As Integer

        Friend Shared Sub setReminderPatternList(patterns As List(Of ReminderPattern))
            reminderPatternList = patterns
        End Sub
    End Class

    <Serializable()>
    <Obfuscation(Exclude:=True, Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Public Class CcCustomerContact
        Public Property contactName As String
        Public Property emailAddress As String
        Public Property contactAction As CcContactAction
        ''' <summary>
        ''' 0, or the accounts e-mail field (1 to 3) the address matches.
        ''' </summary>
        Public Property linked As Integer
    End Class

    <Serializable()>
    <Obfuscation(Exclude:=True, Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Public Class CcCustomer
        Public Property accountRef As String
        Public Property NOTUSEDemailAddress As String
        Public Property NOTUSEDcontactName As String
        Public Property customerContacts As List(Of CcCustomerContact) = New List(Of CcCustomerContact)
    End Class

    <Serializable()>
    <Obfuscation(Exclude:=True, Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Public Class CcAgency
        Public Property id As Integer
        Public Property code As String
        Public Property name As String
        Public Property reminderPattern As ReminderPattern
        Public Property sendReminders As Boolean
        Public Property sendStatements As Boolean
        Public Property statementFrequency As StatementFrequency
        Public Property sendHtmlEmails As Boolean
        Public Property externalContact As CcCustomerContact
        Public Property useExternalContactForInternalEmails As Boolean
        Public Property internalContact As CcCustomerContact
        Public Property accountRefs As List(Of String) = New List(Of String)
    End Class

    ''' <summary>
    ''' A reminder e-mail template, and the defaults a new one starts from.
    ''' </summary>
    <Serializable()>
    <Obfuscation(Exclude:=True, Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Public Class DcEmailTemplate
        Friend Shared Property emailTemplateList As List(Of DcEmailTemplate) = Nothing

        Public Property id As Integer
        Public Property name As String
        Public Property subject As String
        Public Property header As String
        Public Property body As String
        Public Property footer As String

        Friend Shared Sub setEmailTemplateList(templates As List(Of DcEmailTemplate))
            emailTemplateList = templates
        End Sub

        ''' <summary>
        ''' Reminder 5 is the statement.
        ''' </summary>
        Friend Shared Function getCustomerReminderTemplateName(reminderNumber As Integer, forAgency As Boolean) As String
            Return If(reminderNumber = 5, "Statement", "Reminder " & reminderNumber) & If(forAgency, " (agency)", String.Empty)
        End Function

        Friend Shared Function getCustomerReminderCoverTemplateName(reminderNumber As Integer, forAgency As Boolean) As String
            Return getCustomerReminderTemplateName(reminderNumber, forAgency) & " cover"
        End Function

        Friend Shared Function getCustomerReminderEmailSubject(reminderNumber As Integer, forAgency As Boolean) As String
            Return getCustomerReminderTemplateName(reminderNumber, False)
        End Function

        Friend Shared Function getCustomerReminderEmailTemplateText(reminderNumber As Integer, forAgency As Boolean, kind As TemplateTextKind) As String
            Return String.Empty
        End Function

        Friend Shared Function getStandardEmailHeader() As String
            Return String.Empty
        End Function

        Friend Shared Function getStandardEmailFooter() As String
            Return String.Empty
        End Function
    End Class

    ''' <summary>
    ''' A credit control request (message type 6, sub-type 2).
    ''' </summary>
    <Serializable()>
    Public Class DebtChaserRequestMessage
        Inherits ServerJsonManipulation.BasicRequestMessage
    End Class

End Module
