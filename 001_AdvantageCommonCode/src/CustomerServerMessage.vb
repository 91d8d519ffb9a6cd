' A COM-visible wrapper that sends a customer request through ServerMessage(Of
' TransportClasses.CustomerMessage) and returns the reply deserialized into a CustomerMessage.
Imports System.Runtime.InteropServices

Partial Public Module ServerCommunication
    <Serializable, ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True), Reflection.Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Public Class CustomerServerMessage
        Private theServerMessage As AdvantageCommonCode.ServerCommunication.ServerMessage(Of TransportClasses.CustomerMessage) = Nothing

        Public Sub New(ByVal messageToSend As Object)
            ' Uses the one-argument ServerMessage constructor, so the request and the reply both
            ' go on channel 6 and a reply is awaited.
            theServerMessage = New ServerMessage(Of TransportClasses.CustomerMessage)(messageToSend)
        End Sub

        <ComVisible(True)>
        Public Function sendWithErrorHandler(ByVal showErrorMessages As Boolean) As TransportClasses.CustomerMessage
            Return theServerMessage.sendWithErrorHandler(showErrorMessages)
        End Function

        ''' <summary>
        ''' Leaves theServerMessage as Nothing, so sendWithErrorHandler needs an instance built with
        ''' the message constructor.
        ''' </summary>
        Public Sub New()
        End Sub

    End Class
End Module
