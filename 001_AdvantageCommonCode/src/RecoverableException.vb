Imports System.Reflection
Imports System.Security.Permissions

''' <summary>
''' SageAccountsAlreadyLoggedInException and SageAccountsExclusiveModeException derive from this
''' class, which adds no state beyond Exception.
''' </summary>
<Serializable()> _
<Global.System.Reflection.Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False)> _
Public Class RecoverableException
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    ''' <summary>
    ''' Passing an empty string leaves Message empty instead of the runtime's default text.
    ''' </summary>
    Public Sub New()
        MyBase.New(String.Empty)
    End Sub
End Class
