''' <summary>
''' Wraps one integer index behind get and set methods. The private parameterless constructor makes
''' outside callers supply an index.
''' </summary>
Friend NotInheritable Class IndexHolder

    Private _index As Integer

    Private Sub New()
        SetIndex(0)
    End Sub

    Friend Sub New(ByVal index As Integer)
        SetIndex(0)
        SetIndex(index)
    End Sub

    Friend Function GetIndex() As Integer
        Return _index
    End Function

    Friend Sub SetIndex(ByVal passedValue As Integer)
        _index = passedValue
    End Sub

End Class
