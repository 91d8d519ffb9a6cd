''' <summary>
''' Serializable transfer object for a company: its ids, name, reference and value, with contact and
''' support-contract lists that start as Nothing.
''' </summary>
<Serializable(), System.Reflection.Obfuscation(Exclude:=True, Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False)>
Public Class CompanyTO
    Public Property actId As String
    Public Property name As String
    Public Property asReference As String
    Public Property customerValue As String
    Public Property contacts As List(Of ContactTO) = Nothing
    Public Property supportContracts As List(Of SupportContractTO) = Nothing
End Class
