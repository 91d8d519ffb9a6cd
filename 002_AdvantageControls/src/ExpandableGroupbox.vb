''' <summary>
''' A group box whose caption can be clicked to show or hide its contents.
''' </summary>
Public Class ExpandableGroupbox
    Inherits GroupBox

    Private Const CollapsedHeight As Integer = 24
    Private expandedHeight As Integer
    Private isExpanded As Boolean = True

    Public Property Caption As String
        Get
            Return Text
        End Get
        Set(value As String)
            Text = value
        End Set
    End Property

    ''' <summary>
    ''' Collapses an expanded group to its caption, or expands a collapsed one to the height it had.
    ''' </summary>
    Public Sub doExpandContract()
        If isExpanded Then
            expandedHeight = Height
            Height = CollapsedHeight
        Else
            Height = expandedHeight
        End If
        isExpanded = Not isExpanded
    End Sub

    Protected Overrides Sub OnClick(e As EventArgs)
        MyBase.OnClick(e)
        doExpandContract()
    End Sub
End Class
