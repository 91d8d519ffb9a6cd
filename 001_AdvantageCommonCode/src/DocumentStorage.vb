Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

Module DocumentStorage

  ''' <summary>
  ''' Reads an ExcelDocument from the file with a BinaryFormatter whose binder is
  ''' ResourceFileIO.KnownTypesBinder. On any failure, including a missing file or an unexpected
  ''' type, it shows an information box and returns Nothing instead of throwing.
  ''' </summary>
  Friend Function LoadDocument(ByVal path As String) As ExcelDocument

    Dim ret As ExcelDocument = Nothing
    Dim formatter As New BinaryFormatter() With {.Binder = New ResourceFileIO.KnownTypesBinder()}
    Dim stream As FileStream = Nothing

    Try
      stream = New FileStream(path, FileMode.Open)
      ret = CType(formatter.Deserialize(stream), ExcelDocument)
    Catch ex As Exception
      System.Windows.Forms.MessageBox.Show(ResourceStrings.GetString(852986071) + ex.Message, ResourceStrings.GetString(852986008), System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
    Finally
      If (Not stream Is Nothing) Then
        stream.Close()
      End If
    End Try
    Return ret
  End Function

  ''' <summary>
  ''' Writes doc with a BinaryFormatter, creating the parent directory first; every failure is
  ''' reported only through an information box and is not rethrown.
  ''' </summary>
  Friend Sub SaveDocument(ByVal path As String, ByVal doc As ExcelDocument)

    Dim formatter As New BinaryFormatter()
    Dim stream As FileStream = Nothing

    Try


      ' The directory is the text before the last occurrence of a resource-defined separator; if
      ' the separator is absent, LastIndexOf gives -1, Remove throws, and the Catch below reports
      ' it.
      Dim dir As String = path.Remove(path.LastIndexOf(ResourceStrings.GetString(852985265)))

      If (Not IO.Directory.Exists(dir)) Then
        IO.Directory.CreateDirectory(dir)
      End If


      ' FileMode.Create replaces any existing file at path.
      stream = New FileStream(path, FileMode.Create)

      formatter.Serialize(stream, doc)
    Catch ex As Exception
      System.Windows.Forms.MessageBox.Show(ResourceStrings.GetString(852985988) + ex.Message, ResourceStrings.GetString(852986008), System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
    Finally
      If (Not stream Is Nothing) Then
        stream.Close()
      End If
    End Try

  End Sub

End Module
