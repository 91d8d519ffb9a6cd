''' <summary>
''' Product record holding an integer id, a code and a name.
''' </summary>
<System.Serializable()>
<Global.System.Reflection.Obfuscation(Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False, Exclude:=True)>
Public Class ProductTO
    Inherits TransferObject

#Region "Properties"
    Public Property id As Integer
    Public Property code As String
    Public Property name As String
#End Region

End Class
