' Exception with an optional message; getMatchedColumn throws it when no matched column has the
' requested type.
Imports System.Reflection

<Serializable(), Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
Public Class FatalException
    Inherits Exception

    Public Sub New()

    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
