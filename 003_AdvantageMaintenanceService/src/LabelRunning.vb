''' <summary>
''' A reminder run of a given mode, which Execute sends to a ReminderSender.RunSchedule overload: no
''' arguments for Scheduled, (True, Nothing) for Replay, and the stored pattern for Pattern. The
''' parameterless constructor is private, so a context and mode must always be given. Only the
''' three-argument constructor sets the pattern, so Pattern mode built without one passes Nothing.
''' Mode values outside the enum do nothing. ReminderException only carries a message.
''' </summary>
Public NotInheritable Class ReminderJob

    Friend Enum ReminderMode
        Scheduled = 1
        Replay = 2
        Pattern = 3
    End Enum

    Private context As ReminderContext
    Private RunMode As ReminderMode
    Private reminderPattern As AdvantageMaintenanceService.CreditControllerFunctions.ReminderPattern = Nothing

    Private Sub New()
        'we do not allow the use of a blank constructor
    End Sub

    Friend Sub New(ByVal context As ReminderContext, ByVal RunMode As ReminderMode)
        Me.context = context
        Me.RunMode = RunMode
    End Sub

    Friend Sub New(ByVal context As ReminderContext, ByVal RunMode As ReminderMode, ByVal pattern As AdvantageMaintenanceService.CreditControllerFunctions.ReminderPattern)
        Me.context = context
        Me.RunMode = RunMode
        reminderPattern = pattern
    End Sub

    Friend Sub Execute()
        Select Case RunMode
            Case ReminderMode.Scheduled
                ReminderSender.RunSchedule()
            Case ReminderMode.Replay
                ReminderSender.RunSchedule(True, Nothing)
            Case ReminderMode.Pattern
                ReminderSender.RunSchedule(reminderPattern)
        End Select

    End Sub
End Class

Public NotInheritable Class ReminderException
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
