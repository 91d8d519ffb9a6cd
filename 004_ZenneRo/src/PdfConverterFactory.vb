' Builds a thread-safe TuesPechkin converter over the embedded 64-bit PDF toolset, which is
' deployed to a temporary folder.
Imports TuesPechkin

Public NotInheritable Class PdfConverterFactory

    Public Sub New()

    End Sub

    Friend Shared Function CreateConverter() As IConverter
        Return New ThreadSafeConverter(New PdfToolset(New Win64EmbeddedDeployment(New TempFolderDeployment())))
    End Function

End Class
