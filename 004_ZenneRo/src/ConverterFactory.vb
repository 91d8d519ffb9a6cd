Imports TuesPechkin

Public NotInheritable Class ConverterFactory
    ''' <summary>
    ''' Each call returns a new thread-safe converter whose toolset is deployed into a temporary
    ''' folder.
    ''' </summary>
    Friend Shared Function CreateConverter() As IConverter
        Return New ThreadSafeConverter(New PdfToolset(New Win32EmbeddedDeployment(New TempFolderDeployment())))
    End Function

End Class
