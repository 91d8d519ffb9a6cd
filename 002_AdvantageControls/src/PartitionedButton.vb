''' <summary>
''' A flat button that draws its texts in columns of the given widths.
''' </summary>
Public Class PartitionedButton
    Inherits Button

    Public Property PartitionWidths As Integer()
    Public Property MultiText As String()

    Protected Overrides Sub OnPaint(pevent As PaintEventArgs)
        MyBase.OnPaint(pevent)
        ' Without texts only the base button is drawn.
        If MultiText Is Nothing Then Return
        Dim left As Integer = Padding.Left
        For i As Integer = 0 To MultiText.Length - 1
            ' A column with no width of its own takes the rest of the button: with Width 200 and
            ' widths {50}, text 2 spans 50 to 200 and text 3 gets width 0.
            Dim width As Integer = If(PartitionWidths IsNot Nothing AndAlso i < PartitionWidths.Length, PartitionWidths(i), Me.Width - left)
            Dim cell As New Rectangle(left, 0, width, Height)
            TextRenderer.DrawText(pevent.Graphics, MultiText(i), Font, cell, ForeColor, TextFormatFlags.Left Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
            left += width
        Next
    End Sub
End Class
