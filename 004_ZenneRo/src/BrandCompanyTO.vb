''' <summary>
''' Serializable TransferObject that links an integer brand_id to a Guid company_id under its own
''' integer id.
''' </summary>
<System.Serializable()>
<Global.System.Reflection.Obfuscation(Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False, Exclude:=True)>
Public Class BrandCompanyTO
    Inherits TransferObject

#Region "Properties"
    Public Property id As Integer
    Public Property brand_id As Integer
    Public Property company_id As Guid
#End Region

End Class
