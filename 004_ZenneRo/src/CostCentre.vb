''' <summary>
''' Serializable cost-centre record, filled either by hand or by copying properties from a
''' late-bound object.
''' </summary>
<Serializable(), System.Reflection.Obfuscation(Exclude:=True, Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False)>
Public Class CostCentre

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Each property is read late-bound, so an object lacking any of the five members fails at run
    ''' time.
    ''' </summary>
    Friend Sub New(sdoCompany As Object)

        Dim sdoCstCtr As Object

        sdoCstCtr = sdoCompany

        count = sdoCstCtr.Count
        description = sdoCstCtr.Description
        index = sdoCstCtr.Index
        instanceReference = sdoCstCtr.InstanceReference
        reference = sdoCstCtr.Reference

        'perform clear-up actions
        sdoCstCtr = Nothing
    End Sub
    Public Property count() As Integer
    Public Property description() As String
    Public Property index() As Integer
    Public Property instanceReference() As Integer
    Public Property reference() As String 'CC1, CC2 etc
End Class
