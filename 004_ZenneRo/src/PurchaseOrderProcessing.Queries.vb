' Reads and writes purchase orders in the records table. Each order is stored as a JSON document
' in po_json_data, next to columns such as id, raised_by_email, po_status and
' awaiting_authorisation_in_group_id. The read methods deserialize the JSON with
' JsonSettings.DefaultOptions and then overwrite fields from those columns, so the column values
' replace whatever the JSON held. Every query goes through Globals.Reporting with ? placeholders,
' and the parameter list order must match the SQL. Status changes go through
' ChangePurchaseOrderStatus, which adds an audit line, saves the JSON and status together and then
' picks the email to send. The cancel and uncancel paths call it first and queue supplier notices
' afterwards.
Imports System.Data.SqlClient
Imports ZenneRo.PurchaseOrderFunctions
Imports MySqlConduit
Imports Newtonsoft.Json
Imports AdvantageCommonCode.Licencing
Imports AdvantageCommonCodeCSharp
Imports System.Web
Imports AdvantageCommonCode.ExtensionMethods
Imports AdvantageCommonCodeCSharp.CommonCSharp.UserAccounts


Partial Module PurchaseOrderProcessing

    ''' <summary>
    ''' Retrieves a page of Purchase Orders (or all Purchase Orders if page size is 0)
    ''' </summary>
    Friend Function SearchPurchaseOrders(ByVal pType As String, ByVal pWhoQueriedForPOs As String, ByVal pPOStatus As String, ByVal pPageSize As Integer, ByVal pPageNumber As Integer, ByVal pSortColumn As String, ByVal pSortDirection As String, ByVal pSearchString As String, ByVal pSearchColumn As String, ByVal pAdvantageClientId As Integer) As PurchaseOrderFunctions.PurchaseOrderList
        Dim returnValue As New PurchaseOrderFunctions.PurchaseOrderList
        ' A missing requester and the literal text NULL are both treated as no requester.
        If pWhoQueriedForPOs Is Nothing Then pWhoQueriedForPOs = String.Empty
        If pWhoQueriedForPOs = "NULL" Then pWhoQueriedForPOs = String.Empty


        Dim poStatues As String = String.Empty
        ' Type MEA adds no requester filter, so it can see orders raised by anyone. Every other
        ' type is restricted by raised_by_email.
        If Not pType = "MEA" Then
            If Not pWhoQueriedForPOs = String.Empty Then
                If pWhoQueriedForPOs.Contains(",") Then
                    Dim sqlIn As String = "?"
                    ' Builds one ? per comma-separated address. For "a@x,b@x,c@x" the split gives
                    ' 3 pieces, the loop runs 1 To 2, and the result is "?,?,?". The addresses are
                    ' bound later in the same split order.
                    For i As Integer = 1 To pWhoQueriedForPOs.Split(","c).Count - 1
                        sqlIn = sqlIn + ",?"
                    Next
                    poStatues = " WHERE a.raised_by_email IN (" & sqlIn & ")"
                Else
                    poStatues = " WHERE a.raised_by_email = ?"
                End If
            Else
                ' With no requester, only rows whose raised_by_email is empty match.
                poStatues = " WHERE a.raised_by_email = ''"
            End If
        End If
        ' Each recognised status adds its own equality test, starting with WHERE or AND depending
        ' on whether a requester clause already exists. An unrecognised status adds no status
        ' filter. Completed is matched against the stored value 'Complete'.
        Select Case pPOStatus
            Case "Unauthorised"
                If poStatues = String.Empty Then
                    poStatues = " WHERE "
                Else
                    poStatues = poStatues & " AND "
                End If
                poStatues = poStatues & " a.po_status = 'Unauthorised'"
            Case "Approved"
                If poStatues = String.Empty Then
                    poStatues = " WHERE "
                Else
                    poStatues = poStatues & " AND "
                End If
                poStatues = poStatues & " a.po_status = 'Approved'"
            Case "Cancelled"
                If poStatues = String.Empty Then
                    poStatues = " WHERE "
                Else
                    poStatues = poStatues & " AND "
                End If
                poStatues = poStatues & " a.po_status = 'Cancelled'"
            Case "Rejected"
                If poStatues = String.Empty Then
                    poStatues = " WHERE "
                Else
                    poStatues = poStatues & " AND "
                End If
                poStatues = poStatues & " a.po_status = 'Rejected'"
            Case "Completed"
                If poStatues = String.Empty Then
                    poStatues = " WHERE "
                Else
                    poStatues = poStatues & " AND "
                End If
                poStatues = poStatues & " a.po_status = 'Complete'"
            Case "Ordered"
                If poStatues = String.Empty Then
                    poStatues = " WHERE "
                Else
                    poStatues = poStatues & " AND "
                End If
                poStatues = poStatues & " a.po_status = 'Ordered'"
        End Select

        ' The search column is put into the SQL as text, so it must pass IsColumnIdentifier first.
        ' The search term itself is bound as a parameter, wrapped in % wildcards for a contains
        ' match.
        If (Not (pSearchString = String.Empty)) Then
            If poStatues = String.Empty Then
                poStatues = " WHERE "
            Else
                poStatues = poStatues & " AND "
            End If

            If Not IsColumnIdentifier(pSearchColumn) Then
                Throw New ArgumentException("Invalid search column.", NameOf(pSearchColumn))
            End If
            poStatues = poStatues & pSearchColumn
            poStatues = poStatues & " LIKE ?"

        End If

        ' An empty sort column falls back to id. Both column and direction are joined into ORDER
        ' BY as text rather than bound. The direction must be blank, ASC or DESC in any letter
        ' case, and blank leaves the database default order.
        If pSortColumn Is Nothing OrElse pSortColumn = String.Empty Then
            pSortColumn = "id"
        End If
        If Not IsColumnIdentifier(pSortColumn) Then
            Throw New ArgumentException("Invalid sort column.", NameOf(pSortColumn))
        End If
        If pSortDirection Is Nothing Then pSortDirection = String.Empty
        pSortDirection = pSortDirection.Trim()
        If Not (pSortDirection = String.Empty OrElse pSortDirection.Equals("ASC", StringComparison.OrdinalIgnoreCase) OrElse pSortDirection.Equals("DESC", StringComparison.OrdinalIgnoreCase)) Then
            Throw New ArgumentException("Invalid sort direction.", NameOf(pSortDirection))
        End If
        Dim orderTieBreak As String = String.Empty
        ' When sorting by any other column, id is added as a second key in the same direction, so
        ' rows with equal values keep a fixed order between page requests. For example, po_status
        ' DESC gives ORDER BY po_status DESC, id DESC.
        If pSortColumn = "id" Then
            orderTieBreak = String.Empty
        Else
            orderTieBreak = ", id " & pSortDirection
        End If

        Dim query As String = "SELECT a.po_json_data, a.id, a.raised_by_name, a.raised_by_email, a.po_status, a.awaiting_authorisation_in_group_id FROM records a" & poStatues & " ORDER BY " & pSortColumn & " " & pSortDirection & orderTieBreak & " "
        ' One row more than the page size is fetched, so the loop below can tell whether another
        ' page exists without a count query. pPageNumber is used as the row offset exactly as
        ' given. A page size of 0 or less returns every match.
        If pPageSize > 0 Then
            query = query & " LIMIT " & (pPageSize + 1) & " OFFSET " & pPageNumber
        End If

        ' Parameter order must follow the placeholder order in the WHERE clause: requester values
        ' first, then the LIKE pattern.
        Dim parameters As New List(Of Object)
        If Not pType = "MEA" Then
            If Not pWhoQueriedForPOs = String.Empty Then
                ' Addresses are bound exactly as split, with no trimming or lower-casing.
                parameters = pWhoQueriedForPOs.Split(","c).Select(Function(po) CObj(po)).ToList()
            Else
                parameters = New List(Of Object) From {pType.ToLower}
            End If
        End If
        If Not pSearchString = String.Empty Then
            parameters.Add("%" & pSearchString & "%")
        End If

        Dim response As DataTable = Globals.Reporting.ExecuteQuery(query, parameters, pAdvantageClientId)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Retrieved " & response.Rows.Count & " PO's, type: " & pType.ToLower & ", status: " & pWhoQueriedForPOs & ".", 52731, 2, pAdvantageClientId)

        Dim rowCount As Integer = 0
        For Each row As DataRow In response.Rows
            ' The counter rises before the JSON is parsed, so rows that fail to parse still use up
            ' page slots. With page size 20 the query has LIMIT 21; a 21st row sets
            ' moreDataAvailable and is not added.
            rowCount = rowCount + 1
            'Retrieve extra row IF required
            If pPageSize > 0 AndAlso rowCount > pPageSize Then
                returnValue.moreDataAvailable = True
                Exit For
            End If

            Try

                ' po_json_data holds the order body. The column values assigned next replace
                ' whatever the JSON carried for those fields.
                Dim po As PurchaseOrder = JsonConvert.DeserializeObject(Of PurchaseOrder)(row("po_json_data"), JsonSettings.DefaultOptions)
                po.id = row("id")
                Try
                    ' A database null in raised_by_name cannot be cast to String, so it becomes an
                    ' empty name and the row is still kept.
                    po.raisedByName = row("raised_by_name")
                Catch casterror As InvalidCastException
                    po.raisedByName = String.Empty
                End Try
                po.raisedByEmailAddress = row("raised_by_email")
                po.poStatus = row("po_status")
                po.awaitingAuthorisationInGroup = row("awaiting_authorisation_in_group_id")


                'Adds extra bits and bobs from SQL record (not stored in JSON)
                returnValue.poList.Add(po)
            Catch ex As Exception
                ' Any other failure, such as bad JSON or a null in another column, skips only this
                ' row and logs its raw JSON.
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Could not retrieve PO from JSON : " & row("po_json_data") & " : " & ex.ToString, 52732, 2, pAdvantageClientId)
            End Try

        Next

        Return returnValue
    End Function

    ''' <summary>
    ''' Accepts only letters, digits, underscore and dot. Qualified names like a.po_status pass,
    ''' while spaces, quotes, commas and operators are rejected. Null or empty returns False.
    ''' Char.IsLetterOrDigit also accepts non-ASCII letters.
    ''' </summary>
    Private Function IsColumnIdentifier(ByVal pName As String) As Boolean
        If String.IsNullOrEmpty(pName) Then Return False
        For Each c As Char In pName
            If Not (Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "."c) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Loads one order by its id. Zero or several matching rows, or JSON that cannot be parsed,
    ''' give Nothing.
    ''' </summary>
    Friend Function GetPurchaseOrderById(ByVal pPurchaseOrderId As Integer, ByVal pAdvantageClientId As Integer) As PurchaseOrder

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Retrieving PO with id = " & pPurchaseOrderId, 52733, 2, pAdvantageClientId)
        Dim returnValue As PurchaseOrder = Nothing

        Dim query As String = "Select po_json_data, id, raised_by_name, raised_by_email, po_status, awaiting_authorisation_in_group_id FROM records WHERE id = ?;"
        Dim parameters As New List(Of Object)
        parameters.Add(pPurchaseOrderId)
        Dim response As DataTable = Globals.Reporting.ExecuteQuery(query, parameters, pAdvantageClientId)
        If response.Rows.Count = 1 Then
            returnValue = MapPurchaseOrderFromRow(response.Rows(0))

        Else
            ' The not-found entry is logged with client id 0.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Can't find PO with id = " & pPurchaseOrderId & ".", 52734, 0, 0)
        End If

        Return returnValue
    End Function

    Friend Function GetPurchaseOrderByReference(ByVal pPOIdentifier As String, ByVal pAdvantageClientId As Integer) As PurchaseOrder

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Retrieving PO with identifier = " & pPOIdentifier, 52840, 2, pAdvantageClientId)
        Dim returnValue As PurchaseOrder = Nothing

        ' A blank identifier returns Nothing without running a query.
        If Not pPOIdentifier.isNullEmptyOrWhiteSpace Then

            ' The ->> operator extracts purchaseOrderIdentifier from the JSON as unquoted text, so
            ' it can be compared with the bound string. Unless exactly one row matches, the result
            ' is Nothing and no further log entry is written.
            Dim query As String = "Select po_json_data, id, raised_by_name, raised_by_email, po_status, awaiting_authorisation_in_group_id FROM records WHERE po_json_data->>'$.purchaseOrderIdentifier' = ?;"
            Dim parameters As New List(Of Object)
            parameters.Add(pPOIdentifier)
            Dim response As DataTable = Globals.Reporting.ExecuteQuery(query, parameters, pAdvantageClientId)
            If response.Rows.Count = 1 Then
                returnValue = MapPurchaseOrderFromRow(response.Rows(0))
            End If
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Shared row-to-object mapping for the single-order lookups. Bad JSON yields Nothing. A null
    ''' or unconvertible name or email becomes an empty string, and a bad status defaults to
    ''' Unauthorised. id and awaiting_authorisation_in_group_id are assigned without a guard, so a
    ''' failure there reaches the caller.
    ''' </summary>
    Private Function MapPurchaseOrderFromRow(ByVal pRow As DataRow) As PurchaseOrder
        Dim returnValue As PurchaseOrder = Nothing

        Try
            returnValue = JsonConvert.DeserializeObject(Of PurchaseOrder)(pRow("po_json_data"), JsonSettings.DefaultOptions)
        Catch ex As Exception
            returnValue = Nothing
            Return returnValue
        End Try
        returnValue.id = pRow("id")

        Try
            returnValue.raisedByName = pRow("raised_by_name")
        Catch
            returnValue.raisedByName = String.Empty
        End Try

        Try
            returnValue.raisedByEmailAddress = pRow("raised_by_email")
        Catch
            returnValue.raisedByEmailAddress = String.Empty
        End Try

        Try
            returnValue.poStatus = pRow("po_status")
        Catch
            returnValue.poStatus = "Unauthorised"
        End Try

        returnValue.awaitingAuthorisationInGroup = pRow("awaiting_authorisation_in_group_id")

        Return returnValue
    End Function

    ''' <summary>
    ''' Runs the same query as GetPurchaseOrderById but with no guards: bad JSON or a null column
    ''' throws to the caller. A missing or duplicated id returns Nothing without a log entry.
    ''' </summary>
    Friend Function LoadPurchaseOrderRecord(ByVal pPurchaseOrderId As Integer, ByVal pAdvantageClientId As Integer) As PurchaseOrder
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Retrieving PO with id = " & pPurchaseOrderId, 52735, 2, pAdvantageClientId)
        Dim returnValue As PurchaseOrder = Nothing

        Dim query As String = "Select po_json_data, id, raised_by_name, raised_by_email, po_status, awaiting_authorisation_in_group_id FROM records WHERE id = ?;"
        Dim parameters As New List(Of Object)
        parameters.Add(pPurchaseOrderId)
        Dim response As DataTable = Globals.Reporting.ExecuteQuery(query, parameters, pAdvantageClientId)
        If response.Rows.Count = 1 Then
            returnValue = JsonConvert.DeserializeObject(Of PurchaseOrder)(response.Rows(0).Item("po_json_data"), JsonSettings.DefaultOptions)
            returnValue.id = response.Rows(0).Item("id")
            returnValue.raisedByName = response.Rows(0).Item("raised_by_name")
            returnValue.raisedByEmailAddress = response.Rows(0).Item("raised_by_email")
            returnValue.poStatus = response.Rows(0).Item("po_status")
            returnValue.awaitingAuthorisationInGroup = response.Rows(0).Item("awaiting_authorisation_in_group_id")
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Memorised orders are this user's rows with a non-null memorised_name, matched on the
    ''' lower-cased email, with no status filter. Only id and memorised_name are copied from
    ''' columns. A row with bad JSON throws out of the whole call.
    ''' </summary>
    Friend Function GetMemorisedPurchaseOrders(pUserEmail As String, pAdvantageClientId As Integer) As PurchaseOrderFunctions.PurchaseOrderList
        Dim returnValue As New PurchaseOrderFunctions.PurchaseOrderList
        Dim query As String = "  SELECT a.po_json_data, a.id, a.memorised_name FROM records a WHERE a.raised_by_email = ?  AND a.memorised_name IS NOT NULL;"
        Dim parameters As New List(Of Object)
        parameters.Add(pUserEmail.ToLower)
        Dim response As DataTable = Globals.Reporting.ExecuteQuery(query, parameters, pAdvantageClientId)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Retrieved " & response.Rows.Count & " PO's memorised, email: " & pUserEmail.ToLower, 52736, 2, pAdvantageClientId)

        For Each row As DataRow In response.Rows
            Dim po As PurchaseOrder = JsonConvert.DeserializeObject(Of PurchaseOrder)(row("po_json_data"), JsonSettings.DefaultOptions)
            po.id = row("id")
            po.memorisedName = row("memorised_name")
            'Adds extra bits and bobs from SQL record (not stored in JSON)

            returnValue.poList.Add(po)
        Next

        Return returnValue
    End Function

    Friend Function SaveMemorisedPurchaseOrder(ByVal pPurchaseOrder As PurchaseOrder, ByVal pRequester As String, ByVal pAdvantageClientId As Integer) As ServerMessaging.Outcome
        Dim returnValue As New ServerMessaging.Outcome
        ' Stores a reusable template: the order JSON, the requester email lower-cased to match the
        ' lookups, and memorised_name. nat_key_assigned is stamped by the database clock.
        Dim query As String = "INSERT INTO records (po_json_data, record_type, nat_key_assigned, raised_by_email, memorised_name) VALUES (?, 'PurchaseOrdersConnectExtend', NOW(), ?, ? )"
        Dim jsonData As String = JsonConvert.SerializeObject(pPurchaseOrder, JsonSettings.DefaultOptions)
        Dim parameters As New List(Of Object)
        parameters.Add(jsonData)
        parameters.Add(pRequester.ToLower)
        parameters.Add(pPurchaseOrder.memorisedName)
        Dim response As PageState = Globals.Reporting.ExecuteBatch(query, parameters, pAdvantageClientId, True)
        ' Success means exactly one affected row. The outcome code is then copied from GetLimit on
        ' the batch result; on any other count, _succeeded is not set here.
        If response.GetCount() = 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Created new PO and returning it", 52737, 2, pAdvantageClientId)
            returnValue._succeeded = True
            returnValue._code = response.GetLimit()
        Else
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Error saving PO", 52738, 2, pAdvantageClientId)
        End If

        Return returnValue
    End Function

    Friend Function SubmitPurchaseOrder(ByVal pPurchaseOrder As PurchaseOrder, ByVal pAdvantageClientId As Integer) As Boolean
        Dim returnValue As Boolean = False
        ' Inserts a new order without setting raised_by_email or po_status. The live operation is
        ' recorded only after exactly one row is inserted.
        Dim query As String = "INSERT INTO records (po_json_data, record_type, nat_key_assigned, memorised_name) VALUES (?, 'PurchaseOrdersConnectExtend', NOW(), ?)"
        Dim jsonData As String = JsonConvert.SerializeObject(pPurchaseOrder, JsonSettings.DefaultOptions)
        Dim parameters As New List(Of Object)
        parameters.Add(jsonData)
        parameters.Add(pPurchaseOrder.memorisedName)
        If Globals.Reporting.ExecuteBatch(query, parameters, pAdvantageClientId, False).GetCount() = 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Created new PO and NOT returning it", 52739, 2, pAdvantageClientId)
            PurchaseOrderControlWebIntegration.BackgroundServiceBinding.RecordLiveOperation(AdvantageCommonCode.OperationDescriptions.BIL_TRANSACTION_PROCESS_INVOICES, "PurchaseOrders", Nothing, OperationId.PURCHASE_ORDERS_EXPRESS_PREMIUM)
            returnValue = True
        Else
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Error saving PO", 52740, 2, pAdvantageClientId)
        End If

        Return returnValue
    End Function

    Friend Function DeletePurchaseOrder(pPurchaseOrder As PurchaseOrder, ByVal pAdvantageClientId As Integer) As Boolean
        Dim returnValue As Boolean = False
        ' Deletes by the order's id alone. Returns True only when exactly one row was removed, so
        ' an unknown id gives False.
        Dim query As String = "DELETE FROM records WHERE id = ?;"
        Dim parameters As New List(Of Object)
        parameters.Add(pPurchaseOrder.id)
        If Globals.Reporting.ExecuteBatch(query, parameters, pAdvantageClientId, False).GetCount() = 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Updated PO", 52741, 2, pAdvantageClientId)
            returnValue = True
        Else
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Error updating PO with id = " & pPurchaseOrder.id, 52742, 2, pAdvantageClientId)
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' The value is lower-cased and matched against raised_by_email. Only Unauthorised or Approved
    ''' rows come back, newest nat_key_assigned first. Rows are not guarded, so a null name or bad
    ''' JSON throws.
    ''' </summary>
    Private Function GetPurchaseOrdersForUser(ByVal pAwaitingAuthorisationGroupEmail As String, ByVal pAdvantageClientId As Integer) As PurchaseOrderFunctions.PurchaseOrderList
        Dim returnValue As New PurchaseOrderFunctions.PurchaseOrderList

        Dim query As String = "SELECT a.po_json_data, a.id, a.raised_by_name, a.raised_by_email, a.po_status, a.awaiting_authorisation_in_group_id FROM records a WHERE a.raised_by_email = ? AND (a.po_status = 'Unauthorised' OR a.po_status = 'Approved') ORDER BY a.nat_key_assigned DESC;"
        Dim parameters As New List(Of Object)
        parameters.Add(pAwaitingAuthorisationGroupEmail.ToLower)
        Dim response As DataTable = Globals.Reporting.ExecuteQuery(query, parameters, pAdvantageClientId)
        For Each row As DataRow In response.Rows
            Dim po As PurchaseOrder = JsonConvert.DeserializeObject(Of PurchaseOrder)(row("po_json_data"), JsonSettings.DefaultOptions)
            po.id = row("id")
            po.raisedByName = row("raised_by_name")
            po.raisedByEmailAddress = row("raised_by_email")
            po.poStatus = row("po_status")
            po.awaitingAuthorisationInGroup = row("awaiting_authorisation_in_group_id")
            'Adds extra bits and bobs from SQL record (not stored in JSON)

            returnValue.poList.Add(po)
        Next

        Return returnValue
    End Function

    Private Function GetPurchaseOrdersForGroup(ByVal pMyId As Integer, ByVal pAdvantageClientId As Integer) As PurchaseOrderFunctions.PurchaseOrderList
        Dim returnValue As New PurchaseOrderFunctions.PurchaseOrderList

        ' Returns orders waiting on any authorisation group that the user id belongs to through
        ' group_members. The Pending test is joined with OR outside the subquery, so every Pending
        ' order is returned whatever its group.
        Dim query As String = "SELECT a.po_json_data, a.id, a.raised_by_name, a.raised_by_email, a.po_status, a.awaiting_authorisation_in_group_id FROM records a  WHERE awaiting_authorisation_in_group_id  IN (Select authorisation_groups.id FROM group_members JOIN authorisation_groups ON group_members.authorisation_group_id  = authorisation_groups.id WHERE group_members.po_user_rights_id = ?) OR a.po_status = 'Pending' ORDER BY a.nat_key_assigned DESC;"
        Dim parameters As New List(Of Object)
        parameters.Add(pMyId)
        Dim response As DataTable = Globals.Reporting.ExecuteQuery(query, parameters, pAdvantageClientId)
        For Each row As DataRow In response.Rows
            Dim po As PurchaseOrder = JsonConvert.DeserializeObject(Of PurchaseOrder)(row("po_json_data"), JsonSettings.DefaultOptions)
            po.id = row("id")
            po.raisedByName = row("raised_by_name")
            po.raisedByEmailAddress = row("raised_by_email")
            po.poStatus = row("po_status")
            po.awaitingAuthorisationInGroup = row("awaiting_authorisation_in_group_id")
            'Adds extra bits and bobs from SQL record (not stored in JSON)
            returnValue.poList.Add(po)
        Next

        Return returnValue
    End Function

    Private Function GetPurchaseOrderUserRights(pMyId As Integer, ByVal pAdvantageClientId As Integer) As List(Of PurchaseOrderFunctions.PurchaseOrderUserRights)
        Dim returnValue As New List(Of PurchaseOrderFunctions.PurchaseOrderUserRights)
        ' Looks up rights by their row id, and each row's json_data becomes one rights object. An
        ' unknown id gives an empty list.
        Dim query As String = "SELECT po_user_rights.json_data FROM po_user_rights WHERE po_user_rights.id = ? ORDER BY po_user_rights.memorised_name;"
        Dim parameters As New List(Of Object)
        parameters.Add(pMyId)
        Dim response As DataTable = Globals.Reporting.ExecuteQuery(query, parameters, pAdvantageClientId)
        For Each row As DataRow In response.Rows
            Dim am As PurchaseOrderFunctions.PurchaseOrderUserRights = JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PurchaseOrderUserRights)(row("json_data"), JsonSettings.DefaultOptions)

            returnValue.Add(am)
        Next

        Return returnValue
    End Function

    Private Function GetAuthorisationGroups(pMyId As Integer, ByVal pAdvantageClientId As Integer) As List(Of PurchaseOrderFunctions.PurchaseOrderAuthorisationGroup)
        Dim returnValue As New List(Of PurchaseOrderFunctions.PurchaseOrderAuthorisationGroup)
        ' Gives one entry per group membership. The id column is written over the JSON so each
        ' object carries authorisation_groups.id.
        Dim query As String = "SELECT authorisation_groups.id, authorisation_groups.json_data AS json_data FROM group_members JOIN authorisation_groups ON group_members.authorisation_group_id = authorisation_groups.id WHERE group_members.po_user_rights_id = ?;"
        Dim parameters As New List(Of Object)
        parameters.Add(pMyId)
        Dim response As DataTable = Globals.Reporting.ExecuteQuery(query, parameters, pAdvantageClientId)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Retrieved " & response.Rows.Count & " authorisation groups", 52743, 2, pAdvantageClientId)
        For Each row As DataRow In response.Rows
            Dim pag As PurchaseOrderFunctions.PurchaseOrderAuthorisationGroup = JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PurchaseOrderAuthorisationGroup)(row("json_data"), JsonSettings.DefaultOptions)
            pag.id = row("id")

            returnValue.Add(pag)
        Next

        Return returnValue
    End Function

    Friend Function UpdatePurchaseOrder(ByVal pPurchaseOrder As PurchaseOrder, ByVal pUserEmail As String, pLoggedInUser As PurchaseOrderUserRights, ByVal pAdvantageClientId As Integer) As Boolean
        'Alters status and audit trail
        pPurchaseOrder.poStatus = "Cancelled"
        ' Saves the Cancelled status with an audit line and sends the cancel email. Its result is
        ' ignored, and this method returns True on every path that does not throw.
        ChangePurchaseOrderStatus(pPurchaseOrder, pUserEmail, pLoggedInUser, "Cancelled", pAdvantageClientId)

        ' Called with -1 here and with 1 in UncancelPurchaseOrder.
        UpdateBudgetCommitments(pPurchaseOrder, -1, pAdvantageClientId)

        ' isUpdate and the zeroed quantities below are set after the status UPDATE has already
        ' run. From this method, they reach only the queued task payloads.
        pPurchaseOrder.isUpdate = True

        Dim systemSettings As PocSystemSettings = GetSystemSettings()

        ' The supplier task name is OrderUpdated when the setting to email suppliers after updates
        ' is on, otherwise FutureOrderUpdated.
        Dim emailSubjectLineForSupplier As String = "FutureOrderUpdated"
        If systemSettings.automaticallyEmailSupplierAfterUpdates Then
            emailSubjectLineForSupplier = "OrderUpdated"
        End If

        'sends the notice to the editing user
        Dim editEmail As New EditedPurchaseOrder
        ' poPreviousVersion refers to the same object, but it is serialized right away. This
        ' notice therefore captures the quantities before they are zeroed below.
        editEmail.poPreviousVersion = pPurchaseOrder
        editEmail.CurrentPurchaseOrder = Nothing
        Dim editPoEmail As New ScheduledTask("PurchaseOrderUpdateNotice", JsonConvert.SerializeObject(editEmail, JsonSettings.DefaultOptions), ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING)
        editPoEmail.Dispatch(True, pAdvantageClientId)


        ' Allocated quantity is reset on every line before the supplier payload is serialized.
        For Each line As LineItemFunctions.LineItem In pPurchaseOrder.lineItems
            line.QTY_ALLOCATED = 0
        Next
        'sends the notice to the supplier
        Dim editPoEmailRecepient As New ScheduledTask(emailSubjectLineForSupplier, JsonConvert.SerializeObject(pPurchaseOrder, JsonSettings.DefaultOptions), ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING)
        editPoEmailRecepient.Dispatch(True, pAdvantageClientId)

        Return True

    End Function

    Friend Function UncancelPurchaseOrder(ByVal pPurchaseOrder As PurchaseOrder, ByVal pUserEmail As String, pLoggedInUser As PurchaseOrderUserRights, ByVal pAdvantageClientId As Integer) As Boolean
        ' getPoStatePriorToCancellation supplies the target status, and ChangePurchaseOrderStatus
        ' records it, so its email choice follows that status. For example, Approved sends the
        ' approve email, while a status with no case there sends none.
        Dim uncancelTo As String = pPurchaseOrder.getPoStatePriorToCancellation()

        pPurchaseOrder.poStatus = uncancelTo
        ChangePurchaseOrderStatus(pPurchaseOrder, pUserEmail, pLoggedInUser, uncancelTo, pAdvantageClientId)
        ' Called with 1 here, mirroring the -1 used when cancelling.
        UpdateBudgetCommitments(pPurchaseOrder, 1, pAdvantageClientId)

        pPurchaseOrder.isUpdate = True

        Dim systemSettings As PocSystemSettings = GetSystemSettings()

        ' placeOnOrder and doingUncancelOfPO are applied after the row was saved. From this method
        ' they appear only in the supplier task JSON queued below.
        If systemSettings.automaticallyOrderNewPOs Then
            'is set to automatically orders go out
            pPurchaseOrder.placeOnOrder()
            pPurchaseOrder.doingUncancelOfPO = True
        End If

        Dim emailSubjectLineForSupplier As String = "FutureOrderUpdated"
        If systemSettings.automaticallyEmailSupplierAfterUpdates Then
            emailSubjectLineForSupplier = "OrderUpdated"
        End If

        'sends the notice to the supplier
        Dim editPoEmailRecepient As New ScheduledTask(emailSubjectLineForSupplier, JsonConvert.SerializeObject(pPurchaseOrder, JsonSettings.DefaultOptions), ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING)
        editPoEmailRecepient.Dispatch(True, pAdvantageClientId)

        Return True

    End Function

    Friend Function ChangePurchaseOrderStatus(pPurchaseOrder As PurchaseOrder, ByVal pUserEmail As String, pLoggedInUser As PurchaseOrderUserRights, ByVal pAction As String, pAdvantageClientId As Integer) As Boolean
        Dim returnValue As Boolean = False
        pPurchaseOrder.poStatus = pAction
        ' The audit entry records the acting user's email, name and initials, the group the order
        ' awaits, the current time and the action text.
        Dim newAuthorisation = New PurchaseOrderAuthorisation(pLoggedInUser.emailAddress, pLoggedInUser.getName(), pLoggedInUser.getInitials(), pPurchaseOrder.awaitingAuthorisationInGroup, Now(), pAction)
        pPurchaseOrder.addStatusAuditLine(newAuthorisation)

        ' Runs before the JSON is serialized below, so the saved document reflects the object as
        ' it stands after this call.
        UpdatePurchaseOrder(pPurchaseOrder, Nothing, pAdvantageClientId)

        ' Serializing after addStatusAuditLine keeps the new audit line in the stored JSON. The
        ' po_status column and last_edit_date are written in the same statement, so queries
        ' filtered on the column see the change.
        Dim jsonData As String = JsonConvert.SerializeObject(pPurchaseOrder, JsonSettings.DefaultOptions)
        Dim query As String = "UPDATE records SET po_json_data = ?, po_status = ?, last_edit_date = ? WHERE id = ?;"
        Dim parameters As New List(Of Object)
        parameters.Add(jsonData)
        parameters.Add(pAction)
        parameters.Add(Now)
        parameters.Add(pPurchaseOrder.id)
        ' Emails and metrics happen only when exactly one row was updated. Actions without a case
        ' below are still saved, but the method returns False.
        If Globals.Reporting.ExecuteBatch(query, parameters, pAdvantageClientId, False).GetCount() = 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "PO history updated", 52744, 2, pAdvantageClientId)
            Select Case pAction
                Case "Cancelled"
                    ' Cancel and Reject also call NotifyControlWebLinks after sending their email.
                    returnValue = SendPurchaseOrderEmail(pPurchaseOrder, PurchaseOrderEmailType.CANCEL_EMAIL, pAdvantageClientId, Nothing, Nothing)
                    NotifyControlWebLinks(pPurchaseOrder, True)

                Case ORDER_URGENT
                    'urgent PO request to EA
                    Dim pocEmail As String = JsonConvert.SerializeObject(New PurchaseOrderEmail With {.po = pPurchaseOrder, .emailType = PurchaseOrderEmailType.URGENT_EMAIL})


                    ' The urgent request is queued as an OrderUpdate task and dispatched with
                    ' client 0. Its payload was serialized without JsonSettings.DefaultOptions.
                    Dim emailRaised As New ScheduledTask("OrderUpdate", pocEmail, ModuleNameHelper.ToModuleKind(CType(23, OperationId)))
                    'save and send a new email
                    'Does not send directly from SMTP as users email is not validated.
                    emailRaised.Dispatch(True, 0)
                    returnValue = True
                Case "Approved"
                    returnValue = SendPurchaseOrderEmail(pPurchaseOrder, PurchaseOrderEmailType.APPROVE_EMAIL, pAdvantageClientId, Nothing, Nothing)
                Case "Rejected"
                    returnValue = SendPurchaseOrderEmail(pPurchaseOrder, PurchaseOrderEmailType.REJECT_EMAIL, pAdvantageClientId, Nothing, Nothing)
                    NotifyControlWebLinks(pPurchaseOrder, True)

                Case "Completed"
                    returnValue = SendPurchaseOrderEmail(pPurchaseOrder, PurchaseOrderEmailType.MARKED_COMPLETE_EXTERNALLY_EMAIL, pAdvantageClientId, Nothing, Nothing)
            End Select

            ' Recorded after every successful save, whatever the action.
            PurchaseOrderControlWebIntegration.BackgroundServiceBinding.RecordLiveOperation(AdvantageCommonCode.OperationDescriptions.PO_MANAGMENT_METRICS, "PurchaseOrders", Nothing, OperationId.PURCHASE_ORDERS_EXPRESS_PREMIUM)
        Else
            ' When the update fails, no email is sent and the method returns False.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "PO history fail to update", 52745, 2, pAdvantageClientId)

        End If


        Return returnValue
    End Function


End Module
