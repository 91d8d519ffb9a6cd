' Defines the exceptions the connection code throws and the channel constants shared by request
' messages. Constructing a ServerCommunicationException stops the shared TCP client, and
' CallerTooNewException and CallerTooOldException inherit that behaviour, while
' ServerVersionMismatchException does not.
Imports System.Runtime.InteropServices

Partial Public Module ServerCommunication
    <Serializable, ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True), Reflection.Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Public Class ServerVersionMismatchException : Inherits System.Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    <Serializable(), ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True), Reflection.Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Public Class ServerCommunicationException : Inherits System.Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)

            ' This runs for either subclass as well, even if the exception is never thrown; send
            ' later reopens the stopped client rather than failing.
            If theTcpClient IsNot Nothing Then
                theTcpClient.StopRunning()
            End If
        End Sub
    End Class

    <Serializable(), ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True), Reflection.Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Public Class CallerTooNewException : Inherits ServerCommunicationException
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    <Serializable(), ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True), Reflection.Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Public Class CallerTooOldException : Inherits ServerCommunicationException
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>
    ''' The channel of a message whose reply comes back as JSON text, as ServerMessage's default
    ''' channel does; channel 1 is kept for the handshake's ResponseMessage.
    ''' </summary>
    Public Enum ServerMessageVersion
        ''' <summary>
        ''' The value 6 equals defaultResponseChannel in ServerMessage(Of T), so the two must change
        ''' together.
        ''' </summary>
        ServerMessageVersion1 = 6
    End Enum

    ''' <summary>The channel the maintenance service sends its licence requests on.</summary>
    Public NotInheritable Class ServerMessage
        ''' <summary>
        ''' This non-generic ServerMessage is a separate type from ServerMessage(Of T), and its
        ''' constant resolves to 6.
        ''' </summary>
        Public Const releaseLicenceServer As Integer = ServerMessageVersion.ServerMessageVersion1
    End Class

End Module
