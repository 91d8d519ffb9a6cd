''' <summary>
''' Types of the background service that this part names; the service itself runs in ZenneRo.
''' </summary>
Friend Module BackgroundServiceManagement
    Friend NotInheritable Class BackgroundService
    End Class
End Module

Friend Enum TaskKind
    Standard
End Enum

''' <summary>
''' The position of a reminder run.
''' </summary>
Friend NotInheritable Class ReminderContext
End Class

Friend Module CreditControllerFunctions
    Friend NotInheritable Class ReminderPattern
    End Class
End Module

''' <summary>
''' Stand-in for the credit-control reminder engine, which no part of this source holds: each run
''' returns at once.
''' </summary>
Friend Module ReminderSender
    Friend Sub RunSchedule()
    End Sub

    Friend Sub RunSchedule(includeAll As Boolean, accountList As Object)
    End Sub

    Friend Sub RunSchedule(pattern As CreditControllerFunctions.ReminderPattern)
    End Sub
End Module

Public Module DataCacheClasses
    <Serializable()>
    Public Enum SageDataCacheFileType
        ACCOUNTS = 0
        PAYROLL = 1
    End Enum

    <Serializable()>
    Public Class SageDataCacheFileData
    End Class
End Module

<Serializable()>
Public Enum DataCacheUpdateType
    UPDATE = 1
    FULL_LOAD = 2
End Enum

''' <summary>
''' A titled report whose content is added line by line while it is built.
''' </summary>
Friend MustInherit Class ReportBase

    Protected ReadOnly Title As String
    Protected ReadOnly Content As New List(Of String)
    Protected Property OutputCode As String = String.Empty

    Protected Sub New(title As String, landscape As Boolean)
        Me.Title = title
    End Sub

    Protected Sub AddContent(text As String, style As Object, indent As Integer, newPage As Boolean)
        Content.Add(text)
    End Sub

    Protected MustOverride Sub BuildOutput()

    Protected Overridable Sub FinishOutput()
    End Sub

End Class
