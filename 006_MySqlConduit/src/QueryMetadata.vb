''' <summary>
''' Keeps fixed lookup tables, keyed by strings that ResourceStrings returns for numeric ids, along
''' with a few constant settings, and exposes them through getter functions. The tables map a key to
''' excluded field names, to primary-key field names, to relation entries and to per-field integers,
''' and one maps strings to strings for SQL types. All fields are built once when the module is
''' first used, so callers need no particular call order. The map getters hand out the shared
''' dictionaries. The list getters copy into new lists and fall back to an empty list for an unknown
''' key.
''' </summary>
Module QueryMetadata

    ''' <summary>
    ''' GetBatchSize returns this value unchanged, and nothing else in this module reads it.
    ''' </summary>
    Private ReadOnly _batchSize_ = 10000

    ''' <summary>
    ''' GetConnectionName returns this literal as it is. Unlike the table entries, it is not fetched
    ''' from ResourceStrings.
    ''' </summary>
    Private ReadOnly _connectionName_ = "MySqlConduit"

    ''' <summary>
    ''' Keys must stay distinct here and in every other dictionary initializer of this module. A
    ''' repeated key makes Dictionary.Add throw while the module is initialized, and every later use
    ''' of the module then fails with a TypeInitializationException.
    ''' </summary>
    Private ReadOnly _excludedFieldsByTable_ = New Dictionary(Of String, String()) From {
        {ResourceStrings.GetString(1875476450), New String() {ResourceStrings.GetString(1875476464), ResourceStrings.GetString(1875476473)}},
        {ResourceStrings.GetString(1875476437), New String() {ResourceStrings.GetString(1875476391)}}
    }

    ''' <summary>
    ''' Holds eighteen one-to-one string pairs and is reached only through GetSqlTypeMap. Callers
    ''' reading it by indexer get a KeyNotFoundException for a missing key, while TryGetValue just
    ''' returns False.
    ''' </summary>
    Private ReadOnly _sqlTypes_ As New Dictionary(Of String, String) From {
        {ResourceStrings.GetString(1875476400), ResourceStrings.GetString(1875476358)},
        {ResourceStrings.GetString(1875476372), ResourceStrings.GetString(1875476383)},
        {ResourceStrings.GetString(1875476342), ResourceStrings.GetString(1875476347)},
        {ResourceStrings.GetString(1875476296), ResourceStrings.GetString(1875476319)},
        {ResourceStrings.GetString(1875476270), ResourceStrings.GetString(1875476284)},
        {ResourceStrings.GetString(1875476233), ResourceStrings.GetString(1875476254)},
        {ResourceStrings.GetString(1875475683), ResourceStrings.GetString(1875475702)},
        {ResourceStrings.GetString(1875475653), ResourceStrings.GetString(1875475657)},
        {ResourceStrings.GetString(1875475672), ResourceStrings.GetString(1875474942)},
        {ResourceStrings.GetString(1875475628), ResourceStrings.GetString(1875475632)},
        {ResourceStrings.GetString(1875475589), ResourceStrings.GetString(1875475594)},
        {ResourceStrings.GetString(1875475613), ResourceStrings.GetString(1875475553)},
        {ResourceStrings.GetString(1875475575), ResourceStrings.GetString(1875475524)},
        {ResourceStrings.GetString(1875474637), ResourceStrings.GetString(1875475528)},
        {ResourceStrings.GetString(1875475547), ResourceStrings.GetString(1875475498)},
        {ResourceStrings.GetString(1875475517), ResourceStrings.GetString(1875475458)},
        {ResourceStrings.GetString(1875475482), ResourceStrings.GetString(1875475951)},
        {ResourceStrings.GetString(1875475962), ResourceStrings.GetString(1875475919)}
    }

    ''' <summary>
    ''' Several keys here are also keys of _excludedFieldsByTable_ and _primaryKeysByTable_.
    ''' Changing a resource id in one table without the others breaks the link between them.
    ''' </summary>
    Private ReadOnly _columnConfigAttributes_ = New Dictionary(Of String, String()) From {
        {ResourceStrings.GetString(1875475877), New String() {ResourceStrings.GetString(1875475892)}},
        {ResourceStrings.GetString(1875475846), New String() {ResourceStrings.GetString(1875475861)}},
        {ResourceStrings.GetString(1875473750), New String() {ResourceStrings.GetString(1875475892), ResourceStrings.GetString(1875475864)}},
        {ResourceStrings.GetString(1875476450), New String() {ResourceStrings.GetString(1875475892)}},
        {ResourceStrings.GetString(1875476437), New String() {ResourceStrings.GetString(1875475826)}},
        {ResourceStrings.GetString(1875475035), New String() {ResourceStrings.GetString(1875475789), ResourceStrings.GetString(1875475801)}}
    }

    ''' <summary>
    ''' GetTableName returns this literal, the same string on every call.
    ''' </summary>
    Private ReadOnly _tableName_ = "BINARY"

    ''' <summary>
    ''' Every list here starts with the same shared entry, so a key found in this table always has
    ''' at least one value. IsPrimaryKeyField answers True for that entry under any listed key.
    ''' </summary>
    Private ReadOnly _primaryKeysByTable_ = New Dictionary(Of String, String()) From {
        {ResourceStrings.GetString(1875475775), New String() {ResourceStrings.GetString(1875475720)}},
        {ResourceStrings.GetString(1875475877), New String() {ResourceStrings.GetString(1875475986), ResourceStrings.GetString(1875475731)}},
        {ResourceStrings.GetString(1875469040), New String() {ResourceStrings.GetString(1875475986), ResourceStrings.GetString(1875468999), ResourceStrings.GetString(1875469015)}},
        {ResourceStrings.GetString(1875468962), New String() {ResourceStrings.GetString(1875475986), ResourceStrings.GetString(1875468988)}},
        {ResourceStrings.GetString(1875468929), New String() {ResourceStrings.GetString(1875475986), ResourceStrings.GetString(1875469015)}},
        {ResourceStrings.GetString(1875473856), New String() {ResourceStrings.GetString(1875475986)}},
        {ResourceStrings.GetString(1875468945), New String() {ResourceStrings.GetString(1875475986), ResourceStrings.GetString(1875468898), ResourceStrings.GetString(1875468922)}},
        {ResourceStrings.GetString(1875473874), New String() {ResourceStrings.GetString(1875475986), ResourceStrings.GetString(1875468884)}},
        {ResourceStrings.GetString(1875468837), New String() {ResourceStrings.GetString(1875475986), ResourceStrings.GetString(1875468843)}},
        {ResourceStrings.GetString(1875475846), New String() {ResourceStrings.GetString(1875475986), ResourceStrings.GetString(1875468806)}},
        {ResourceStrings.GetString(1875468828), New String() {ResourceStrings.GetString(1875475986), ResourceStrings.GetString(1875475892)}},
        {ResourceStrings.GetString(1875469283), New String() {ResourceStrings.GetString(1875475986), ResourceStrings.GetString(1875469304)}},
        {ResourceStrings.GetString(1875473761), New String() {ResourceStrings.GetString(1875475986), ResourceStrings.GetString(1875469263), ResourceStrings.GetString(1875469274), ResourceStrings.GetString(1875469236), ResourceStrings.GetString(1875469247)}},
        {ResourceStrings.GetString(1875469196), New String() {ResourceStrings.GetString(1875475986), ResourceStrings.GetString(1875469156)}},
        {ResourceStrings.GetString(1875473750), New String() {ResourceStrings.GetString(1875475986), ResourceStrings.GetString(1875469172)}},
        {ResourceStrings.GetString(1875476450), New String() {ResourceStrings.GetString(1875475986), ResourceStrings.GetString(1875469133)}},
        {ResourceStrings.GetString(1875469103), New String() {ResourceStrings.GetString(1875475986), ResourceStrings.GetString(1875469118), ResourceStrings.GetString(1875469065)}},
        {ResourceStrings.GetString(1875476437), New String() {ResourceStrings.GetString(1875475986), ResourceStrings.GetString(1875475731)}},
        {ResourceStrings.GetString(1875469086), New String() {ResourceStrings.GetString(1875475986), ResourceStrings.GetString(1875468526)}},
        {ResourceStrings.GetString(1875468542), New String() {ResourceStrings.GetString(1875475986), ResourceStrings.GetString(1875468526)}},
        {ResourceStrings.GetString(1875468482), New String() {ResourceStrings.GetString(1875475986), ResourceStrings.GetString(1875468508)}},
        {ResourceStrings.GetString(1875475137), New String() {ResourceStrings.GetString(1875475986), ResourceStrings.GetString(1875468461)}},
        {ResourceStrings.GetString(1875468477), New String() {ResourceStrings.GetString(1875475986), ResourceStrings.GetString(1875476464)}},
        {ResourceStrings.GetString(1875468425), New String() {ResourceStrings.GetString(1875475986), ResourceStrings.GetString(1875468389)}},
        {ResourceStrings.GetString(1875468411), New String() {ResourceStrings.GetString(1875475986), ResourceStrings.GetString(1875468373), ResourceStrings.GetString(1875468323)}},
        {ResourceStrings.GetString(1875468348), New String() {ResourceStrings.GetString(1875475986), ResourceStrings.GetString(1875468301)}},
        {ResourceStrings.GetString(1875475061), New String() {ResourceStrings.GetString(1875475986)}},
        {ResourceStrings.GetString(1875468312), New String() {ResourceStrings.GetString(1875475986), ResourceStrings.GetString(1875475892)}},
        {ResourceStrings.GetString(1875475035), New String() {ResourceStrings.GetString(1875475986), ResourceStrings.GetString(1875468779)}},
        {ResourceStrings.GetString(1875468741), New String() {ResourceStrings.GetString(1875475986), ResourceStrings.GetString(1875475801), ResourceStrings.GetString(1875468779)}},
        {ResourceStrings.GetString(1875474987), New String() {ResourceStrings.GetString(1875475986), ResourceStrings.GetString(1875468752)}},
        {ResourceStrings.GetString(1875468717), New String() {ResourceStrings.GetString(1875475986), ResourceStrings.GetString(1875468723)}}
    }

    ''' <summary>
    ''' A two-level map read only through GetWeightMap. The outer key selects an inner dictionary,
    ''' and each inner dictionary here holds exactly one field name with its integer. Callers must
    ''' check both levels, because a missing outer or inner key throws when read by indexer. Ten of
    ''' the eleven outer keys also appear in _primaryKeysByTable_.
    ''' </summary>
    Private ReadOnly _defaultLengths_ = New Dictionary(Of String, Dictionary(Of String, Integer)) From {
        {ResourceStrings.GetString(1875468828), New Dictionary(Of String, Integer) From {{ResourceStrings.GetString(1875475892), 8}}},
        {ResourceStrings.GetString(1875473750), New Dictionary(Of String, Integer) From {{ResourceStrings.GetString(1875475892), 8}}},
        {ResourceStrings.GetString(1875476450), New Dictionary(Of String, Integer) From {{ResourceStrings.GetString(1875475892), 8}}},
        {ResourceStrings.GetString(1875469103), New Dictionary(Of String, Integer) From {{ResourceStrings.GetString(1875468508), 30}}},
        {ResourceStrings.GetString(1875468542), New Dictionary(Of String, Integer) From {{ResourceStrings.GetString(1875468526), 39}}},
        {ResourceStrings.GetString(1875469086), New Dictionary(Of String, Integer) From {{ResourceStrings.GetString(1875468526), 39}}},
        {ResourceStrings.GetString(1875468482), New Dictionary(Of String, Integer) From {{ResourceStrings.GetString(1875468508), 30}}},
        {ResourceStrings.GetString(1875468425), New Dictionary(Of String, Integer) From {{ResourceStrings.GetString(1875475892), 8}}},
        {ResourceStrings.GetString(1875468411), New Dictionary(Of String, Integer) From {{ResourceStrings.GetString(1875468323), 12}}},
        {ResourceStrings.GetString(1875468348), New Dictionary(Of String, Integer) From {{ResourceStrings.GetString(1875475892), 8}}},
        {ResourceStrings.GetString(1875468687), New Dictionary(Of String, Integer) From {{ResourceStrings.GetString(1875475892), 8}}}
    }

    ''' <summary>
    ''' GetMaxRetries returns this value unchanged, and no loop in this module uses it.
    ''' </summary>
    Private ReadOnly _maxRetries_ = 10000

    ''' <summary>
    ''' The value cannot change after initialization, because the field is ReadOnly and set only in
    ''' its declaration.
    ''' </summary>
    Public Function GetBatchSize() As Integer
        Return _batchSize_
    End Function

    Public Function GetConnectionName() As String
        Return _connectionName_
    End Function

    ''' <summary>
    ''' This returns the shared dictionary itself, not a copy. Additions or removals by a caller
    ''' change what every later lookup in this module sees. The same holds for GetSqlTypeMap and
    ''' GetRelationMap.
    ''' </summary>
    Public Function GetExcludedFieldsMap() As Dictionary(Of String, [String]())
        Return _excludedFieldsByTable_
    End Function

    Public Function GetSqlTypeMap() As Dictionary(Of String, String)
        Return _sqlTypes_
    End Function

    ''' <summary>
    ''' Despite its name, this hands out _columnConfigAttributes_, the table whose keys overlap with
    ''' the excluded-field and primary-key tables.
    ''' </summary>
    Public Function GetRelationMap() As Dictionary(Of String, [String]())
        Return _columnConfigAttributes_
    End Function

    Public Function GetTableName() As String
        Return _tableName_
    End Function

    ''' <summary>
    ''' Pads a number to exactly two digits. With the "00" format, 7 gives "07", 0 gives "00" and 42
    ''' gives "42".
    ''' </summary>
    Friend Function FormatTwoDigits(ByVal length As Integer) As String
        ' The bounds check keeps the result at two characters. Without it, 100 would format as
        ' "100" and -1 as "-01", so both are rejected before formatting.
        If length > 99 OrElse length < 0 Then
            Throw New ArgumentOutOfRangeException("Length must be an integer in the range of 0-99" & ", but provided length was " & length & ", which was not in that range.")
        End If

        Return length.[ToString]("00")
    End Function

    ''' <summary>
    ''' Returns a new list of the primary-key names for a key, or an empty list when the key is
    ''' unknown. Callers can change the result without touching the shared table.
    ''' </summary>
    Public Function GetPrimaryKeyList(key As String) As List(Of String)
        Dim values As [String]() = New [String](-1) {}

        ' TryGetValue sets values to Nothing when the key is missing, so the empty array must be
        ' assigned again here. Without that, ToList would be called on Nothing and throw.
        If Not _primaryKeysByTable_.TryGetValue(key, values) Then
            values = New [String](-1) {}
        End If

        ' The list keeps the table's order. For a listed key, the shared first entry comes first;
        ' a key with three names gives a three-item list starting with it.
        Return values.ToList
    End Function

    ''' <summary>
    ''' This has the same contract as GetPrimaryKeyList, but reads the excluded-field table. A
    ''' missing key gives a new empty list, and a found one gives a copy.
    ''' </summary>
    Public Function GetExcludedFieldList(ByVal key As String) As List(Of String)
        Dim values As [String]() = Nothing
        ' Unlike GetPrimaryKeyList, a miss returns a fresh list directly, so values is never read
        ' while it is Nothing.
        If _excludedFieldsByTable_.TryGetValue(key, values) Then
            Return values.ToList()
        Else
            Return New List(Of [String])()
        End If

    End Function

    ''' <summary>
    ''' Verifies whether the values listed for <paramref name="key"/> contain <paramref name="value"/>.
    ''' </summary>
    ''' <param name="key">The key to look up.</param>
    ''' <param name="value">The value to search for.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsPrimaryKeyField(key As String, value As String) As Boolean
        ' Starts False, so an unknown key answers False without any search, and only a listed key
        ' can give True.
        Dim result As Boolean = False

        Dim values As [String]() = Nothing

        If _primaryKeysByTable_.TryGetValue(key, values) Then
            ' Contains compares with the default string equality, so the match is exact and
            ' case-sensitive. The same name in a different letter case gives False.
            result = values.Contains(value)
        End If

        Return result
    End Function

    ''' <summary>
    ''' This is True only when the key is absent from _primaryKeysByTable_. A present key counts
    ''' even if its list were empty.
    ''' </summary>
    Public Function HasDefaultPrimaryKey(key As String) As Boolean
        Dim values As [String]() = Nothing
        ' The array found is discarded, because only the key's presence matters. Whenever this
        ' returns True, GetPrimaryKeyList gives an empty list for the same key and
        ' IsPrimaryKeyField gives False for any value.
        Return Not _primaryKeysByTable_.TryGetValue(key, values)
    End Function

    Public Function GetMaxRetries() As Integer
        Return _maxRetries_
    End Function

    ''' <summary>
    ''' Hands out _defaultLengths_ itself, inner dictionaries included. A change by any caller at
    ''' either level is seen by every later caller.
    ''' </summary>
    Public Function GetWeightMap() As Dictionary(Of String, Dictionary(Of String, Integer))
        Return _defaultLengths_
    End Function

End Module
