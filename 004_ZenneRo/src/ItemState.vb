''' <summary>
''' Generic holder that pairs a list of T with a Boolean flag. Both start unset, as Nothing and
''' False, and are read and written only through Friend get/set methods.
''' </summary>
Friend NotInheritable Class ItemState(Of T)
    Private dataItems As List(Of T)

    Dim complete As Boolean

    Public Sub New()
        SetItems(Nothing)

        SetActive(False)
    End Sub


    Friend Function GetItems() As List(Of T)
        Return dataItems
    End Function

    Friend Sub SetItems(ByVal value As List(Of T))
        dataItems = value
    End Sub

    Friend Function GetActive() As Boolean
        Return complete
    End Function

    Friend Sub SetActive(value As Boolean)
        complete = value
    End Sub
End Class
