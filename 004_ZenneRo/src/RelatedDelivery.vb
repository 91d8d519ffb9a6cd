' Links a purchase order, by id and version counter, to a delivery number, delivery id and
' delivery line, with the quantity invoiced.
Imports System.Reflection

<Serializable>
<Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False)>
Public Class RelatedDelivery

    Public Property poId As Integer

    Public versionCounter As Integer

    Public Property deliveryNumber As Integer
    Public Property deliveryId As String
    Public Property deliveryLineNumber As Integer
    Public Property qtyInvoiced As Decimal

End Class
