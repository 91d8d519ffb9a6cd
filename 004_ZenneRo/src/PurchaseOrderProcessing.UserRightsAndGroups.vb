' Holds the purchase-order data work of the module: it builds a department-by-nominal map of
' budgets from stored monthly budget records, reads and writes per-user rights as JSON rows,
' maintains authorisation groups with their authorisers, and inserts and updates purchase orders.
' Almost every write follows the same pattern: serialize the object with
' JsonSettings.DefaultOptions, run a StringTable statement through Globals.Reporting, treat an
' affected-row count of exactly one as success, then log an event id and report the change through
' BackgroundServiceBinding.RecordOperation. Group and purchase-order inserts ask for the new id
' back and must assign it before dependent rows or a second JSON write can use it. Rights saves
' can fan out to other users, through ApplyGroupPolicyToUsers and UpdateUserGroupName.
Imports Newtonsoft.Json

Partial Module PurchaseOrderProcessing

#Region "Purchase Order Budgeting"

    ''' <summary>
    ''' Fills pocBudget.advancedBudgetList, keyed by department number and then nominal ACCOUNT_REF,
    ''' with monthly and annual budgets for the current financial year. An existing list is kept and
    ''' added to, so entries from earlier calls that are not overwritten here stay in place.
    ''' </summary>
    Private Sub PopulateAdvancedBudgets(ByRef pocBudget As PurchaseOrderFunctions.PocBudget)

        ' The same year value is part of each record key and is also the year under which the
        ' budgets are stored in each PocBudgetDetail.
        Dim currentFinancialYearInThisSet As Integer = SetupDataFunctions.SetupData.getFinancialYear
        Dim nomcode As NominalFunctions.NominalCode
        If pocBudget.advancedBudgetList Is Nothing Then
            pocBudget.advancedBudgetList = New Dictionary(Of Short, Dictionary(Of String, PurchaseOrderFunctions.PocBudgetDetail))
        End If

        ' Department numbers are probed as 0 to 999. A number whose department has an empty NAME,
        ' or whose lookup throws, is skipped before any budget reads.
        For departmentCount As Integer = 0 To 999
            Try
                If DepartmentFunctions.DepartmentCode.getDepartmentFromList(departmentCount.ToString).NAME = String.Empty Then
                    'don't bother checking this department - it doesn't exist
                    Continue For
                End If
            Catch
                'weird error message that prevents rest of module executing on new databases with no depts 760
                Continue For
            End Try

            ' With both flags False, no field list and no restriction flag are requested, although
            ' the purchase-nominal filter can still apply. The For Each expression runs again for
            ' each department that passes the check above, so the nominal list is re-read per
            ' department.
            For Each nomcode In GetPurchaseNominalCodes(False, False, Nothing)

                ' Reset per nominal, so each department and nominal pair gets its own annual
                ' total.
                Dim annualBudgetTotal As Decimal = 0

                ' The loop index is 0 to 11 and is used as the month index in PocBudgetDetail. The
                ' record key uses index plus one, so the first month is looked up as 1 and stored
                ' at index 0.
                For budgetMonthCount As Integer = 0 To 11
                    ' The record key joins the department number, the nominal ACCOUNT_REF, the
                    ' month number and the financial year, with StringTable separators between
                    ' them. Example: department 3 and month index 0 put 3 and 1 into the key.
                    Dim finBudget As FinancialBudgetFunctions.FinancialBudget = Globals.Database.GetRecord(Of FinancialBudgetFunctions.FinancialBudget)(StringTable.GetString(-54352369),
                                                                        departmentCount & StringTable.GetString(-54312585) &
                                                                        nomcode.ACCOUNT_REF & StringTable.GetString(-54471677) &
                                                                        budgetMonthCount + 1 &
                                                                        StringTable.GetString(-54312585) &
                                                                        currentFinancialYearInThisSet)
                    If finBudget IsNot Nothing Then
                        Dim budgetAmount As Decimal = finBudget.Budget
                        ' Only positive amounts are stored. A pair whose twelve months are all
                        ' missing, zero or negative never gets a department or nominal entry.
                        If budgetAmount > 0 Then
                            ' The department dictionary and the nominal detail are created lazily
                            ' on the first positive month, so the set calls below always find
                            ' their keys.
                            If Not pocBudget.advancedBudgetList.ContainsKey(departmentCount) Then
                                pocBudget.advancedBudgetList.Item(departmentCount) = New Dictionary(Of String, PurchaseOrderFunctions.PocBudgetDetail)
                            End If
                            If Not pocBudget.advancedBudgetList(departmentCount).ContainsKey(nomcode.ACCOUNT_REF) Then
                                pocBudget.advancedBudgetList(departmentCount).Item(nomcode.ACCOUNT_REF) = New PurchaseOrderFunctions.PocBudgetDetail
                            End If
                            pocBudget.advancedBudgetList(departmentCount).Item(nomcode.ACCOUNT_REF).setBudgetForMonth(currentFinancialYearInThisSet, budgetMonthCount, budgetAmount)
                            ' The total adds back the value the detail reports for that month
                            ' (Item1 of the returned tuple) rather than budgetAmount, so the year
                            ' figure matches what was stored. Example: twelve months of 100 give
                            ' 1200.
                            annualBudgetTotal += pocBudget.advancedBudgetList(departmentCount).Item(nomcode.ACCOUNT_REF).getBudgetForMonth(currentFinancialYearInThisSet, budgetMonthCount).Item1
                        End If
                    End If
                Next
                ' A positive total can only follow a positive stored month, so the entries indexed
                ' here exist. Without this guard, a pair with no positive month would raise a
                ' missing-key error.
                If annualBudgetTotal > 0 Then
                    pocBudget.advancedBudgetList(departmentCount).Item(nomcode.ACCOUNT_REF).setBudgetForYear(currentFinancialYearInThisSet, annualBudgetTotal)
                End If
            Next
        Next

        'get nominals
        'get budgets for each nominal for each department - maybe to start with assume 999 departments

    End Sub

    ''' <summary>
    ''' Gets the nominal codes, only the purchase nominals when budgeting is restricted to them
    ''' </summary>
    ''' <param name="useNominalsRestrictionSettingInSystemData">Used together with useNominalsRestrictionSetting to define whether only budget nominal data is read for the purchase nominals</param>
    ''' <param name="useNominalsRestrictionSetting">Used together with useNominalsRestrictionSettingInSystemData to define whether only budget nominal data is read for the purchase nominals</param>
    ''' <returns>list of nominal codes</returns>
    Friend Function GetPurchaseNominalCodes(ByVal useNominalsRestrictionSettingInSystemData As Boolean, ByVal useNominalsRestrictionSetting As Boolean, ByVal requiredNominalFields As List(Of String)) As List(Of NominalFunctions.NominalCode)

        Dim nominalCodes As List(Of NominalFunctions.NominalCode) = Nothing

        ' new execution path based on whether or not budgeting is restricted to purchase nominals
        Dim systemSettings As PurchaseOrderFunctions.PocSystemSettings = GetSystemSettings()
        ' The filter applies only when the setting is on and purchaseNominals is set. Otherwise
        ' the full list is read with no restriction and no field list, ignoring all three
        ' arguments.
        If systemSettings.restrictToPurchaseNominalsThroughout AndAlso GetSystemSettings().purchaseNominals IsNot Nothing Then
            nominalCodes = New List(Of NominalFunctions.NominalCode)

            ' The two flags are combined with And, so the restriction is requested only when both
            ' are True. requiredNominalFields is passed only on this path.
            For Each nc As NominalFunctions.NominalCode In NominalFunctions.NominalCode.getNominalCodes(Constants.ConnectionMode.Standard, False, useNominalsRestrictionSettingInSystemData And useNominalsRestrictionSetting,
                                                     requiredNominalFields)
                ' Codes are kept by ACCOUNT_REF membership, in the order getNominalCodes returns
                ' them. An empty purchaseNominals list gives an empty result, not the full list.
                If systemSettings.purchaseNominals.Contains(nc.ACCOUNT_REF) Then
                    nominalCodes.Add(nc)
                End If
            Next
        Else
            'can use everything 
            nominalCodes = NominalFunctions.NominalCode.getNominalCodes(Constants.ConnectionMode.Standard, False, False, Nothing)
        End If

        Return nominalCodes
    End Function

#End Region


#Region "PO user rights"
    ''' <summary>
    ''' Returns the stored user-rights JSON for an email address. When there is no usable JSON, it
    ''' creates default rights, writes them back and returns that JSON. The lookup runs on
    ''' connection cid, while the write-back runs on connection 0.
    ''' </summary>
    Friend Function ResolveAccountReference(ByVal emailAddress As String, ByVal cid As Integer) As String
        Dim userRightsJson As String = Nothing
        Dim sql As String = StringTable.GetString(-54471609)
        Dim params As New List(Of Object)
        params.Add(emailAddress)
        Dim dt As DataTable = Globals.Reporting.ExecuteQuery(sql, params, cid)
        Dim pre_existing_user_rights As Boolean = False
        ' Only exactly one row counts as an existing user. Zero rows, or more than one, leave
        ' pre_existing_user_rights False, so the insert statement is used below.
        If dt.Rows.Count = 1 Then
            'user already exists, return PO user rights from Sqlite
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54471549) & emailAddress & StringTable.GetString(-54301379), 52701, 2, cid)
            userRightsJson = CStr(dt.Rows(0).Item(StringTable.GetString(-54465048)))
            pre_existing_user_rights = True
        End If

        ' Defaults are used when no row was read, when the stored value is empty, or when it
        ' equals a StringTable marker value.
        If userRightsJson Is Nothing OrElse userRightsJson = String.Empty OrElse userRightsJson = StringTable.GetString(-54471446) Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54471449) & emailAddress & StringTable.GetString(-54301379), 52702, 2, cid)
            userRightsJson = JsonConvert.SerializeObject(EmptyState.GetDefaultUserRights(emailAddress), JsonSettings.DefaultOptions)
            Dim iudSql As String = Nothing
            Dim updateParams As List(Of Object) = Nothing
            ' The two statements take their parameters in opposite order: the update takes JSON
            ' then email, and the insert takes email then JSON.
            If pre_existing_user_rights Then
                iudSql = StringTable.GetString(-54471880)
                updateParams = New List(Of Object) From {userRightsJson, emailAddress}
            Else
                iudSql = StringTable.GetString(-54471929)
                updateParams = New List(Of Object) From {emailAddress, userRightsJson}
            End If
            Dim outcome As PageState = Globals.Reporting.ExecuteBatch(iudSql, updateParams, 0, False)
            ' A failed write is only logged. The default JSON is still returned, so the caller
            ' cannot tell that nothing was stored.
            If outcome.GetCount() <> 1 Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54471750) & emailAddress & StringTable.GetString(-54301379), 52703, 2, cid)
            End If
        End If
        Return userRightsJson
    End Function

    ''' <summary>
    ''' Writes the record's JSON through InsertOrUpdateRecord, then refreshes the local table from
    ''' the same object whether or not that write succeeded. Only the first write decides the
    ''' returned value.
    ''' </summary>
    Friend Function SaveAndAuditRecord(ByVal emailAddress As String, ByVal record As Object, ByVal moduleOperationRef As String, ByVal cid As Integer) As Boolean
        Dim updatedUserRightsJson As String = JsonConvert.SerializeObject(record, JsonSettings.DefaultOptions)
        Dim outcome As Boolean = InsertOrUpdateRecord(emailAddress, updatedUserRightsJson, moduleOperationRef, cid)
        updateSqliteTableFromObjectJson(emailAddress, record, cid)
        Return outcome
    End Function

    ''' <summary>
    ''' Update-then-insert for a user's rights row. An update of exactly one row is logged and
    ''' reported with moduleOperationRef. Zero rows falls through to an insert, which is logged but
    ''' not reported through RecordOperation. A count above one returns False without inserting.
    ''' </summary>
    Friend Function InsertOrUpdateRecord(ByVal emailAddress As String, ByVal userRightsJson As Object, ByVal moduleOperationRef As String, ByVal cid As Integer) As Boolean
        Dim outcome As Boolean = False
        Dim sql As String = StringTable.GetString(-54471727)
        ' The update binds the JSON first and the email second; the insert below binds them in the
        ' reverse order.
        Dim params As New List(Of Object) From {userRightsJson, emailAddress}
        Dim updateResult As PageState = Globals.Reporting.ExecuteBatch(sql, params, cid, False)
        If updateResult.GetCount() = 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54472191) & emailAddress & StringTable.GetString(-54298159), 52705, 2, cid)
            PurchaseOrderControlWebIntegration.BackgroundServiceBinding.RecordOperation(StringTable.GetString(-54521649), StringTable.GetString(-54321340), moduleOperationRef, AdvantageCommonCode.Licencing.OperationId.POC_WEBAPP)
            outcome = True
        ElseIf updateResult.GetCount() = 0 Then
            ' try insert
            Dim isql As String = StringTable.GetString(-54471929)
            Dim iParams As New List(Of Object) From {emailAddress, userRightsJson}
            If Globals.Reporting.ExecuteBatch(isql, iParams, cid, False).GetCount() = 1 Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54472191) & emailAddress & StringTable.GetString(-54298159), 52706, 2, cid)
                outcome = True
            Else
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54472074) & emailAddress & StringTable.GetString(-54472101), 52707, 2, cid)
            End If
        Else
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54472074) & emailAddress & StringTable.GetString(-54472005), 52708, 2, cid)
        End If
        Return outcome
    End Function

    ''' <summary>
    ''' Replaces rights with the stored rights for its lowercased email address when exactly one row
    ''' exists. It then fills in a missing name and missing authorisation-group details, saving
    ''' after each repair. The object returned may be a different instance from the argument, so
    ''' callers must use the return value.
    ''' </summary>
    Friend Function LoadUserRights(ByVal rights As PurchaseOrderFunctions.PurchaseOrderUserRights, ByVal currentUserId As String, ByVal cid As Integer) As PurchaseOrderFunctions.PurchaseOrderUserRights

        ' Captured before rights can be replaced by the deserialized object, so the caller's name
        ' can be restored onto it below.
        Dim instanceName As String = rights.name
        Dim userRightsSql As String = StringTable.GetString(-54471939)
        Dim userRightsParams As New List(Of Object) From {rights.emailAddress.ToLower}
        Dim dt As DataTable = Globals.Reporting.ExecuteQuery(userRightsSql, userRightsParams, cid)
        If dt.Rows.Count = 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54472390), 52709, 2, cid)
            Dim userRights As String = CStr(dt.Rows(0).Item(StringTable.GetString(-54358007)))
            Try
                ' If deserialization throws, rights keeps the caller's instance and processing
                ' continues with it.
                rights = JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PurchaseOrderUserRights)(userRights, JsonSettings.DefaultOptions)
            Catch
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54472414) & rights.emailAddress.ToLower & StringTable.GetString(-54472329) & userRights, 52822, 0, 0)
            End Try
            If rights.name Is Nothing Then
                rights.name = instanceName
                ' currentUserId is passed as the operation reference that SaveUserRights reports.
                SaveUserRights(rights, currentUserId)
            End If
            ' Group details are refreshed when the parent id is 0, the group name is missing, or
            ' the name equals a StringTable marker value. Or and OrElse share one precedence
            ' level, so this reads as (first Or second) OrElse third.
            If rights.authorisationGroupParentId = 0 Or rights.authorisationGroupName Is Nothing OrElse rights.authorisationGroupName = StringTable.GetString(-54291439) Then
                'raise authorisation group
                Dim authorisationGroup As PurchaseOrderFunctions.PurchaseOrderAuthorisationGroup = GetAuthorisationGroup(rights.authorisationGroup)
                ' GetAuthorisationGroup never returns Nothing. An unknown group yields its
                ' placeholder, so the placeholder's name and parentGroupId are what get saved in
                ' that case.
                rights.authorisationGroupName = authorisationGroup.name
                rights.authorisationGroupParentId = authorisationGroup.parentGroupId
                SaveUserRights(rights, currentUserId)
            End If
            ' userRightsSet records whether a stored row was found. Callers can use it to tell
            ' loaded rights from the untouched argument.
            rights.userRightsSet = True
        Else
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54472371), 52710, 2, cid)
            rights.userRightsSet = False
        End If
        Return rights
    End Function

    ''' <summary>
    ''' Deserializes the rights JSON of every row returned. Unlike GetSortedUserRightsList, it does
    ''' not copy the row id onto the objects, so their id is whatever the JSON holds.
    ''' </summary>
    Private Function GetUserRightsList(ByVal cid As Integer) As List(Of PurchaseOrderFunctions.PurchaseOrderUserRights)
        Dim userRightsObs As New List(Of PurchaseOrderFunctions.PurchaseOrderUserRights)
        Dim sql As String = StringTable.GetString(-54472265)
        Dim dt As DataTable = Globals.Reporting.ExecuteQuery(sql, Nothing, cid)
        For Each dr As DataRow In dt.Rows
            userRightsObs.Add(JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PurchaseOrderUserRights)(CStr(dr.Item(StringTable.GetString(-54358007))), JsonSettings.DefaultOptions))
        Next
        Return userRightsObs

    End Function
    ''' <summary>
    ''' Same row-to-object mapping as GetUserRightsList, but each object's id is taken from the row.
    ''' </summary>
    Private Function GetSortedUserRightsList(ByVal cid As Integer) As List(Of PurchaseOrderFunctions.PurchaseOrderUserRights)
        Dim userRightsObs As New List(Of PurchaseOrderFunctions.PurchaseOrderUserRights)
        Dim sql As String = StringTable.GetString(-54472319)
        Dim dt As DataTable = Globals.Reporting.ExecuteQuery(sql, Nothing, cid)
        For Each dr As DataRow In dt.Rows
            Dim user As PurchaseOrderFunctions.PurchaseOrderUserRights = JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PurchaseOrderUserRights)(CStr(dr.Item(StringTable.GetString(-54358007))), JsonSettings.DefaultOptions)
            user.id = CInt(dr.Item(StringTable.GetString(-54309517)))
            userRightsObs.Add(user)
        Next
        ' List.Sort without a comparer uses Comparer(Of T).Default, so the order is the comparison
        ' PurchaseOrderUserRights itself defines.
        userRightsObs.Sort()
        Return userRightsObs

    End Function

    ''' <summary>
    ''' Runs a single statement over all addresses in userRightsList, embedding them as one joined
    ''' list between two StringTable fragments. The affected-row count is not checked.
    ''' </summary>
    Private Sub UpdateUserEmailList(ByVal userRightsList As List(Of PurchaseOrderFunctions.PurchaseOrderUserRights), ByVal clientId As Integer)
        Dim quotedAddresses As String = String.Empty
        For Each u As PurchaseOrderFunctions.PurchaseOrderUserRights In userRightsList
            ' Occurrences of the wrapping string inside an address are replaced before wrapping,
            ' because the list is joined into the statement text rather than passed as parameters.
            ' An empty list leaves quotedAddresses empty.
            Dim oneUser As String = StringTable.GetString(-54301379) & Replace(u.emailAddress, StringTable.GetString(-54301379), StringTable.GetString(-54512500)) & StringTable.GetString(-54301379)
            ' The separator goes only between items. Two addresses produce the first wrapped
            ' address, one separator, then the second.
            If quotedAddresses <> String.Empty Then quotedAddresses &= StringTable.GetString(-54370969)
            quotedAddresses &= oneUser
        Next
        Dim sql As String = StringTable.GetString(-54472240) & quotedAddresses & StringTable.GetString(-54298159)
        ' clientId is passed in the connection-id position.
        Globals.Reporting.ExecuteBatch(sql, Nothing, clientId, False)


    End Sub

    ''' <summary>
    ''' Initially insert user rights (json version) in atsql and sqlite
    ''' </summary>
    Friend Function SaveUserRights(ByVal userRights As PurchaseOrderFunctions.PurchaseOrderUserRights, ByVal message As String) As Boolean
        Dim success As Boolean = False

        ' Tries the first statement and, when it affects no row, retries with the second statement
        ' and the same parameters. Both run on connection 0, not a caller-supplied connection.
        Dim sql As String = StringTable.GetString(-54472677)
        Dim userRightsJson As String = JsonConvert.SerializeObject(userRights, JsonSettings.DefaultOptions)
        ' Parameter order is JSON, authorisation group, then lowercased email. A Nothing
        ' emailAddress throws here, before any statement runs.
        Dim params As New List(Of Object) From {userRightsJson, userRights.authorisationGroup, userRights.emailAddress.ToLower}

        Dim outcome As PageState = Globals.Reporting.ExecuteBatch(sql, params, 0, False)
        If outcome.GetCount() = 1 Then
            'add new user rights
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54472526), 52711, 2, 0)
            ' message is passed as the operation reference. The two success paths report with
            ' different second arguments, so the report tells a first save from a resave.
            PurchaseOrderControlWebIntegration.BackgroundServiceBinding.RecordOperation(StringTable.GetString(-54464611), StringTable.GetString(-54321340), message, AdvantageCommonCode.Licencing.OperationId.POC_WEBAPP)
            success = True
        ElseIf outcome.GetCount() = 0 Then
            'user rights already exist in atsql and may have been edited
            sql = StringTable.GetString(-54472552)
            ' Success needs exactly one affected row. A count above one on either statement
            ' returns False.
            If Globals.Reporting.ExecuteBatch(sql, params, 0, False).GetCount() = 1 Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54472526), 52712, 2, 0)
                PurchaseOrderControlWebIntegration.BackgroundServiceBinding.RecordOperation(StringTable.GetString(-54464611), StringTable.GetString(-54356468), message, AdvantageCommonCode.Licencing.OperationId.POC_WEBAPP)
                success = True
            Else
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54481095), 52713, 2, 0)
            End If
        Else
            'how likely is this to happen?
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54481133), 52714, 2, 0)
        End If

        Return success
    End Function

    ''' <summary>
    ''' The serialized JSON is the only value bound to the statement, so the row can be matched only
    ''' by that text. Success needs exactly one affected row. This path logs but does not call
    ''' RecordOperation.
    ''' </summary>
    Friend Function DeleteUserRights(ByVal userRights As PurchaseOrderFunctions.PurchaseOrderUserRights, ByVal cid As Integer) As Boolean
        Dim success As Boolean = False
        Dim sql As String = StringTable.GetString(-54481043)
        Dim userRightsJson As String = JsonConvert.SerializeObject(userRights, JsonSettings.DefaultOptions)
        Dim params As New List(Of Object) From {userRightsJson}
        Dim outcome As PageState = Globals.Reporting.ExecuteBatch(sql, params, cid, False)
        If outcome.GetCount() = 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54480969), 52715, 0, 0)
            success = True
        Else
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54481015), 52716, 0, 0)
        End If

        Return success
    End Function

    ''' <summary>
    ''' Writes the rights JSON for userRights.id. On exactly one affected row it reports the change
    ''' using emailAddress as the operation reference, then pushes these rights onto every user that
    ''' points to them as a group policy.
    ''' </summary>
    Friend Function CreateUserRights(ByVal userRights As PurchaseOrderFunctions.PurchaseOrderUserRights, ByVal emailAddress As String, ByVal cid As Integer) As Boolean
        Dim success As Boolean = False
        Dim sql As String = StringTable.GetString(-54480913)
        Dim userRightsJson As String = JsonConvert.SerializeObject(userRights, JsonSettings.DefaultOptions)
        ' Binds JSON then id. The id must already be set on userRights, because it is the second
        ' value bound to the statement.
        Dim params As New List(Of Object) From {userRightsJson, userRights.id}
        Dim outcome As PageState = Globals.Reporting.ExecuteBatch(sql, params, cid, False)
        If outcome.GetCount() = 1 Then
            'update sqlite
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54481381), 52717, 0, 0)
            PurchaseOrderControlWebIntegration.BackgroundServiceBinding.RecordOperation(StringTable.GetString(-54521682), StringTable.GetString(-54321340), emailAddress, AdvantageCommonCode.Licencing.OperationId.POC_WEBAPP)
            ' Runs only after the group-policy row itself was written, so dependent users never
            ' receive settings that failed to save.
            ApplyGroupPolicyToUsers(userRights, emailAddress, cid)
            success = True
        Else
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54481283), 52718, 0, 0)
        End If
        Return success
    End Function

    ''' <summary>
    ''' Matches users by groupPolicyId against groupPolicy.id. The list comes from
    ''' GetUserRightsList, so both ids are the ones held in the JSON, not row ids.
    ''' </summary>
    Private Sub ApplyGroupPolicyToUsers(ByVal groupPolicy As PurchaseOrderFunctions.PurchaseOrderUserRights, ByVal moduleOperationRef As String, ByVal cid As Integer)
        'when rights altered in atsql (individual or gp) need to updateRights in sqlite for all objects that have this objects id in groupPolicyId
        Dim allUserRights As List(Of PurchaseOrderFunctions.PurchaseOrderUserRights) = GetUserRightsList(cid)
        For Each userRights As PurchaseOrderFunctions.PurchaseOrderUserRights In allUserRights
            ' Each match is saved separately, and a failed save does not stop the loop or change
            ' any result.
            If userRights.groupPolicyId = groupPolicy.id Then
                ApplyPolicyToUser(groupPolicy, userRights, moduleOperationRef, cid)
            End If
        Next

    End Sub
    Private Sub ApplyPolicyToUser(ByVal groupPolicy As PurchaseOrderFunctions.PurchaseOrderUserRights, ByVal userRights As PurchaseOrderFunctions.PurchaseOrderUserRights, ByVal moduleOperationRef As String, ByVal cid As Integer)
        ' Copies the policy settings into userRights before it is saved, so the saved JSON includes them.
        userRights.applyGroupPolicySettings(groupPolicy)
        SaveUserRights(userRights, moduleOperationRef)

    End Sub


#End Region

#Region "Authorisation Groups"
    ''' <summary>
    ''' Loads every authorisation group and logs how many rows were read. Each group's id is
    ''' overwritten from the row, because the stored JSON is written before the group has an id.
    ''' </summary>
    Private Function GetAuthorisationGroups(ByVal cid As Integer) As List(Of PurchaseOrderFunctions.PurchaseOrderAuthorisationGroup)
        Dim groups As New List(Of PurchaseOrderFunctions.PurchaseOrderAuthorisationGroup)
        Dim sql As String = StringTable.GetString(-54481325)
        Dim dt As DataTable = Globals.Reporting.ExecuteQuery(sql, Nothing, cid)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54305726) & dt.Rows.Count & StringTable.GetString(-54481272), 52719, 2, cid)
        For Each dr As DataRow In dt.Rows
            Dim newGroup As PurchaseOrderFunctions.PurchaseOrderAuthorisationGroup = JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PurchaseOrderAuthorisationGroup)(CStr(dr.Item(StringTable.GetString(-54465304))), JsonSettings.DefaultOptions)
            newGroup.id = CInt(dr.Item(StringTable.GetString(-54309517)))
            groups.Add(newGroup)
        Next
        Return groups
    End Function


    ''' <summary>
    ''' Looks up one group on connection 0. Anything other than exactly one row gives a new
    ''' placeholder group with id -1 and a StringTable name, so callers never receive Nothing.
    ''' </summary>
    Private Function GetAuthorisationGroup(ByVal groupId As Integer) As PurchaseOrderFunctions.PurchaseOrderAuthorisationGroup
        Dim group As PurchaseOrderFunctions.PurchaseOrderAuthorisationGroup = Nothing

        Dim sql As String = StringTable.GetString(-54481157)
        Dim params As New List(Of Object) From {groupId}
        Dim dt As DataTable = Globals.Reporting.ExecuteQuery(sql, params, 0)
        If dt.Rows.Count = 1 Then
            group = JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PurchaseOrderAuthorisationGroup)(CStr(dt.Rows(0).Item(StringTable.GetString(-54465304))), JsonSettings.DefaultOptions)
            group.id = groupId
        Else
            group = New PurchaseOrderFunctions.PurchaseOrderAuthorisationGroup
            group.id = -1
            group.name = StringTable.GetString(-54481623)
        End If
        Return group
    End Function

    ''' <summary>
    ''' Inserts the group, takes the new id from GetLimit, registers it, then stamps it onto each
    ''' authoriser and saves them in order. db is ByRef, so Nothing is replaced by Globals.Reporting
    ''' for the caller too.
    ''' </summary>
    Friend Function CreateAuthorisationGroup(ByVal group As PurchaseOrderFunctions.PurchaseOrderAuthorisationGroup, ByRef db As DatabaseBase) As ServerMessaging.Outcome
        If db Is Nothing Then
            db = Globals.Reporting
        End If
        Dim returnObj As New ServerMessaging.Outcome
        Dim sql As String = StringTable.GetString(-54481639)
        ' The JSON is serialized before group.id receives the inserted id, so the stored JSON does not
        ' carry the new id. The readers in this region take id from the row instead.
        Dim groupJson As String = JsonConvert.SerializeObject(group, JsonSettings.DefaultOptions)
        Dim iupParams As New List(Of Object) From {group.parentGroupId, groupJson}
        ' The True argument asks for the inserted id, which GetLimit then returns and which is
        ' also returned to the caller in _code.
        Dim returnInserIdValuePair As PageState = db.ExecuteBatch(sql, iupParams, 0, True)
        If returnInserIdValuePair.GetCount() = 1 Then
            returnObj._code = returnInserIdValuePair.GetLimit()
            group.id = returnInserIdValuePair.GetLimit()
            ' RegisterGroupId always returns True, so with no authorisers the result is success.
            returnObj._succeeded = RegisterGroupId(group.id, db)
            For Each auth As PurchaseOrderFunctions.PurchaseOrderAuthoriser In group.authorisers
                auth.groupId = group.id
                ' SaveAuthoriser always uses Globals.Reporting, not db. A failure stops the loop,
                ' but authorisers already saved stay saved.
                returnObj._succeeded = SaveAuthoriser(auth)
                If Not returnObj._succeeded Then
                    Exit For
                End If
            Next
        End If
        'process return object and log messages
        If returnObj._succeeded Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54481597), 52720, 0, 0)
        Else
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54481493), 52721, 0, 0)
        End If
        'end of process
        PurchaseOrderControlWebIntegration.BackgroundServiceBinding.RecordOperation(StringTable.GetString(-54464656), StringTable.GetString(-54356468), Nothing, AdvantageCommonCode.Licencing.OperationId.POC_WEBAPP)
        ' Both reports are sent whatever the outcome, including when the insert itself failed.
        PurchaseOrderControlWebIntegration.BackgroundServiceBinding.RecordOperation(StringTable.GetString(-54464695), StringTable.GetString(-54356468), Nothing, AdvantageCommonCode.Licencing.OperationId.POC_WEBAPP)
        Return returnObj
    End Function

    ''' <summary>
    ''' Deletes a group only when no user rights, child groups or purchase orders still reference
    ''' it, checked in that order. A blocked delete returns at once with a StringTable message,
    ''' skipping the reports and the log below.
    ''' </summary>
    Friend Function DeleteAuthorisationGroup(ByVal group As PurchaseOrderFunctions.PurchaseOrderAuthorisationGroup, ByVal cid As Integer) As ServerMessaging.Outcome

        Dim returnObj As New ServerMessaging.Outcome

        If GetPurchaseOrderUserRights(group.id, cid).Count > 0 Then

            returnObj._succeeded = False
            returnObj._message = StringTable.GetString(-54481513)
            Return returnObj

        ElseIf GetAuthorisationGroups(group.id, cid).Count > 0 Then
            returnObj._succeeded = False
            returnObj._message = StringTable.GetString(-54481459)
            Return returnObj

        ElseIf GetPurchaseOrdersForGroup(group.id, cid).poList.Count > 0 Then

            returnObj._succeeded = False
            returnObj._message = StringTable.GetString(-54481815)
            Return returnObj

        Else
            Dim deleteAuthGroupSql As String = StringTable.GetString(-54481768)
            Dim deleteAuthGroupParam As New List(Of Object) From {group.id}
            If Globals.Reporting.ExecuteBatch(deleteAuthGroupSql, deleteAuthGroupParam, 0, False).GetCount() = 1 Then
                ' The group id is registered again after a successful single-row delete, the same
                ' call made after create and update.
                returnObj._succeeded = RegisterGroupId(group.id, Nothing)
            Else
                returnObj._succeeded = False
                returnObj._message = StringTable.GetString(-54481690)
            End If
        End If

        PurchaseOrderControlWebIntegration.BackgroundServiceBinding.RecordOperation(StringTable.GetString(-54464656), StringTable.GetString(-54321340), Nothing, AdvantageCommonCode.Licencing.OperationId.POC_WEBAPP)
        PurchaseOrderControlWebIntegration.BackgroundServiceBinding.RecordOperation(StringTable.GetString(-54464695), StringTable.GetString(-54321340), Nothing, AdvantageCommonCode.Licencing.OperationId.POC_WEBAPP)

        If returnObj._succeeded Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54481725), 52722, 0, 0)
        Else
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54481690), 52723, 0, 0)
        End If

        Return returnObj
    End Function

    ''' <summary>
    ''' Always returns True. The affected-row count of the statement is ignored. db is ByRef, so
    ''' Nothing is replaced for the caller as well.
    ''' </summary>
    Private Function RegisterGroupId(ByVal groupId As Integer, ByRef db As DatabaseBase) As Boolean
        If db Is Nothing Then
            db = Globals.Reporting
        End If
        Dim sql As String = StringTable.GetString(-54482136)
        Dim params As New List(Of Object) From {groupId}
        db.ExecuteBatch(sql, params, 0, False)
        Return True
    End Function

    ''' <summary>
    ''' Writes one authoriser row on connection 0. Parameter order is group id, lowercased email,
    ''' limit, then active; a Nothing email throws here.
    ''' </summary>
    Private Function SaveAuthoriser(ByVal authoriser As PurchaseOrderFunctions.PurchaseOrderAuthoriser) As Boolean
        Dim success As Boolean = False
        Dim sql As String = StringTable.GetString(-54482059)
        'Add Active to the authoriser 
        Dim params As New List(Of Object) From {authoriser.groupId, authoriser.userEmailAddress.ToLower, authoriser.authorisationLimit, authoriser.active}
        If Globals.Reporting.ExecuteBatch(sql, params, 0, False).GetCount() = 1 Then
            success = True

        End If
        ' Both reports are sent whether or not the row was written.
        PurchaseOrderControlWebIntegration.BackgroundServiceBinding.RecordOperation(StringTable.GetString(-54464656), StringTable.GetString(-54321340), Nothing, AdvantageCommonCode.Licencing.OperationId.POC_WEBAPP)
        PurchaseOrderControlWebIntegration.BackgroundServiceBinding.RecordOperation(StringTable.GetString(-54464695), StringTable.GetString(-54356468), Nothing, AdvantageCommonCode.Licencing.OperationId.POC_WEBAPP)

        Return success
    End Function

    ''' <summary>
    ''' Rewrites the group's JSON and parent id by group.id, then registers the id, saves each
    ''' authoriser in turn, and renames the group on every user in it. The final value of success is
    ''' the result of UpdateUserGroupName; the authoriser loop's result only decides whether that
    ''' loop continues.
    ''' </summary>
    Friend Function UpdateAuthorisationGroup(ByVal group As PurchaseOrderFunctions.PurchaseOrderAuthorisationGroup, ByVal emailAddress As String, ByVal cid As Integer) As Boolean
        Dim success As Boolean = False
        Dim sql As String = StringTable.GetString(-54481926)
        Dim groupJson As String = JsonConvert.SerializeObject(group, JsonSettings.DefaultOptions)
        ' Binds JSON, then parent id, then group.id, so the id must already be set.
        Dim iupParams As New List(Of Object) From {groupJson, group.parentGroupId, group.id}
        Dim returnInserIdValuePair As PageState = Globals.Reporting.ExecuteBatch(sql, iupParams, 0, False)
        If returnInserIdValuePair.GetCount() = 1 Then
            'do authorisers
            success = RegisterGroupId(group.id, Nothing)
            ' Unlike CreateAuthorisationGroup, authorisers keep their own groupId here; it is not
            ' reset to group.id.
            For Each auth As PurchaseOrderFunctions.PurchaseOrderAuthoriser In group.authorisers
                success = SaveAuthoriser(auth)
                If Not success Then
                    Exit For
                End If
            Next
            success = UpdateUserGroupName(group.id, group.name, emailAddress, cid)
        End If

        If success Then
            PurchaseOrderControlWebIntegration.BackgroundServiceBinding.RecordOperation(StringTable.GetString(-54464656), StringTable.GetString(-54321340), Nothing, AdvantageCommonCode.Licencing.OperationId.POC_WEBAPP)
            PurchaseOrderControlWebIntegration.BackgroundServiceBinding.RecordOperation(StringTable.GetString(-54464695), StringTable.GetString(-54321340), Nothing, AdvantageCommonCode.Licencing.OperationId.POC_WEBAPP)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54482409), 52724, 0, 0)
        Else
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54482308), 52725, 0, 0)
        End If

        Return success
    End Function

    ''' <summary>
    ''' Starts at True, so with no matching users it returns True. Users match on
    ''' authorisationGroup, not groupPolicyId. success holds only the result of the last matching
    ''' save.
    ''' </summary>
    Private Function UpdateUserGroupName(ByVal intAuthorisationGroupId As Integer, ByVal strAuthorisationGroupName As String, ByVal emailAddress As String, ByVal cid As Integer) As Boolean
        Dim success As Boolean = True

        Dim userRights As List(Of PurchaseOrderFunctions.PurchaseOrderUserRights) = GetUserRightsList(cid)
        For Each userRight As PurchaseOrderFunctions.PurchaseOrderUserRights In userRights

            If userRight.authorisationGroup = intAuthorisationGroupId Then
                userRight.authorisationGroupName = strAuthorisationGroupName
                success = SaveUserRights(userRight, emailAddress)

            End If

        Next
        Return success
    End Function

    ''' <summary>
    ''' Returns an authoriser for the email and group, starting with limit 0 and inactive. Limit,
    ''' active and parent group id are filled in only when exactly one row matches; otherwise those
    ''' defaults come back.
    ''' </summary>
    Private Function LoadAuthoriser(ByVal userEmailAddress As String, ByVal intGroupId As Integer, ByVal cid As Integer) As PurchaseOrderFunctions.PurchaseOrderAuthoriser

        Dim authoriser As New PurchaseOrderFunctions.PurchaseOrderAuthoriser(userEmailAddress, intGroupId, 0, False)
        'Get parent Group Id too
        Dim sql As String = StringTable.GetString(-54482340)
        ' The query parameters are read back from the new object rather than from the arguments.
        Dim dt As DataTable = Globals.Reporting.ExecuteQuery(sql, New List(Of Object) From {authoriser.userEmailAddress, authoriser.groupId}, cid)
        If dt.Rows.Count = 1 Then
            authoriser.authorisationLimit = CDec(dt.Rows(0).Item(StringTable.GetString(-54513014)))
            authoriser.active = CBool(dt.Rows(0).Item(StringTable.GetString(-54271538)))
            authoriser.parentGroupId = CInt(dt.Rows(0).Item(StringTable.GetString(-54465395)))
        End If
        Return authoriser
    End Function

    ''' <summary>
    ''' po is ByRef, so the caller's object receives the new id. The return value is True only when
    ''' the insert affected exactly one row.
    ''' </summary>
    Private Function InsertPurchaseOrder(ByRef po As PurchaseOrderFunctions.PurchaseOrder, ByVal userRights As PurchaseOrderFunctions.PurchaseOrderUserRights, ByVal cid As Integer) As Boolean
        Dim addedToSQLite As Boolean = False
        ' insert / update
        Dim sql As String = StringTable.GetString(-54482671)
        Dim poJson As String = JsonConvert.SerializeObject(po, JsonSettings.DefaultOptions)
        ' The parameter order must match the statement. The group comes from the user rights, not
        ' from po. raisedByEmailAddress is lowercased, so a Nothing address throws.
        Dim iupParams As New List(Of Object) From {poJson, po.raisedByName, po.raisedByEmailAddress.ToLower, po.poStatus, po.awaitingAuthorisationInGroup, po.ORDER_NUMBER, userRights.authorisationGroup, po.ACCOUNT_REF, po.NAME, po.DUE_DATE, po.POSTED_CODE, po.ITEMS_NET, po.ITEMS_TAX, po.grossTotal, po.poGuid}
        ' The True argument asks for the inserted id, which GetLimit then returns.
        Dim returnInserIdValuePair As PageState = Globals.Reporting.ExecuteBatch(sql, iupParams, cid, True)
        If returnInserIdValuePair.GetCount() = 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54482940), 52726, 2, cid)
            po.id = returnInserIdValuePair.GetLimit()
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54482845) & po.id, 52727, 2, cid)
            ' The JSON saved by the insert was serialized before the new id existed, so it is
            ' serialized again now that po.id is set and written to the same row. The result of
            ' that second write is not checked.
            poJson = JsonConvert.SerializeObject(po, JsonSettings.DefaultOptions)
            Globals.Reporting.ExecuteBatch(StringTable.GetString(-54461673), New List(Of Object) From {poJson, po.id}, cid, False)
            'this sql updates local id into json in sqlite
            PurchaseOrderControlWebIntegration.BackgroundServiceBinding.RecordOperation(StringTable.GetString(-54464586), StringTable.GetString(-54356468), Nothing, AdvantageCommonCode.Licencing.OperationId.POC_WEBAPP)
            addedToSQLite = True
        Else
            'complain
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54482867), 52728, 2, cid)
        End If
        Return addedToSQLite
    End Function

    Friend Sub EnsureInvoiceNumber(ByRef po As PurchaseOrderFunctions.PurchaseOrder)
        ' VB string equality treats Nothing as equal to String.Empty, so a missing number is
        ' filled too. For id 42 the number is the StringTable prefix followed by 42. This should
        ' run after the id is assigned, or the current id is used.
        If po.INVOICE_NUMBER = String.Empty Then po.INVOICE_NUMBER = StringTable.GetString(-54424694) & po.id
    End Sub

    ''' <summary>
    ''' A Nothing po writes nothing and returns True. Otherwise it updates the row for po.id and
    ''' reports the change with emailAddress as the operation reference.
    ''' </summary>
    Friend Function UpdatePurchaseOrder(ByVal po As PurchaseOrderFunctions.PurchaseOrder, ByVal emailAddress As String, ByVal cid As Integer) As Boolean
        Dim success As Boolean = False
        If po Is Nothing Then
            'for apisrv gets we need to ignore poauthlevel
            success = True
        Else
            Dim sql As String = StringTable.GetString(-54482772)
            Dim poJson As String = JsonConvert.SerializeObject(po, JsonSettings.DefaultOptions)
            Dim raisedByName As String = po.raisedByName
            If raisedByName Is Nothing Then raisedByName = String.Empty
            Dim raisedByEmailAddress As String = Nothing
            ' Nothing name and email become empty strings, and the email is lowercased. Unlike
            ' InsertPurchaseOrder, no authorisation-group value is bound.
            If po.raisedByEmailAddress Is Nothing Then raisedByEmailAddress = String.Empty Else raisedByEmailAddress = po.raisedByEmailAddress.ToLower

            ' po.id comes last and identifies the row, so the order must match the statement's
            ' placeholders.
            Dim iupParams As New List(Of Object) From {poJson, raisedByName, raisedByEmailAddress, po.poStatus, po.awaitingAuthorisationInGroup, po.ORDER_NUMBER, po.ACCOUNT_REF, po.NAME, po.DUE_DATE, po.POSTED_CODE, po.ITEMS_NET, po.ITEMS_TAX, po.grossTotal, po.id}
            Dim outcome As PageState = Globals.Reporting.ExecuteBatch(sql, iupParams, cid, False)
            If outcome.GetCount() = 1 Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54483027), 52729, 2, cid)
                PurchaseOrderControlWebIntegration.BackgroundServiceBinding.RecordOperation(StringTable.GetString(-54464586), StringTable.GetString(-54321340), emailAddress, AdvantageCommonCode.Licencing.OperationId.POC_WEBAPP)
                success = True
            Else
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54483064), 52730, 2, cid)
            End If
        End If
        Return success
    End Function
#End Region

End Module
