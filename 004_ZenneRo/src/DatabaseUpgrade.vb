' Builds and upgrades the database schema for the purchase-order data store, and also reads and
' writes purchase orders and project cost analyses. Most SQL comes from StringTable and runs
' through the inherited ExecuteBatch and ExecuteQuery, each step usually preceded by an
' information entry in EventLogWriter. CreateSchema lays down the base tables and then runs the
' whole upgrade chain in OnSchemaLoaded, which applies each versioned step whose threshold is
' above the current SchemaVersion, in ascending order. Several steps add storage and then call
' CopyJsonFieldsToColumns, which reads each order's JSON, deserializes it with Newtonsoft.Json and
' writes selected fields back as parameter rows. The query methods do the reverse: they
' deserialize the stored JSON and then overwrite some fields with values from columns.
Imports Newtonsoft.Json

Friend NotInheritable Class DatabaseUpgrade
    Inherits DatabaseBase

    Friend Sub New(ByVal connectionString As String)
        MyBase.New(connectionString, False)
    End Sub

    Protected Overrides Sub CreateSchema()
        ' The first batch runs with no parameters, and any failure propagates out of CreateSchema
        ' before later steps run.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54325467), 53400, 0, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54325384), Nothing, 0, False)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54325316), 53401, 0, 0)
        ' The literal 91 is concatenated into the batch text; it is the same number SchemaVersion
        ' is set to once CreateSchema finishes.
        Dim newTable As String = StringTable.GetString(-54325357) & CStr(91) & StringTable.GetString(-54325462)
        MyBase.ExecuteBatch(newTable, Nothing, 0, False)

        BuildInitialTables()

        ' SchemaVersion is set to 18 because 18 is below 19, the lowest threshold in
        ' OnSchemaLoaded. As a result, all thirteen upgrade steps run on top of the initial
        ' tables. Afterwards the version is pinned to 91.
        SchemaVersion = CStr(18)
        OnSchemaLoaded()
        SchemaVersion = CStr(91)
    End Sub

    Protected Overrides Sub OnSchemaLoaded()
        ' SchemaVersion is re-parsed before every check, and a non-numeric value makes
        ' Integer.Parse throw. The steps shown here do not change SchemaVersion, so each check
        ' compares the same starting number against a rising threshold. For example, at version 44
        ' every test up to "< 44" fails, and steps 46, 47, 48, 49, 61, 68 and 82 then run in that
        ' order.
        If Integer.Parse(SchemaVersion) < 19 Then
            UpgradeToVersion19()
        End If
        If Integer.Parse(SchemaVersion) < 25 Then
            UpgradeToVersion25()
        End If
        If Integer.Parse(SchemaVersion) < 28 Then
            UpgradeToVersion28()
        End If
        If Integer.Parse(SchemaVersion) < 30 Then
            UpgradeToVersion30()
        End If
        If Integer.Parse(SchemaVersion) < 37 Then
            UpgradeToVersion37()
        End If
        If Integer.Parse(SchemaVersion) < 44 Then
            UpgradeToVersion44()
        End If
        If Integer.Parse(SchemaVersion) < 46 Then
            UpgradeToVersion46()
        End If
        If Integer.Parse(SchemaVersion) < 47 Then
            UpgradeToVersion47()
        End If
        If Integer.Parse(SchemaVersion) < 48 Then
            UpgradeToVersion48()
        End If
        If Integer.Parse(SchemaVersion) < 49 Then
            UpgradeToVersion49()
        End If
        If Integer.Parse(SchemaVersion) < 61 Then
            UpgradeToVersion61()
        End If
        If Integer.Parse(SchemaVersion) < 68 Then
            UpgradeToVersion68()
        End If
        If Integer.Parse(SchemaVersion) < 82 Then
            UpgradeToVersion82()
        End If
    End Sub

    Private Sub BuildInitialTables()
        ' Nine batches run in a fixed sequence, each logged first with its own event id. A failing
        ' batch throws and stops the sequence.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54465886), 53402, 0, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54465918), Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54466213), 53403, 0, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54466118), Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54466071), 53404, 0, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54466099), Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54466338), 53405, 0, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54466762), Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54466674), 53406, 0, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54466604), Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54466884), 53407, 0, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54466934), Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54467203), 53408, 0, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54467256), Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54467537), 53409, 0, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54467569), Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54467409), 53434, 0, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54467335), Nothing, 0, False)

        ' These two column names are passed again in UpgradeToVersion37. That repeat is harmless
        ' because ApplyColumnChanges ignores each statement's failure.
        ApplyColumnChanges(StringTable.GetString(-54464736))
        ApplyColumnChanges(StringTable.GetString(-54464656))

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54467678), 53410, 0, 0)
        ' A first authorisation group is seeded with id 1, a name from the string table, -1 and an
        ' empty authoriser list.
        Dim authGroup As New PurchaseOrderFunctions.PurchaseOrderAuthorisationGroup(1, StringTable.GetString(-54291439), -1, New List(Of PurchaseOrderFunctions.PurchaseOrderAuthoriser)())
        ' If creating the group fails, only an error is logged, and schema creation carries on.
        If Not PurchaseOrderProcessing.CreateAuthorisationGroup(authGroup, Me)._succeeded Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54467612), 53411, 0, 0)
        End If
    End Sub

    Private Sub UpgradeToVersion19()
        ' Four logged batches run in order, with no error handling, so the first failure aborts
        ' the rest of the chain.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54468036), 53414, 0, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54468079), Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54467958), 53415, 0, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54467870), Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54468239), 53416, 0, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54468279), Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54468511), 53417, 0, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54468420), Nothing, 0, False)
    End Sub

    Private Sub UpgradeToVersion25()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54468404), 53420, 0, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54460639), Nothing, 0, False)
    End Sub

    Private Sub UpgradeToVersion28()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54460494), 53418, 0, 0)
        ' This runs the same batch as the last one in BuildInitialTables.
        MyBase.ExecuteBatch(StringTable.GetString(-54467335), Nothing, 0, False)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54460532), 53421, 0, 0)
        Dim pdfSql As String = StringTable.GetString(-54460453)
        ' The parameter order must match the statement: name, template type, a string-table value,
        ' message body, template body for the PDF type, then signature.
        Dim pdfParameters As New List(Of Object) From {StringTable.GetString(-54291439), PurchaseOrderFunctions.PurchaseOrderTemplateTypes.PDF, StringTable.GetString(-54424080), Email.BuildMessageBody(True, False, Nothing), PurchaseOrderProcessing.GetTemplateBody(PurchaseOrderFunctions.PurchaseOrderTemplateTypes.PDF), Email.BuildSignature()}
        ' The statement is expected to report exactly one affected row. Any other count logs an
        ' error but does not stop the upgrade.
        If Me.ExecuteBatch(pdfSql, pdfParameters, 0, True).GetCount() <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54460822), 53419, 0, 0)
        End If

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54460739), 53422, 0, 0)
        Dim emailSql As String = StringTable.GetString(-54460453)
        ' The same insert statement as the PDF template is reused, with a different name and the
        ' covering-email template type and body.
        Dim emailParameters As New List(Of Object) From {StringTable.GetString(-54460799), PurchaseOrderFunctions.PurchaseOrderTemplateTypes.COVERING_EMAIL, StringTable.GetString(-54424080), Email.BuildMessageBody(True, False, Nothing), PurchaseOrderProcessing.GetTemplateBody(PurchaseOrderFunctions.PurchaseOrderTemplateTypes.COVERING_EMAIL), Email.BuildSignature()}
        If Me.ExecuteBatch(emailSql, emailParameters, 0, True).GetCount() <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54460684), 53423, 0, 0)
        End If
    End Sub

    Private Sub UpgradeToVersion30()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54461124), 53424, 0, 0)
        Dim internalSql As String = StringTable.GetString(-54460453)
        ' This follows the pattern of UpgradeToVersion28 for a third template type. The same
        ' statement and parameter order are used, and the result must be a count of one.
        Dim internalParameters As New List(Of Object) From {StringTable.GetString(-54461184), PurchaseOrderFunctions.PurchaseOrderTemplateTypes.INTERNAL_EMAIL, StringTable.GetString(-54424080), Email.BuildMessageBody(True, False, Nothing), PurchaseOrderProcessing.GetTemplateBody(PurchaseOrderFunctions.PurchaseOrderTemplateTypes.INTERNAL_EMAIL), Email.BuildSignature()}
        If Me.ExecuteBatch(internalSql, internalParameters, 0, True).GetCount() <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54461065), 53425, 0, 0)
        End If
    End Sub

    Private Sub UpgradeToVersion37()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54460993), 53426, 0, 0)
        ' Each name goes through ApplyColumnChanges separately, so a failing name does not prevent
        ' the others from being processed.
        ApplyColumnChanges(StringTable.GetString(-54521682))
        ApplyColumnChanges(StringTable.GetString(-54521710))
        ApplyColumnChanges(StringTable.GetString(-54521616))
        ApplyColumnChanges(StringTable.GetString(-54521628))
        ApplyColumnChanges(StringTable.GetString(-54521649))
        ApplyColumnChanges(StringTable.GetString(-54464706))
        ApplyColumnChanges(StringTable.GetString(-54464736))
        ApplyColumnChanges(StringTable.GetString(-54464759))
        ApplyColumnChanges(StringTable.GetString(-54464656))
        ApplyColumnChanges(StringTable.GetString(-54464695))
        ApplyColumnChanges(StringTable.GetString(-54464586))
        ApplyColumnChanges(StringTable.GetString(-54464611))
    End Sub

    Private Sub UpgradeToVersion44()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54461029), 53427, 0, 0)
        ' A failure of this batch is swallowed, so the backfill below still runs.
        Try
            MyBase.ExecuteBatch(StringTable.GetString(-54460951), Nothing, 0, False)
        Catch ex As Exception

        End Try
        ' Order numbers are copied out of each stored JSON document into the storage prepared
        ' above.
        CopyJsonFieldsToColumns(ExportMode.OrderNumber)
    End Sub

    Private Sub UpgradeToVersion46()
        ' This is the only upgrade step with no log entry. Its failure propagates.
        MyBase.ExecuteBatch(StringTable.GetString(-54461400), Nothing, 0, False)
    End Sub

    Private Sub UpgradeToVersion47()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54461324), 53430, 0, 0)
        Try
            ' A failure here is ignored in the same way as in UpgradeToVersion44, before the
            ' linked-record backfill.
            MyBase.ExecuteBatch(StringTable.GetString(-54461368), Nothing, 0, False)
        Catch ex As Exception

        End Try
        CopyJsonFieldsToColumns(ExportMode.LinkedRecord)
    End Sub

    Private Sub UpgradeToVersion48()
        Dim templateText As String
        Dim templates As New Dictionary(Of Integer, String)
        ' Every row is read first, and all updates are written afterwards. As a result, the update
        ' loop never changes rows while they are still being enumerated.
        Dim table As DataTable = Me.ExecuteQuery(StringTable.GetString(-54461301), Nothing, 0)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54305726) & CStr(table.Rows.Count) & StringTable.GetString(-54461644), 53431, 0, 0)
        Dim rowId As Object

        For Each row As DataRow In table.Rows
            ' CStr throws on a DBNull value, and that exception aborts the whole step.
            templateText = CStr(row(StringTable.GetString(-54464957)))
            ' Three different search strings are all replaced with the same replacement string,
            ' applied one after another.
            templateText = templateText.Replace(StringTable.GetString(-54347150), StringTable.GetString(-54347173))
            templateText = templateText.Replace(StringTable.GetString(-54347251), StringTable.GetString(-54347173))
            templateText = templateText.Replace(StringTable.GetString(-54347200), StringTable.GetString(-54347173))
            rowId = row(StringTable.GetString(-54309517))
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54461663) & rowId, 53432, 0, 0)
            ' Dictionary.Add throws on a repeated id, which would stop the step before any update
            ' is written.
            templates.Add(CInt(rowId), templateText)
        Next

        Dim updateSql As String = StringTable.GetString(-54461673)
        For Each entry As KeyValuePair(Of Integer, String) In templates
            ' Parameters go in as {text, id}, matching the update statement's order.
            Me.ExecuteBatch(updateSql, New List(Of Object) From {entry.Value, entry.Key}, 0, False)
        Next
    End Sub

    Private Sub UpgradeToVersion49()
        Dim templateText As String
        Dim templates As New Dictionary(Of Integer, String)
        ' The loop below is the same as in UpgradeToVersion48, but it uses a different query and
        ' update statement.
        Dim table As DataTable = Me.ExecuteQuery(StringTable.GetString(-54461593), Nothing, 0)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54305726) & CStr(table.Rows.Count) & StringTable.GetString(-54461644), 53433, 0, 0)
        Dim rowId As Object

        For Each row As DataRow In table.Rows
            templateText = CStr(row(StringTable.GetString(-54464957)))
            templateText = templateText.Replace(StringTable.GetString(-54347150), StringTable.GetString(-54347173))
            templateText = templateText.Replace(StringTable.GetString(-54347251), StringTable.GetString(-54347173))
            templateText = templateText.Replace(StringTable.GetString(-54347200), StringTable.GetString(-54347173))
            rowId = row(StringTable.GetString(-54309517))
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54461663) & rowId, 53434, 0, 0)
            templates.Add(CInt(rowId), templateText)
        Next

        Dim updateSql As String = StringTable.GetString(-54461445)
        For Each entry As KeyValuePair(Of Integer, String) In templates
            Me.ExecuteBatch(updateSql, New List(Of Object) From {entry.Value, entry.Key}, 0, False)
        Next
    End Sub

    Private Sub UpgradeToVersion61()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54461502), 53433, 0, 0)
        ' All seven batches share one Try. The first failure skips the remaining batches in the
        ' Try, and the summary backfill then runs regardless.
        Try
            MyBase.ExecuteBatch(StringTable.GetString(-54461846), Nothing, 0, False)
            MyBase.ExecuteBatch(StringTable.GetString(-54461781), Nothing, 0, False)
            MyBase.ExecuteBatch(StringTable.GetString(-54461709), Nothing, 0, False)
            MyBase.ExecuteBatch(StringTable.GetString(-54462147), Nothing, 0, False)
            MyBase.ExecuteBatch(StringTable.GetString(-54462083), Nothing, 0, False)
            MyBase.ExecuteBatch(StringTable.GetString(-54462031), Nothing, 0, False)
            MyBase.ExecuteBatch(StringTable.GetString(-54461963), Nothing, 0, False)
        Catch ex As Exception

        End Try
        CopyJsonFieldsToColumns(ExportMode.Summary)
        ' These seven batches run after the backfill, outside any Try, so a failure here
        ' propagates.
        MyBase.ExecuteBatch(StringTable.GetString(-54462424), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54462393), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54462244), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54462615), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54462483), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54462856), Nothing, 0, False)
        MyBase.ExecuteBatch(StringTable.GetString(-54462825), Nothing, 0, False)
    End Sub

    ''' <summary>
    ''' This enum picks the query/update pair and the fields that CopyJsonFieldsToColumns extracts.
    ''' OrderNumber, Summary and PoGuid share one select statement, and only LinkedRecord reads from
    ''' its own.
    ''' </summary>
    Private Enum ExportMode
        OrderNumber
        LinkedRecord
        Summary
        PoGuid
    End Enum

    ''' <summary>
    ''' The SQL pair is chosen by mode. Each row is deserialized, and one parameter list per
    ''' qualifying row is collected. Everything is then sent in a single ExecuteBatch call at the
    ''' end. A row that fails to convert is logged and skipped, while the other rows are still
    ''' written.
    ''' </summary>
    Private Sub CopyJsonFieldsToColumns(ByVal mode As ExportMode)
        Dim order As PurchaseOrderFunctions.PurchaseOrder
        Dim updates As New List(Of List(Of Object))
        Dim selectSql As String = Nothing
        Dim updateSql As String = Nothing
        Dim row As DataRow
        Dim table As DataTable
        Dim linkedId As Integer

        Select Case mode
            Case ExportMode.OrderNumber
                selectSql = StringTable.GetString(-54463193)
                updateSql = StringTable.GetString(-54463114)
            Case ExportMode.LinkedRecord
                selectSql = StringTable.GetString(-54463056)
                updateSql = StringTable.GetString(-54463433)
            Case ExportMode.Summary
                selectSql = StringTable.GetString(-54463193)
                updateSql = StringTable.GetString(-54463375)
            Case ExportMode.PoGuid
                selectSql = StringTable.GetString(-54463193)
                updateSql = StringTable.GetString(-54463275)
        End Select

        table = Me.ExecuteQuery(selectSql, Nothing, 0)
        ' The row count is logged before processing, so the log shows how many documents were
        ' attempted, including those skipped later.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54305726) & CStr(table.Rows.Count) & StringTable.GetString(-54461644), 53428, 0, 0)

        For Each row In table.Rows
            Try
                ' Deserializing uses JsonSettings.DefaultOptions, the same settings as the query
                ' methods below.
                order = JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PurchaseOrder)(CStr(row(StringTable.GetString(-54464957))), JsonSettings.DefaultOptions)
                linkedId = 0
                ' The linked id is read only in LinkedRecord mode. In other modes it stays 0 and
                ' is not used. A DBNull value in that column throws, and the row is skipped.
                If mode = ExportMode.LinkedRecord Then
                    linkedId = CInt(row(StringTable.GetString(-54465934)))
                End If
                ' The id comes from the row's column, not from the JSON, so the update always
                ' targets the row that was read.
                order.id = CInt(row(StringTable.GetString(-54309517)))

                Select Case mode
                    Case ExportMode.OrderNumber
                        ' Orders whose number converts to 0 are left out. For example, a number of
                        ' 1042 adds {1042, id}, and 0 adds nothing. A value that cannot be
                        ' converted throws and is logged.
                        If CDbl(order.ORDER_NUMBER) <> 0 Then
                            updates.Add(New List(Of Object) From {order.ORDER_NUMBER, order.id})
                        End If
                    Case ExportMode.LinkedRecord
                        updates.Add(New List(Of Object) From {linkedId, order.id})
                    Case ExportMode.Summary
                        ' Nine parameters are passed in the order the Summary update expects, with
                        ' the id last.
                        updates.Add(New List(Of Object) From {order.ACCOUNT_REF, order.NAME, order.DUE_DATE, order.POSTED_CODE, order.awaitingAuthorisationInGroup, order.ITEMS_NET, order.ITEMS_TAX, order.grossTotal, order.id})
                    Case ExportMode.PoGuid
                        ' Orders with a null or empty poGuid are skipped.
                        If order.poGuid IsNot Nothing AndAlso order.poGuid <> String.Empty Then
                            updates.Add(New List(Of Object) From {order.poGuid, order.id})
                        End If
                End Select
            Catch ex As Exception
                ' The error entry includes the raw JSON text of the failing row and the full
                ' exception text.
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54463719) & row(StringTable.GetString(-54464957)) & StringTable.GetString(-54360006) & ex.ToString(), 53429, 0, 0)
            End Try
        Next

        ' Every collected parameter list is passed in one call. In OrderNumber and PoGuid modes,
        ' this may be fewer lists than rows were read.
        Me.ExecuteBatch(updateSql, updates, 0, False)
    End Sub

    ''' <summary>
    ''' The column name is inserted between a shared prefix and one of two suffixes, forming two
    ''' statements.
    ''' </summary>
    Private Sub ApplyColumnChanges(ByVal columnName As String)
        Try
            MyBase.ExecuteBatch(StringTable.GetString(-54358719) & columnName & StringTable.GetString(-54463738), Nothing, 0, False)
        Catch ex As Exception

        End Try
        ' Each statement has its own Try, so the second is attempted even when the first fails.
        Try
            MyBase.ExecuteBatch(StringTable.GetString(-54358719) & columnName & StringTable.GetString(-54463677), Nothing, 0, False)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' This method is Friend, so it can be called outside OnSchemaLoaded as well as from the
    ''' upgrade chain.
    ''' </summary>
    Friend Sub UpgradeToVersion68()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54463602), 53326, 0, 0)
        MyBase.ExecuteBatch(StringTable.GetString(-54463518), Nothing, 0, False)
    End Sub

    Friend Sub UpgradeToVersion82()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54463883), 53435, 0, 0)
        ' The first batch may fail without stopping the step. The poGuid backfill and a final
        ' batch follow, and that final batch is not guarded.
        Try
            MyBase.ExecuteBatch(StringTable.GetString(-54463927), Nothing, 0, False)
        Catch ex As Exception

        End Try
        CopyJsonFieldsToColumns(ExportMode.PoGuid)
        MyBase.ExecuteBatch(StringTable.GetString(-54463865), Nothing, 0, False)
    End Sub

    Friend Function QueryPurchaseOrders(ByVal ids As List(Of Object), ByVal connectionId As Integer) As List(Of PurchaseOrderFunctions.PurchaseOrder)
        Dim sql As String
        Dim row As DataRow
        Dim order As PurchaseOrderFunctions.PurchaseOrder
        Dim index As Integer
        Dim orders As New List(Of PurchaseOrderFunctions.PurchaseOrder)

        ' The statement is built from fragments: a base, then either the single-id fragment or an
        ' opening fragment, then one repeated fragment per id after the first, then a closing
        ' fragment, and finally a common suffix. For three ids, the opening fragment is followed
        ' by two repeats and then the closing one. With zero ids, the loop runs from 1 to -1, so
        ' only the opening and closing fragments are added.
        sql = StringTable.GetString(-54464229)
        Dim table As DataTable
        If ids.Count = 1 Then
            sql &= StringTable.GetString(-54464128)
        Else
            sql &= StringTable.GetString(-54359740)
            For index = 1 To ids.Count - 1
                sql &= StringTable.GetString(-54359629)
            Next
            sql &= StringTable.GetString(-54298159)
        End If
        sql &= StringTable.GetString(-54464006)

        ' The ids list itself is passed as the parameter list, so its order and count must match
        ' the fragments built above.
        table = Me.ExecuteQuery(sql, ids, connectionId)
        For Each row In table.Rows
            order = JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PurchaseOrder)(CStr(row(StringTable.GetString(-54464957))), JsonSettings.DefaultOptions)
            ' These column values overwrite whatever the JSON held for the same fields. A DBNull
            ' value in any of them makes the cast throw and aborts the whole query.
            order.id = CInt(row(StringTable.GetString(-54309517)))
            order.raisedByName = CStr(row(StringTable.GetString(-54465728)))
            order.raisedByEmailAddress = CStr(row(StringTable.GetString(-54465618)))
            order.poStatus = CStr(row(StringTable.GetString(-54264569)))
            order.awaitingAuthorisationInGroup = CInt(row(StringTable.GetString(-54465551)))
            orders.Add(order)
        Next

        Return orders
    End Function

    Friend Function LoadPurchaseOrder(ByVal id As Integer) As PurchaseOrderFunctions.PurchaseOrder
        Dim order As PurchaseOrderFunctions.PurchaseOrder = Nothing
        ' The query runs on connection id 0 with the single id as its only parameter.
        Dim table As DataTable = Me.ExecuteQuery(StringTable.GetString(-54464031), New List(Of Object) From {id}, 0)
        ' The method returns Nothing unless exactly one row comes back, so both a missing id and
        ' duplicate rows give Nothing.
        If table.Rows.Count = 1 Then
            Dim row As DataRow = table.Rows(0)
            order = JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PurchaseOrder)(CStr(row(StringTable.GetString(-54464957))), JsonSettings.DefaultOptions)
            order.id = CInt(row(StringTable.GetString(-54309517)))
            order.raisedByName = CStr(row(StringTable.GetString(-54465728)))
            order.raisedByEmailAddress = CStr(row(StringTable.GetString(-54465618)))
            order.poStatus = CStr(row(StringTable.GetString(-54264569)))
            order.awaitingAuthorisationInGroup = CInt(row(StringTable.GetString(-54465551)))
        End If
        Return order
    End Function

    Friend Function LoadProjectCostAnalysis(ByVal project As ProjectFunctions.Project) As ProjectFunctions.ProjectCostAnalysis
        Dim analysis As ProjectFunctions.ProjectCostAnalysis = Nothing
        Dim sql As String = StringTable.GetString(-54464434)
        ' A Nothing project throws a NullReferenceException here, before any query runs.
        Dim parameters As New List(Of Object) From {project.ProjectID}
        Dim table As DataTable = Me.ExecuteQuery(sql, parameters, 0)
        If table.Rows.Count = 1 Then
            Try
                ' Unlike purchase orders, this deserializes without JsonSettings.DefaultOptions. A
                ' parse failure is swallowed and returns Nothing, which callers cannot tell apart
                ' from a missing row.
                analysis = JsonConvert.DeserializeObject(Of ProjectFunctions.ProjectCostAnalysis)(CStr(table.Rows(0)(StringTable.GetString(-54464262))))
            Catch ex As Exception

            End Try
        End If
        Return analysis
    End Function

    Friend Sub SaveProjectCostAnalysis(ByVal projectId As Integer, ByVal analysis As ProjectFunctions.ProjectCostAnalysis)
        Dim sql As String = StringTable.GetString(-54464284)
        Dim jsonVersion As String = JsonConvert.SerializeObject(analysis)
        ' The parameter order is {projectId, json}, the reverse of StoreProjectCostAnalysis. Each
        ' order must match its own statement.
        Dim parameters As New List(Of Object) From {projectId, jsonVersion}
        Me.ExecuteBatch(sql, parameters, 0, False)
    End Sub

    Friend Sub StoreProjectCostAnalysis(ByVal projectId As Integer, ByVal analysis As ProjectFunctions.ProjectCostAnalysis)
        Dim sql As String = StringTable.GetString(-54472949)
        Dim jsonVersion As String = JsonConvert.SerializeObject(analysis)
        ' Here the JSON comes before the project id, which matches this method's own statement.
        Dim parameters As New List(Of Object) From {jsonVersion, projectId}
        Me.ExecuteBatch(sql, parameters, 0, False)
    End Sub

    Friend Sub DeleteById(ByVal id As Integer)
        Dim sql As String = StringTable.GetString(-54472890)
        ' The delete statement takes the id as its only parameter, and failures propagate to the
        ' caller.
        Dim parameters As New List(Of Object) From {id}
        Me.ExecuteBatch(sql, parameters, 0, False)
    End Sub

    Friend Sub RunFinalScript()
        ' A single unlogged batch runs with no parameters and no error handling.
        MyBase.ExecuteBatch(StringTable.GetString(-54472818), Nothing, 0, False)
    End Sub

End Class
