''' <summary>
''' Identifies one resource by id, reference and name, with a payroll reference typed as Integer
''' rather than String.
''' </summary>
<Serializable()>
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)>
Public Class CreateTimesheetResource
    Public Property id As Integer
    Public Property reference As String
    Public Property payrollReference As Integer
    Public Property name As String

End Class
