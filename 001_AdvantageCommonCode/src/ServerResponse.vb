' Tracks one pending reply: send creates it with the expected channel and waits on its event, and
' HandleIncomingData fills the message, error fields and requestSentOK, then signals the event
' when the final chunk arrives.
Imports System.Threading
Imports System.Runtime.InteropServices

Partial Public Module ServerCommunication
    <Serializable, ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True), Reflection.Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Public Class ServerResponse
        Public Sub New(ByVal responseChannel As Integer)
            requestSentOK = False
            expectedResponseChannel = responseChannel
            responseReceived = False
            message = Nothing
            errorOccurred = False
            errorMessage = String.Empty
            ' Created signalled, so send must Reset it before waiting; as an AutoResetEvent, it
            ' clears itself again after one successful WaitOne.
            responseReceivedEvent = New AutoResetEvent(True)
        End Sub
        Friend responseReceivedEvent As AutoResetEvent
        Public Property requestSentOK As Boolean
        Public Property expectedResponseChannel As Integer
        Public Property responseReceived As Boolean
        ''' <summary>
        ''' Holds a ResponseMessage for channel-1 replies and the accumulated String text for other
        ''' channels.
        ''' </summary>
        Public Property message As Object
        Public Property errorOccurred As Boolean
        Public Property errorMessage As String
    End Class
End Module
