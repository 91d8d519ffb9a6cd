''' <summary>
''' Marked serializable but declares no members, so an instance carries no data.
''' </summary>
<Serializable()> <Reflection.Obfuscation(Feature:="renaming", ApplyToMembers:=True, Exclude:=True, StripAfterObfuscation:=False)>
Public Class TransferObject

End Class
