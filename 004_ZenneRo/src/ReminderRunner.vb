' Holds a run mode, plus a reminder pattern for the pattern mode, and Execute dispatches to the
' matching CreditControllerOperations call.
Partial Public NotInheritable Class ReminderRunner
    Private holder As IndexHolder
    Private mode As ReminderRunner.RunMode
    Private pattern As ZenneRo.CreditControllerFunctions.ReminderPattern = Nothing

    Friend Enum RunMode
        SyncCustomers
        SendReminders
        ApplyPatternChange
    End Enum

    ''' <summary>
    ''' Private, so every instance gets its mode from one of the constructors below.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Sub New(holder As IndexHolder, mode As ReminderRunner.RunMode)
        Me.holder = holder
        Me.mode = mode
    End Sub

    Friend Sub New(holder As IndexHolder, mode As ReminderRunner.RunMode, pattern As ZenneRo.CreditControllerFunctions.ReminderPattern)
        Me.holder = holder
        Me.mode = mode
        Me.pattern = pattern
    End Sub

    Friend Sub Execute()
        Select Case mode
            Case RunMode.SyncCustomers
                CreditControllerOperations.SyncAllCustomers()
            Case RunMode.SendReminders
                CreditControllerOperations.GetCustomersForReminders(True, Nothing)
            Case RunMode.ApplyPatternChange
                ' pattern is Nothing when the two-argument constructor was used.
                CreditControllerOperations.ApplyReminderPatternChange(pattern)
        End Select
    End Sub
End Class
