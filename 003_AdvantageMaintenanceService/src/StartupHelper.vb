Friend Module StartupHelper

    ''' <summary>
    ''' Rereads the stored settings, so a value changed since the start is seen. Before any settings
    ''' are loaded there is nothing to reread.
    ''' </summary>
    Friend Sub ReloadSettings(companyId As Integer)
        Try
            AdvantageCommonCode.Settings.updateSettings(String.Empty)
        Catch ex As NullReferenceException
        End Try
    End Sub

End Module
