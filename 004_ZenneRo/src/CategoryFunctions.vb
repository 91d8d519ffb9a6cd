' Loads nominal category ranges from numbered chart-of-accounts data files, caches them in shared
' state and answers lookups by chart number or by nominal code. A load reads files 1, 2, 3 and so
' on in turn and parses each record with a parser chosen by product code. It derives each
' category's group and floater flag from the record's position, then hands the list to
' setCategories, which rebuilds a per-chart dictionary. Lookups call getCategories or
' loadCategories first, so the cache fills on first use, and resetList empties it so the next
' lookup reloads.
Imports AdvantageCommonCode

Module CategoryFunctions
    <Serializable()>
    <Reflection.Obfuscation(Feature:="renaming", ApplyToMembers:=True, Exclude:=True)>
    Public Class Category
        Inherits SageDataObject
        ''' <summary>
        ''' These lists back the two membership helpers below; a category found in neither list
        ''' makes both helpers return False.
        ''' </summary>
        Private Shared profitAndLossCategories As New List(Of Constants.NominalCategory) From {Constants.NominalCategory.Sales, Constants.NominalCategory.CostOfSales, Constants.NominalCategory.Expenditure, Constants.NominalCategory.OverheadCosts, Constants.NominalCategory.OtherIncome}
        Private Shared balanceSheetCategories As New List(Of Constants.NominalCategory) From {Constants.NominalCategory.FixedAssets, Constants.NominalCategory.CurrentAssets, Constants.NominalCategory.CurrentLiabilities, Constants.NominalCategory.CapitalReservesLongTermLiabilities, Constants.NominalCategory.ControlAccounts}

        Public Property nomCategory As Short

        Public Property HIGH As Integer
        Public Property LOW As Integer
        Public Property NAME As String
        Public Property RECORD_CREATE_DATE As Date
        Public Property RECORD_MODIFY_DATE As Date

        Public Property recordNumber As Integer

        Public Property coaNumber As Short

        Public Property isFloater As Boolean

        Friend Shared Function isNominalCategoryProfitAndLossCategory(ByVal theNominalCategory As Constants.NominalCategory) As Boolean
            Return profitAndLossCategories.Contains(theNominalCategory)
        End Function
        Friend Shared Function isNominalCategoryBalanceSheetCategory(ByVal theNominalCategory As Constants.NominalCategory) As Boolean
            Return balanceSheetCategories.Contains(theNominalCategory)
        End Function

        Friend Overrides Function getRecordNumber() As Integer
            Return recordNumber
        End Function

        Private Shared categoryLock As New Object
        Private Shared categoriesLoaded As Boolean = False
        Private Shared categories As List(Of Category) = Nothing

        ''' <summary>
        ''' setCategories rebuilds this from categories, keyed by coaNumber; each list keeps the
        ''' categories in the order they were loaded.
        ''' </summary>
        Private Shared coaDictionary As Dictionary(Of Short, List(Of Category)) = Nothing

        Friend Shared Function areCategoriesLoaded() As Boolean
            Return categoriesLoaded
        End Function

        ''' <summary>
        ''' Reloads when forced or when nothing is loaded yet; otherwise returns the cached list
        ''' without reading any file.
        ''' </summary>
        Friend Shared Function getCategories(ByVal connectionMode As Constants.ConnectionMode, ByVal forceReload As Boolean) As List(Of Category)
            If forceReload Or Not categoriesLoaded Then loadCategories(connectionMode)
            SyncLock categoryLock
                Return categories
            End SyncLock
        End Function

        Friend Function getDefaultChartOfAccounts() As List(Of Category)
            ' The chart number comes from setup data, and this throws as getCategoryByCoaNumber
            ' does when that chart has no loaded categories.
            Return getCategoryByCoaNumber(SetupDataFunctions.SetupData.getDefaultChartOfAccounts())
        End Function

        Friend Shared Function getCategoryByCoaNumber(ByVal chartOfAccountsNumber As Short) As List(Of Category)
            getCategories(Constants.ConnectionMode.mdi, False)
            ' Throws when no kept category carries this chart number, for example when that
            ' numbered file is absent or every record in it had a LOW of zero or less.
            If Not coaDictionary.ContainsKey(chartOfAccountsNumber) Then Throw New FatalException("Missing Chart of Accounts #" & chartOfAccountsNumber & StringResolver.GetString(-54300677))
            Return coaDictionary.Item(chartOfAccountsNumber)
        End Function


        Private Shared Sub loadCategories(connectionMode As Constants.ConnectionMode)
            ' Reads the data files directly using the current session's product code.
            loadCategoriesByDirectFileAccess(SageAccountsSession.GetProductCode())
        End Sub

        Friend Shared Sub loadCategoriesByDirectFileAccess(ByVal sageVersion As Integer)
            Dim newCategoryList As New List(Of Category)
            Dim files As List(Of Byte())
            Dim file As Byte()
            Dim category As Category
            Dim instance As Integer
            Dim recordNumberInt As Integer
            Dim sagePath As String

            instance = 1
            sagePath = RecordFile.GetDataDirectory()
            ' Charts are read from files numbered upward from 1, and the loop stops at the first
            ' missing number, so a gap hides every later file.
            While IO.File.Exists(sagePath & instance & StringResolver.GetString(-54276492))
                files = RecordFile.OpenRecords(instance & StringResolver.GetString(-54276492), Sage50FileLayout.Sage50AccountsDtaFile.COA, -1, -1)
                recordNumberInt = 1
                For Each file In files
                    category = Nothing
                    ' The product code picks the record parser, and each case maps one code to one
                    ' parser.
                    Select Case sageVersion
                        Case 21
                            category = SageRecordParser3.ParseCategory(file)
                        Case 22
                            category = RecordParser.ParseCategory(file)
                        Case 23
                            category = SageRecordParser4.ParseCategory(file)
                        Case 24
                            category = RecordParsers.ParseCategory(file)
                        Case 25
                            category = SageRecordParser2.ParseCategory(file)
                        Case 26
                            category = SageRecordReader.ParseCategory(file)
                        Case 27
                            category = SageRecordMapper.MapCategory(file)
                        Case 28
                            category = RecordMapper.ReadCategory(file)
                        Case 29
                            category = RecordLoader.LoadCategory(file)
                        Case 30
                            category = SageRecordMapper2.ParseCategory(file)
                        Case 31
                            category = RecordParser2.ParseCategory(file)
                    End Select
                    category.recordNumber = recordNumberInt
                    category.coaNumber = instance
                    Dim recordNumberDecimal As Decimal
                    ' Every 80 records form one group. Record 85 gives 85/80 = 1.0625, which
                    ' rounds up to nomCategory 2. Record 80 gives exactly 1, so it stays in group
                    ' 1.
                    recordNumberDecimal = CDec(category.recordNumber) / 80
                    category.nomCategory = Math.Ceiling(recordNumberDecimal)
                    ' Positions 71 to 80 within each group of 80 are floaters: record 151 gives
                    ' 150 Mod 80 = 70, so it is a floater, while record 85 gives 4, so it is not.
                    category.isFloater = (category.recordNumber - 1) Mod 80 >= 70
                    ' A record whose LOW is zero or less is dropped, but the counter still
                    ' advances so record numbers keep matching file positions.
                    If category.LOW > 0 Then
                        newCategoryList.Add(category)
                    End If
                    recordNumberInt += 1
                Next
                instance += 1
            End While

            setCategories(newCategoryList)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringResolver.GetString(-54276511), 37584, 0, 0)

        End Sub

        Friend Shared Sub setCategories(ByVal newCharts As List(Of Category))
            ' Passing Nothing leaves the current cache and loaded flag untouched.
            If newCharts Is Nothing Then Exit Sub
            resetList()
            categories = newCharts
            coaDictionary = New Dictionary(Of Short, List(Of Category))
            For Each chart As Category In categories
                If Not coaDictionary.ContainsKey(chart.coaNumber) Then
                    coaDictionary.Add(chart.coaNumber, New List(Of Category))
                End If
                coaDictionary.Item(chart.coaNumber).Add(chart)
            Next
            ' The flag is set only after the dictionary is complete, so lookups that check it see
            ' both structures filled.
            categoriesLoaded = True
        End Sub

        Friend Shared Sub resetList()
            categories = Nothing
            coaDictionary = Nothing
            categoriesLoaded = False
        End Sub


        ''' <summary>
        ''' Scans every category of the given chart. If ranges overlap, the last match in load order
        ''' wins, and with no match the result is -1 cast to NominalCategory.
        ''' </summary>
        Friend Shared Function getNominalCategoryForNominalCode(ByVal nominalCodeInt As Integer, ByVal chartOfAccountsNumber As Short) As Constants.NominalCategory
            Dim returnValue As Constants.NominalCategory = CType(-1, Constants.NominalCategory)
            If Not categoriesLoaded Then loadCategories(Constants.ConnectionMode.mdi)
            For Each chart As Category In categories
                ' Both bounds are inclusive, so a code equal to LOW or HIGH matches.
                If chart.coaNumber = chartOfAccountsNumber AndAlso (chart.LOW <= nominalCodeInt And chart.HIGH >= nominalCodeInt) Then
                    returnValue = chart.nomCategory
                End If
            Next
            Return returnValue
        End Function

        Public Overrides Function ToString() As String
            Return NAME
        End Function
        Public Overrides Function toCode() As String
            ' Combines chart number and record position, so chart 1, record 85 gives "1-85".
            Return coaNumber & "-" & recordNumber
        End Function
    End Class
End Module
