''' <summary>
''' Passes the framework's initialization state straight to the base custom sub-entity and adds no
''' behavior.
''' </summary>
Public NotInheritable Class ExtendedSubEntity
    Inherits Act.Framework.CustomEntities.CustomSubEntity

    Public Sub New(state As Act.Framework.CustomEntities.CustomSubEntity.CustomSubEntityInitializationState)
        MyBase.New(state)
    End Sub
End Class
