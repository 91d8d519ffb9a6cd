''' <summary>
''' A small window with a progress bar, shown while an update downloads.
''' </summary>
Public Class FrmProgress
    Inherits AdvantageControls.FrmAdvantageBaseForm

    Private ReadOnly progress As New ProgressBar With {.Dock = DockStyle.Fill, .Minimum = 0, .Maximum = 100}

    Public Sub New()
        Text = "Downloading..."
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(360, 40)
        ControlBox = False
        Controls.Add(progress)
    End Sub

    Public Function GetProgressBar() As ProgressBar
        Return progress
    End Function

    ''' <summary>Sets the bar to a percentage; values outside 0 to 100 are held at the ends.</summary>
    Public Sub UpdateProgress(ByVal percentage As Integer)
        progress.Value = Math.Max(0, Math.Min(100, percentage))
        Application.DoEvents()
    End Sub

    Public Sub HideProgress()
        Hide()
    End Sub
End Class
