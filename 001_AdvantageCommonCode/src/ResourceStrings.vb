''' <summary>
''' Stands for the decoder of this part's hidden strings, which is not part of this source: each
''' member hands back the number it is given, as text.
''' </summary>
Friend Module ResourceStrings
    Friend Function GetString(id As Integer) As String
        Return id.ToString()
    End Function
End Module
