''' <summary>
''' A transfer object that links a product id to a company Guid, with its own integer id.
''' </summary>
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)> _
<Serializable()> _
Public Class ProductCompanyTO
    Inherits TransferObject

#Region "Constructor"


#End Region

#Region "Class Properties"

    Public Property id As Int32

    Public Property product_id As Int32

    Public Property company_id As Guid

#End Region

End Class
