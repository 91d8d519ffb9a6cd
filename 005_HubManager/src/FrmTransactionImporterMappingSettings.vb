' Loads a saved JSON setting into a two-level string map when the form opens, then lets each of
' ten row buttons open a mapping editor on one named section of it. Every button hands
' `FormHelper.OpenMappingSettings` the same `_mapHow` instance, together with a section key taken
' from `ResourceStrings` and a Boolean flag. The map is shared across all sections for as long as
' this form instance is open.
Imports Newtonsoft.Json
Public Class FrmTransactionImporterMappingSettings
    ''' <summary>
    ''' Outer keys are the section names supplied by the buttons; each inner dictionary holds
    ''' string-to-string pairs. Stays Nothing until `Form_Load` runs, after which it is never
    ''' Nothing.
    ''' </summary>
    Private _mapHow As Dictionary(Of String, Dictionary(Of String, String)) = Nothing
    Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Runs once before the form is first shown, so the map exists before any button can be
    ''' clicked.
    ''' </summary>
    Private Sub Form_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Try
            ' Any exception while reading or parsing the saved setting is caught below. An empty or
            ' missing setting, for which the deserializer returns Nothing, also leaves an empty map.
            _mapHow = JsonConvert.DeserializeObject(Of Dictionary(Of String, Dictionary(Of String, String)))(
                AdvantageCommonCode.Settings.getValue(ResourceStrings.GetString(-95964687)),
                AppState.JsonSettings
            )
            ' The deserializer also returns Nothing for JSON whose content is the literal null,
            ' not only for blank input; this guard covers both cases.
            If _mapHow Is Nothing Then _mapHow = New Dictionary(Of String, Dictionary(Of String, String))
        Catch ex As Exception
            _mapHow = New Dictionary(Of String, Dictionary(Of String, String))
        End Try

    End Sub

    Private Sub btnImportPropertyLocations_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Row1Button.Click
        ' The last argument is True only for rows 2, 8 and 9, and False for the other seven rows;
        ' `FormHelper` decides what it changes.
        FormHelper.OpenMappingSettings(_mapHow, ResourceStrings.GetString(-95964697), False)
    End Sub
    Private Sub btnPaymentTransaction_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Row2Button.Click
        FormHelper.OpenMappingSettings(_mapHow, ResourceStrings.GetString(-95964713), True)
    End Sub
    Private Sub btnImportReservations_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Row3Button.Click
        FormHelper.OpenMappingSettings(_mapHow, ResourceStrings.GetString(-95964727), False)
    End Sub
    Private Sub btnAutomations_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Row4Button.Click
        FormHelper.OpenMappingSettings(_mapHow, ResourceStrings.GetString(-95964740), False)
    End Sub
    Private Sub btnReservationStay_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Row5Button.Click
        FormHelper.OpenMappingSettings(_mapHow, ResourceStrings.GetString(-95976439), False)
    End Sub
    Private Sub btnLocations_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Row6Button.Click
        FormHelper.OpenMappingSettings(_mapHow, ResourceStrings.GetString(-95964755), False)
    End Sub
    Private Sub btnContactCard_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Row7Button.Click
        FormHelper.OpenMappingSettings(_mapHow, ResourceStrings.GetString(-95964774), False)
    End Sub
    Private Sub btnImportAllUnAuthorizeTransactions_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Row8Button.Click
        FormHelper.OpenMappingSettings(_mapHow, ResourceStrings.GetString(-96009725), True)
    End Sub
    Private Sub btnAdvImportReservations_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Row9Button.Click
        FormHelper.OpenMappingSettings(_mapHow, ResourceStrings.GetString(-95964791), True)
    End Sub
    Private Sub btnImportPropertyDetails_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Row10Button.Click
        FormHelper.OpenMappingSettings(_mapHow, ResourceStrings.GetString(-95965063), False)
    End Sub
    ''' <summary>
    ''' Only closes the form, so the in-memory map goes with this instance.
    ''' </summary>
    Private Sub ButtonThemeClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonThemeClose.Click
        Me.Close()
    End Sub
End Class
