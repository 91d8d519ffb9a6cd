''' <summary>
''' Holds chart-of-accounts records and a shared cache of them, guarded by chartLock. getCharts
''' loads the cache on first use or when forced. The load either parses the chart file's raw records
''' with a parser chosen by product code (21 to 31), or reads one COACHART row through SQL. Both
''' paths pass their list to setCharts, which swaps in the list and a dictionary keyed by name, then
''' marks the cache loaded. CoaSection pairs a chart record number with a nominal category and its
''' name.
''' </summary>
Module ChartOfAccountsFunctions

    <System.Serializable()>
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class ChartData
        Inherits SageDataObject

        Private Shared chartLock As Object = New Object() ' used to synchronize writes to the charts list

        ''' <summary>
        ''' Set True only at the end of setCharts, and cleared by resetList. It is read without
        ''' taking chartLock.
        ''' </summary>
        Private Shared chartsLoaded As Boolean = False
        Private Shared charts As List(Of ChartData) = Nothing
        ''' <summary>
        ''' Keyed by CHART_NAME. It stays Nothing after a load whose names could not become unique
        ''' keys.
        ''' </summary>
        Private Shared chartDictionary As Dictionary(Of String, ChartData) = Nothing

        Public Property CHART_NAME As String
        Public Property NAME_CAPITAL_RESERVES As String
        Public Property NAME_CURRENT_ASSETS As String
        Public Property NAME_CURRENT_LIABILITIES As String
        Public Property NAME_EXPENSE As String
        Public Property NAME_FIXED_ASSETS As String
        Public Property NAME_LONG_TERM_LIABILITIES As String
        Public Property NAME_OVERHEADS As String
        Public Property NAME_PURCHASE As String
        Public Property NAME_SALES As String
        Public Property NAME_TAXATION As String
        ''' <summary>
        ''' The SQL load sets every index to 0. There is no index property for taxation.
        ''' </summary>
        Public Property SALES_INDEX As Byte
        Public Property CAPITAL_RESERVES_INDEX As Byte
        Public Property CURRENT_ASSETS_INDEX As Byte
        Public Property CURRENT_LIABILITIES_INDEX As Byte
        Public Property EXPENSE_INDEX As Byte
        Public Property FIXED_ASSETS_INDEX As Byte
        Public Property LONG_TERM_LIABILITIES_INDEX As Byte
        Public Property OVERHEADS_INDEX As Byte
        Public Property PURCHASE_INDEX As Byte
        Public Property RECORD_CREATE_DATE As Date
        Public Property RECORD_DELETED As Short
        Public Property RECORD_MODIFY_DATE As Date
        ''' <summary>
        ''' One-based position of the record in its source. The SQL path always sets it to 1.
        ''' </summary>
        Public Property recordNumber As Integer

        Friend Overrides Function getRecordNumber() As Integer
            Return recordNumber
        End Function


        ''' <summary>
        ''' Returns the stored heading for a nominal category. A category value outside the ten
        ''' listed returns String.Empty.
        ''' </summary>
        Friend Function getHeadingForNominalCategory(ByVal nomCategory As Constants.NominalCategory) As String

            Select Case nomCategory

                Case Constants.NominalCategory.CapitalReserves : Return NAME_CAPITAL_RESERVES
                Case Constants.NominalCategory.CurrentAssets : Return NAME_CURRENT_ASSETS
                Case Constants.NominalCategory.CurrentLiabilities : Return NAME_CURRENT_LIABILITIES
                Case Constants.NominalCategory.ExpenseNominals : Return NAME_EXPENSE
                Case Constants.NominalCategory.FixedAssets : Return NAME_FIXED_ASSETS
                Case Constants.NominalCategory.LongTermLiabilities : Return NAME_LONG_TERM_LIABILITIES
                Case Constants.NominalCategory.Overheads : Return NAME_OVERHEADS
                Case Constants.NominalCategory.Purchase : Return NAME_PURCHASE
                Case Constants.NominalCategory.Sale : Return NAME_SALES
                Case Constants.NominalCategory.Taxation : Return NAME_TAXATION
                Case Else : Return String.Empty
            End Select


        End Function

        Friend Shared Function isChartListLoaded() As Boolean
            Return chartsLoaded
        End Function

        Friend Shared Function getCharts(ByVal connectionMode As Constants.ConnectionMode,
                                 ByVal forceReload As Boolean) As List(Of ChartData)

            ' Because Or is used, both operands are evaluated. The load runs before the lock is
            ' taken, so only the final read of the list is guarded.
            If forceReload Or Not chartsLoaded Then loadCharts(connectionMode)


            SyncLock chartLock
                ' Returns the cached list itself, so callers hold the same list the cache uses.
                Return charts
            End SyncLock

        End Function

        Private Shared Sub loadCharts(ByVal connectionMode As Constants.ConnectionMode)

            ' Codes 21 to 31 inclusive take the direct file path and exit. Every other code falls
            ' through to the SQL query.
            Dim sageVersion As Integer = SageAccountsSession.GetProductCode()
            Select Case sageVersion

                Case 21 To 31
                    loadChartDataByDirectFileAccess(sageVersion)
                    Exit Sub
            End Select


            ' CBool turns the connection mode into a Boolean: zero gives False and any other value
            ' gives True. acct is late bound, so its members are resolved at run time.
            Dim acct As Object = SageAccountsSession.GetHandle(CBool(connectionMode), False).sqlCommand("SELECT * FROM COACHART")
            ' Only record 1 is read, so this path yields at most one chart.
            acct.readRecord(1)
            Dim charts As New List(Of ChartData)
            Dim iRecordNumber As Integer = 1
            Dim aCOA As ChartData

            aCOA = New ChartData()
            aCOA.CHART_NAME = acct.record.result("CHART_NAME").Trim
            aCOA.NAME_CURRENT_ASSETS = acct.record.result("NC_NAME1").Trim
            aCOA.NAME_CURRENT_LIABILITIES = acct.record.result("NC_NAME2").Trim
            aCOA.NAME_EXPENSE = acct.record.result("NC_NAME3").Trim
            aCOA.NAME_FIXED_ASSETS = acct.record.result("NC_NAME4").Trim
            aCOA.NAME_LONG_TERM_LIABILITIES = acct.record.result("NC_NAME5").Trim
            aCOA.NAME_OVERHEADS = acct.record.result("NC_NAME6").Trim
            aCOA.NAME_PURCHASE = acct.record.result("NC_NAME7").Trim
            aCOA.NAME_SALES = acct.record.result("NC_NAME8").Trim
            Try
                ' If NC_NAME9 cannot be read, the heading becomes the literal text "null" instead
                ' of failing the load.
                aCOA.NAME_TAXATION = acct.record.result("NC_NAME9").Trim
            Catch
                aCOA.NAME_TAXATION = "null"
            End Try
            aCOA.SALES_INDEX = 0
            aCOA.CAPITAL_RESERVES_INDEX = 0
            aCOA.CURRENT_ASSETS_INDEX = 0
            aCOA.CURRENT_LIABILITIES_INDEX = 0
            aCOA.EXPENSE_INDEX = 0
            aCOA.FIXED_ASSETS_INDEX = 0
            aCOA.LONG_TERM_LIABILITIES_INDEX = 0
            aCOA.OVERHEADS_INDEX = 0
            aCOA.PURCHASE_INDEX = 0
            ' The trimmed field text is converted to a Date at run time through late binding.
            aCOA.RECORD_CREATE_DATE = acct.record.result("RECORD_CREATE_DAT").Trim
            aCOA.RECORD_DELETED = acct.record.result("RECORD_DELETED").Trim
            Try
                aCOA.RECORD_MODIFY_DATE = acct.record.result("RECORD_MODIFY_DA").Trim
            Catch
                aCOA.RECORD_MODIFY_DATE = New Date(1899, 12, 30)
            End Try
            acct = Nothing

            aCOA.recordNumber = iRecordNumber
            ' A chart named "null" is skipped. setCharts then gets an empty list, which still
            ' marks the cache loaded.
            If aCOA.CHART_NAME <> "null" Then charts.Add(aCOA)

            setCharts(charts)

        End Sub

        Private Shared Sub loadChartDataByDirectFileAccess(sageVersion As Integer)

            Dim charts As New List(Of ChartOfAccountsFunctions.ChartData)
            ' Each element of chartBytes holds one record's raw bytes, read with the CATEGORY
            ' layout of the chart file.
            Dim chartBytes As List(Of Byte()) = RecordFile.OpenRecords(AccountsFileNames.sage.chartOfAccounts,
                                                                    Sage50FileLayout.Sage50AccountsDtaFile.CATEGORY,
                                                                    -1, -1)

            ' Counts every record, including skipped ones, so recordNumber matches the record's
            ' position in the file. For example, if record 2 is named "null", the second chart
            ' kept gets recordNumber 3.
            Dim recordCount As Integer = 1
            For Each recordBytes As Byte() In chartBytes

                Dim coa As ChartOfAccountsFunctions.ChartData = Nothing

                ' Each product code has its own parser. loadCharts only calls this for codes 21 to
                ' 31, so every code that reaches here has a matching case.
                Select Case sageVersion

                    Case 21
                        coa = SageRecordParser3.ParseChartOfAccounts(recordBytes)
                    Case 22
                        coa = RecordParser.ParseChartOfAccounts(recordBytes)
                    Case 23
                        coa = SageRecordParser4.ParseChartOfAccounts(recordBytes)
                    Case 24
                        coa = RecordParsers.ParseChartOfAccounts(recordBytes)
                    Case 25
                        coa = SageRecordParser2.ParseChartOfAccounts(recordBytes)
                    Case 26
                        coa = SageRecordReader.BuildChartOfAccounts(recordBytes)
                    Case 27
                        coa = SageRecordMapper.MapChartOfAccounts(recordBytes)
                    Case 28
                        coa = RecordMapper.ReadChartOfAccounts(recordBytes)
                    Case 29
                        coa = RecordLoader.LoadChartOfAccounts(recordBytes)
                    Case 30
                        coa = SageRecordMapper2.ParseChartOfAccounts(recordBytes)
                    Case 31
                        coa = RecordParser2.ParseChartOfAccounts(recordBytes)
                End Select

                coa.recordNumber = recordCount
                If coa.CHART_NAME <> "null" Then charts.Add(coa)
                recordCount += 1
            Next

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "setting chart list...", 37534, 37, 0)

            setCharts(charts)

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "done", 37536, 37, 0)


        End Sub


        ''' <summary>
        ''' A Nothing list returns at once and leaves the current cache and flag as they were.
        ''' </summary>
        Friend Shared Sub setCharts(ByVal newCharts As List(Of ChartData))

            If newCharts Is Nothing Then Exit Sub

            ' The reset runs under the lock that getCharts takes, so a reader never sees charts
            ' Nothing between the reset and the swap.
            SyncLock chartLock

                resetList()
                charts = newCharts
                Try
                    ' A duplicate or Nothing CHART_NAME makes ToDictionary throw. The error is
                    ' logged, charts keeps the new list, and chartDictionary stays Nothing from
                    ' the reset.
                    chartDictionary = charts.ToDictionary(Function(c) c.CHART_NAME)
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "setCharts", 37537, 0, 0)
                End Try
            End SyncLock

            ' Set after the lock is released. A caller that checks isChartListLoaded can therefore
            ' see False briefly, even though the new list is already in place.
            chartsLoaded = True

        End Sub

        ''' <summary>
        ''' Takes no lock itself. Outside setCharts it clears the fields without holding chartLock.
        ''' </summary>
        Friend Shared Sub resetList()
            charts = Nothing
            chartDictionary = Nothing
            chartsLoaded = False
        End Sub


        ''' <summary>
        ''' Returns False for every input, whatever value nc has.
        ''' </summary>
        Friend Shared Function isNominalReversed(nc As String) As Boolean
            Return False
        End Function

        Public Overrides Function ToString() As String
            Return CHART_NAME
        End Function

        ''' <summary>
        ''' Gives the same text as ToString, so the chart name serves as its code.
        ''' </summary>
        Public Overrides Function toCode() As String
            Return CHART_NAME
        End Function

    End Class


    ''' <summary>
    ''' One named section of a chart of accounts, tied to its chart by record number and to a
    ''' nominal category by number.
    ''' </summary>
    <System.Serializable()>
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class CoaSection
        Inherits SageDataObject

        Public Property chartRecordNumber As UInt16
        Public Property name As String
        Public Property nomCategory As UInt16

        Friend Sub New(chartRecordNumber As UInt16, name As String, nomCategory As UInt16)
            Me.chartRecordNumber = chartRecordNumber
            Me.name = name
            Me.nomCategory = nomCategory
        End Sub

        ''' <summary>
        ''' Leaves every property at its default: 0 for the numbers and Nothing for name.
        ''' </summary>
        Public Sub New()

        End Sub

        Friend Overrides Function getRecordNumber() As Integer
            ' Every call throws, so callers must not ask a CoaSection for its record number.
            Throw New NotImplementedException("CoaSection.getRecordNumber")
        End Function

        Public Overrides Function toCode() As String
            ' Joins the chart record number and category with a bar. For example, chart 1 with
            ' category 4 gives "1|4".
            Return chartRecordNumber & "|" & nomCategory
        End Function
    End Class


End Module
