Imports System.Reflection
Imports System.Runtime.CompilerServices

Module CollectionHelpers
    <Extension()> _
    Friend Sub AppendEach(Of T)(ByRef original As List(Of List(Of T)), newStuff As List(Of List(Of T)))
        ' newStuff must have at least as many entries as original, or indexing throws; any extra
        ' entries in newStuff are ignored. Inner lists are extended in place.
        For i As Integer = 0 To original.Count - 1
            original(i).AddRange(newStuff(i))
        Next
    End Sub

    <Extension()>
    Friend Function ToText(o As Object) As String
        Return If(o Is Nothing, String.Empty, o.ToString)
    End Function

    <Extension()>
    Friend Function HasItems(Of T)(ByVal list As List(Of T)) As Boolean
        Return (list IsNot Nothing) AndAlso (list.Count > 0)
    End Function

    <Extension()>
    Friend Function HasEntries(Of K, V)(ByVal dictionary As Dictionary(Of K, V)) As Boolean
        Return (dictionary IsNot Nothing) AndAlso (dictionary.Count > 0)
    End Function

    ''' <summary>
    ''' determine whether we can/should iterate over this thing.
    ''' String is IEnumerable but we don't want to iterate over it char by char.
    ''' </summary>
    <Extension()>
    Friend Function IsEnumerableNonString(ByVal t As Type) As Boolean
        Dim enumerableType As Boolean = GetType(System.Collections.IEnumerable).IsAssignableFrom(t)
        ' Matches on the simple type name only, so the namespace is not checked.
        Dim isString As Boolean = t.Name = "String"
        Return enumerableType AndAlso Not isString
    End Function

    <Extension()>
    Friend Function ChunkIntoGroups(Of T)(ByVal list As List(Of List(Of T)), chunkSize As Integer) As List(Of List(Of List(Of T)))
        Dim groups As New List(Of List(Of List(Of T)))

        ' A null or empty list, or a chunkSize of zero or less, returns an empty list.
        If list.HasItems AndAlso chunkSize > 0 Then
            'ok this is a giant pain, a chunk (being a single row) should contain a List(Of Whatever) where the Whatever
            'would normally be a Field/Property, so if we broke up by Views and those things contained multiple database
            'fields, then each chunk would be a list of lists of fields.

            'in this step, we have a List(Of List(Of List(Of item))) structure to fulfill.
            For Each chunk As List(Of T) In list
                ' Starts a new group when none exists yet or the last one is full. For example, 5
                ' rows with chunkSize 2 give groups of 2, 2 and 1.
                If groups.Count = 0 OrElse groups.Last.Count = chunkSize Then
                    groups.Add(New List(Of List(Of T)))
                End If
                groups.Last.Add(chunk)
            Next

        End If
        Return groups
    End Function

    <Extension()>
    Friend Function JoinItems(Of T)(ByVal list As List(Of T)) As String
        Dim sb As New System.Text.StringBuilder
        If list IsNot Nothing Then
            ' A null list gives an empty string. For example, {1, 2, 3} gives "1, 2, 3". A null
            ' element throws on ToString.
            Dim delimiter As String = ", "
            Dim isFirst As Boolean = True
            For Each el As T In list
                If isFirst Then
                    isFirst = False
                Else
                    sb.Append(delimiter)
                End If
                sb.Append(el.ToString)
            Next
        End If
        Return sb.ToString
    End Function

    <Extension()>
    Friend Function GetPropertyNames(Of T)(ByVal froms As List(Of T), ByVal infos As List(Of PropertyInfo)) As List(Of String)
        Dim output As New List(Of String)
        ' Only infos is read, and froms plays no part in the result.
        For i As Integer = 0 To infos.Count - 1
            Dim pi As PropertyInfo = infos.Item(i)
            output.Add(pi.Name)
        Next
        Return output
    End Function

    <Extension()>
    Friend Function WrapEach(Of T)(ByVal items As List(Of T)) As List(Of List(Of T))
        Dim output As New List(Of List(Of T))
        For Each el As T In items
            ' Each element goes into its own one-item list, so {a, b} becomes {{a}, {b}}, the
            ' nested shape that ChunkIntoGroups and AppendEach take.
            output.Add({el}.ToList)
        Next
        Return output
    End Function

    <Extension()>
    Friend Function DescribeParameter(par As SQLite.SQLiteParameter) As String
        Dim output As String = String.Empty
        If par IsNot Nothing Then
            Dim parameterName As String = String.Empty
            If par.ParameterName IsNot Nothing Then
                parameterName = par.ParameterName.ToString
            End If

            Dim parameterValue As String = String.Empty
            If par.Value IsNot Nothing Then
                parameterValue = par.Value.ToString
            End If
            ' Name and value are joined with no separator between them.
            output = $"{parameterName}{parameterValue}"
        End If
        Return output
    End Function

    <Extension()>
    Friend Function DescribeParameters(pars As List(Of SQLite.SQLiteParameter)) As String
        ' A null list gives "EMPTY", while an empty list gives an empty string from JoinItems.
        Dim output As String = "EMPTY"
        If pars IsNot Nothing Then
            Dim descriptions As New List(Of String)
            For Each par As SQLite.SQLiteParameter In pars
                descriptions.Add(par.DescribeParameter)
            Next
            output = descriptions.JoinItems
        End If
        Return output
    End Function

End Module
