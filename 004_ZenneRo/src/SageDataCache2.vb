' Keeps a local cache of ledger records, each stored as JSON text in a per-entity table, and
' provides the schema upkeep, lookups and reports built on it. The constructor clears the tables
' tied to the current company. CreateSchema builds a new database, then sets SchemaVersion to
' BASE_VERSION so that OnSchemaLoaded replays every upgrade step before the version is raised to
' DATABASE_VERSION. OnSchemaLoaded runs only the steps whose threshold is above the stored
' version, then repeats a fixed series of passes on every load, driven by the static table lists.
' Records are read by key, in 999-key chunks, or through WhereClause lists turned into
' parameterised SQL, and per-table update values are kept in a dictionary that GetUpdateValues
' must fill before Set, Add or Remove. The document routines prune line items that a header no
' longer links, and the project cost analysis combines split, direct, stock, credit, committed and
' revenue records into one ProjectCostAnalysis.
Imports AdvantageCommonCode
Imports ZenneRo.CostCodeFunctions
Imports ZenneRo.CustomerFunctions
Imports ZenneRo.DataCacheClasses
Imports ZenneRo.LedgerDocumentFunctions
Imports ZenneRo.LineItemFunctions
Imports ZenneRo.ProjectFunctions
Imports ZenneRo.PurchaseOrderFunctions
Imports ZenneRo.SalesInvoiceFunctions
Imports ZenneRo.SalesOrderFunctions
Imports ZenneRo.StockUpdateFunctions
Imports ZenneRo.TransactionFunctions
Imports Newtonsoft.Json
Imports System.Text

''' <summary>
''' An instance holds two pieces of mutable state, updateValueCache and entityCallFailCount, that
''' last as long as the object. The shared lists and dictionaries below are only read. Table names
''' placed in statement text are concatenated, not bound; RegisterTable and the two map-entry
''' helpers bind them as values instead. Every table name used in SQL text comes from these static
''' lists, so they are the single place to keep names consistent.
''' </summary>
Friend NotInheritable Class SageDataCache2
    Inherits DatabaseBase

    ''' <summary>
    ''' Written into the version statement in CreateSchema and assigned to SchemaVersion after the
    ''' upgrade replay there. Raising it runs nothing by itself: a new step also needs its own If
    ''' block in OnSchemaLoaded and a matching UpgradeTo method.
    ''' </summary>
    Private Const DATABASE_VERSION As Integer = 91
    ''' <summary>
    ''' The version a brand-new database is treated as having while CreateSchema replays the
    ''' upgrades. Because 18 is below the lowest threshold in OnSchemaLoaded (20), every step from
    ''' UpgradeTo20 through UpgradeTo90 runs once on a new database, in order.
    ''' </summary>
    Private Const BASE_VERSION As Integer = 18

    ''' <summary>
    ''' Per table, maps each record key to its UInteger update value. Created lazily by
    ''' GetUpdateValues. SetUpdateValues, AddUpdateValues and RemoveUpdateValues work only on tables
    ''' that GetUpdateValues has already loaded and throw RecoverableException for any other table.
    ''' The cache is memory-only: this class reads update values from the database but never writes
    ''' them.
    ''' </summary>
    Private updateValueCache As Dictionary(Of String, Dictionary(Of String, UInteger)) = Nothing
    ''' <summary>
    ''' Per header table, maps each record number to how many times ProcessLedgerDocumentsWithItems
    ''' has found that document with no line items. Counts only rise, because nothing in this class
    ''' clears or lowers them, so the three-try allowance applies once per record for the life of
    ''' the instance.
    ''' </summary>
    Private entityCallFailCount As Dictionary(Of String, Dictionary(Of Integer, Short)) = Nothing

    ''' <summary>
    ''' All 36 cache tables. PrepareTables and AddUpdateValueColumns walk this list on every schema
    ''' load. A new cache table therefore belongs here as well as in its creation list, and in
    ''' TABLE_MAP_FLAGS and RegisterTable where it needs a map row.
    ''' </summary>
    Private Shared ALL_TABLE_NAMES As New List(Of String) From {
        StringTable.GetString(-54327103), StringTable.GetString(-54351921), StringTable.GetString(-54300836), StringTable.GetString(-54276960),
        StringTable.GetString(-54338325), StringTable.GetString(-54338538), StringTable.GetString(-54352324), StringTable.GetString(-54352354),
        StringTable.GetString(-54300850), StringTable.GetString(-54300823), StringTable.GetString(-54352369), StringTable.GetString(-54352267),
        StringTable.GetString(-54384908), StringTable.GetString(-54385183), StringTable.GetString(-54385316), StringTable.GetString(-54300910),
        StringTable.GetString(-54352294), StringTable.GetString(-54310881), StringTable.GetString(-54311163), StringTable.GetString(-54352312),
        StringTable.GetString(-54352194), StringTable.GetString(-54300763), StringTable.GetString(-54352224), StringTable.GetString(-54352236),
        StringTable.GetString(-54352141), StringTable.GetString(-54352166), StringTable.GetString(-54300881), StringTable.GetString(-54352583),
        StringTable.GetString(-54300867), StringTable.GetString(-54338476), StringTable.GetString(-54352605), StringTable.GetString(-54352623),
        StringTable.GetString(-54385020), StringTable.GetString(-54388754), StringTable.GetString(-54300749), StringTable.GetString(-54352639)
    }

    ''' <summary>
    ''' The 25 tables that CreateBaseTables creates together, first in UpgradeTo38 and again through
    ''' RecreateAllTables on every later load.
    ''' </summary>
    Private Shared BASE_TABLE_NAMES As New List(Of String) From {
        StringTable.GetString(-54300836), StringTable.GetString(-54338325), StringTable.GetString(-54338538), StringTable.GetString(-54352354),
        StringTable.GetString(-54300850), StringTable.GetString(-54300823), StringTable.GetString(-54352369), StringTable.GetString(-54384908),
        StringTable.GetString(-54385183), StringTable.GetString(-54385316), StringTable.GetString(-54300910), StringTable.GetString(-54352294),
        StringTable.GetString(-54352312), StringTable.GetString(-54352194), StringTable.GetString(-54300763), StringTable.GetString(-54352166),
        StringTable.GetString(-54300881), StringTable.GetString(-54352583), StringTable.GetString(-54300867), StringTable.GetString(-54338476),
        StringTable.GetString(-54352605), StringTable.GetString(-54352623), StringTable.GetString(-54385020), StringTable.GetString(-54388754),
        StringTable.GetString(-54300749)
    }

    ''' <summary>
    ''' Each TABLE_NAMES_Vnn list holds the tables introduced by UpgradeToNn, and the matching
    ''' CreateTablesVnn creates them there. RecreateAllTables repeats the routines it lists on every
    ''' load, so the same creation statements also run against tables that already exist.
    ''' </summary>
    Private Shared TABLE_NAMES_V51 As New List(Of String) From {
        StringTable.GetString(-54327103), StringTable.GetString(-54310881), StringTable.GetString(-54311163)
    }
    Private Shared TABLE_NAMES_V52 As New List(Of String) From {StringTable.GetString(-54352224)}
    Private Shared TABLE_NAMES_V55 As New List(Of String) From {StringTable.GetString(-54276960)}
    Private Shared TABLE_NAMES_V56 As New List(Of String) From {StringTable.GetString(-54351921), StringTable.GetString(-54352324)}
    Private Shared TABLE_NAMES_V57 As New List(Of String) From {StringTable.GetString(-54352267), StringTable.GetString(-54296107)}
    Private Shared TABLE_NAMES_V70 As New List(Of String) From {StringTable.GetString(-54352639)}
    Private Shared TABLE_NAMES_V71 As New List(Of String) From {StringTable.GetString(-54352141)}
    Private Shared TABLE_NAMES_V72 As New List(Of String) From {StringTable.GetString(-54352236)}

    ''' <summary>
    ''' These 21 tables each get a fixed statement in PrepareTables on every load, whether or not
    ''' they hold rows. PrepareTableIfNotEmpty then covers every table, but acts only on those with
    ''' rows.
    ''' </summary>
    Private Shared PREPARED_TABLE_NAMES As New List(Of String) From {
        StringTable.GetString(-54327103), StringTable.GetString(-54351921), StringTable.GetString(-54300836), StringTable.GetString(-54276960),
        StringTable.GetString(-54338325), StringTable.GetString(-54338538), StringTable.GetString(-54352324), StringTable.GetString(-54352354),
        StringTable.GetString(-54300850), StringTable.GetString(-54300823), StringTable.GetString(-54300910), StringTable.GetString(-54352312),
        StringTable.GetString(-54352194), StringTable.GetString(-54300763), StringTable.GetString(-54352224), StringTable.GetString(-54300881),
        StringTable.GetString(-54300867), StringTable.GetString(-54338476), StringTable.GetString(-54388754), StringTable.GetString(-54300749),
        StringTable.GetString(-54352294)
    }

    ''' <summary>
    ''' Sets the flag written into each table's map row by UpdateTableMapFlags at the very end of
    ''' every schema load. Three tables get 0 and the other 33 get 1. The flags are applied after
    ''' all upgrade steps and table passes have run.
    ''' </summary>
    Private Shared TABLE_MAP_FLAGS As New Dictionary(Of String, Integer) From {
        {StringTable.GetString(-54327103), 1}, {StringTable.GetString(-54351921), 1}, {StringTable.GetString(-54300836), 1},
        {StringTable.GetString(-54276960), 1}, {StringTable.GetString(-54338325), 1}, {StringTable.GetString(-54338538), 0},
        {StringTable.GetString(-54352324), 1}, {StringTable.GetString(-54352354), 1}, {StringTable.GetString(-54300850), 1},
        {StringTable.GetString(-54300823), 1}, {StringTable.GetString(-54352369), 1}, {StringTable.GetString(-54352267), 1},
        {StringTable.GetString(-54384908), 1}, {StringTable.GetString(-54385183), 1}, {StringTable.GetString(-54385316), 1},
        {StringTable.GetString(-54300910), 1}, {StringTable.GetString(-54352294), 1}, {StringTable.GetString(-54310881), 1},
        {StringTable.GetString(-54311163), 1}, {StringTable.GetString(-54352312), 1}, {StringTable.GetString(-54352194), 1},
        {StringTable.GetString(-54300763), 1}, {StringTable.GetString(-54352224), 0}, {StringTable.GetString(-54352236), 1},
        {StringTable.GetString(-54352141), 1}, {StringTable.GetString(-54352166), 1}, {StringTable.GetString(-54300881), 1},
        {StringTable.GetString(-54352583), 1}, {StringTable.GetString(-54300867), 1}, {StringTable.GetString(-54338476), 0},
        {StringTable.GetString(-54352605), 1}, {StringTable.GetString(-54352623), 1}, {StringTable.GetString(-54385020), 1},
        {StringTable.GetString(-54388754), 1}, {StringTable.GetString(-54300749), 1}, {StringTable.GetString(-54352639), 1}
    }

    ''' <summary>
    ''' These 17 tables are the ones for which hasColumn returns True. For them, LoadValues ends its
    ''' key query with an alternative column name instead of the key column that it reads back.
    ''' </summary>
    Private Shared ENTITIES_WITHOUT_COLUMN_NAMES_RECORD_KEYS As New List(Of String) From {
        StringTable.GetString(-54351921), StringTable.GetString(-54300836), StringTable.GetString(-54338538), StringTable.GetString(-54352354),
        StringTable.GetString(-54300850), StringTable.GetString(-54300823), StringTable.GetString(-54384908), StringTable.GetString(-54385183),
        StringTable.GetString(-54385316), StringTable.GetString(-54310881), StringTable.GetString(-54311163), StringTable.GetString(-54300763),
        StringTable.GetString(-54352224), StringTable.GetString(-54352605), StringTable.GetString(-54352623), StringTable.GetString(-54385020),
        StringTable.GetString(-54388754)
    }

    'Extra columns of each table, with their column definitions
    Private Shared entityJoinedTablesToSelect As New Dictionary(Of String, List(Of KeyValuePair(Of String, String))) From {
        {StringTable.GetString(-54351921), New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)(StringTable.GetString(-54352527), StringTable.GetString(-54352541))}},
        {StringTable.GetString(-54384908), New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)(StringTable.GetString(-54304274), StringTable.GetString(-54352559)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54381059), StringTable.GetString(-54352559)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54381066), StringTable.GetString(-54352541)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54381093), StringTable.GetString(-54352564))}},
        {StringTable.GetString(-54385183), New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)(StringTable.GetString(-54311138), StringTable.GetString(-54352541)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54311053), StringTable.GetString(-54352541))}},
        {StringTable.GetString(-54385316), New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)(StringTable.GetString(-54311138), StringTable.GetString(-54352541)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54352454), StringTable.GetString(-54296764)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54304274), StringTable.GetString(-54352559)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54352465), StringTable.GetString(-54352559)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54352503), StringTable.GetString(-54352564)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54352391), StringTable.GetString(-54352564)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54352407), StringTable.GetString(-54352564))}},
        {StringTable.GetString(-54311163), New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)(StringTable.GetString(-54311138), StringTable.GetString(-54352541)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54311053), StringTable.GetString(-54352541)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54352432), StringTable.GetString(-54352541)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54352445), StringTable.GetString(-54352564)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54352845), StringTable.GetString(-54352564))}},
        {StringTable.GetString(-54310881), New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)(StringTable.GetString(-54352860), StringTable.GetString(-54352541)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54352887), StringTable.GetString(-54296764)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54304274), StringTable.GetString(-54352559)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54352776), StringTable.GetString(-54352559)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54352503), StringTable.GetString(-54352564)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54352391), StringTable.GetString(-54352564)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54352796), StringTable.GetString(-54352564))}},
        {StringTable.GetString(-54300763), New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)(StringTable.GetString(-54352831), StringTable.GetString(-54352716)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54303763), StringTable.GetString(-54352559))}},
        {StringTable.GetString(-54352236), New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)(StringTable.GetString(-54352734), StringTable.GetString(-54352541))}},
        {StringTable.GetString(-54352141), New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)(StringTable.GetString(-54300763), StringTable.GetString(-54352541)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54352737), StringTable.GetString(-54352541)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54352768), StringTable.GetString(-54352541))}},
        {StringTable.GetString(-54300881), New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)(StringTable.GetString(-54306834), StringTable.GetString(-54352559))}},
        {StringTable.GetString(-54300867), New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)(StringTable.GetString(-54306834), StringTable.GetString(-54352559)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54370977), StringTable.GetString(-54352559)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54370994), StringTable.GetString(-54352559))}},
        {StringTable.GetString(-54352605), New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)(StringTable.GetString(-54311138), StringTable.GetString(-54352541)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54311053), StringTable.GetString(-54352541))}},
        {StringTable.GetString(-54352623), New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)(StringTable.GetString(-54352860), StringTable.GetString(-54352541)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54352887), StringTable.GetString(-54296764)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54304274), StringTable.GetString(-54352559)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54352654), StringTable.GetString(-54352559)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54352503), StringTable.GetString(-54352564)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54352391), StringTable.GetString(-54352564)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54352674), StringTable.GetString(-54352564))}},
        {StringTable.GetString(-54385020), New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)(StringTable.GetString(-54381066), StringTable.GetString(-54352541)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54353093), StringTable.GetString(-54352541)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54353105), StringTable.GetString(-54352541)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54353132), StringTable.GetString(-54352541))}},
        {StringTable.GetString(-54300749), New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)(StringTable.GetString(-54310164), StringTable.GetString(-54352559))}},
        {StringTable.GetString(-54352639), New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)(StringTable.GetString(-54353148), StringTable.GetString(-54352541)),
            New KeyValuePair(Of String, String)(StringTable.GetString(-54353132), StringTable.GetString(-54352541))}}
    }

    ''' <summary>
    ''' Lists the index names that DropIndexes drops on every load. Only the names reach the
    ''' statement; the table key just groups them.
    ''' </summary>
    Private Shared INDEXES_TO_DROP As New Dictionary(Of String, List(Of String)) From {
        {StringTable.GetString(-54384908), New List(Of String) From {StringTable.GetString(-54353039)}},
        {StringTable.GetString(-54385183), New List(Of String) From {StringTable.GetString(-54352911)}},
        {StringTable.GetString(-54385316), New List(Of String) From {
            StringTable.GetString(-54353362), StringTable.GetString(-54353317), StringTable.GetString(-54353262), StringTable.GetString(-54353206),
            StringTable.GetString(-54353662), StringTable.GetString(-54353480), StringTable.GetString(-54353410)}},
        {StringTable.GetString(-54352236), New List(Of String) From {StringTable.GetString(-54353865)}},
        {StringTable.GetString(-54352141), New List(Of String) From {StringTable.GetString(-54353817)}},
        {StringTable.GetString(-54352605), New List(Of String) From {StringTable.GetString(-54353771)}},
        {StringTable.GetString(-54352623), New List(Of String) From {
            StringTable.GetString(-54353720), StringTable.GetString(-54345973), StringTable.GetString(-54345912), StringTable.GetString(-54345848),
            StringTable.GetString(-54345784), StringTable.GetString(-54346218), StringTable.GetString(-54346156)}},
        {StringTable.GetString(-54385020), New List(Of String) From {StringTable.GetString(-54346091), StringTable.GetString(-54346039)}}
    }

    ''' <summary>
    ''' Passes the connection string and False to the base constructor, then clears the current
    ''' company's tables straight away, so Globals.CurrentCompany must be set before an instance is
    ''' created.
    ''' </summary>
    Friend Sub New(connectionString As String)
        MyBase.New(connectionString, False)

        ClearCompanyTables()
    End Sub

    ''' <summary>
    ''' Returns the extra column keys declared for the table in entityJoinedTablesToSelect, in
    ''' declaration order. It returns Nothing, not an empty list, when the table has none, so
    ''' callers must test for Nothing. Keys are returned whole, including any part that
    ''' AddMissingColumns cuts off at the separator.
    ''' </summary>
    Friend Shared Function GetColumnNames(tableName As String) As List(Of String)
        Dim fields As List(Of String) = Nothing

        If entityJoinedTablesToSelect.ContainsKey(tableName) Then
            fields = New List(Of String)
            For Each item As KeyValuePair(Of String, String) In entityJoinedTablesToSelect(tableName)
                fields.Add(item.Key)
            Next
        End If

        Return fields
    End Function

    ''' <summary>
    ''' Returns True only for tables listed in ENTITIES_WITHOUT_COLUMN_NAMES_RECORD_KEYS. LoadValues
    ''' uses it to choose the trailing column of its key query.
    ''' </summary>
    Friend Shared Function hasColumn(tableName As String) As Boolean
        Return ENTITIES_WITHOUT_COLUMN_NAMES_RECORD_KEYS.Contains(tableName)
    End Function

#Region "Structure"

    ''' <summary>
    ''' Builds a new database in three parts: one setup batch, the version statement, then the table
    ''' map. CreateTableMap must run before the replay because the upgrade steps add and update rows
    ''' in that map. For example, UpgradeTo59 changes the row that UpgradeTo56 inserts, and logs an
    ''' error when its update affects any count of rows other than one.
    ''' </summary>
    Protected Overrides Sub CreateSchema()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54325467), 53300, 0, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54325384), Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54325316), 53301, 0, 0)
        ' The version goes into the statement as text between two fixed parts, so with
        ' DATABASE_VERSION = 91 the digits 91 sit in the middle of the SQL.
        Dim sql As String = StringTable.GetString(-54325357) & CStr(DATABASE_VERSION) & StringTable.GetString(-54325462)
        MyBase.ExecuteBatch(sql, Nothing, 0, False)
        Me.CreateTableMap()

        'Run every upgrade step from the base version, then store the current version
        SchemaVersion = CStr(BASE_VERSION)
        OnSchemaLoaded()
        ' Must come after OnSchemaLoaded. If it were set first, every check there (91 < 20, 91 <
        ' 21 and so on) would be false, and a new database would get none of the upgrade steps,
        ' only the shared passes at the end.
        SchemaVersion = CStr(DATABASE_VERSION)
    End Sub

    ''' <summary>
    ''' Runs, lowest first, each step whose threshold is above the stored version. Example: a stored
    ''' 55 skips 20 through 55 (55 &lt; 55 is false) and runs 56, 57, 59, 60, 62, 70, 71, 72, 85, 89
    ''' and 90. SchemaVersion is parsed again at every check but is not changed between checks here,
    ''' and a non-numeric value makes Integer.Parse throw. The order matters because UpgradeTo59
    ''' updates a map row that UpgradeTo56 inserts.
    ''' </summary>
    Protected Overrides Sub OnSchemaLoaded()
        If Integer.Parse(SchemaVersion) < 20 Then
            UpgradeTo20()
        End If

        If Integer.Parse(SchemaVersion) < 21 Then
            UpgradeTo21()
        End If

        If Integer.Parse(SchemaVersion) < 34 Then
            UpgradeTo34()
        End If

        If Integer.Parse(SchemaVersion) < 38 Then
            UpgradeTo38()
        End If

        If Integer.Parse(SchemaVersion) < 39 Then
            UpgradeTo39()
        End If

        If Integer.Parse(SchemaVersion) < 48 Then
            UpgradeTo48()
        End If

        If Integer.Parse(SchemaVersion) < 49 Then
            UpgradeTo49()
        End If

        If Integer.Parse(SchemaVersion) < 51 Then
            UpgradeTo51()
        End If

        If Integer.Parse(SchemaVersion) < 52 Then
            UpgradeTo52()
        End If

        If Integer.Parse(SchemaVersion) < 53 Then
            UpgradeTo53()
        End If

        If Integer.Parse(SchemaVersion) < 55 Then
            UpgradeTo55()
        End If

        If Integer.Parse(SchemaVersion) < 56 Then
            UpgradeTo56()
        End If

        If Integer.Parse(SchemaVersion) < 57 Then
            UpgradeTo57()
        End If

        If Integer.Parse(SchemaVersion) < 59 Then
            UpgradeTo59()
        End If

        If Integer.Parse(SchemaVersion) < 60 Then
            UpgradeTo60()
        End If

        If Integer.Parse(SchemaVersion) < 62 Then
            UpgradeTo62()
        End If

        If Integer.Parse(SchemaVersion) < 70 Then
            UpgradeTo70()
        End If

        If Integer.Parse(SchemaVersion) < 71 Then
            UpgradeTo71()
        End If

        If Integer.Parse(SchemaVersion) < 72 Then
            UpgradeTo72()
        End If

        If Integer.Parse(SchemaVersion) < 85 Then
            UpgradeTo85()
        End If

        If Integer.Parse(SchemaVersion) < 89 Then
            UpgradeTo89()
        End If

        If Integer.Parse(SchemaVersion) < 90 Then
            UpgradeTo90()
        End If

        ' These six passes run on every load whatever the version, so each has to cope with
        ' running again on a database it has already handled. Tables are created before the passes
        ' that count their rows or check their columns. UpdateTableMapFlags runs last, after every
        ' map row has been registered or added.
        RecreateAllTables()
        PrepareTables()
        AddMissingColumns()
        AddUpdateValueColumns()
        DropIndexes()
        UpdateTableMapFlags()
    End Sub

    ''' <summary>
    ''' Runs two setup batches, then registers 19 tables through RegisterTable. Tables added later,
    ''' by UpgradeTo20, UpgradeTo21, UpgradeTo34 and the AddTableMapEntry steps, are left out here
    ''' and reach a new database through the replay in CreateSchema.
    ''' </summary>
    Private Sub CreateTableMap()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54346415), 53302, 0, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54346315), Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54346737), 53303, 0, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54346644), Nothing, 0, False)

        RegisterTable(StringTable.GetString(-54300836))
        RegisterTable(StringTable.GetString(-54338325))
        RegisterTable(StringTable.GetString(-54338538))
        RegisterTable(StringTable.GetString(-54352354))
        RegisterTable(StringTable.GetString(-54300850))
        RegisterTable(StringTable.GetString(-54300823))
        RegisterTable(StringTable.GetString(-54352369))
        RegisterTable(StringTable.GetString(-54384908))
        RegisterTable(StringTable.GetString(-54300910))
        RegisterTable(StringTable.GetString(-54352312))
        RegisterTable(StringTable.GetString(-54352194))
        RegisterTable(StringTable.GetString(-54300763))
        RegisterTable(StringTable.GetString(-54352166))
        RegisterTable(StringTable.GetString(-54300881))
        RegisterTable(StringTable.GetString(-54352583))
        RegisterTable(StringTable.GetString(-54300867))
        RegisterTable(StringTable.GetString(-54338476))
        RegisterTable(StringTable.GetString(-54388754))
        RegisterTable(StringTable.GetString(-54300749))
    End Sub

    ''' <summary>
    ''' Registers one table; RegisterTable supplies its key and file type.
    ''' </summary>
    Private Sub UpgradeTo20()
        RegisterTable(StringTable.GetString(-54385020))
    End Sub

    ''' <summary>
    ''' Registers the only table to which RegisterTable gives the PAYROLL file type instead of
    ''' ACCOUNTS.
    ''' </summary>
    Private Sub UpgradeTo21()
        RegisterTable(StringTable.GetString(-54352294))
    End Sub

    ''' <summary>
    ''' Registers four tables: the header and line tables that the document routines use for
    ''' invoices and for sales orders.
    ''' </summary>
    Private Sub UpgradeTo34()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54346986), 53309, 0, 0)
        RegisterTable(StringTable.GetString(-54385316))
        RegisterTable(StringTable.GetString(-54385183))
        RegisterTable(StringTable.GetString(-54352623))
        RegisterTable(StringTable.GetString(-54352605))
    End Sub

    ''' <summary>
    ''' Creates every BASE_TABLE_NAMES table; RecreateAllTables repeats this on every later load.
    ''' </summary>
    Private Sub UpgradeTo38()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54346903), 53310, 0, 0)
        CreateBaseTables()
    End Sub

    ''' <summary>
    ''' Calls CreateCacheTable once per entry, in list order.
    ''' </summary>
    Private Sub CreateBaseTables()
        For Each tableName As String In BASE_TABLE_NAMES
            CreateCacheTable(tableName)
        Next
    End Sub

    ''' <summary>
    ''' Runs one stored statement with a single fixed timestamp parameter, the same value that
    ''' ResetTable binds.
    ''' </summary>
    Private Sub UpgradeTo39()
        Dim parameters As New List(Of Object) From {New DateTime(1990, 1, 1, 1, 0, 0)}
        Me.ExecuteBatch(StringTable.GetString(-54346933), parameters, 0, False)
    End Sub

    ''' <summary>
    ''' Reads rows, rewrites one text column by replacing each of three substrings with a fourth,
    ''' and writes every row back by record id. All rows are read and rewritten in memory first, so
    ''' a duplicate record id makes values.Add throw before any row is updated. UpgradeTo49 works in
    ''' the other direction: the replacement used here becomes one of its search strings, and the
    ''' first search string here becomes its replacement.
    ''' </summary>
    Private Sub UpgradeTo48()
        Dim value As String
        Dim values As New Dictionary(Of Integer, String)
        Dim table As DataTable = Me.ExecuteQuery(StringTable.GetString(-54346861), Nothing, 0)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54305726) & CStr(table.Rows.Count) & StringTable.GetString(-54347217), 53435, 0, 0)
        Dim recordId As Object

        For Each row As DataRow In table.Rows
            ' CStr throws on a DBNull column value, which stops the step.
            value = CStr(row(StringTable.GetString(-54347243)))
            value = value.Replace(StringTable.GetString(-54347251), StringTable.GetString(-54347150))
            value = value.Replace(StringTable.GetString(-54347173), StringTable.GetString(-54347150))
            value = value.Replace(StringTable.GetString(-54347200), StringTable.GetString(-54347150))
            recordId = row(StringTable.GetString(-54309517))
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, CStr(StringTable.GetString(-54347095) & recordId), 53436, 0, 0)
            ' Keyed by record id so that the writes below pair each rewritten value with its row.
            values.Add(CInt(recordId), value)
        Next

        Dim sql As String = StringTable.GetString(-54347128)
        For Each pair As KeyValuePair(Of Integer, String) In values
            ' Binds the rewritten value first and the record id second, matching the order of the
            ' statement's placeholders.
            Me.ExecuteBatch(sql, New List(Of Object) From {pair.Value, pair.Key}, 0, False)
        Next
    End Sub

    ''' <summary>
    ''' Same pattern as UpgradeTo48 with its own read query, update statement and log text. The
    ''' three substrings replaced here all become the string that UpgradeTo48 searched for first.
    ''' </summary>
    Private Sub UpgradeTo49()
        Dim value As String
        Dim values As New Dictionary(Of Integer, String)
        Dim table As DataTable = Me.ExecuteQuery(StringTable.GetString(-54347034), Nothing, 0)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54305726) & CStr(table.Rows.Count) & StringTable.GetString(-54347414), 53437, 0, 0)
        Dim recordId As Object

        For Each row As DataRow In table.Rows
            value = CStr(row(StringTable.GetString(-54347243)))
            value = value.Replace(StringTable.GetString(-54347150), StringTable.GetString(-54347251))
            value = value.Replace(StringTable.GetString(-54347173), StringTable.GetString(-54347251))
            value = value.Replace(StringTable.GetString(-54347200), StringTable.GetString(-54347251))
            recordId = row(StringTable.GetString(-54309517))
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, CStr(StringTable.GetString(-54347428) & recordId), 53438, 0, 0)
            values.Add(CInt(recordId), value)
        Next

        Dim sql As String = StringTable.GetString(-54347333)
        For Each pair As KeyValuePair(Of Integer, String) In values
            Me.ExecuteBatch(sql, New List(Of Object) From {pair.Value, pair.Key}, 0, False)
        Next
    End Sub

    ''' <summary>
    ''' Adds map rows for three tables with file type 0, then creates those tables. AddTableMapEntry
    ''' only logs an insert that affects other than one row, so the step goes on to table creation
    ''' either way.
    ''' </summary>
    Friend Sub UpgradeTo51()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54347371), 53316, 0, 0)
        Me.AddTableMapEntry(StringTable.GetString(-54327103), StringTable.GetString(-54327173), 0)
        Me.AddTableMapEntry(StringTable.GetString(-54310881), StringTable.GetString(-54347273), 0)
        Me.AddTableMapEntry(StringTable.GetString(-54311163), StringTable.GetString(-54347303), 0)
        CreateTablesV51()
    End Sub

    Private Sub CreateTablesV51()
        For Each tableName As String In TABLE_NAMES_V51
            CreateCacheTable(tableName)
        Next
    End Sub

    ''' <summary>
    ''' Same shape as UpgradeTo51 for one table, whose TABLE_MAP_FLAGS value is 0.
    ''' </summary>
    Friend Sub UpgradeTo52()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54347317), 53317, 0, 0)
        Me.AddTableMapEntry(StringTable.GetString(-54352224), StringTable.GetString(-54347731), 0)
        CreateTablesV52()
    End Sub

    Private Sub CreateTablesV52()
        For Each tableName As String In TABLE_NAMES_V52
            CreateCacheTable(tableName)
        Next
    End Sub

    ''' <summary>
    ''' Adds each of two columns only when ColumnExists reports it missing, so the step can meet a
    ''' database that already has either column.
    ''' </summary>
    Private Sub UpgradeTo53()
        If Not Me.ColumnExists(StringTable.GetString(-54347748), StringTable.GetString(-54347764)) Then
            MyBase.ExecuteBatch(StringTable.GetString(-54347658), Nothing, 0, False)
        End If
        If Not Me.ColumnExists(StringTable.GetString(-54347620), StringTable.GetString(-54347645)) Then
            MyBase.ExecuteBatch(StringTable.GetString(-54347532), Nothing, 0, False)
        End If
    End Sub

    ''' <summary>
    ''' Runs on every load. The first loop runs unconditionally over PREPARED_TABLE_NAMES. The
    ''' second loop visits every table in ALL_TABLE_NAMES but acts only on tables holding rows, and
    ''' it tolerates tables whose count fails.
    ''' </summary>
    Private Sub PrepareTables()
        Dim tableName As String

        For Each tableName In PREPARED_TABLE_NAMES
            MyBase.ExecuteBatch(StringTable.GetString(-54348008) & tableName & StringTable.GetString(-54301379), Nothing, 0, False)
        Next

        For Each name As String In ALL_TABLE_NAMES
            PrepareTableIfNotEmpty(name)
        Next
    End Sub

    Private Sub UpdateTableMapFlags()
        For Each pair As KeyValuePair(Of String, Integer) In TABLE_MAP_FLAGS
            Dim tableName As String = pair.Key
            Dim flag As Integer = pair.Value
            ' The flag and the table name are concatenated into the statement text; both come only
            ' from TABLE_MAP_FLAGS.
            MyBase.ExecuteBatch(StringTable.GetString(-54347941) & CStr(flag) & StringTable.GetString(-54347851) & tableName & StringTable.GetString(-54301379), Nothing, 0, False)
        Next
    End Sub

    ''' <summary>
    ''' Adds a map row for one table with the same key that RegisterTable gives it, then creates the
    ''' table.
    ''' </summary>
    Friend Sub UpgradeTo55()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54347876), 53318, 0, 0)
        Me.AddTableMapEntry(StringTable.GetString(-54276960), StringTable.GetString(-54277569), 0)
        CreateTablesV55()
    End Sub

    Private Sub CreateTablesV55()
        For Each tableName As String In TABLE_NAMES_V55
            CreateCacheTable(tableName)
        Next
    End Sub

    ''' <summary>
    ''' Adds map rows for two tables, then creates them. The first row gets a different key from the
    ''' one RegisterTable gives that table; UpgradeTo59 later changes it to RegisterTable's key. The
    ''' second row's key matches RegisterTable.
    ''' </summary>
    Friend Sub UpgradeTo56()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54347778), 53319, 0, 0)
        Me.AddTableMapEntry(StringTable.GetString(-54351921), StringTable.GetString(-54347824), 0)
        Me.AddTableMapEntry(StringTable.GetString(-54352324), StringTable.GetString(-54347828), 0)
        CreateTablesV56()
    End Sub

    Private Sub CreateTablesV56()
        For Each tableName As String In TABLE_NAMES_V56
            CreateCacheTable(tableName)
        Next
    End Sub

    ''' <summary>
    ''' Adds map rows for two tables with file type 0 and creates both.
    ''' </summary>
    Friend Sub UpgradeTo57()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54348226), 53320, 0, 0)
        Me.AddTableMapEntry(StringTable.GetString(-54352267), StringTable.GetString(-54348272), 0)
        Me.AddTableMapEntry(StringTable.GetString(-54296107), StringTable.GetString(-54296479), 0)
        CreateTablesV57()
    End Sub

    Private Sub CreateTablesV57()
        For Each tableName As String In TABLE_NAMES_V57
            CreateCacheTable(tableName)
        Next
    End Sub

    ''' <summary>
    ''' Rewrites the key of the map row that UpgradeTo56 added for its first table, so it matches
    ''' the key RegisterTable uses for that table, and binds file type 0.
    ''' </summary>
    Friend Sub UpgradeTo59()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54348285), 53322, 0, 0)
        UpdateTableMapEntry(StringTable.GetString(-54351921), StringTable.GetString(-54277569), 0)
    End Sub

    Friend Sub UpgradeTo60()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54348197), 53324, 0, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54348109), Nothing, 0, False)
    End Sub

    ''' <summary>
    ''' Hands this instance to Globals.UserSession.LinkCustomerContacts while the schema loads. A
    ''' user session must therefore be in place whenever a new database is created or a database
    ''' below version 62 is opened.
    ''' </summary>
    Friend Sub UpgradeTo62()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54348083), 53325, 0, 0)
        Globals.UserSession.LinkCustomerContacts(Me)
    End Sub

#End Region

#Region "Split Details"

    ''' <summary>
    ''' Serialises the whole SplitDetails with Json.NET and runs one statement with HEADER_NUMBER as
    ''' the first parameter and the JSON as the second. The batch result is not checked.
    ''' </summary>
    Friend Sub SaveSplitDetails(details As SplitDetails)
        Dim json As String = JsonConvert.SerializeObject(details)
        Dim sql As String = StringTable.GetString(-54348544)
        Dim parameters As New List(Of Object) From {details.HEADER_NUMBER, json}
        Me.ExecuteBatch(sql, parameters, 0, False)
    End Sub

    ''' <summary>
    ''' Reads every stored row and deserialises its JSON column into a SplitDetails. There is no Try
    ''' here, so one unreadable row throws and no list is returned. A stored JSON null adds Nothing
    ''' to the list.
    ''' </summary>
    Friend Function LoadSplitDetails() As List(Of SplitDetails)
        Dim result As New List(Of SplitDetails)
        Dim table As DataTable = Me.ExecuteQuery(StringTable.GetString(-54348354), Nothing, 0)

        For Each row As DataRow In table.Rows
            Dim details As New SplitDetails()
            details = JsonConvert.DeserializeObject(Of SplitDetails)(CStr(row(StringTable.GetString(-54348292))))
            result.Add(details)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Runs one statement with the record id as its only parameter; the batch result is not
    ''' checked.
    ''' </summary>
    Friend Sub SetRecordStatus(recordId As Integer)
        Dim sql As String = StringTable.GetString(-54348298)
        Dim parameters As New List(Of Object) From {recordId}
        Me.ExecuteBatch(sql, parameters, 0, False)
    End Sub

#End Region

#Region "Structure"

    ''' <summary>
    ''' Adds the map row for the table in TABLE_NAMES_V70 and creates that table; it is the table
    ''' LoadStockCosts reads StockTransaction records from.
    ''' </summary>
    Friend Sub UpgradeTo70()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54348759), 53331, 0, 0)
        Me.AddTableMapEntry(StringTable.GetString(-54352639), StringTable.GetString(-54348789), 0)
        CreateTablesV70()
    End Sub

    Private Sub CreateTablesV70()
        For Each tableName As String In TABLE_NAMES_V70
            CreateCacheTable(tableName)
        Next
    End Sub

    ''' <summary>
    ''' Same for the table in TABLE_NAMES_V71, which the cost loaders search for ProjectTransaction
    ''' records.
    ''' </summary>
    Friend Sub UpgradeTo71()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54348676), 53332, 0, 0)
        Me.AddTableMapEntry(StringTable.GetString(-54352141), StringTable.GetString(-54348706), 0)
        CreateTablesV71()
    End Sub

    Private Sub CreateTablesV71()
        For Each tableName As String In TABLE_NAMES_V71
            CreateCacheTable(tableName)
        Next
    End Sub

    ''' <summary>
    ''' Same for the table in TABLE_NAMES_V72, which LoadDirectCosts and LoadCreditCosts query for
    ''' SageTransaction records.
    ''' </summary>
    Friend Sub UpgradeTo72()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54348736), 53333, 0, 0)
        Me.AddTableMapEntry(StringTable.GetString(-54352236), StringTable.GetString(-54348638), 0)
        CreateTablesV72()
    End Sub

    ''' <summary>
    ''' Adds one column only when ColumnExists reports it missing. The table checked is the same one
    ''' as in the second check of UpgradeTo53.
    ''' </summary>
    Friend Sub UpgradeTo85()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54348649), 53338, 0, 0)
        If Not Me.ColumnExists(StringTable.GetString(-54347620), StringTable.GetString(-54348567)) Then
            MyBase.ExecuteBatch(StringTable.GetString(-54348570), Nothing, 0, False)
        End If
    End Sub

    ''' <summary>
    ''' Empties one table and resets its stored timestamp through ResetTable, so none of its cached
    ''' rows survive this step.
    ''' </summary>
    Friend Sub UpgradeTo89()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54349034), 53340, 0, 0)
        ResetTable(StringTable.GetString(-54300763))
    End Sub

    ''' <summary>
    ''' The same reset for a second table, which LoadCommittedCosts reads purchase orders from.
    ''' </summary>
    Friend Sub UpgradeTo90()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54348960), 53341, 0, 0)
        ResetTable(StringTable.GetString(-54300881))
    End Sub

    Private Sub CreateTablesV72()
        For Each tableName As String In TABLE_NAMES_V72
            CreateCacheTable(tableName)
        Next
    End Sub

    ''' <summary>
    ''' Re-runs table creation for the base list and the version lists named here, on every load.
    ''' Each CreateCacheTable call issues all six of its statements again, against tables that may
    ''' already exist.
    ''' </summary>
    Friend Sub RecreateAllTables()
        CreateBaseTables()
        CreateTablesV51()
        CreateTablesV52()
        CreateTablesV55()
        CreateTablesV56()
        CreateTablesV57()
        CreateTablesV70()
        CreateTablesV71()
    End Sub

    ''' <summary>
    ''' Issues one statement built around the table name, then five statements that share one prefix
    ''' and embed the name twice each. All six run again on every load through RecreateAllTables,
    ''' and AddUpdateValueColumns uses the same prefix for one more statement per table.
    ''' </summary>
    Private Sub CreateCacheTable(tableName As String)
        MyBase.ExecuteBatch(StringTable.GetString(-54348867) & tableName & StringTable.GetString(-54348897), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54349130) & tableName & StringTable.GetString(-54349173) & tableName & StringTable.GetString(-54349058), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54349130) & tableName & StringTable.GetString(-54349088) & tableName & StringTable.GetString(-54349097), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54349130) & tableName & StringTable.GetString(-54349505) & tableName & StringTable.GetString(-54349529), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54349130) & tableName & StringTable.GetString(-54349562) & tableName & StringTable.GetString(-54349469), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54349130) & tableName & StringTable.GetString(-54349504) & tableName & StringTable.GetString(-54349395), Nothing, 0, False)
    End Sub

    ''' <summary>
    ''' Counts the table's rows with ExecuteScalarString and runs the follow-up statement only when
    ''' the count is above zero. Any exception, such as a missing table, a Nothing or non-numeric
    ''' result, or a failed statement, is swallowed so that one table cannot stop PrepareTables.
    ''' </summary>
    Private Sub PrepareTableIfNotEmpty(tableName As String)
        Try
            If Integer.Parse(Me.ExecuteScalarString(StringTable.GetString(-54349428) & tableName, 0, True)) > 0 Then
                MyBase.ExecuteBatch(StringTable.GetString(-54349336) & tableName & StringTable.GetString(-54301379), Nothing, 0, False)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Maps a table name to its key and file type, then inserts a map row. Every known name gets
    ''' ACCOUNTS except the one given PAYROLL. An unknown name returns without running any
    ''' statement. Several tables share a key. Where an upgrade step also adds a row for the same
    ''' table through AddTableMapEntry, compare the two keys before changing either.
    ''' </summary>
    Friend Sub RegisterTable(tableName As String)
        Dim tableKey As String = Nothing
        Dim name As String
        Dim fileType As SageDataCacheFileType = SageDataCacheFileType.ACCOUNTS

        name = tableName
        Select Case name
            Case StringTable.GetString(-54327103)
                tableKey = StringTable.GetString(-54327173)
            Case StringTable.GetString(-54351921)
                tableKey = StringTable.GetString(-54277569)
            Case StringTable.GetString(-54276960)
                tableKey = StringTable.GetString(-54277569)
            Case StringTable.GetString(-54300836)
                tableKey = StringTable.GetString(-54276430)
            Case StringTable.GetString(-54338325)
                tableKey = StringTable.GetString(-54303671)
            Case StringTable.GetString(-54338538)
                tableKey = StringTable.GetString(-54347828)
            Case StringTable.GetString(-54352324)
                tableKey = StringTable.GetString(-54347828)
            Case StringTable.GetString(-54352354)
                tableKey = StringTable.GetString(-54282635)
            Case StringTable.GetString(-54300850)
                tableKey = StringTable.GetString(-54332750)
            Case StringTable.GetString(-54300823)
                tableKey = StringTable.GetString(-54349779)
            Case StringTable.GetString(-54352369)
                tableKey = StringTable.GetString(-54349793)
            Case StringTable.GetString(-54352267)
                tableKey = StringTable.GetString(-54348272)
            Case StringTable.GetString(-54384908)
                tableKey = StringTable.GetString(-54349810)
            Case StringTable.GetString(-54385183)
                tableKey = StringTable.GetString(-54349711)
            Case StringTable.GetString(-54385316)
                tableKey = StringTable.GetString(-54349725)
            Case StringTable.GetString(-54300910)
                tableKey = StringTable.GetString(-54349739)
            Case StringTable.GetString(-54352294)
                tableKey = StringTable.GetString(-54349753)
                fileType = SageDataCacheFileType.PAYROLL
            Case StringTable.GetString(-54310881)
                tableKey = StringTable.GetString(-54347273)
            Case StringTable.GetString(-54311163)
                tableKey = StringTable.GetString(-54347303)
            Case StringTable.GetString(-54352312)
                tableKey = StringTable.GetString(-54349655)
            Case StringTable.GetString(-54352194)
                tableKey = StringTable.GetString(-54349671)
            Case StringTable.GetString(-54300763)
                tableKey = StringTable.GetString(-54349687)
            Case StringTable.GetString(-54352236)
                tableKey = StringTable.GetString(-54349573)
            Case StringTable.GetString(-54352141)
                tableKey = StringTable.GetString(-54348706)
            Case StringTable.GetString(-54352166)
                tableKey = StringTable.GetString(-54303575)
            Case StringTable.GetString(-54300881)
                tableKey = StringTable.GetString(-54349587)
            Case StringTable.GetString(-54352583)
                tableKey = StringTable.GetString(-54303559)
            Case StringTable.GetString(-54300867)
                tableKey = StringTable.GetString(-54332731)
            Case StringTable.GetString(-54338476)
                tableKey = StringTable.GetString(-54349602)
            Case StringTable.GetString(-54352623)
                tableKey = StringTable.GetString(-54349618)
            Case StringTable.GetString(-54352605)
                tableKey = StringTable.GetString(-54358224)
            Case StringTable.GetString(-54385020)
                tableKey = StringTable.GetString(-54358238)
            Case StringTable.GetString(-54388754)
                tableKey = StringTable.GetString(-54358251)
            Case StringTable.GetString(-54300749)
                tableKey = StringTable.GetString(-54358268)
            Case StringTable.GetString(-54352639)
                tableKey = StringTable.GetString(-54348789)
            Case Else
                Return
        End Select

        Dim sql As String = StringTable.GetString(-54358156)
        ' tableName fills the first and the fourth placeholder; fileType is passed as the enum
        ' value.
        Dim parameters As New List(Of Object) From {tableName, tableKey, fileType, tableName}
        Me.ExecuteBatch(sql, parameters, 0, False)
    End Sub

    ''' <summary>
    ''' Inserts one map row from name, key and file type. The batch result's GetCount() is expected
    ''' to be 1; any other count is logged as an error and the caller carries on.
    ''' </summary>
    Private Sub AddTableMapEntry(tableName As String, tableKey As String, fileType As Integer)
        Dim sql As String = StringTable.GetString(-54358046)
        Dim parameters As New List(Of Object) From {tableName, tableKey, fileType}
        If Me.ExecuteBatch(sql, parameters, 0, False).GetCount() <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54282099) & tableName & StringTable.GetString(-54322193) & tableKey & StringTable.GetString(-54322193) & CStr(fileType) & StringTable.GetString(-54298159), 53304, 0, 0)
        End If
    End Sub

    ''' <summary>
    ''' Changes the key and file type of an existing map row, with the name bound last. It uses the
    ''' same count check and logging as AddTableMapEntry, so a missing row only produces a log
    ''' entry.
    ''' </summary>
    Private Sub UpdateTableMapEntry(tableName As String, tableKey As String, fileType As Integer)
        Dim sql As String = StringTable.GetString(-54358512)
        Dim parameters As New List(Of Object) From {tableKey, fileType, tableName}
        If Me.ExecuteBatch(sql, parameters, 0, False).GetCount() <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54358441) & tableName & StringTable.GetString(-54322193) & tableKey & StringTable.GetString(-54322193) & CStr(fileType) & StringTable.GetString(-54298159), 53323, 0, 0)
        End If
    End Sub

    ''' <summary>
    ''' Builds a prefix from the current company name plus a fixed separator, then lists matching
    ''' rows with a query bound to the upper-cased prefix. For each row it runs the statement prefix
    ''' that ResetTable and ExecuteStatement put before a table name, followed by the row's value. A
    ''' final statement, bound to the same upper-cased prefix, runs after all of those.
    ''' </summary>
    Friend Sub ClearCompanyTables()
        Dim companyPrefix As String = Globals.CurrentCompany.GetName() & StringTable.GetString(-54300513)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54358361) & companyPrefix & StringTable.GetString(-54325462), 53307, 0, 0)
        ' Each returned row feeds exactly one statement in the loop below; no rows means only the
        ' final statement runs.
        Dim table As DataTable = Me.ExecuteQuery(StringTable.GetString(-54358319), New List(Of Object) From {companyPrefix.ToUpper()}, 0)
        Dim sql As String
        Dim parameters As List(Of Object)

        For Each row As DataRow In table.Rows
            ' The row value is concatenated into the statement text, not bound.
            Dim statement As String = CStr(StringTable.GetString(-54268351) & row(StringTable.GetString(-54358764)))
            MyBase.ExecuteBatch(statement, Nothing, 0, False)
        Next

        sql = StringTable.GetString(-54358780)
        parameters = New List(Of Object) From {companyPrefix.ToUpper()}
        Me.ExecuteBatch(sql, parameters, 0, False)
    End Sub

    ''' <summary>
    ''' For each extra column in entityJoinedTablesToSelect, adds the column to its table when it is
    ''' missing and then resets that table. Each column has its own Try, so a failed add is logged
    ''' as a warning and skips the reset for that column, and the loop goes on with the next one.
    ''' </summary>
    Private Sub AddMissingColumns()
        Dim columnName, tableName As String

        For Each tableColumns As KeyValuePair(Of String, List(Of KeyValuePair(Of String, String))) In entityJoinedTablesToSelect
            tableName = tableColumns.Key
            For Each column As KeyValuePair(Of String, String) In tableColumns.Value
                columnName = Nothing
                ' A key containing the separator is cut by DataHelpers.CutAtSeparator with True,
                ' and only the part it returns is checked and added as the column. GetColumnNames
                ' still returns the whole key.
                If column.Key.Contains(StringTable.GetString(-54392287)) Then
                    columnName = DataHelpers.CutAtSeparator(column.Key, StringTable.GetString(-54392287), True)
                Else
                    columnName = column.Key
                End If

                If Not Me.ColumnExists(tableName, columnName) Then
                    Try
                        MyBase.ExecuteBatch(StringTable.GetString(-54358719) & tableName & StringTable.GetString(-54358606) & columnName & StringTable.GetString(-54301985) & column.Value, Nothing, 0, False)
                        ' The reset runs once per added column, so a table that gains two columns
                        ' in one load is emptied twice.
                        ResetTable(tableName)
                    Catch ex As Exception
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54358617) & columnName & StringTable.GetString(-54358534) & tableName & StringTable.GetString(-54378644) & ex.ToString(), 53321, 0, 0)
                    End Try
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Empties the table with the shared delete prefix, then binds the fixed timestamp and the
    ''' table name to a second statement. UpgradeTo39 binds the same timestamp.
    ''' </summary>
    Private Sub ResetTable(tableName As String)
        MyBase.ExecuteBatch(StringTable.GetString(-54268351) & tableName, Nothing, 0, False)
        Dim parameters As New List(Of Object) From {New DateTime(1990, 1, 1, 1, 0, 0), tableName}
        Me.ExecuteBatch(StringTable.GetString(-54358545), parameters, 0, False)
    End Sub

    ''' <summary>
    ''' Adds the update-value column to every table in ALL_TABLE_NAMES where ColumnExists reports it
    ''' missing, and ignores a failed add. The second statement runs for every table on every load,
    ''' whether or not the column was missing, and uses the same prefix as the follow-up statements
    ''' in CreateCacheTable. LoadUpdateValues reads this column.
    ''' </summary>
    Private Sub AddUpdateValueColumns()
        For Each tableName As String In ALL_TABLE_NAMES
            If Not Me.ColumnExists(tableName, StringTable.GetString(-54359009)) Then
                Try
                    MyBase.ExecuteBatch(StringTable.GetString(-54358719) & tableName & StringTable.GetString(-54359032), Nothing, 0, False)
                Catch ex As Exception
                End Try
            End If
            MyBase.ExecuteBatch(StringTable.GetString(-54349130) & tableName & StringTable.GetString(-54358949) & tableName & StringTable.GetString(-54358974), Nothing, 0, False)
        Next
    End Sub

    ''' <summary>
    ''' Issues one drop statement per listed index name on every load, including names already
    ''' dropped on earlier loads; the batch results are not checked.
    ''' </summary>
    Private Sub DropIndexes()
        Dim tableIndexes As KeyValuePair(Of String, List(Of String))

        For Each tableIndexes In INDEXES_TO_DROP
            For Each indexName As String In tableIndexes.Value
                MyBase.ExecuteBatch(StringTable.GetString(-54358872) & indexName, Nothing, 0, False)
            Next
        Next
    End Sub

#End Region

#Region "Records"

    ''' <summary>
    ''' Returns every row of the table as key-column to value-column pairs. Dictionary.Add throws on
    ''' a repeated key, so the table must hold each key only once.
    ''' </summary>
    Friend Function GetTableMap(tableName As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        Dim row As DataRow
        Dim sql As String = StringTable.GetString(-54358902) & tableName & StringTable.GetString(-54358798)
        Dim table As DataTable = Me.ExecuteQuery(sql, Nothing, 0)

        For Each row In table.Rows
            result.Add(CStr(row(StringTable.GetString(-54378178))), CStr(row(StringTable.GetString(-54347243))))
        Next

        Return result
    End Function

    ''' <summary>
    ''' Splits the keys into chunks of 999 and merges each chunk's LoadValues result. Example: 2,500
    ''' keys give Ceiling(2500 / 999) = 3 chunks, covering indexes 0-998, 999-1997 and 1998-2499
    ''' (501 keys). An empty list returns an empty dictionary without a query; this matters because
    ''' LoadValues always writes at least one placeholder.
    ''' </summary>
    Friend Function LoadValuesInChunks(tableName As String, keys As List(Of String)) As Dictionary(Of String, String)
        Dim chunk, index As Integer
        Dim result As New Dictionary(Of String, String)

        If keys.Count > 0 Then
            Dim chunkKeys As List(Of String)
            For chunk = 0 To CInt(Math.Ceiling(keys.Count / 999) - 1)
                chunkKeys = New List(Of String)
                For index = chunk * 999 To Math.Min((chunk + 1) * 999, keys.Count) - 1
                    chunkKeys.Add(keys(index))
                Next

                ' Concat plus ToDictionary rebuilds the whole result for each chunk. It throws if
                ' the same key comes back from two chunks, for example when the input list repeats
                ' a key across a chunk boundary.
                result = result.Concat(LoadValues(tableName, chunkKeys)).ToDictionary(Function(pair) pair.Key, Function(pair) pair.Value)
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' Builds one placeholder per key and queries the table for those keys; hasColumn decides the
    ''' trailing column. Rows are read back through the key column and the value column. Example: 3
    ''' keys give the first placeholder plus 2 appended ones. A repeated key in the result makes
    ''' result.Add throw.
    ''' </summary>
    Private Function LoadValues(tableName As String, keys As List(Of String)) As Dictionary(Of String, String)
        Dim keyColumn As String
        Dim index As Integer
        Dim result As New Dictionary(Of String, String)
        Dim placeholders As New StringBuilder(StringTable.GetString(-54358840))
        Dim row As DataRow
        Dim sql As String
        Dim table As DataTable

        For index = 1 To keys.Count - 1
            placeholders.Append(StringTable.GetString(-54358848))
        Next

        keyColumn = Nothing
        If hasColumn(tableName) Then
            keyColumn = StringTable.GetString(-54381117)
        Else
            keyColumn = StringTable.GetString(-54378178)
        End If

        sql = StringTable.GetString(-54358902) & tableName & StringTable.GetString(-54359237) & placeholders.ToString() & StringTable.GetString(-54359279) & keyColumn
        ' ConvertAll turns the List(Of String) into the List(Of Object) that ExecuteQuery takes,
        ' keeping the order that matches the placeholders.
        table = Me.ExecuteQuery(sql, keys.ConvertAll(Of Object)(Function(key) key), 0)

        For Each row In table.Rows
            result.Add(CStr(row(StringTable.GetString(-54378178))), CStr(row(StringTable.GetString(-54347243))))
        Next

        Return result
    End Function

    ''' <summary>
    ''' Runs the shared delete prefix plus the table name through ExecuteQuery and discards the
    ''' returned table.
    ''' </summary>
    Friend Sub ExecuteStatement(tableName As String)
        Me.ExecuteQuery(StringTable.GetString(-54268351) & tableName, Nothing, 0)
    End Sub

    ''' <summary>
    ''' For FULL_LOAD, replaces the table's entry with an empty dictionary without reading the
    ''' database. Other update types read the table once through LoadUpdateValues and reuse the
    ''' cached entry afterwards. A copy is returned, so a caller's edits never touch the cache;
    ''' changes come back only through the three methods below. Example: a first incremental call
    ''' reads the table, and a second returns the cached values even if the table has since changed.
    ''' </summary>
    Friend Function GetUpdateValues(tableName As String, updateType As DataCacheUpdateType) As Dictionary(Of String, UInteger)
        If updateValueCache Is Nothing Then
            updateValueCache = New Dictionary(Of String, Dictionary(Of String, UInteger))
        End If

        If updateType = DataCacheUpdateType.FULL_LOAD Then
            If updateValueCache.ContainsKey(tableName) Then
                updateValueCache(tableName) = New Dictionary(Of String, UInteger)
            Else
                updateValueCache.Add(tableName, New Dictionary(Of String, UInteger))
            End If
        ElseIf Not updateValueCache.ContainsKey(tableName) Then
            updateValueCache.Add(tableName, LoadUpdateValues(tableName))
        End If

        Return New Dictionary(Of String, UInteger)(updateValueCache(tableName))
    End Function

    ''' <summary>
    ''' Overwrites values for keys already cached for a table that GetUpdateValues has loaded. An
    ''' unknown key throws RecoverableException partway through the loop, and pairs handled before
    ''' it stay applied.
    ''' </summary>
    Friend Sub SetUpdateValues(tableName As String, values As Dictionary(Of String, UInteger))
        If Not updateValueCache.ContainsKey(tableName) Then
            Throw New RecoverableException(StringTable.GetString(-54359293) & tableName & StringTable.GetString(-54359170))
        End If

        For Each pair As KeyValuePair(Of String, UInteger) In values
            If Not updateValueCache(tableName).ContainsKey(pair.Key) Then
                Throw New RecoverableException(StringTable.GetString(-54359136) & pair.Key & StringTable.GetString(-54359139) & tableName & StringTable.GetString(-54359051))
            End If
            updateValueCache(tableName)(pair.Key) = pair.Value
        Next
    End Sub

    ''' <summary>
    ''' Adds only keys not yet cached. A key already present keeps its cached value and the new
    ''' value is dropped without error, unlike in SetUpdateValues.
    ''' </summary>
    Friend Sub AddUpdateValues(tableName As String, values As Dictionary(Of String, UInteger))
        If Not updateValueCache.ContainsKey(tableName) Then
            Throw New RecoverableException(StringTable.GetString(-54359293) & tableName & StringTable.GetString(-54359490))
        End If

        For Each pair As KeyValuePair(Of String, UInteger) In values
            If Not updateValueCache(tableName).ContainsKey(pair.Key) Then
                updateValueCache(tableName).Add(pair.Key, pair.Value)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Removes the given keys; only the keys of values are used, not their values. An unknown key
    ''' throws partway through the loop, and removals made before it stay.
    ''' </summary>
    Friend Sub RemoveUpdateValues(tableName As String, values As Dictionary(Of String, UInteger))
        If Not updateValueCache.ContainsKey(tableName) Then
            Throw New RecoverableException(StringTable.GetString(-54359293) & tableName & StringTable.GetString(-54359444))
        End If

        For Each pair As KeyValuePair(Of String, UInteger) In values
            If Not updateValueCache(tableName).ContainsKey(pair.Key) Then
                Throw New RecoverableException(StringTable.GetString(-54359136) & pair.Key & StringTable.GetString(-54359139) & tableName & StringTable.GetString(-54359385))
            End If
            updateValueCache(tableName).Remove(pair.Key)
        Next
    End Sub

    ''' <summary>
    ''' Reads each row's key and update-value column. Text that UInteger.Parse rejects, such as an
    ''' empty string, a negative number or a number above UInteger.MaxValue, becomes 0 instead of
    ''' failing. A repeated key makes result.Add throw.
    ''' </summary>
    Private Function LoadUpdateValues(tableName As String) As Dictionary(Of String, UInteger)
        Dim result As New Dictionary(Of String, UInteger)
        Dim row As DataRow
        Dim value As UInteger
        Dim sql As String = StringTable.GetString(-54359319) & tableName
        Dim table As DataTable = Me.ExecuteQuery(sql, Nothing, 0)

        For Each row In table.Rows
            Dim text As String = CStr(row(StringTable.GetString(-54359009)))
            value = 0
            Try
                value = UInteger.Parse(text)
            Catch ex As Exception
            End Try
            result.Add(CStr(row(StringTable.GetString(-54378178))), value)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Looks up one row by key and deserialises its JSON column into T. Zero rows, or more than
    ''' one, give Nothing (the default of T), so callers must test for that.
    ''' </summary>
    Friend Function GetRecord(Of T)(tableName As String, key As String) As T
        Dim result As T
        result = Nothing
        Dim sql As String = StringTable.GetString(-54359342) & tableName & StringTable.GetString(-54359751)
        Dim parameters As New List(Of Object) From {key}
        Dim table As DataTable = Me.ExecuteQuery(sql, parameters, 0)

        If table.Rows.Count = 1 Then
            result = JsonConvert.DeserializeObject(Of T)(CStr(table.Rows(0)(StringTable.GetString(-54347243))))
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns True only when exactly one row matches the key; two matching rows give False, the
    ''' same as none.
    ''' </summary>
    Friend Function GetRecord(tableName As String, key As String) As Boolean
        Dim found As Boolean = False
        Dim sql As String = StringTable.GetString(-54359768) & tableName & StringTable.GetString(-54359751)
        Dim parameters As New List(Of Object) From {key}

        If Me.ExecuteQuery(sql, parameters, 0).Rows.Count = 1 Then
            found = True
        End If

        Return found
    End Function

    ''' <summary>
    ''' Passes pageSize 0 and offset 0, which turns off the row limit, and returns only the item
    ''' list.
    ''' </summary>
    Friend Function QueryRecords(Of T)(tableName As String, whereClauses As List(Of WhereClause), orderBy As String, orderDirection As String, joinClause As String) As List(Of T)
        Return Me.QueryRecordsWithPaging(Of T)(tableName, whereClauses, orderBy, orderDirection, 0, 0, joinClause).GetItems()
    End Function

    ''' <summary>
    ''' Builds a SELECT over the table with an optional join, conditions, order and page, then
    ''' deserialises each row's JSON column into T. Placeholders are written in a first pass over
    ''' whereClauses, and parameters are collected in a second pass in the same order, so both
    ''' Select blocks must be changed together. For paging it asks for one row more than pageSize;
    ''' that extra row sets Active and is not returned.
    ''' </summary>
    Friend Function QueryRecordsWithPaging(Of T)(tableName As String, whereClauses As List(Of WhereClause), orderBy As String, orderDirection As String, pageSize As Integer, offset As Integer, joinClause As String) As ItemState(Of T)
        Dim sql As String
        Dim clause As WhereClause
        Dim result As New ItemState(Of T)
        result.SetItems(New List(Of T))

        ' The table name appears twice in the SELECT text.
        sql = StringTable.GetString(-54267990) & tableName & StringTable.GetString(-54359777) & tableName
        If joinClause IsNot Nothing Then
            ' joinClause is appended as raw SQL after a single separator.
            sql = sql & StringTable.GetString(-54301985) & joinClause
        End If

        Dim parameters As List(Of Object)
        Dim rowCount, index As Integer
        Dim parameterClause As WhereClause
        Dim addAnd As Boolean
        Dim json As String
        Dim table As DataTable

        If whereClauses IsNot Nothing Then
            ' Pass Nothing when there are no conditions: a non-Nothing empty list still appends
            ' this text with nothing after it.
            sql &= StringTable.GetString(-54359796)
            addAnd = False
            For Each clause In whereClauses
                If addAnd Then
                    sql &= StringTable.GetString(-54359685)
                End If
                ' Field names are written into the SQL text, not bound.
                sql = sql & StringTable.GetString(-54301985) & clause.GetFieldName()

                ' Chooses the operator text. The comparisons against another column share their
                ' operator text with the plain greater-than and less-than cases; only the
                ' right-hand side differs below. An operator with no Case here adds no operator
                ' text.
                Select Case clause.GetComparisonOperator()
                    Case WhereClauseComparisonOperator.EQUALS
                        sql &= StringTable.GetString(-54359692)
                    Case WhereClauseComparisonOperator.NOT_EQUALS
                        sql &= StringTable.GetString(-54359700)
                    Case WhereClauseComparisonOperator.GREATER_THAN, WhereClauseComparisonOperator.GREATER_THAN_OTHER_COLUMN
                        sql &= StringTable.GetString(-54299034)
                    Case WhereClauseComparisonOperator.LESS_THAN, WhereClauseComparisonOperator.LESS_THAN_OTHER_COLUMN
                        sql &= StringTable.GetString(-54341001)
                    Case WhereClauseComparisonOperator.GREATER_THAN_OR_EQUAL_TO
                        sql &= StringTable.GetString(-54359705)
                    Case WhereClauseComparisonOperator.LESS_THAN_OR_EQUAL_TO
                        sql &= StringTable.GetString(-54359714)
                    Case WhereClauseComparisonOperator.LIKE
                        sql &= StringTable.GetString(-54359735)
                    Case WhereClauseComparisonOperator.IN
                        sql &= StringTable.GetString(-54359740)
                        ' IN writes an opening, then one more placeholder text for each list
                        ' element after the first, then a closing. Example: 4 values append 3
                        ' extra placeholder texts. The filter value must be a List(Of Object), or
                        ' CType throws.
                        For index = 1 To CType(clause.GetFilterValue(), List(Of Object)).Count - 1
                            sql &= StringTable.GetString(-54359629)
                        Next
                        sql &= StringTable.GetString(-54298159)
                End Select

                Select Case clause.GetComparisonOperator()
                    Case WhereClauseComparisonOperator.IN
                        'Placeholders were added above
                    Case WhereClauseComparisonOperator.GREATER_THAN_OTHER_COLUMN, WhereClauseComparisonOperator.LESS_THAN_OTHER_COLUMN
                        'Compared with another column, so the value is written into the statement
                        sql = CStr(sql & clause.GetFilterValue())
                    Case Else
                        ' Every other operator gets a single placeholder, matched by exactly one
                        ' parameter in the second pass.
                        sql &= StringTable.GetString(-54358840)
                End Select

                addAnd = True
            Next
        End If

        If orderBy IsNot Nothing Then
            sql = sql & StringTable.GetString(-54359635) & orderBy
            ' Only a direction that equals the fixed direction text after ToUpper adds anything.
            ' Any other value, including Nothing, leaves the ORDER BY column without a direction.
            If orderDirection IsNot Nothing AndAlso orderDirection.ToUpper() = StringTable.GetString(-54359652) Then
                sql &= StringTable.GetString(-54359671)
            End If
        End If

        If pageSize > 0 Then
            ' Requests pageSize + 1 rows starting at offset; for example, pageSize 20 and offset
            ' 40 ask for 21 rows starting at row 40. Offset is ignored when pageSize is 0.
            sql = sql & StringTable.GetString(-54359675) & CStr(pageSize + 1) & StringTable.GetString(-54359565) & CStr(offset)
        End If

        parameters = New List(Of Object)
        If whereClauses IsNot Nothing Then
            ' Follows the same walk as the SQL pass: IN adds each list element, a column
            ' comparison adds nothing, and every other clause adds its single filter value.
            For Each parameterClause In whereClauses
                Select Case parameterClause.GetComparisonOperator()
                    Case WhereClauseComparisonOperator.IN
                        For Each value As Object In CType(parameterClause.GetFilterValue(), List(Of Object))
                            parameters.Add(value)
                        Next
                    Case WhereClauseComparisonOperator.GREATER_THAN_OTHER_COLUMN, WhereClauseComparisonOperator.LESS_THAN_OTHER_COLUMN
                        'No parameter for a column comparison
                    Case Else
                        parameters.Add(parameterClause.GetFilterValue())
                End Select
            Next
        End If

        table = Me.ExecuteQuery(sql, parameters, 0)
        rowCount = 0
        For Each row As DataRow In table.Rows
            rowCount += 1
            ' With pageSize 20, the 21st row only shows that another page exists: Active is set
            ' and the loop stops before that row is deserialised.
            If pageSize > 0 AndAlso rowCount > pageSize Then
                result.SetActive(True)
                Exit For
            End If

            json = CStr(row(StringTable.GetString(-54347243)))
            ' A row whose JSON fails to deserialise is logged and skipped, so a page can carry
            ' fewer than pageSize items.
            Try
                result.GetItems().Add(JsonConvert.DeserializeObject(Of T)(json))
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54359584) & GetType(T).ToString() & StringTable.GetString(-54265416) & json & StringTable.GetString(-54360006) & ex.ToString(), 53311, 0, 0)
            End Try
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns the first record whose field equals the value, or Nothing. No order is given, so
    ''' when several records match, the first one depends on the query's natural order.
    ''' </summary>
    Friend Function FindFirstRecord(Of T)(tableName As String, fieldName As String, value As Object) As T
        Dim result As T
        result = Nothing
        Dim clauses As New List(Of WhereClause) From {New WhereClause(fieldName, value, WhereClauseComparisonOperator.EQUALS)}
        Dim records As List(Of T) = Me.QueryRecords(Of T)(tableName, clauses, Nothing, StringTable.GetString(-54311067), Nothing)

        If records.Count > 0 Then
            result = records.First()
        End If

        Return result
    End Function

#End Region

#Region "Documents"

    ''' <summary>
    ''' For each record number, from the last in the list to the first, loads the document header,
    ''' attaches its line items and writes its ledger description back. A missing header is logged
    ''' and skipped. A document without line items, or a write whose result's GetEnabled() is False,
    ''' stops the loop and returns False, leaving the records at lower list indexes unprocessed. All
    ''' three document types use the same key field.
    ''' </summary>
    Friend Function ProcessLedgerDocuments(documentType As SageDocumentType, recordNumbers As List(Of Integer)) As Boolean
        Dim headerTable As String
        Dim recordNumber As Integer
        Dim document As LedgerDocument
        Dim lineTable, keyField As String
        Dim index As Integer
        Dim success As Boolean = True
        headerTable = Nothing
        lineTable = Nothing
        keyField = Nothing
        Dim whereClauses As List(Of WhereClause)
        Dim sql As String

        Select Case documentType
            Case SageDocumentType.INVOICE
                headerTable = StringTable.GetString(-54385316)
                lineTable = StringTable.GetString(-54385183)
                keyField = StringTable.GetString(-54311138)
            Case SageDocumentType.SALES_ORDER
                headerTable = StringTable.GetString(-54352623)
                lineTable = StringTable.GetString(-54352605)
                keyField = StringTable.GetString(-54311138)
            Case SageDocumentType.PURCHASE_ORDER
                headerTable = StringTable.GetString(-54310881)
                lineTable = StringTable.GetString(-54311163)
                keyField = StringTable.GetString(-54311138)
        End Select

        ' One update statement is reused for every record; the description binds first and the
        ' record number second.
        sql = StringTable.GetString(-54267944) & headerTable & StringTable.GetString(-54360018)
        ' Two clauses are created once and refilled for each record: the key field equals the
        ' record number, and the second field is at least the header's FIRST_ITEM.
        whereClauses = New List(Of WhereClause) From {
            New WhereClause(keyField, 0, WhereClauseComparisonOperator.EQUALS),
            New WhereClause(StringTable.GetString(-54304983), 0, WhereClauseComparisonOperator.GREATER_THAN_OR_EQUAL_TO)
        }

        For index = recordNumbers.Count - 1 To 0 Step -1
            recordNumber = recordNumbers(index)
            document = Nothing
            Dim description As String
            Dim parameters As List(Of Object)

            Select Case documentType
                Case SageDocumentType.INVOICE
                    ' The header is fetched by the record number as text; Nothing comes back
                    ' unless exactly one row matches.
                    document = Me.GetRecord(Of Invoice)(headerTable, CStr(recordNumber))
                Case SageDocumentType.SALES_ORDER
                    document = Me.GetRecord(Of SalesOrder)(headerTable, CStr(recordNumber))
                Case SageDocumentType.PURCHASE_ORDER
                    document = Me.GetRecord(Of PurchaseOrder)(headerTable, CStr(recordNumber))
            End Select

            If document Is Nothing Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, headerTable & StringTable.GetString(-54301985) & CStr(recordNumber) & StringTable.GetString(-54360061), 53314, 0, 0)
            Else
                ' Refilling the shared clause objects replaces the previous record's values before
                ' the query runs.
                whereClauses(0).SetFilterValue(recordNumber)
                whereClauses(1).SetFilterValue(document.FIRST_ITEM)
                ' Lines come back ordered and unpaged and are attached to the document before its
                ' description is built.
                document.lineItems = Me.QueryRecordsWithPaging(Of LineItem)(lineTable, whereClauses, StringTable.GetString(-54311053), StringTable.GetString(-54311067), 0, 0, Nothing).GetItems()

                If Not document.lineItems.hasItems() Then
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54359902) & headerTable & StringTable.GetString(-54301985) & CStr(recordNumber) & StringTable.GetString(-54359928), 53312, 0, 0)
                    success = False
                    Exit For
                End If

                ' getLedgerDocumentDescription(False) runs on the document that now holds its line
                ' items.
                description = document.getLedgerDocumentDescription(False)
                parameters = New List(Of Object) From {description, CStr(recordNumber)}
                If Not Me.ExecuteBatch(sql, parameters, 0, False).GetEnabled() Then
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54359841) & headerTable & StringTable.GetString(-54301985) & CStr(recordNumber) & StringTable.GetString(-54359868), 53313, 0, 0)
                    success = False
                    Exit For
                End If
            End If
        Next

        Return success
    End Function

    ''' <summary>
    ''' Repairs cached line items for a set of documents, then deletes all lines of removed
    ''' documents. For each record number, last to first, it loads the header, reads every line with
    ''' that header's key, follows the FIRST_ITEM/NEXT_ITEM chain and deletes lines not on it, in
    ''' batches of at most 999 record numbers. A missing header is logged and skipped. A document
    ''' with no lines stops the run with False on its first three attempts. The loop over
    ''' deletedRecordNumbers runs even when the first loop stopped early.
    ''' </summary>
    Friend Function ProcessLedgerDocumentsWithItems(documentType As SageDocumentType, recordNumbers As List(Of Integer), deletedRecordNumbers As List(Of Integer)) As Boolean
        Dim headerTable As String
        Dim recordNumber As Integer
        Dim lineTable As String
        Dim placeholders As StringBuilder
        Dim parameters As List(Of Object)
        Dim success As Boolean = True
        headerTable = Nothing
        lineTable = Nothing
        Dim keyField As String = Nothing
        Dim document As LedgerDocument
        Dim deletedNumber, index As Integer
        Dim linkedItems As List(Of Integer)
        Dim deletedIndex As Integer
        Dim lineItems As List(Of LineItem)
        Dim item As LineItem
        Dim whereClauses As List(Of WhereClause)
        Dim staleItem As LineItem
        Dim deleteSql As String

        Select Case documentType
            Case SageDocumentType.INVOICE
                headerTable = StringTable.GetString(-54385316)
                lineTable = StringTable.GetString(-54385183)
                keyField = StringTable.GetString(-54311138)
            Case SageDocumentType.SALES_ORDER
                headerTable = StringTable.GetString(-54352623)
                lineTable = StringTable.GetString(-54352605)
                keyField = StringTable.GetString(-54311138)
            Case SageDocumentType.PURCHASE_ORDER
                headerTable = StringTable.GetString(-54310881)
                lineTable = StringTable.GetString(-54311163)
                keyField = StringTable.GetString(-54311138)
        End Select

        ' One clause is reused for every record: the key field equals the record number. Unlike
        ' ProcessLedgerDocuments there is no lower bound on the item number, so every line of the
        ' document is read.
        whereClauses = New List(Of WhereClause) From {New WhereClause(keyField, 0, WhereClauseComparisonOperator.EQUALS)}

        For index = recordNumbers.Count - 1 To 0 Step -1
            recordNumber = recordNumbers(index)
            document = Nothing

            Select Case documentType
                Case SageDocumentType.INVOICE
                    document = Me.GetRecord(Of Invoice)(headerTable, CStr(recordNumber))
                Case SageDocumentType.SALES_ORDER
                    document = Me.GetRecord(Of SalesOrder)(headerTable, CStr(recordNumber))
                Case SageDocumentType.PURCHASE_ORDER
                    document = Me.GetRecord(Of PurchaseOrder)(headerTable, CStr(recordNumber))
            End Select

            If document Is Nothing Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, headerTable & StringTable.GetString(-54301985) & CStr(recordNumber) & StringTable.GetString(-54360061), 53327, 0, 0)
            Else
                whereClauses(0).SetFilterValue(recordNumber)
                lineItems = Me.QueryRecordsWithPaging(Of LineItem)(lineTable, whereClauses, StringTable.GetString(-54311053), StringTable.GetString(-54311067), 0, 0, Nothing).GetItems()

                If Not lineItems.hasItems() Then
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54359902) & headerTable & StringTable.GetString(-54301985) & CStr(recordNumber) & StringTable.GetString(-54360288), 53328, 0, 0)

                    ' Counts attempts per header table and record number. Trace: attempts 1, 2 and
                    ' 3 find counts 0, 1 and 2, raise them and stop with False. The fourth attempt
                    ' finds 3, logs, and carries on with an empty line list, so nothing is deleted
                    ' for that document.
                    If entityCallFailCount Is Nothing Then
                        entityCallFailCount = New Dictionary(Of String, Dictionary(Of Integer, Short))
                    End If
                    If Not entityCallFailCount.ContainsKey(headerTable) Then
                        entityCallFailCount(headerTable) = New Dictionary(Of Integer, Short)
                    End If
                    If Not entityCallFailCount(headerTable).ContainsKey(recordNumber) Then
                        entityCallFailCount(headerTable)(recordNumber) = 0
                    End If

                    'Retry a few times before accepting a document without lines
                    If entityCallFailCount(headerTable)(recordNumber) < 3 Then
                        entityCallFailCount(headerTable)(recordNumber) += 1S
                        success = False
                        Exit For
                    End If

                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54360203) & headerTable & StringTable.GetString(-54301985) & CStr(recordNumber) & StringTable.GetString(-54360132), 53339, 0, 0)
                End If

                'Follow the chain of line items from the first item
                linkedItems = New List(Of Integer)
                linkedItems.Add(document.FIRST_ITEM)
                For Each item In lineItems
                    ' Only items that come after their predecessor in query order are linked,
                    ' because each line is looked at once.
                    If linkedItems.Contains(CInt(item.RecordNumber)) Then
                        If item.NEXT_ITEM = 0 Then
                            Exit For
                        End If
                        linkedItems.Add(item.NEXT_ITEM)
                    End If
                Next

                'Delete the items that are no longer linked
                placeholders = New StringBuilder()
                ' Unlinked record numbers are gathered as string parameters, each with a
                ' question-mark placeholder, joined by the fixed separator.
                parameters = New List(Of Object)
                For Each staleItem In lineItems
                    If Not linkedItems.Contains(CInt(staleItem.RecordNumber)) Then
                        If placeholders.Length <> 0 Then
                            placeholders.Append(StringTable.GetString(-54322193))
                        End If
                        placeholders.Append("?"c)
                        parameters.Add(staleItem.RecordNumber.ToString())
                    End If

                    ' A full batch of 999 parameters is deleted at once and both builders are
                    ' cleared, so no single delete binds more than 999 values; whatever remains is
                    ' deleted after the loop.
                    If parameters.Count = 999 Then
                        If Not Me.DeleteLineItems(lineTable, placeholders, parameters) Then
                            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54360172) & headerTable & StringTable.GetString(-54301985) & CStr(recordNumber) & StringTable.GetString(-54360066), 53329, 0, 0)
                            success = False
                            Exit For
                        End If
                        placeholders.Clear()
                        parameters.Clear()
                    End If
                Next

                ' Deletes the last partial batch, if there is one.
                If parameters.Count > 0 AndAlso Not Me.DeleteLineItems(lineTable, placeholders, parameters) Then
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54360172) & headerTable & StringTable.GetString(-54301985) & CStr(recordNumber) & StringTable.GetString(-54360066), 53329, 0, 0)
                    success = False
                    Exit For
                End If
            End If
        Next

        ' Deletes every line whose key field equals a removed document number, one statement per
        ' number, from the last number to the first. A failed delete stops this loop with False.
        deleteSql = StringTable.GetString(-54268351) & lineTable & StringTable.GetString(-54360102) & keyField & StringTable.GetString(-54383294)
        Dim deleteParameters As List(Of Object)

        For deletedIndex = deletedRecordNumbers.Count - 1 To 0 Step -1
            deletedNumber = deletedRecordNumbers(deletedIndex)

            Select Case documentType
                Case SageDocumentType.INVOICE
                    Me.GetRecord(Of Invoice)(headerTable, CStr(deletedNumber))
                Case SageDocumentType.SALES_ORDER
                    Me.GetRecord(Of SalesOrder)(headerTable, CStr(deletedNumber))
                Case SageDocumentType.PURCHASE_ORDER
                    Me.GetRecord(Of PurchaseOrder)(headerTable, CStr(deletedNumber))
            End Select

            deleteParameters = New List(Of Object) From {deletedNumber}
            If Not Me.ExecuteBatch(deleteSql, deleteParameters, 0, False).GetEnabled() Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54360172) & headerTable & StringTable.GetString(-54301985) & CStr(deletedNumber) & StringTable.GetString(-54360066), 53330, 0, 0)
                success = False
                Exit For
            End If
        Next

        Return success
    End Function

    ''' <summary>
    ''' Places the collected placeholders between the delete prefix for the line table and the
    ''' closing text, and reports the batch result's GetEnabled().
    ''' </summary>
    Private Function DeleteLineItems(lineTable As String, placeholders As StringBuilder, parameters As List(Of Object)) As Boolean
        Dim sqlStart As String = StringTable.GetString(-54268351) & lineTable & StringTable.GetString(-54360120)
        Dim sqlEnd As String = StringTable.GetString(-54298159)
        Return Me.ExecuteBatch(sqlStart & placeholders.ToString() & sqlEnd, parameters, 0, False).GetEnabled()
    End Function

#End Region

#Region "Project Cost Analysis"

    ''' <summary>
    ''' Fills actual costs, committed costs and revenue, each in its own Try. A failure in one is
    ''' logged as a warning and leaves whatever that loader had set before failing, while the other
    ''' two still run. The loaders set mayBeOutOfDate when a linked record is missing.
    ''' </summary>
    Friend Function GetProjectCostAnalysis(projectId As Integer, reserved As Integer) As ProjectCostAnalysis
        Dim analysis As New ProjectCostAnalysis()
        analysis.projectId = projectId

        Try
            Me.LoadActualCosts(analysis, projectId)
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54360516) & ex.ToString(), 0, 0, 0)
        End Try

        Try
            LoadCommittedCosts(analysis, projectId)
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54360576) & ex.ToString(), 0, 0, 0)
        End Try

        Try
            LoadRevenue(analysis, projectId)
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54360503) & ex.ToString(), 0, 0, 0)
        End Try

        Return analysis
    End Function

    ''' <summary>
    ''' Resets the actual list and total, appends from four sources, then sorts. Each actual's sort
    ''' key is its formatted date, its transaction number and a running counter; the counter keeps
    ''' keys unique, since SortedList.Add throws on a duplicate. Keys compare as text: on the same
    ''' date, tranNumber 12 with counter 1 ("121") sorts before tranNumber 5 with counter 0 ("50").
    ''' </summary>
    Private Sub LoadActualCosts(analysis As ProjectCostAnalysis, projectId As Integer)
        analysis.actuals = New List(Of ProjectActualCostOrRevenue)
        analysis.actualCosts = 0D

        LoadSplitCosts(analysis, projectId)
        LoadDirectCosts(analysis, projectId)
        LoadStockCosts(analysis, projectId)
        LoadCreditCosts(analysis, projectId)

        'Sort the actuals by date and transaction number
        Dim sortedActuals As New SortedList(Of String, ProjectActualCostOrRevenue)
        Dim counter As Integer = 0
        For Each actual As ProjectActualCostOrRevenue In analysis.actuals
            sortedActuals.Add(actual.tranDate.ToString(StringTable.GetString(-54360423)) & CStr(actual.tranNumber) & CStr(counter), actual)
            counter += 1
        Next

        ' Only the order changes here; actualCosts was already summed as items were added.
        analysis.actuals = sortedActuals.Values.ToList()
    End Sub

    ''' <summary>
    ''' Reads the purchase-side split records for the project, limited to the five listed
    ''' TransactionTypes and to a third field equal to 0. Each split is linked to a project
    ''' transaction through TRAN_NUMBER when one exists (otherwise 0) and takes its sign from the
    ''' split type. It is counted only when its header record is found; otherwise the analysis is
    ''' flagged mayBeOutOfDate and the split is left out of both the list and the total.
    ''' </summary>
    Private Sub LoadSplitCosts(analysis As ProjectCostAnalysis, projectId As Integer)
        Dim actual As ProjectActualCostOrRevenue
        Dim split As SplitData
        Dim header As HeaderData
        Dim projectTranId As Integer
        Dim projectTran As ProjectTransaction
        Dim amount As Decimal
        Dim clauses As New List(Of WhereClause) From {
            New WhereClause(StringTable.GetString(-54353105), New List(Of Object) From {TransactionTypes.sdoPI, TransactionTypes.sdoBP, TransactionTypes.sdoCP, TransactionTypes.sdoVP, TransactionTypes.sdoPC}, WhereClauseComparisonOperator.IN),
            New WhereClause(StringTable.GetString(-54353132), projectId, WhereClauseComparisonOperator.EQUALS),
            New WhereClause(StringTable.GetString(-54381066), 0, WhereClauseComparisonOperator.EQUALS)
        }
        Dim splits As List(Of SplitData) = Me.QueryRecords(Of SplitData)(StringTable.GetString(-54385020), clauses, Nothing, StringTable.GetString(-54311067), Nothing)

        For Each split In splits
            projectTranId = 0
            ' FindFirstRecord returns the first project transaction whose field equals
            ' TRAN_NUMBER. With no match, projTranNumber stays 0 and the split is still counted.
            projectTran = Me.FindFirstRecord(Of ProjectTransaction)(StringTable.GetString(-54352141), StringTable.GetString(-54352737), split.TRAN_NUMBER)
            If projectTran IsNot Nothing Then
                projectTranId = projectTran.TransactionID
            End If

            Select Case split.typeAsSdoInteger
                ' Type value 7 flips the sign: a split with netAmount 100 counts as -100 toward
                ' actualCosts.
                Case 7
                    amount = -split.netAmount
                Case Else
                    amount = split.netAmount
            End Select

            actual = New ProjectActualCostOrRevenue()
            actual.projTranNumber = projectTranId
            actual.tranNumber = split.TRAN_NUMBER
            actual.tranDate = split.transactionDate
            actual.netAmount = amount
            actual.tranType = split.type
            ' CShort throws when the department code is outside the Short range. That ends the
            ' whole actual-cost load, including the later loaders and the sort, and
            ' GetProjectCostAnalysis logs it.
            actual.departmentNumber = CShort(split.departmentCode)
            actual.details = split.details
            Try
                ' An unresolved cost code leaves an empty reference instead of failing the split.
                actual.costCodeRef = CostCode.getCostCodeFromList(split.costCodeId, True).Reference
            Catch ex As Exception
                actual.costCodeRef = String.Empty
            End Try

            header = Me.GetRecord(Of HeaderData)(StringTable.GetString(-54384908), CStr(split.HEADER_NUMBER))
            If header Is Nothing Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54360426) & CStr(split.HEADER_NUMBER) & StringTable.GetString(-54360323) & CStr(projectId) & StringTable.GetString(-54360781), 53334, 0, 0)
                analysis.mayBeOutOfDate = True
            Else
                actual.accountRef = header.ACCOUNT_REF
                actual.reference = header.INV_REF
                ' Quantity is fixed at 1 for split-based actuals.
                actual.quantity = 1
                analysis.actuals.Add(actual)
                analysis.actualCosts += actual.netAmount
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads the cost transactions of type sdoCD for the project, ordered and joined through fixed
    ''' texts. projTranNumber is the TransactionID, tranNumber stays 0, and the department number
    ''' comes from GetFlags(). The date and cost code come from the project transaction with that
    ''' id; when it is missing, the analysis is flagged and the transaction is left out.
    ''' </summary>
    Private Sub LoadDirectCosts(analysis As ProjectCostAnalysis, projectId As Integer)
        Dim actual As ProjectActualCostOrRevenue
        Dim costTransaction As SageTransaction
        Dim projectTran As ProjectTransaction
        Dim clauses As New List(Of WhereClause) From {
            New WhereClause(StringTable.GetString(-54352734), TransactionTypes.sdoCD, WhereClauseComparisonOperator.EQUALS),
            New WhereClause(StringTable.GetString(-54360802), projectId, WhereClauseComparisonOperator.EQUALS)
        }
        Dim costTransactions As List(Of SageTransaction) = Me.QueryRecords(Of SageTransaction)(StringTable.GetString(-54352236), clauses, StringTable.GetString(-54360831), StringTable.GetString(-54311067), StringTable.GetString(-54360722))

        For Each costTransaction In costTransactions
            actual = New ProjectActualCostOrRevenue()
            actual.projTranNumber = costTransaction.TransactionID
            actual.tranNumber = 0
            actual.netAmount = costTransaction.Amount
            actual.tranType = costTransaction.TypeMnemonic
            actual.accountRef = String.Empty
            actual.reference = costTransaction.Reference
            actual.quantity = costTransaction.Quantity
            actual.details = costTransaction.Details
            actual.departmentNumber = costTransaction.GetFlags()

            ' Looked up by TransactionID as the key; the lookup succeeds only when exactly one row
            ' matches.
            projectTran = Me.GetRecord(Of ProjectTransaction)(StringTable.GetString(-54352141), CStr(costTransaction.TransactionID))
            If projectTran Is Nothing Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54360680) & CStr(costTransaction.TransactionID) & StringTable.GetString(-54360323) & CStr(projectId) & StringTable.GetString(-54360781), 53335, 0, 0)
                analysis.mayBeOutOfDate = True
            Else
                actual.tranDate = projectTran.transactionDate
                Try
                    actual.costCodeRef = CostCode.getCostCodeFromList(projectTran.CostCode, True).Reference
                Catch ex As Exception
                    actual.costCodeRef = String.Empty
                End Try
                analysis.actuals.Add(actual)
                analysis.actualCosts += actual.netAmount
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads the stock transactions for the project that have one of five access modes. Each is
    ''' linked to the first project transaction whose field equals its recordNumber, if there is
    ''' one. Unlike the other loaders there is no header check, so every returned stock item is
    ''' added. Net amount is cost price times quantity: 2.50 × 4 gives 10.00.
    ''' </summary>
    Private Sub LoadStockCosts(analysis As ProjectCostAnalysis, projectId As Integer)
        Dim actual As ProjectActualCostOrRevenue
        Dim stockItem As StockTransaction
        Dim projectTranId As Integer
        Dim projectTran As ProjectTransaction
        Dim clauses As New List(Of WhereClause) From {
            New WhereClause(StringTable.GetString(-54353148), New List(Of Object) From {SageDataAccessMode.sdoAO, SageDataAccessMode.sdoDO, SageDataAccessMode.sdoGO, SageDataAccessMode.sdoMO, SageDataAccessMode.sdoWO}, WhereClauseComparisonOperator.IN),
            New WhereClause(StringTable.GetString(-54353132), projectId, WhereClauseComparisonOperator.EQUALS)
        }
        Dim stockItems As List(Of StockTransaction) = Me.QueryRecords(Of StockTransaction)(StringTable.GetString(-54352639), clauses, Nothing, StringTable.GetString(-54311067), Nothing)

        For Each stockItem In stockItems
            projectTranId = 0
            ' With no matching project transaction, projTranNumber stays 0 and the stock item is
            ' still counted.
            projectTran = Me.FindFirstRecord(Of ProjectTransaction)(StringTable.GetString(-54352141), StringTable.GetString(-54352768), stockItem.recordNumber)
            If projectTran IsNot Nothing Then
                projectTranId = projectTran.TransactionID
            End If

            actual = New ProjectActualCostOrRevenue()
            actual.projTranNumber = projectTranId
            actual.tranNumber = 0
            actual.tranDate = stockItem.DATE
            actual.netAmount = stockItem.COST_PRICE * stockItem.QUANTITY
            actual.tranType = stockItem.typeAsString()
            Try
                actual.costCodeRef = CostCode.getCostCodeFromList(stockItem.costCodeId, True).Reference
            Catch ex As Exception
                actual.costCodeRef = String.Empty
            End Try
            ' accountRef is Nothing here, whereas the direct and credit loaders use String.Empty.
            actual.accountRef = Nothing
            actual.reference = stockItem.REFERENCE
            actual.quantity = stockItem.QUANTITY
            actual.details = stockItem.DETAILS
            analysis.actuals.Add(actual)
            analysis.actualCosts += actual.netAmount
        Next
    End Sub

    ''' <summary>
    ''' Same as LoadDirectCosts, but for type sdoCC and with the amount negated: a credit
    ''' transaction of 50 lowers actualCosts by 50.
    ''' </summary>
    Private Sub LoadCreditCosts(analysis As ProjectCostAnalysis, projectId As Integer)
        Dim actual As ProjectActualCostOrRevenue
        Dim costTransaction As SageTransaction
        Dim projectTran As ProjectTransaction
        Dim clauses As New List(Of WhereClause) From {
            New WhereClause(StringTable.GetString(-54352734), TransactionTypes.sdoCC, WhereClauseComparisonOperator.EQUALS),
            New WhereClause(StringTable.GetString(-54360802), projectId, WhereClauseComparisonOperator.EQUALS)
        }
        Dim costTransactions As List(Of SageTransaction) = Me.QueryRecords(Of SageTransaction)(StringTable.GetString(-54352236), clauses, StringTable.GetString(-54360831), StringTable.GetString(-54311067), StringTable.GetString(-54360722))

        For Each costTransaction In costTransactions
            actual = New ProjectActualCostOrRevenue()
            actual.projTranNumber = costTransaction.TransactionID
            actual.tranNumber = 0
            actual.netAmount = -costTransaction.Amount
            actual.tranType = costTransaction.TypeMnemonic
            actual.accountRef = String.Empty
            actual.reference = costTransaction.Reference
            actual.quantity = costTransaction.Quantity
            actual.details = costTransaction.Details
            actual.departmentNumber = costTransaction.GetFlags()

            projectTran = Me.GetRecord(Of ProjectTransaction)(StringTable.GetString(-54352141), CStr(costTransaction.TransactionID))
            If projectTran Is Nothing Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54360680) & CStr(costTransaction.TransactionID) & StringTable.GetString(-54360323) & CStr(projectId) & StringTable.GetString(-54360781), 53337, 0, 0)
                analysis.mayBeOutOfDate = True
            Else
                actual.tranDate = projectTran.transactionDate
                Try
                    actual.costCodeRef = CostCode.getCostCodeFromList(projectTran.CostCode, True).Reference
                Catch ex As Exception
                    actual.costCodeRef = String.Empty
                End Try
                analysis.actuals.Add(actual)
                analysis.actualCosts += actual.netAmount
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads the purchase-order lines for the project where one column is less than another.
    ''' LESS_THAN_OTHER_COLUMN writes the second column name into the SQL instead of binding it.
    ''' Each line is joined to its purchase order through INVOICE_NUMBER. Committed cost per line
    ''' treats DISCOUNT_AMOUNT as a percentage: 10 ordered, 4 invoiced, 25.00 each with 10 discount
    ''' gives 6 × 25 × 90 / 100 = 135.00.
    ''' </summary>
    Private Sub LoadCommittedCosts(analysis As ProjectCostAnalysis, projectId As Integer)
        analysis.committed = New List(Of ProjectFutureCost)
        analysis.committedCosts = 0D

        Dim futureCost As ProjectFutureCost
        Dim item As LineItem
        Dim order As PurchaseOrder
        Dim clauses As New List(Of WhereClause) From {
            New WhereClause(StringTable.GetString(-54352432), projectId, WhereClauseComparisonOperator.EQUALS),
            New WhereClause(StringTable.GetString(-54352845), StringTable.GetString(-54352445), WhereClauseComparisonOperator.LESS_THAN_OTHER_COLUMN)
        }
        Dim items As List(Of LineItem) = Me.QueryRecords(Of LineItem)(StringTable.GetString(-54311163), clauses, Nothing, StringTable.GetString(-54311067), Nothing)

        For Each item In items
            ' Loads the order header whose key is the line's INVOICE_NUMBER, to supply the order
            ' date, number and reference.
            order = Me.GetRecord(Of PurchaseOrder)(StringTable.GetString(-54310881), CStr(item.INVOICE_NUMBER))

            futureCost = New ProjectFutureCost()
            futureCost.orderDate = order.ORDER_DATE
            futureCost.costCodeId = item.COST_CODE_ID
            futureCost.productCode = item.STOCK_CODE
            futureCost.orderNumber = CInt(order.ORDER_NUMBER)
            futureCost.orderRef = order.INVOICE_NUMBER
            futureCost.QTY_ORDER = item.QTY_ORDER
            futureCost.QTY_INVOICED = item.QTY_INVOICED
            futureCost.UNIT_PRICE = item.UNIT_PRICE
            futureCost.DISCOUNT_AMOUNT = item.DISCOUNT_AMOUNT
            futureCost.DESCRIPTION = item.DESCRIPTION
            futureCost.DEPT_NUMBER = CStr(item.DEPT_NUMBER)
            analysis.committed.Add(futureCost)

            'Outstanding quantity at the discounted unit price
            analysis.committedCosts += (futureCost.QTY_ORDER - futureCost.QTY_INVOICED) * futureCost.UNIT_PRICE * (100D - futureCost.DISCOUNT_AMOUNT) / 100D
        Next
    End Sub

    ''' <summary>
    ''' Mirrors LoadSplitCosts for five sales-side transaction types, with the same project link,
    ''' header check and out-of-date flag. Items go to revenueItems and revenue instead, and the
    ''' cost code reference is always empty.
    ''' </summary>
    Private Sub LoadRevenue(analysis As ProjectCostAnalysis, projectId As Integer)
        analysis.revenueItems = New List(Of ProjectActualCostOrRevenue)
        analysis.revenue = 0D

        Dim actual As ProjectActualCostOrRevenue
        Dim split As SplitData
        Dim header As HeaderData
        Dim projectTranId As Integer
        Dim projectTran As ProjectTransaction
        Dim amount As Decimal
        Dim clauses As New List(Of WhereClause) From {
            New WhereClause(StringTable.GetString(-54353105), New List(Of Object) From {TransactionTypes.sdoSI, TransactionTypes.sdoSC, TransactionTypes.sdoBR, TransactionTypes.sdoCR, TransactionTypes.sdoVR}, WhereClauseComparisonOperator.IN),
            New WhereClause(StringTable.GetString(-54353132), projectId, WhereClauseComparisonOperator.EQUALS),
            New WhereClause(StringTable.GetString(-54381066), 0, WhereClauseComparisonOperator.EQUALS)
        }
        Dim splits As List(Of SplitData) = Me.QueryRecords(Of SplitData)(StringTable.GetString(-54385020), clauses, Nothing, StringTable.GetString(-54311067), Nothing)

        For Each split In splits
            projectTranId = 0
            projectTran = Me.FindFirstRecord(Of ProjectTransaction)(StringTable.GetString(-54352141), StringTable.GetString(-54352737), split.TRAN_NUMBER)
            If projectTran IsNot Nothing Then
                projectTranId = projectTran.TransactionID
            End If

            Select Case split.typeAsSdoInteger
                ' Type value 2 flips the sign: a split of 40 lowers revenue by 40.
                Case 2
                    amount = -split.netAmount
                Case Else
                    amount = split.netAmount
            End Select

            actual = New ProjectActualCostOrRevenue()
            actual.projTranNumber = projectTranId
            actual.tranNumber = split.TRAN_NUMBER
            actual.tranDate = split.transactionDate
            actual.netAmount = amount
            actual.tranType = split.type
            actual.departmentNumber = CShort(split.departmentCode)
            actual.details = split.details
            actual.costCodeRef = String.Empty

            ' A split whose header record is not found is counted in neither revenueItems nor
            ' revenue.
            header = Me.GetRecord(Of HeaderData)(StringTable.GetString(-54384908), CStr(split.HEADER_NUMBER))
            If header Is Nothing Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54360426) & CStr(split.HEADER_NUMBER) & StringTable.GetString(-54360323) & CStr(projectId) & StringTable.GetString(-54360781), 53336, 0, 0)
                analysis.mayBeOutOfDate = True
            Else
                actual.accountRef = header.ACCOUNT_REF
                actual.reference = header.INV_REF
                actual.quantity = 1
                analysis.revenueItems.Add(actual)
                analysis.revenue += actual.netAmount
            End If
        Next
    End Sub

#End Region

End Class
