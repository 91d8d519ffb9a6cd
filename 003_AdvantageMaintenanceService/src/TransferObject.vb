''' <summary>
''' An empty serializable class with no members, so instances carry no data.
''' </summary>
<Serializable()>
<System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
Public Class TransferObject

End Class
