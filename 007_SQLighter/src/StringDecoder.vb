''' <summary>
''' Stands for the decoder of the library's hidden strings, which is not part of this source: it
''' hands back the number it is given, as text.
''' </summary>
Friend Module StringDecoder
    Friend Function Decode(id As Integer) As String
        Return id.ToString()
    End Function
End Module
