''' <summary>
''' Parameterless exception adding nothing to Exception; callers can tell it only by its type.
''' </summary>
Public Class ColumnNotMatchedException
    Inherits Exception

    Public Sub New()
        MyBase.New()
    End Sub
End Class
