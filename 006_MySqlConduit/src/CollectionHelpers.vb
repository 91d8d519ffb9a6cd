Imports System.Runtime.CompilerServices

Module CollectionHelpers

    <Extension()>
    Friend Function ContainsData(Of T)(ByVal list As List(Of T)) As Boolean
        Return (list IsNot Nothing) AndAlso (list.Count > 0)
    End Function

    Friend Function isNotNullOrEmpty(Of T)(ByVal list As List(Of T)) As Boolean
        Return list.ContainsData()
    End Function

    ''' <summary>
    ''' Joins the items with ", ": {1, 2, 3} gives "1, 2, 3". Nothing gives an empty string.
    ''' </summary>
    <Extension()>
    Friend Function ToDelimitedBatch(Of T)(ByVal list As List(Of T)) As String
        If list Is Nothing Then Return String.Empty
        Return String.Join(", ", list)
    End Function

    ''' <summary>
    ''' Whether a property of this type holds a collection. String is IEnumerable but is one value.
    ''' </summary>
    Friend Function IsCollectionType(ByVal t As Type) As Boolean
        Return GetType(IEnumerable).IsAssignableFrom(t) AndAlso t IsNot GetType(String)
    End Function

    ''' <summary>
    ''' Extends each row of original in place with the row of newStuff at the same index.
    ''' </summary>
    Friend Sub append(Of T)(ByRef original As List(Of List(Of T)), newStuff As List(Of List(Of T)))
        For i As Integer = 0 To original.Count - 1
            original(i).AddRange(newStuff(i))
        Next
    End Sub

    ''' <summary>
    ''' Splits the rows into groups of at most groupSize rows: 5 rows with groupSize 2 give groups
    ''' of 2, 2 and 1. No rows give no groups.
    ''' </summary>
    Friend Function splitSqliteParameterList(Of T)(ByVal rows As List(Of List(Of T)), groupSize As Integer) As List(Of List(Of List(Of T)))
        Dim groups As New List(Of List(Of List(Of T)))
        If rows.ContainsData() Then
            For Each row As List(Of T) In rows
                If groups.Count = 0 OrElse groups.Last.Count = groupSize Then
                    groups.Add(New List(Of List(Of T)))
                End If
                groups.Last.Add(row)
            Next
        End If
        Return groups
    End Function

End Module
