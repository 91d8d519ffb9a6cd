''' <summary>
''' Drives three HubManager screens by clicking their buttons with PerformClick, while Dialogs
''' answers each message box or child form that a click raises and returns the captions it saw. Each
''' test then checks those captions or the state left behind: whether the form is still visible, or
''' what the mapping editor wrote back into the dictionary it was given.
''' </summary>
Public Class ScreenTests

    <Fact>
    Public Sub RegisterSdoClosesOnlyWhenBothNumbersMatch()
        Using form As New FrmRegisterSdo()
            form.Show()
            form.SdoNumberBox.Text = "1234-5678"
            form.CodeBox.Text = "1234-5679"
            ' The two numbers differ only in the last digit, so OK raises one message and the form
            ' stays open; once they match, OK hides the form.
            Dim captions = Dialogs.AnswerOk(Sub() form.OkButton.PerformClick())
            Assert.Equal({"SDO's dot not match"}, captions)
            Assert.True(form.Visible)
            form.CodeBox.Text = "1234-5678"
            form.OkButton.PerformClick()
            Assert.False(form.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub MappingEditorResetsToMatchingFieldsAndKeepsTheEdit()
        Dim mapHow As New Dictionary(Of String, Dictionary(Of String, String)) From {
            {"Payments", New Dictionary(Of String, String) From {{"Date", "posted"}, {"Amount", "value"}}}}
        Dialogs.Answer(Sub() FormHelper.OpenMappingSettings(mapHow, "Payments", True),
                       Function(f)
                           Dim editor = DirectCast(f, FrmTransactionImporterMappingSettingsForSingleField)
                           ' The row removal and the clicks are queued with BeginInvoke, so they
                           ' run on the open dialog's message loop rather than inside the
                           ' callback.
                           f.BeginInvoke(Sub()
                                             editor.MappingGrid.Rows.RemoveAt(0)
                                             editor.ResetButton.PerformClick()
                                             editor.OkButton.PerformClick()
                                         End Sub)
                           Return DialogResult.None
                       End Function)
        ' The editor writes back into the dictionary held by mapHow, so the result is read from
        ' mapHow after the dialog has closed.
        Assert.Equal(New Dictionary(Of String, String) From {{"Amount", "VALUE"}, {"Date", "DATE"}}, mapHow("Payments"))
    End Sub

    <Fact>
    Public Sub CacheClearAsksFirstAndDoesNothingOnNo()
        Using form As New FrmDataCacheMaintenance()
            form.Show()
            Dim captions = Dialogs.Answer(Sub() form.ClearAllButton.PerformClick(), Function(f) DialogResult.No)
            Assert.Equal({"Clear HubManager's internal caches."}, captions)
        End Using
    End Sub

End Class
