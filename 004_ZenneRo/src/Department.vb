''' <summary>
''' Holds one department's count, description, index and references as serializable properties. They
''' are filled either by the caller after the empty constructor or by the Friend constructor from a
''' late-bound source object.
''' </summary>
<Serializable>
<Reflection.Obfuscation(ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False, Exclude:=True)>
Public Class Department

    Public Sub New()

    End Sub

    Friend Sub New(ByVal sdoCompany)

        count = CallByName(sdoCompany, StringResolver.GetString(-54282416), CallType.Get)
        description = CallByName(sdoCompany, StringResolver.GetString(-54282420), CallType.Get)
        index = CallByName(sdoCompany, StringResolver.GetString(-54282306), CallType.Get)
        instanceReference = CallByName(sdoCompany, StringResolver.GetString(-54282326), CallType.Get)
        ' Uses the same name key as Deduction's reference but converts the result to String rather
        ' than Long.
        reference = CallByName(sdoCompany, StringResolver.GetString(-54282350), CallType.Get)

    End Sub

    Public Property count As Integer
    Public Property description As String
    Public Property index As Integer
    Public Property instanceReference As Integer
    Public Property reference As String

End Class
