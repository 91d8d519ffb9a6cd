''' <summary>
''' Dialog that takes a number typed twice and closes on OK only when CodeVerifier.IsMatch accepts
''' both entries, recording the outcome in _wasCancelled.
''' </summary>
Public Class FrmRegisterSdo

    ''' <summary>
    ''' Starts True, so closing the form any way other than an accepted OK leaves it reading as
    ''' cancelled.
    ''' </summary>
    Friend _wasCancelled As Boolean = True

    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        _wasCancelled = True
        Me.Close()
    End Sub

    Private Sub OkButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OkButton.Click
        Dim strEntered As String = SdoNumberBox.Text
        Dim strConfirm As String = CodeBox.Text
        ' On a mismatch the form stays open so the entries can be corrected.
        If CodeVerifier.IsMatch(strEntered, strConfirm) Then
            _wasCancelled = False
            Me.Close()
        Else
            MessageBox.Show("The SDO and Confirm SDO numbers must be the same.", "SDO's dot not match", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

End Class
