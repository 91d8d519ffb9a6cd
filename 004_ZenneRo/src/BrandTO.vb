''' <summary>
''' Serializable TransferObject holding an integer id and a name string for one brand.
''' </summary>
<System.Serializable()>
<Global.System.Reflection.Obfuscation(Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False, Exclude:=True)>
Public Class BrandTO
    Inherits TransferObject

#Region "Properties"
    Public Property id As Integer
    Public Property name As String
#End Region

End Class
