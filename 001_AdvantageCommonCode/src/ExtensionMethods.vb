' Extension helpers used across the program: building a file path that does not collide with an
' existing file, renaming a file path, testing strings and collections for content, stripping or
' truncating text, and formatting lists and dictionaries as text. Each function stands alone and
' keeps no state, and only buildUniqueFilePath touches the file system, through File.Exists.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text

Public Module ExtensionMethods
    <Extension()>
    Public Function buildUniqueFilePath(folderPath As String, fileName As String, fileExtension As String) As String
        Dim filePath As String = String.Empty
        Dim fileNameWithExtension As String = String.Format("{0}.{1}", fileName, fileExtension)
        filePath = Path.Combine(folderPath, fileNameWithExtension)
        If File.Exists(filePath) Then
            For i As Integer = 1 To Integer.MaxValue
                fileNameWithExtension = String.Format("{0} {1}.{2}", fileName, i.ToString, fileExtension)
                filePath = Path.Combine(folderPath, fileNameWithExtension)
                If File.Exists(filePath) = False Then Exit For
            Next
        End If
        Return filePath
    End Function

    <Extension()>
    Public Function containsAnyOf(domain As String, textsToTest As IEnumerable(Of String)) As Boolean
        Dim result As Boolean = False
        ' test submitted details to see if the text is contained in the input collection
        If textsToTest Is Nothing OrElse textsToTest.Count = 0 Then
            ' nothing submitted always tests positive
            result = True
        Else
            For Each textToTest As String In textsToTest
                If domain.Contains(textToTest) Then
                    result = True
                    Exit For
                End If
            Next
        End If
        Return result
    End Function

    <Extension()>
    Public Function hasItems(Of T)(ByVal l As IEnumerable(Of T)) As Boolean
        ' Folds the Nothing check and the emptiness check into one call, so callers need not test
        ' for Nothing first.
        Return l IsNot Nothing AndAlso l.Count > 0
    End Function

    '''<summary>
    ''' Determine whether a generic dictionary is not null or empty
    ''' </summary>
    ''' <returns>Boolean: True = The dictionary has items. False = null or empty</returns>
    <Extension()>
    Public Function hasItems(Of K, V)(dict As Dictionary(Of K, V)) As Boolean
        Return dict IsNot Nothing AndAlso dict.Count > 0
    End Function

    <Extension()> _
    Public Function hasItems(ByVal dt As System.Data.DataTable) As Boolean
        ' Only rows count, so a table with columns defined but no rows gives False.
        Return dt IsNot Nothing AndAlso dt.Rows.Count > 0
    End Function

    <Extension()>
    Friend Function IsCollectionType(candidateType As Type) As Boolean
        Dim isEnumerable As Boolean = GetType(IEnumerable).IsAssignableFrom(candidateType)
        Dim isExcludedName As Boolean = candidateType.Name = ""
        Return isEnumerable AndAlso Not isExcludedName
    End Function

    <Extension()>
    Public Function removeCharacters(domainString As String, charactersToRemove As String) As String
        ' Removes every occurrence of each listed character, one pass per character, e.g. "a-b_c"
        ' with "-_" gives "abc".
        Dim chars As Char() = charactersToRemove.ToCharArray()
        For Each c As Char In chars
            domainString = domainString.Replace(c.ToString(), String.Empty)
        Next
        Return domainString
    End Function

    <Extension()>
    Friend Function JoinItems(Of T)(items As List(Of T), separator As String) As String
        ' The separator goes only between items, so an empty list gives an empty string.
        Dim builder As New StringBuilder()
        Dim isFirst As Boolean = True
        For Each item As T In items
            If isFirst Then
                isFirst = False
            Else
                builder.Append(separator)
            End If
            builder.Append(item.ToString())
        Next
        Return builder.ToString()
    End Function

    <Extension()>
    Friend Function AppendToFileName(filePath As String, suffix As String) As String
        ' The extension is not put back, e.g. C:\data\in.csv with _old gives C:\data\in_old.
        Dim folderPath As String = Path.GetDirectoryName(filePath)
        Dim newFileName As String = Path.GetFileNameWithoutExtension(filePath) & suffix
        Return Path.Combine(folderPath, newFileName)
    End Function

    <Extension()>
    Public Function Truncate(value As String, maxLength As Integer)
        ' Null and empty pass through unchanged; longer text keeps its first maxLength characters.
        If String.IsNullOrEmpty(value) Then
            Return value
        End If
        Return If(value.Length <= maxLength, value, value.Substring(0, maxLength))
    End Function

    <Extension()>
    Public Function ToDebugString(Of TKey, TValue)(dictionary As IDictionary(Of TKey, TValue)) As String
        ' Gives "<null>" for Nothing, "(empty)" for no entries, else key=value pairs, e.g. {a=1,
        ' b=2}.
        Dim sReturn As String = "<null>"
        If (dictionary IsNot Nothing) Then
            sReturn = "(empty)"
            If (dictionary.Count > 0) Then
                sReturn = "{"
                sReturn += String.Join(", ", dictionary.Select(Function(e) e.Key.ToString() + "=" + e.Value.ToString()).ToArray())
                sReturn += "}"
            End If
        End If
        Return sReturn
    End Function

    ''' <summary>
    ''' Determine whether a string is null or only contains whitespaces
    ''' </summary>
    ''' <param name="aString">The string to test</param>
    ''' <returns></returns>
    <Extension()>
    Public Function isNullEmptyOrWhiteSpace(aString As String) As Boolean
        isNullEmptyOrWhiteSpace = False
        If String.IsNullOrEmpty(aString) = True Then
            Return True
        Else
            ' IsNullOrEmpty has already caught Nothing and empty, so this catches whitespace-only
            ' strings such as "  ".
            If aString IsNot Nothing AndAlso aString.Trim = String.Empty Then
                Return True
            End If
        End If
    End Function

End Module
