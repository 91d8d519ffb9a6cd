''' <summary>
''' A recoverable error type. Handlers that catch RecoverableException also catch this one.
''' </summary>
<System.Serializable()>
<System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
Public Class DataCacheUpdateNeededException
    Inherits RecoverableException

    ''' <summary>
    ''' Create exception with a message
    ''' </summary>
    ''' <param name="message">A string containing the error message</param>
    ''' <remarks></remarks>
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    ''' <summary>
    ''' Constructs an exception that contains no message and no inner exeption
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' Passes String.Empty as the message, because no message was supplied.
        MyBase.New(String.Empty)
    End Sub

End Class
