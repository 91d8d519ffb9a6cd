''' <summary>
''' A TableLayoutPanel with no AutoScroll on focus functionality. Use this if you would like to prevent controls from moving during partner pulls.
''' </summary>
Public Class AdvantageTableLayoutPanel
    Inherits TableLayoutPanel

    ''' <summary>
    ''' Creates a new AdvantageTableLayoutPanel
    ''' </summary>
    Public Sub New()
        ' Focus changes inside this panel never scroll it: ScrollToControl returns the current
        ' AutoScrollPosition. Child controls stay where they are unless the user or code scrolls
        ' explicitly.
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' There is no autoscroll
    ''' </summary>
    Protected Overrides Function ScrollToControl(activeControl As System.Windows.Forms.Control) As System.Drawing.Point

        ' Returning the AutoScrollPosition causes this control to maintain
        ' whatever the autoscroll position already is. The side effect is that
        ' the control won't scroll into view automatically which is the whole problem
        ' we are trying to solve here.
        Return Me.AutoScrollPosition

    End Function
End Class
