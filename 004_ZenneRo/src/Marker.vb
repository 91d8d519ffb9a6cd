''' <summary>
''' Declares an empty sealed class with no members.
''' </summary>
Friend NotInheritable Class Marker
End Class
