''' <summary>
''' Serializable request holding a message type, licence and company IDs and a CompanyTO; version is
''' 1 unless set.
''' </summary>
<Serializable()> _
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)> _
Public Class SupportCompanyWebRequest
    Property version As Integer = 1
    Property messageType As String
    Property licenceId As Integer
    Property companyId As Integer
    Property theCompany As CompanyTO

End Class
