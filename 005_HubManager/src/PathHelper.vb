Imports System.IO

Friend NotInheritable Class PathHelper

    ''' <summary>
    ''' Strip off last sub directory
    ''' </summary>
    ''' <param name="directory">Directory to strip from</param>
    ''' <returns>Stripped path</returns>
    Friend Shared Function DropLastSegment(ByVal directory As String) As String
        Dim ReturnValue As String = String.Empty
        Try
            ' Splits on the separator and drops the last element. For example, three segments
            ' become the first two, joined again. With no separator the single element is dropped
            ' and String.Empty is returned. A trailing separator drops only the empty last
            ' segment.
            Dim Subdirectories() As String = Split(directory, ResourceStrings.GetString(-96007116))
            ReDim Preserve Subdirectories(UBound(Subdirectories) - 1)
            ReturnValue = String.Join(ResourceStrings.GetString(-96007116), Subdirectories)
        Catch pException As Exception
            'Fail silently
        End Try
        ' Any failure gives String.Empty rather than an exception.
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Get name of last subdirectory
    ''' </summary>
    ''' <param name="directoryPath">The path</param>
    ''' <returns>Subdirectory name</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetLastSegment(ByVal directoryPath As String) As String
        Dim returnValue As String = String.Empty
        Try
            Dim Subdirectories() As String = Split(directoryPath, ResourceStrings.GetString(-96007116))
            ' The result keeps the leading separator. A path ending in a separator returns just
            ' the separator.
            returnValue = ResourceStrings.GetString(-96007116) & Subdirectories(UBound(Subdirectories))
        Catch pException As Exception
            'Fail silently
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Remove illegal characters
    ''' </summary>
    ''' <param name="input">The string to use</param>
    ''' <returns>the cleaned string</returns>
    Friend Shared Function SanitizeFileName(ByVal input As String) As String

        ' Invalid characters are removed, not replaced, so input made only of invalid characters
        ' gives String.Empty. Nothing input throws on Replace.
        Dim invalids As Char() = Path.GetInvalidFileNameChars()
        Dim output As String = input
        For Each invalidCharacter As Char In invalids
            output = output.Replace(CStr(invalidCharacter), String.Empty)
        Next

        Return output
    End Function

    ''' <summary>
    ''' Build a file name in the directory that does not exist yet
    ''' </summary>
    ''' <param name="directoryMask">The Directory mask</param>
    ''' <param name="subdirectoryMask">The File Mask</param>
    ''' <param name="extensionMask">The Extension Mask; may have a period at start</param>
    ''' <param name="nextAllowable">The next allowable file name index</param>
    ''' <returns>the synthesized file</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetUniqueFilePath(ByVal directoryMask As String, ByVal subdirectoryMask As String,
                                       ByVal extensionMask As String, ByVal nextAllowable As Integer) As String
        Dim cleanFileMask As String = SanitizeFileName(subdirectoryMask)
        ' The first try has no index. nextAllowable is incremented before it is used, so with
        ' nextAllowable = 0 the first suffixed name uses 1.
        Dim filename As String = directoryMask & ResourceStrings.GetString(-96008086) & cleanFileMask & extensionMask
        ' The directory must exist before the existence checks.
        CommonHelpers.EnsureDirectoryExists(directoryMask)
        While File.Exists(filename)
            nextAllowable += 1
            filename = directoryMask & ResourceStrings.GetString(-96008086) & cleanFileMask & ResourceStrings.GetString(-95969953) & CStr(nextAllowable) & extensionMask
        End While
        ' The name is only checked here; no file is created.
        Return filename
    End Function

    ''' <summary>
    ''' Create the byte array on disk
    ''' </summary>
    ''' <param name="data">The byte array</param>
    ''' <param name="filename">The full disk filename</param>
    Friend Shared Sub WriteBytesToFile(ByRef data As Byte(), ByVal filename As String)

        'Export the File Bytes to File.
        Using fileStream As FileStream = File.Create(filename)
            ' File.Create overwrites any existing file. When data is Nothing, an empty file is
            ' still left behind.
            If Not data Is Nothing Then fileStream.Write(data, 0, data.Length)
        End Using

    End Sub

End Class
