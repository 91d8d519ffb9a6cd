''' <summary>
''' Credit-control types: reminder patterns and the targets of credit-control e-mails.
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

    <Serializable>
    Public Class ReminderPattern
        Public Property id As Integer
        Public Property name As String
        Public Property baseOn As ReminderBasedOn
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

End Module
