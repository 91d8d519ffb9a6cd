Public Class AdvantageHeaderPanel
    Inherits Panel

    Private logoBox As PictureBox

    ''' <summary>
    ''' Creates a new AdvantageHeader panel to add to a form. The Advantage logo will automatically be placed in the top right hand corner
    ''' </summary>
    Public Sub New()
        MyBase.New()
        logoBox = New PictureBox
        logoBox.Image = CType(ImageResources.GetResourceManager().GetObject("AdvantageLogo"), Image)
        logoBox.Dock = Windows.Forms.DockStyle.Right
        logoBox.MinimumSize = New Size(120, 63)
        logoBox.Padding = New Padding(8)

        Me.BackColor = Color.White
        Me.Dock = DockStyle.Top
        Me.MinimumSize = logoBox.Size
        Me.Height = 80

        Me.Controls.Add(logoBox)

    End Sub

End Class
