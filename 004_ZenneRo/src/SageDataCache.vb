' Reads cached objects stored as JSON in the objectdata table and turns them into typed results.
' Fetch drives the path: QueryRows selects every row whose objectType matches, picks a concrete
' class by that type name and deserializes the row's JSON column with Json.NET. Deserialize then
' serializes that list back to JSON and reads it as the generic type argument. Globals.Database
' must be set before any query runs. dupCheck keeps a shared dictionary of the last date seen per
' object type.
Imports Newtonsoft.Json

''' <summary>
''' thisObject is restricted to reference types so Deserialize can return Nothing on failure; as a
''' generic class, each constructed type has its own copy of the Shared lastActions dictionary.
''' </summary>
Friend NotInheritable Class SageDataCache(Of thisObject As Class)

    ''' <summary>
    ''' Maps an object type name to the last date seen for it; dupCheck creates it on first use.
    ''' </summary>
    Private Shared lastActions As Dictionary(Of String, Date) = Nothing

    ''' <summary>
    ''' Example: with thisObject set to a List of Customer, the matching rows come back as Customer
    ''' objects, are written out as a JSON array and read back as that list; if the conversion fails
    ''' the result is Nothing.
    ''' </summary>
    Friend Shared Function Fetch(pObjectType As String) As thisObject

        Return Deserialize(pObjectType, Query(pObjectType, False))

    End Function

    ''' <summary>
    ''' Passes straight to QueryRows, returning every stored row of the type as a separate object.
    ''' </summary>
    Friend Shared Function Query(pObjectType As String, pExport As Boolean) As List(Of SageDataObject)

        Return QueryRows(pObjectType)

    End Function

    Friend Shared Function QueryRows(pObjectType As String) As List(Of SageDataObject)

        Dim lObjects As New List(Of SageDataObject)
        ' The ? is bound from the parameter list, so the type name is passed as a value rather
        ' than joined into the SQL text.
        Dim lSql As String = "SELECT objectData,remoteId,lastActive FROM objectdata WHERE objectType=?;"
        Dim lDt As DataTable = Globals.Database.ExecuteQuery(lSql, New List(Of Object) From {pObjectType}, 0)
        ' The list gets one entry per row, in the order the query returns them; no ORDER BY is
        ' given, so that order is left to the database.
        For Each row As DataRow In lDt.Rows

            Dim lObject As SageDataObject = Nothing

            ' Type names are fetched from StringTable and matched in order; several names map to
            ' the same class, three to the address class and two to the line item class, so one
            ' class serves several stored types.
            Select Case pObjectType
                Case StringTable.GetString(-54327103)
                    ' Every branch reads the same JSON column, whose name also comes from
                    ' StringTable; CStr raises an exception on a database null, which ends the
                    ' whole query.
                    lObject = JsonConvert.DeserializeObject(Of BankFunctions.BankCode)(CStr(row(StringTable.GetString(-54347243))), JsonSettings.DefaultOptions)
                Case StringTable.GetString(-54351921)
                    lObject = JsonConvert.DeserializeObject(Of CategoryFunctions.Category)(CStr(row(StringTable.GetString(-54347243))), JsonSettings.DefaultOptions)
                Case StringTable.GetString(-54276960)
                    lObject = JsonConvert.DeserializeObject(Of ChartOfAccountsFunctions.ChartData)(CStr(row(StringTable.GetString(-54347243))), JsonSettings.DefaultOptions)
                Case StringTable.GetString(-54300881)
                    lObject = JsonConvert.DeserializeObject(Of SupplierFunctions.SupplierCode)(CStr(row(StringTable.GetString(-54347243))), JsonSettings.DefaultOptions)
                Case StringTable.GetString(-54300867)
                    lObject = JsonConvert.DeserializeObject(Of CustomerFunctions.Customer)(CStr(row(StringTable.GetString(-54347243))), JsonSettings.DefaultOptions)
                Case StringTable.GetString(-54300910)
                    lObject = JsonConvert.DeserializeObject(Of NominalFunctions.NominalCode)(CStr(row(StringTable.GetString(-54347243))), JsonSettings.DefaultOptions)
                Case StringTable.GetString(-54300823)
                    lObject = JsonConvert.DeserializeObject(Of DepartmentFunctions.DepartmentCode)(CStr(row(StringTable.GetString(-54347243))), JsonSettings.DefaultOptions)
                Case StringTable.GetString(-54300763)
                    lObject = JsonConvert.DeserializeObject(Of ProjectFunctions.Project)(CStr(row(StringTable.GetString(-54347243))), JsonSettings.DefaultOptions)
                Case StringTable.GetString(-54352354)
                    lObject = JsonConvert.DeserializeObject(Of CostCodeFunctions.CostCode)(CStr(row(StringTable.GetString(-54347243))), JsonSettings.DefaultOptions)
                Case StringTable.GetString(-54300749)
                    lObject = JsonConvert.DeserializeObject(Of ProductFunctions.ProductCode)(CStr(row(StringTable.GetString(-54347243))), JsonSettings.DefaultOptions)
                Case StringTable.GetString(-54338538)
                    lObject = JsonConvert.DeserializeObject(Of TaxFunctions.TaxCode)(CStr(row(StringTable.GetString(-54347243))), JsonSettings.DefaultOptions)
                Case StringTable.GetString(-54352324)
                    lObject = JsonConvert.DeserializeObject(Of TaxFunctions.ControlData)(CStr(row(StringTable.GetString(-54347243))), JsonSettings.DefaultOptions)
                Case StringTable.GetString(-54300836)
                    lObject = JsonConvert.DeserializeObject(Of CharityFundFunctions.CharityFund)(CStr(row(StringTable.GetString(-54347243))), JsonSettings.DefaultOptions)
                Case StringTable.GetString(-54338476)
                    lObject = JsonConvert.DeserializeObject(Of SetupDataFunctions.SetupData)(CStr(row(StringTable.GetString(-54347243))), JsonSettings.DefaultOptions)
                Case StringTable.GetString(-54384908)
                    lObject = JsonConvert.DeserializeObject(Of HeaderData)(CStr(row(StringTable.GetString(-54347243))), JsonSettings.DefaultOptions)
                Case StringTable.GetString(-54385020)
                    lObject = JsonConvert.DeserializeObject(Of SplitData)(CStr(row(StringTable.GetString(-54347243))), JsonSettings.DefaultOptions)
                Case StringTable.GetString(-54388754)
                    lObject = JsonConvert.DeserializeObject(Of ProductFunctions.StockCategory)(CStr(row(StringTable.GetString(-54347243))), JsonSettings.DefaultOptions)
                Case StringTable.GetString(-54300850)
                    lObject = JsonConvert.DeserializeObject(Of CurrencyFunctions.Currency)(CStr(row(StringTable.GetString(-54347243))), JsonSettings.DefaultOptions)
                Case StringTable.GetString(-54352312)
                    lObject = JsonConvert.DeserializeObject(Of PriceList)(CStr(row(StringTable.GetString(-54347243))), JsonSettings.DefaultOptions)
                Case StringTable.GetString(-54352194)
                    lObject = JsonConvert.DeserializeObject(Of Price)(CStr(row(StringTable.GetString(-54347243))), JsonSettings.DefaultOptions)
                Case StringTable.GetString(-54338325)
                    lObject = JsonConvert.DeserializeObject(Of AddressFunctions.SageAddress)(CStr(row(StringTable.GetString(-54347243))), JsonSettings.DefaultOptions)
                Case StringTable.GetString(-54352583)
                    lObject = JsonConvert.DeserializeObject(Of AddressFunctions.SageAddress)(CStr(row(StringTable.GetString(-54347243))), JsonSettings.DefaultOptions)
                Case StringTable.GetString(-54352166)
                    lObject = JsonConvert.DeserializeObject(Of AddressFunctions.SageAddress)(CStr(row(StringTable.GetString(-54347243))), JsonSettings.DefaultOptions)
                Case StringTable.GetString(-54352369)
                    lObject = JsonConvert.DeserializeObject(Of FinancialBudgetFunctions.FinancialBudget)(CStr(row(StringTable.GetString(-54347243))), JsonSettings.DefaultOptions)
                Case StringTable.GetString(-54385316)
                    lObject = JsonConvert.DeserializeObject(Of SalesInvoiceFunctions.Invoice)(CStr(row(StringTable.GetString(-54347243))), JsonSettings.DefaultOptions)
                Case StringTable.GetString(-54385183)
                    lObject = JsonConvert.DeserializeObject(Of LineItemFunctions.LineItem)(CStr(row(StringTable.GetString(-54347243))), JsonSettings.DefaultOptions)
                Case StringTable.GetString(-54352623)
                    lObject = JsonConvert.DeserializeObject(Of SalesOrderFunctions.SalesOrder)(CStr(row(StringTable.GetString(-54347243))), JsonSettings.DefaultOptions)
                Case StringTable.GetString(-54352605)
                    lObject = JsonConvert.DeserializeObject(Of LineItemFunctions.LineItem)(CStr(row(StringTable.GetString(-54347243))), JsonSettings.DefaultOptions)
                Case StringTable.GetString(-54352224)
                    lObject = JsonConvert.DeserializeObject(Of ProjectStatus)(CStr(row(StringTable.GetString(-54347243))), JsonSettings.DefaultOptions)
                Case StringTable.GetString(-54352267)
                    lObject = JsonConvert.DeserializeObject(Of GoodsNoteFunctions.GoodsReceivedNote)(CStr(row(StringTable.GetString(-54347243))), JsonSettings.DefaultOptions)
                Case StringTable.GetString(-54352639)
                    lObject = JsonConvert.DeserializeObject(Of StockUpdateFunctions.StockTransaction)(CStr(row(StringTable.GetString(-54347243))), JsonSettings.DefaultOptions)
            End Select

            ' A type name that matches no case leaves lObject as Nothing, so such rows still add a
            ' Nothing entry and the count matches the row count.
            lObjects.Add(lObject)
        Next

        Return lObjects
    End Function

    ''' <summary>
    ''' Round-trips through JSON: the objects are serialized by their runtime classes, then read as
    ''' thisObject, which must have a shape that a JSON array of them can fill, such as a list of
    ''' the concrete class.
    ''' </summary>
    Friend Shared Function Deserialize(pObjectType As String, pExportedObjects As List(Of SageDataObject)) As thisObject
        Deserialize = Nothing
        Try
            Deserialize = JsonConvert.DeserializeObject(Of thisObject)(JsonConvert.SerializeObject(pExportedObjects, JsonSettings.DefaultOptions))
        Catch ex As Exception
            ' Any serialize or deserialize error is written to the event log with the type name
            ' and exception text instead of being rethrown, so callers must check for Nothing.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error],
                                    "ERROR: Failed to deserialize " & pObjectType & StringTable.GetString(-54431987) &
                                    ex.ToString & ", unable to create thisObject.",
                                    &H402C, 10, 0)
            Deserialize = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when pObjectType was seen before with the same date. Otherwise it records
    ''' pLastDate and reaches the end without a Return, so the Function yields False, its Boolean
    ''' default.
    ''' </summary>
    Private Shared Function dupCheck(pObjectType As String, pLastDate As Date) As Boolean

        '  Check if this is an old object or if this is a new entry
        If (lastActions Is Nothing) Then
            ' Created lazily, so the first call on each constructed type starts with an empty
            ' history.
            lastActions = New Dictionary(Of String, Date)
        End If
        '  Process the object or ignore it depending on if it is new or old
        If (lastActions.ContainsKey(pObjectType)) Then
            '  Same object - has the date changed?, ignore it if it hasn't
            If (lastActions(pObjectType) = pLastDate) Then
                Return True
            Else
                ' A changed date is stored, so a repeat call with this new date then returns True.
                lastActions(pObjectType) = pLastDate
            End If
        Else
            '  New object - try to process it
            lastActions.Add(pObjectType, pLastDate)
        End If

    End Function

End Class
