' Holds fixed configuration for the SQLite layer as module-level lookup tables, exposed through
' read-only properties and small lookup functions. Table blueprints read it to choose which
' properties become columns, which columns form the primary key, and whether a synthetic key is
' needed. Table creation uses it to map type names to SQLite column types. Lookups on an unknown
' table do not throw; they return an empty list, False, or the input name. The ReadOnly fields are
' set once, when the module is first used.
Imports Newtonsoft.Json

Public Module LighterSettings
    ''' <summary>
    ''' Declared without an As clause, so this field is Object; the Integer property below converts
    ''' it on each read. The other untyped fields here are Object in the same way, so calls made on
    ''' them are resolved at run time.
    ''' </summary>
    Private ReadOnly _crudBatchSize = 10000
    ''' <summary>
    ''' Maps a table name to the property names that GetQualifiedProperties leaves out of that
    ''' table. Keys in these initializers must be unique, because a repeated key makes the
    ''' collection initializer throw and so fails the whole module's initialization.
    ''' </summary>
    Private ReadOnly _excludedFieldsByTable = New Dictionary(Of String, String()) From {
        {StringDecoder.Decode(1687647609), {StringDecoder.Decode(1687647495), StringDecoder.Decode(1687647502)}},
        {StringDecoder.Decode(1687647522), {StringDecoder.Decode(1687647540)}}
    }
    Private ReadOnly _reservedSetting = StringDecoder.Decode(1687647943)
    ''' <summary>
    ''' A Windows named object with the Global\ prefix is visible across all sessions on the
    ''' machine, not only the current session.
    ''' </summary>
    Private ReadOnly _piMutexName = "Global\4D29178D-A09B-491F-A7A6-D2EC2F1B0D32"
    ''' <summary>
    ''' Lists the key fields for each table. GetPrimaryKeyDefinition orders the key clause by field
    ''' order, not by the order of this array. A table with no entry here gets the synthetic
    ''' _ScoreVB column from TableBlueprint. Lookups are case-sensitive because the dictionary uses
    ''' the default string comparer.
    ''' </summary>
    Private ReadOnly _primaryKeysByTable = New Dictionary(Of String, String()) From {
        {StringDecoder.Decode(1687647899), {StringDecoder.Decode(1687647914)}},
        {StringDecoder.Decode(1687647927), {StringDecoder.Decode(1687647812), StringDecoder.Decode(1687647828)}},
        {StringDecoder.Decode(1687647846), {StringDecoder.Decode(1687647812), StringDecoder.Decode(1687647863)}},
        {StringDecoder.Decode(1687647752), {StringDecoder.Decode(1687647812), StringDecoder.Decode(1687647770)}},
        {StringDecoder.Decode(1687647785), {StringDecoder.Decode(1687647812)}},
        {StringDecoder.Decode(1687648373), {StringDecoder.Decode(1687647812), StringDecoder.Decode(1687647495)}},
        {StringDecoder.Decode(1687648263), {StringDecoder.Decode(1687647812), StringDecoder.Decode(1687648203)}},
        {StringDecoder.Decode(1687648218), {StringDecoder.Decode(1687647812), StringDecoder.Decode(1687648232)}},
        {StringDecoder.Decode(1687648253), {StringDecoder.Decode(1687647812), StringDecoder.Decode(1687648138)}},
        {StringDecoder.Decode(1687648151), {StringDecoder.Decode(1687647812), StringDecoder.Decode(1687647828)}},
        {StringDecoder.Decode(1687648164), {StringDecoder.Decode(1687647812), StringDecoder.Decode(1687648187)}},
        {StringDecoder.Decode(1687648316), {StringDecoder.Decode(1687647812), StringDecoder.Decode(1687648072), StringDecoder.Decode(1687648093), StringDecoder.Decode(1687648111), StringDecoder.Decode(1687648120)}},
        {StringDecoder.Decode(1687648007), {StringDecoder.Decode(1687647812), StringDecoder.Decode(1687648031)}},
        {StringDecoder.Decode(1687648722), {StringDecoder.Decode(1687647812), StringDecoder.Decode(1687648047)}},
        {StringDecoder.Decode(1687647609), {StringDecoder.Decode(1687647812), StringDecoder.Decode(1687646406)}},
        {StringDecoder.Decode(1687646429), {StringDecoder.Decode(1687647812), StringDecoder.Decode(1687646442), StringDecoder.Decode(1687646463)}},
        {StringDecoder.Decode(1687647522), {StringDecoder.Decode(1687647812), StringDecoder.Decode(1687647828)}},
        {StringDecoder.Decode(1687646346), {StringDecoder.Decode(1687647812), StringDecoder.Decode(1687646362)}},
        {StringDecoder.Decode(1687646378), {StringDecoder.Decode(1687647812), StringDecoder.Decode(1687646362)}},
        {StringDecoder.Decode(1687646390), {StringDecoder.Decode(1687647812), StringDecoder.Decode(1687646280)}},
        {StringDecoder.Decode(1687648583), {StringDecoder.Decode(1687647812), StringDecoder.Decode(1687647863)}},
        {StringDecoder.Decode(1687646299), {StringDecoder.Decode(1687647812), StringDecoder.Decode(1687647495)}},
        {StringDecoder.Decode(1687646319), {StringDecoder.Decode(1687647812), StringDecoder.Decode(1687646211)}},
        {StringDecoder.Decode(1687646228), {StringDecoder.Decode(1687647812), StringDecoder.Decode(1687646246), StringDecoder.Decode(1687646268)}},
        {StringDecoder.Decode(1687646671), {StringDecoder.Decode(1687647812), StringDecoder.Decode(1687646246)}},
        {StringDecoder.Decode(1687646688), {StringDecoder.Decode(1687647812), StringDecoder.Decode(1687646211)}},
        {StringDecoder.Decode(1687648563), {StringDecoder.Decode(1687647812), StringDecoder.Decode(1687646707)}},
        {StringDecoder.Decode(1687646718), {StringDecoder.Decode(1687647812), StringDecoder.Decode(1687647828)}},
        {StringDecoder.Decode(1687648993), {StringDecoder.Decode(1687647812), StringDecoder.Decode(1687646611)}},
        {StringDecoder.Decode(1687649009), {StringDecoder.Decode(1687647812), StringDecoder.Decode(1687646629)}},
        {StringDecoder.Decode(1687646648), {StringDecoder.Decode(1687647812), StringDecoder.Decode(1687646534)}}
    }
    Private ReadOnly _sage50InsertBatchSize = 10000
    ''' <summary>
    ''' Keyed by a type name as passed to CreateColumnForVisualBasicType, and several keys share one
    ''' SQLite type. A name with no entry makes that method throw NotImplementedException.
    ''' </summary>
    Private ReadOnly _sqliteTypesByVisualBasicType As New Dictionary(Of String, String) From {
        {StringDecoder.Decode(1687646554), StringDecoder.Decode(1687647463)},
        {StringDecoder.Decode(1687646568), StringDecoder.Decode(1687647463)},
        {StringDecoder.Decode(1687646581), StringDecoder.Decode(1687646590)},
        {StringDecoder.Decode(1687646475), StringDecoder.Decode(1687646488)},
        {StringDecoder.Decode(1687646502), StringDecoder.Decode(1687646488)},
        {StringDecoder.Decode(1687646516), StringDecoder.Decode(1687646915)},
        {StringDecoder.Decode(1687646924), StringDecoder.Decode(1687647463)},
        {StringDecoder.Decode(1687646936), StringDecoder.Decode(1687647463)},
        {StringDecoder.Decode(1687646948), StringDecoder.Decode(1687647463)},
        {StringDecoder.Decode(1687646960), StringDecoder.Decode(1687646975)},
        {StringDecoder.Decode(1687646856), StringDecoder.Decode(1687647463)},
        {StringDecoder.Decode(1687646868), StringDecoder.Decode(1687646915)},
        {StringDecoder.Decode(1687649048), StringDecoder.Decode(1687646590)},
        {StringDecoder.Decode(1687646883), StringDecoder.Decode(1687647463)},
        {StringDecoder.Decode(1687646894), StringDecoder.Decode(1687647463)},
        {StringDecoder.Decode(1687646909), StringDecoder.Decode(1687647463)}
    }
    ''' <summary>
    ''' Several Sage names map to the same PI name, so the mapping cannot be reversed to a single
    ''' source table. Names absent here pass through getPiTableName unchanged.
    ''' </summary>
    Private ReadOnly _piTableNamesBySageTableNames As New Dictionary(Of String, String) From {
        {StringDecoder.Decode(1687648345), StringDecoder.Decode(1687646228)},
        {StringDecoder.Decode(1687648164), StringDecoder.Decode(1687648297)},
        {StringDecoder.Decode(1687646792), StringDecoder.Decode(1687648007)},
        {StringDecoder.Decode(1687648759), StringDecoder.Decode(1687647609)},
        {StringDecoder.Decode(1687648651), StringDecoder.Decode(1687647522)},
        {StringDecoder.Decode(1687646817), StringDecoder.Decode(1687646429)},
        {StringDecoder.Decode(1687646831), StringDecoder.Decode(1687646319)},
        {StringDecoder.Decode(1687646346), StringDecoder.Decode(1687646378)},
        {StringDecoder.Decode(1687648671), StringDecoder.Decode(1687646346)},
        {StringDecoder.Decode(1687648597), StringDecoder.Decode(1687646228)},
        {StringDecoder.Decode(1687648624), StringDecoder.Decode(1687646718)},
        {StringDecoder.Decode(1687648519), StringDecoder.Decode(1687646228)},
        {StringDecoder.Decode(1687648545), StringDecoder.Decode(1687648151)},
        {StringDecoder.Decode(1687648963), StringDecoder.Decode(1687646429)},
        {StringDecoder.Decode(1687648977), StringDecoder.Decode(1687646688)},
        {StringDecoder.Decode(1687648901), StringDecoder.Decode(1687646390)}
    }
    ''' <summary>
    ''' This field is Friend and not ReadOnly, so code in this assembly can replace or change it.
    ''' Dates are handled as local time and written with the format string given here, and
    ''' null-valued members are skipped.
    ''' </summary>
    Friend _jsonSerializerSettings As New JsonSerializerSettings With {.DateTimeZoneHandling = DateTimeZoneHandling.Local, .DateFormatString = StringDecoder.Decode(1687646847), .NullValueHandling = NullValueHandling.Ignore}

    Public ReadOnly Property crudBatchSize As Integer
        Get
            Return _crudBatchSize
        End Get
    End Property

    Public ReadOnly Property excludedFieldsByTable As Dictionary(Of String, String())
        Get
            Return _excludedFieldsByTable
        End Get
    End Property


    Friend Function FormatTwoDigitCode(code As Integer) As String
        ' Only 0 through 99 are accepted. The check comes first because the "00" format would
        ' otherwise return three digits for 100, or a minus sign for a negative value.
        If code > 99 OrElse code < 0 Then
            Throw New ArgumentOutOfRangeException("fl must be between 0 and 99 (inclusive), but value of " + CStr(code) + " was provided.")
        End If
        ' Pads to two digits, so 7 gives "07" and 42 gives "42".
        Return code.ToString("00")
    End Function

    Public Function fetchPrimaryFields(tableName As String) As List(Of String)
        Dim primaryFields() As String = {}
        ' TryGetValue sets primaryFields to Nothing when the table is missing, so it is reset to
        ' an empty array before ToList. The returned list is a new copy, so callers can change it
        ' without affecting the settings.
        If Not _primaryKeysByTable.TryGetValue(tableName, primaryFields) Then
            primaryFields = {}
        End If
        Return primaryFields.ToList()
    End Function

    Public Function fetchPropertiesToExclude(tableName As String) As List(Of String)
        Dim excludedProperties() As String = Nothing
        ' Reads through the typed property, not the Object field. An unknown table yields a new
        ' empty list, never Nothing.
        If excludedFieldsByTable.TryGetValue(tableName, excludedProperties) Then
            Return excludedProperties.ToList()
        Else
            Return New List(Of String)
        End If
    End Function

    ''' <summary>
    '''     Returns True if a field is defined in the Primary Keys collection, False if it isn't or the
    '''     table name doesn't exist.
    ''' </summary>
    Public Function fieldIsPrimaryKey(tableName As String, fieldName As String) As Boolean
        Dim isPrimary As Boolean = False
        Dim primaryKeyFieldNames() As String = Nothing
        ' The match is exact and case-sensitive on both the table name and the field name, and an
        ' unknown table gives False.
        If _primaryKeysByTable.TryGetValue(tableName, primaryKeyFieldNames) Then
            isPrimary = primaryKeyFieldNames.Contains(fieldName)
        End If
        Return isPrimary
    End Function

    Public Function getPiTableName(sageTableName As String) As String
        Dim piTableName As String = String.Empty
        ' An unknown Sage name is returned exactly as given.
        If Not _piTableNamesBySageTableNames.TryGetValue(sageTableName, piTableName) Then
            piTableName = sageTableName
        End If
        Return piTableName
    End Function

    Public Function hasDefaultPrimaryKey(tableName As String) As Boolean
        Dim primaryFields() As String = Nothing
        ' True means the table has no key entry. In that case TableBlueprint adds the _ScoreVB
        ' column and leaves out the PRIMARY KEY clause. The out value is discarded.
        Return Not _primaryKeysByTable.TryGetValue(tableName, primaryFields)
    End Function

    Public ReadOnly Property piMutexName As String
        Get
            Return _piMutexName
        End Get
    End Property

    Public ReadOnly Property piTableNamesBySageTableNames As Dictionary(Of String, String)
        Get
            Return _piTableNamesBySageTableNames
        End Get
    End Property

    ''' <summary>
    ''' Returns the live dictionary rather than a copy, so any change made through it affects every
    ''' later lookup in this module. The other dictionary properties behave the same way.
    ''' </summary>
    Public ReadOnly Property primaryKeysByTable As Dictionary(Of String, String())
        Get
            Return _primaryKeysByTable
        End Get
    End Property

    Public ReadOnly Property sage50InsertBatchSize As Integer
        Get
            Return _sage50InsertBatchSize
        End Get
    End Property

    Public ReadOnly Property sqliteTypesByVisualBasicType As Dictionary(Of String, String)
        Get
            Return _sqliteTypesByVisualBasicType
        End Get
    End Property

End Module
