' Holds the data shapes for an auto backup monitor exchange: a request tagged with its message
' type, a plain message carrying the notification settings plus an outcome, and the notified-user
' records with a lookup over them.
Option Strict On
Option Explicit On
Option Infer Off

Imports Newtonsoft.Json
Imports Act.Framework
Imports ZenneRo.ServerJsonManipulation

Module AutoBackupFunctions

   <System.Serializable()>
   <System.Reflection.Obfuscation(Feature:="renaming", ApplyToMembers:=True, Exclude:=True, StripAfterObfuscation:=False)>
   Public Class PostBackupActions

      Public Property actionToTake As String = String.Empty
      Public Property moveBackupsToFolder As String = String.Empty
      Public Property maintainMaximumBackupFolderSize As Boolean = False
      ''' <summary>
      ''' Size limit in megabytes, read alongside the flag above; it defaults to 0 while the flag
      ''' defaults to False.
      ''' </summary>
      Public Property maximumBackupFolderSizeMb As Integer = 0

    End Class

   <System.Serializable()>
   <System.Reflection.Obfuscation(Feature:="renaming", ApplyToMembers:=True, Exclude:=True, StripAfterObfuscation:=False)>
   Public Class AutoBackupMonitorRequestMessage
      Inherits BasicRequestMessage

      Sub New()
         MyBase.New()

         ' Set after MyBase.New so it replaces whatever the base constructor assigns.
         messageType = AdvantageCommonCode.ServerCommunication.MessageTypes.AUTO_BACKUP_MONITOR
      End Sub

      Public Property version As Integer = 1

      Public Property command As String

      ''' <summary>
      ''' These fields have no initializer, so the list and actions stay Nothing until a caller
      ''' assigns them.
      ''' </summary>
      Public usersToBeNotified As List(Of UserToBeNotified)
      Public sendNotifications As Boolean
      Public thePostBackupActions As PostBackupActions

    End Class

   <System.Serializable()>
   <System.Reflection.Obfuscation(Feature:="renaming", ApplyToMembers:=True, Exclude:=True, StripAfterObfuscation:=False)>
   Public Class AutoBackupMonitorMessage

      Public usersToBeNotified As List(Of UserToBeNotified) = Nothing
      Public sendNotifications As Boolean = False
      Public thePostBackupActions As PostBackupActions = Nothing
      ''' <summary>
      ''' With these defaults a new message reads as failed with no error text until both are set.
      ''' </summary>
      Public operationSucceeded As Boolean = False
      Public errorMessage As String = Nothing

    End Class

   <System.Serializable()>
   <System.Reflection.Obfuscation(Feature:="renaming", ApplyToMembers:=True, Exclude:=True, StripAfterObfuscation:=False)>
   Public Class UserToBeNotified
        Public Property id As Integer
        Public Property userId As Integer
        Public Property name As String
        Public Property emailAddress As String
        Public Property ccUser As Boolean

      ''' <summary>
      ''' Linear scan that exits at the first matching userId, so with userIds 3 and 7 and a search
      ''' for 7 it returns True on the second entry; an empty list gives False, and a Nothing list
      ''' throws in For Each.
      ''' </summary>
      Friend Shared Function notificationListContainsUserId(usersToBeNotified As List(Of UserToBeNotified), userId As Integer) As Boolean
         Dim returnValue As Boolean = False

         For Each aUserToBeNotified As UserToBeNotified In usersToBeNotified
            If aUserToBeNotified.userId = userId Then
               returnValue = True
               Exit For
            End If
         Next

         Return returnValue
      End Function
   End Class

End Module
