''' <summary>
''' Tracks a fixed set of list-and-item name pairs, each with a Boolean that starts False. Callers
''' set values with SetFlag, and FlushFlags then pushes every pair and its current value to
''' DataCacheRefresher.SetListMembership. The set of pairs is fixed at construction, and SetFlag
''' never adds a new one.
''' </summary>
Friend NotInheritable Class FlagStore
    Private flags As Dictionary(Of PairHolder.NamePair, Boolean) = Nothing

    Friend Sub New()
        ' Several list names appear with more than one item name, so a pair is identified only by
        ' both parts together.
        flags = New Dictionary(Of PairHolder.NamePair, Boolean) From {
            {New PairHolder.NamePair(StringTable.GetString(-54405369), StringTable.GetString(-54300867)), False},
            {New PairHolder.NamePair(StringTable.GetString(-54405274), StringTable.GetString(-54300867)), False},
            {New PairHolder.NamePair(StringTable.GetString(-54405191), StringTable.GetString(-54384908)), False},
            {New PairHolder.NamePair(StringTable.GetString(-54405221), StringTable.GetString(-54385316)), False},
            {New PairHolder.NamePair(StringTable.GetString(-54405221), StringTable.GetString(-54352623)), False},
            {New PairHolder.NamePair(StringTable.GetString(-54405130), StringTable.GetString(-54310881)), False},
            {New PairHolder.NamePair(StringTable.GetString(-54405179), StringTable.GetString(-54300867)), False},
            {New PairHolder.NamePair(StringTable.GetString(-54405586), StringTable.GetString(-54385316)), False},
            {New PairHolder.NamePair(StringTable.GetString(-54405586), StringTable.GetString(-54352623)), False},
            {New PairHolder.NamePair(StringTable.GetString(-54405586), StringTable.GetString(-54310881)), False},
            {New PairHolder.NamePair(StringTable.GetString(-54405623), StringTable.GetString(-54300763)), False},
            {New PairHolder.NamePair(StringTable.GetString(-54405623), StringTable.GetString(-54385020)), False},
            {New PairHolder.NamePair(StringTable.GetString(-54405526), StringTable.GetString(-54300867)), False},
            {New PairHolder.NamePair(StringTable.GetString(-54405446), StringTable.GetString(-54385316)), False},
            {New PairHolder.NamePair(StringTable.GetString(-54405446), StringTable.GetString(-54310881)), False},
            {New PairHolder.NamePair(StringTable.GetString(-54405474), StringTable.GetString(-54311163)), False}
        }
    End Sub

    Friend Sub SetFlag(listName As String, itemName As String, value As Boolean)
        ' Keys are matched by comparing both strings rather than by dictionary lookup; a pair that
        ' is not in the table is silently ignored.
        For Each key As PairHolder.NamePair In flags.Keys
            If key.getFirst() = listName And key.getSecond() = itemName Then
                flags(key) = value
                ' Returning right after the assignment means the key collection is not enumerated
                ' again once the dictionary has changed.
                Return
            End If
        Next
    End Sub

    Friend Sub FlushFlags()
        ' False pairs are pushed as well as True ones, and the values are not reset, so a second
        ' flush repeats the same state.
        For Each entry As KeyValuePair(Of PairHolder.NamePair, Boolean) In flags
            Dim key As PairHolder.NamePair = entry.Key
            Dim value As Boolean = entry.Value
            DataCacheRefresher.SetListMembership(key.getFirst(), key.getSecond(), value, 0)
        Next
    End Sub
End Class
