''' <summary>
''' Defines an exception that carries only a message, and a generic holder that pairs a list with a
''' Boolean flag. The holder starts with no list and the flag false, and callers read or replace
''' both through accessors.
''' </summary>
Public NotInheritable Class AppException
    Inherits Exception

    Sub New(message As String)
        MyBase.New(message)
    End Sub

End Class

Friend NotInheritable Class ListHolder(Of T)

    Private _items As List(Of T)
    Private _flag As Boolean

    Public Sub New()
        SetItems(Nothing)
        SetFlag(False)
    End Sub

    Friend Function GetItems() As List(Of T)
        Return _items
    End Function

    Friend Sub SetItems(items As List(Of T))
        _items = items
    End Sub

    Friend Function GetFlag() As Boolean
        Return _flag
    End Function

    Friend Sub SetFlag(flag As Boolean)
        _flag = flag
    End Sub

End Class
