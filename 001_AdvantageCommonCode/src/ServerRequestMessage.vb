' Declares the request and response shapes exchanged with the server as JSON: send serializes
' request objects with Json.NET and HandleIncomingData deserializes channel-1 replies into
' ResponseMessage. Initial values matter, because Json.NET leaves a property at its initialized
' value when the reply omits it.
Imports System.Reflection
Imports System.Runtime.InteropServices

Partial Public Module ServerCommunication
    ''' <summary>
    ''' Members take the values 0 to 7 in declaration order, from NONE_PROVIDED to DATA_SAVE, so
    ''' inserting a member renumbers the ones after it.
    ''' </summary>
    Public Enum MessageTypes
        NONE_PROVIDED
        CUSTOMER
        DEBT_CHASER
        AUTO_BACKUP_MONITOR
        BULK_INVOICING
        DATA_LOAD
        GENERAL
        DATA_SAVE
    End Enum

    <Serializable, ComVisible(True), ClassInterface(ClassInterfaceType.AutoDual), Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Public Class BasicRequestMessage

        Public Property version As Integer
        Public command As String
        Public messageType As Integer
        Public userId As Integer
        Public Sub New()
            ' Every request carries version 3 unless the caller changes it.
            version = 3
        End Sub
    End Class

    <Serializable, ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True), Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Public Class ServerRequestMessage
        Inherits BasicRequestMessage

        ''' <summary>
        ''' Handshake fills this with the encrypted licence message, or leaves it empty when no
        ''' licensed user is known.
        ''' </summary>
        Public licence As String
        Public user As Licencing.User
        Public callerApplicationVersion As String
        Public settingName As String
        Public settingStringValue As String
        Public settingDateValue As Date
        Public emailAddress As String
        Public backgroundServiceName As String
        Public taskName As String
        Public table As String
        Public document As TransportClasses.AttachedDocument = Nothing
        Public fileContent As Byte() = Nothing

    End Class

    <Serializable, Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Public Class BasicResponseMessage
        Public operationSucceeded As Boolean
        Public message As String
        Public Sub New()
            operationSucceeded = False
            message = Nothing
        End Sub
    End Class

    <Serializable(), ComVisible(True), ClassInterface(ClassInterfaceType.AutoDual), Reflection.Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Public Class ResponseMessage

        Public Property version As Integer
        Public Property operationSucceeded As Boolean
        Public Property message As String
        Public Property returnedDate As Date
        Public Property isBackgroundServiceRunning As Boolean
        Public Property isFollowOnTaskSetToRun As Boolean
        Public Property callerApplicationTooOld As Boolean = True
        ''' <summary>
        ''' A reply that omits this field keeps False, which makes Handshake treat the caller
        ''' version as not allowed.
        ''' </summary>
        Public Property callerVersionAllowed As Boolean = False
        ''' <summary>
        ''' If the reply omits this field it stays 0, so a caller version such as 1.0.0 counts as
        ''' newer than the server in isNewServerVersionTooNew.
        ''' </summary>
        Public Property serverVersionMajor As Integer = 0
        Public Property serverVersionMinor As Integer = 0
        ''' <summary>
        ''' Handshake copies this into ConnectionInformation, which reaches the caller of
        ''' ConnectWithProgress.
        ''' </summary>
        Public Property companyNumber As Integer = 0
        Public Property serverFilename As String = Nothing


        Public Sub New()
            operationSucceeded = False
            message = String.Empty
        End Sub
    End Class

End Module
