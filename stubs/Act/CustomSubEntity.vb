' Stand-in for the Act! CRM framework (a host program, not served by any package registry): the
' base class of custom sub-entity records, which ExtendedSubEntity extends.
Namespace Framework.CustomEntities

    Public Class CustomSubEntity

        ''' <summary>What the framework hands a sub-entity when it creates one.</summary>
        Public Class CustomSubEntityInitializationState
        End Class

        Private ReadOnly _state As CustomSubEntityInitializationState

        Protected Sub New(state As CustomSubEntityInitializationState)
            _state = state
        End Sub

    End Class

End Namespace
