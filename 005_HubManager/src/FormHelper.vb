Imports AdvantageCommonCode
Imports Newtonsoft.Json

Friend Module FormHelper

    Private _currentMapping As Dictionary(Of String, String) = Nothing

    ''' <summary>
    ''' Edits the mapping of one import in its own window; on OK the edited mapping replaces it and
    ''' all mappings are saved to the setting the mapping screen loads them from.
    ''' </summary>
    Friend Sub OpenMappingSettings(ByVal mapHow As Dictionary(Of String, Dictionary(Of String, String)), ByVal importName As String, ByVal preferNumeric As Boolean)
        If Not mapHow.TryGetValue(importName, _currentMapping) Then _currentMapping = New Dictionary(Of String, String)

        Using form As New FrmTransactionImporterMappingSettingsForSingleField
            form.SetTitle(importName)
            form.SetUppercaseValues(preferNumeric)
            form.LoadMappings(_currentMapping)
            If form.ShowDialog() = DialogResult.OK Then
                mapHow(importName) = form.GetMappings()
                Settings.setValue(ResourceStrings.GetString(-95964687), JsonConvert.SerializeObject(mapHow, AppState.JsonSettings))
                Settings.saveSettings()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The reset mapping of the import being edited: each expected header matched to the field of
    ''' the same name.
    ''' </summary>
    Friend Function GetMatchFieldMapping() As Dictionary(Of String, String)
        Return _currentMapping.Keys.ToDictionary(Function(k) k, Function(k) k)
    End Function

End Module
