''' <summary>
''' Holds an enabled flag and a status text behind Friend getter and setter pairs. The constructor
''' goes through those setters, so a new instance starts disabled with a Nothing status.
''' </summary>
Friend NotInheritable Class ServiceState

    Public Sub New()
        SetEnabled(False)
        SetStatusText(Nothing)
    End Sub

    Friend Function GetEnabled() As Boolean
        Return _enabled
    End Function

    Friend Sub SetEnabled(ByVal value As Boolean)
        _enabled = value
    End Sub

    Friend Function GetStatusText() As String
        Return _statusText
    End Function

    Friend Sub SetStatusText(ByVal value As String)
        _statusText = value
    End Sub

    Private _enabled As Boolean
    Private _statusText As String
End Class
