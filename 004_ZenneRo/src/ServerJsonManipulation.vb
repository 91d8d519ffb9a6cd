' Defines the serializable message shapes passed between server and client: a base request with
' version, command, message type and user id; a server request that adds licence, user, setting,
' email, service, task and table fields; and a response that reports success, a message, a date
' and server state. Clients fill a request, and the server answers with a ResponseMessage. The
' module and the base request are exposed to COM with dual interfaces.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports AdvantageCommonCode

<ClassInterface(ClassInterfaceType.AutoDual)>
<ComVisible(True)>
Public Module ServerJsonManipulation
    '
    'Implement a base set of classes used by both the server and client code for command and response
    '
    <Serializable>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    <Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    <ComVisible(True)>
    Public Class BasicRequestMessage
        ''' <summary>
        ''' Defaults to 3, so every new request carries 3 unless it is overwritten;
        ''' ResponseMessage.version has no default and starts at 0.
        ''' </summary>
        Public Property version As Integer = 3
        Public command As String
        Public messageType As Integer
        Public userId As Integer
    End Class

    <Serializable>
    <Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class ResponseMessage
        Public Property version As Integer
        Public Property operationSucceeded As Boolean
        Public Property message As String
        Public Property returnedDate As Date
        '
        ' Operational state of the server
        '
        Public Property isBackgroundServiceRunning As Boolean
        Public Property isFollowOnTaskSetToRun As Boolean
        ''' <summary>
        ''' With these two defaults, a response whose fields are never filled reports the caller as
        ''' too old and not allowed.
        ''' </summary>
        Public Property callerApplicationTooOld As Boolean = True
        Public Property callerVersionAllowed As Boolean = False
        Public Property serverVersionMajor As Integer = 0
        Public Property serverVersionMinor As Integer = 0
        Public Property companyNumber As Integer = 0

        ''' <summary>
        ''' Sets message to an empty string rather than Nothing, so readers can use it without a
        ''' null check; operationSucceeded already defaults to False.
        ''' </summary>
        Public Sub New()
            operationSucceeded = False
            message = String.Empty
        End Sub
    End Class

    <Serializable()>
    <Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class ServerRequestMessage
        Inherits BasicRequestMessage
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
    End Class
End Module
