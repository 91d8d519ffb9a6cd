''' <summary>
''' Button with standard click and double-click styles enabled, so DoubleClick can fire.
''' </summary>
Public Class DoubleClickButton
    Inherits Button

    Public Sub New()
        SetStyle(ControlStyles.StandardClick Or ControlStyles.StandardDoubleClick, True)
    End Sub

End Class
