''' <summary>
''' Shows an error text, prefixed with "Error: " by ShowAddress, and reports which of three buttons
''' closed the form. Each click handler sets DialogResult to Cancel, Retry or OK before Close, so
''' the caller can read the choice.
''' </summary>
Public Class FrmValidateEmailAddress

    Friend Sub ShowAddress(ByVal JSonError As String)
        AddressLabel.Text = "Error: " + JSonError
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As EventArgs) Handles CancelButton.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub RetryButton_Click(sender As Object, e As EventArgs) Handles RetryButton.Click
        DialogResult = Windows.Forms.DialogResult.Retry
        Me.Close()
    End Sub

    Private Sub OkButton_Click(sender As Object, e As EventArgs) Handles OkButton.Click
        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

End Class
