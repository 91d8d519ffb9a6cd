' Helpers for building file paths and writing files. JoinSegments and LastSegment split a path on
' the same resolved separator and return the part before or after the last one.
' CreateUniqueFilePath cleans the name with RemoveInvalidFileChars and adds a counter until no
' file exists at that path.
Imports System.IO

Friend NotInheritable Class FileUtilities

    Friend Shared Function JoinSegments(ByVal path As String) As String
        Dim sReturn As String = String.Empty
        Try
            ' If the path has no separator, Split gives one element and the ReDim leaves an empty
            ' array, so the result is an empty string. Any exception is swallowed and also gives
            ' an empty string.
            Dim segments() As String = Split(path, StringResolver.ResolveString(-722259902), -1, CompareMethod.Binary)
            ' This drops the last segment. For example, "aSbSc" with separator S becomes "aSb".
            ReDim Preserve segments(UBound(segments) - 1)
            sReturn = String.Join(StringResolver.ResolveString(-722259902), segments)
        Catch ex As Exception
        End Try
        Return sReturn
    End Function

    Friend Shared Function LastSegment(ByVal path As String) As String
        Dim sReturn As String = String.Empty
        Try
            Dim segments() As String = Split(path, StringResolver.ResolveString(-722259902), -1, CompareMethod.Binary)
            ' The separator is put back in front of the segment. For example, "aSbSc" gives "Sc",
            ' and a path with no separator gives S plus the whole path.
            sReturn = StringResolver.ResolveString(-722259902) & segments(UBound(segments))
        Catch ex As Exception
        End Try
        Return sReturn
    End Function

    Friend Shared Function RemoveInvalidFileChars(ByVal fileName As String) As String
        Dim invalidChars() As Char = Path.GetInvalidFileNameChars()
        Dim sReturn As String = fileName
        ' Every character that is invalid in a file name is removed, including path separators. A
        ' name made only of such characters comes back empty.
        For Each ch As Char In invalidChars
            sReturn = sReturn.Replace(CStr(ch), String.Empty)
        Next
        Return sReturn
    End Function

    Friend Shared Function CreateUniqueFilePath(ByVal folder As String, ByVal fileName As String, ByVal extension As String, ByVal counter As Integer) As String
        Dim cleanName As String = RemoveInvalidFileChars(fileName)
        Dim filePath As String = folder & StringResolver.ResolveString(-722260634) & cleanName & extension
        ' The directory has to exist before File.Exists is checked and before the caller writes
        ' the file.
        DirectoryHelper.EnsureDirectory(folder)
        While File.Exists(filePath)
            ' The counter is increased before it is used, so a caller passing 0 gets suffix 1 on
            ' the first clash, then 2, and so on.
            counter += 1
            filePath = folder & StringResolver.ResolveString(-722260634) & cleanName & StringResolver.ResolveString(-722264898) & CStr(counter) & extension
        End While
        Return filePath
    End Function

    Friend Shared Sub WriteBytesToFile(ByRef data() As Byte, ByVal filePath As String)
        ' File.Create truncates an existing file. If data is Nothing, the result is an empty file.
        Using fs As FileStream = File.Create(filePath)
            If data IsNot Nothing Then
                fs.Write(data, 0, data.Length)
            End If
        End Using
    End Sub
End Class
