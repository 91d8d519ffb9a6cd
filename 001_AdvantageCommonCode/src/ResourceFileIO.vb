Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

Public Module ResourceFileIO
    Private DEFAULT_EXTENSION As Object = ".xav"
    Private formatter As New BinaryFormatter()

    Public Function LoadObject(ByVal fileName As String) As Object
        Using fileStream As FileStream = File.OpenRead(ensureDefaultExtension(fileName))
            LoadObject = formatter.Deserialize(fileStream)
        End Using
    End Function

    Public Sub SaveObject(ByVal obj As Object, ByVal fileName As String)
        Using fileStream As FileStream = File.Create(ensureDefaultExtension(fileName))
            formatter.Serialize(fileStream, obj)
        End Using
    End Sub

    Private Function ensureDefaultExtension(ByVal filename As String) As String
        If Right(filename, Len(DEFAULT_EXTENSION)) <> DEFAULT_EXTENSION Then
            ensureDefaultExtension = filename & DEFAULT_EXTENSION
        Else
            ensureDefaultExtension = filename
        End If
    End Function
End Module
