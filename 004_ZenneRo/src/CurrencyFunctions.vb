' Keeps one shared, process-wide cache of currency records. The cache is filled either by parsing
' raw rows from the currency record file, with a parser chosen by product code, or by walking a
' cursor over the currency names table of the accounts session. Both loaders build a list and pass
' it to setCurrencies, which drops blank and repeated codes, builds a dictionary keyed by code and
' only then marks the cache as loaded. Each lookup loads on first use while the loaded flag is
' False, then searches the list by id or name, or the dictionary by code. resetList empties the
' cache so the next lookup reloads it.
Imports System.Collections.Generic
Imports System.Reflection
Imports AdvantageCommonCode

Module CurrencyFunctions

    ''' <summary>
    ''' Two currencies count as equal when their CODE strings match under the VB = operator.
    ''' List.Contains uses this to spot repeated codes, and GetHashCode hashes the same field so it
    ''' agrees with Equals.
    ''' </summary>
    Private NotInheritable Class CurrencyCodeComparer
        Implements IEqualityComparer(Of Currency)

        Public Overloads Function Equals(c As Currency, d As Currency) As Boolean Implements IEqualityComparer(Of Currency).Equals
            If c.CODE = d.CODE Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Overloads Function GetHashCode(c As Currency) As Integer Implements IEqualityComparer(Of Currency).GetHashCode
            Return c.CODE.GetHashCode()
        End Function
    End Class

    <Serializable()>
    <Obfuscation(Exclude:=True, Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Public Class Currency
        Inherits SageDataObject

        ''' <summary>
        ''' Guards the replacement of the cached list and dictionary in setCurrencies, and the read
        ''' of the list in getCurrencies.
        ''' </summary>
        Private Shared currencyLock As New Object
        ''' <summary>
        ''' The list keeps load order, and the dictionary indexes the same objects by CODE.
        ''' currencyListLoaded becomes True only after both are built, so a caller that sees True
        ''' can use either.
        ''' </summary>
        Private Shared currencyList As List(Of Currency) = Nothing
        Private Shared currencyDictionary As Dictionary(Of String, Currency) = Nothing
        Private Shared currencyListLoaded As Boolean = False

        Friend Shared Function isCurrencyDataLoaded() As Boolean
            Return currencyListLoaded
        End Function

        ''' <summary>
        ''' Clears both collections before dropping them. Any list a caller got earlier from
        ''' getCurrencies is therefore emptied as well, unlike setCurrencies, which only swaps the
        ''' reference.
        ''' </summary>
        Friend Shared Sub resetList()

            If currencyList IsNot Nothing Then
                currencyList.Clear()
            End If
            If currencyDictionary IsNot Nothing Then
                currencyDictionary.Clear()
            End If
            currencyList = Nothing
            currencyDictionary = Nothing
            currencyListLoaded = False

        End Sub

        ''' <summary>
        ''' Loads from the main connection if needed, then checks for an exact key. A Nothing code,
        ''' or a dictionary still Nothing after a failed load, makes ContainsKey throw, and the
        ''' Catch turns that into False.
        ''' </summary>
        Friend Shared Function currencyListContainsCurrencyCode(currencyCodeToFind As String) As Boolean

            If Not currencyListLoaded Then
                loadCurrencies(Constants.ConnectionMode.Main)
            End If

            Try
                Return currencyDictionary.ContainsKey(currencyCodeToFind)
            Catch
                Return False
            End Try

        End Function


        ''' <summary>
        ''' Zero-based position that both loaders derive from RecordNumber. getCurrencyById and
        ''' toCode read it.
        ''' </summary>
        Public Property id As Integer
        Public Property CODE As String
        Public Property EXCHANGE_RATE As Decimal
        Public Property NAME As String
        Public Property SYMBOL As String
        Public Property RecordNumber As Integer

        Friend Overrides Function getRecordNumber() As Integer
            Return RecordNumber
        End Function

        ''' <summary>
        ''' Reloads through the given connection mode when forceReload is True or nothing is loaded
        ''' yet. Otherwise it returns the cached list as it is. The caller receives the shared list
        ''' instance itself.
        ''' </summary>
        Friend Shared Function getCurrencies(connectionMode As Constants.ConnectionMode, forceReload As Boolean) As List(Of Currency)

            If forceReload Or Not currencyListLoaded Then
                loadCurrencies(connectionMode)
            End If

            SyncLock currencyLock
                Return currencyList
            End SyncLock

        End Function

        ''' <summary>
        ''' A Nothing argument leaves the cache untouched. Otherwise entries with an empty CODE are
        ''' skipped, and a later entry whose code is already present is logged and dropped, so the
        ''' first one wins. For example, input [USD, EUR, USD, blank] gives the list [USD, EUR] and
        ''' one log entry.
        ''' </summary>
        Friend Shared Sub setCurrencies(newCurrencies As List(Of Currency))

            If newCurrencies Is Nothing Then
                Exit Sub
            End If

            SyncLock currencyLock

                ' This drops the old list without clearing it, so a list handed out
                ' earlier by getCurrencies keeps its contents.
                currencyDictionary = Nothing
                ' The flag is cleared before the rebuild starts, so a cache that is only partly
                ' built is never reported as loaded.
                currencyListLoaded = False

                currencyList = New List(Of Currency)
                For Each newCurrency In newCurrencies
                    If newCurrency.CODE <> String.Empty Then
                        ' The comparer makes Contains scan the whole list for each entry, so the
                        ' filtering time grows with the square of the number of currencies.
                        If currencyList.Contains(newCurrency, New CurrencyCodeComparer()) Then
                            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, "Duplicate Currency - " & newCurrency.CODE & " ignored", 38004, 38, 0)
                        Else
                            currencyList.Add(newCurrency)
                        End If
                    End If

                Next

                Try
                    ' ToDictionary throws ArgumentException on a repeated or Nothing key. In that
                    ' case the exception is rethrown as a RecoverableException, the dictionary
                    ' stays Nothing and the flag stays False, so the next lookup tries to load
                    ' again.
                    currencyDictionary = currencyList.ToDictionary(Of String)(Function(c) c.CODE)
                Catch ex As ArgumentException
                    Throw New RecoverableException(newline &
                                                   "Duplicate codes found in the currency list loaded from Sage" & newline &
                                                   "This wont cause any harm in the Currency Download, but it could cause errors for transaction downloads")
                End Try
                currencyListLoaded = True
            End SyncLock

        End Sub

        ''' <summary>
        ''' Scans the list in load order and returns the first currency whose id matches. If none
        ''' matches, it raises ReportGenerationException instead of returning Nothing.
        ''' </summary>
        Friend Shared Function getCurrencyById(currencyIdToFind As Integer) As Currency

            If Not currencyListLoaded Then
                loadCurrencies(Constants.ConnectionMode.Main)
            End If

            For Each cur As Currency In currencyList
                If cur.id = currencyIdToFind Then Return cur
            Next

            Throw New ReportGenerationException("Currency with ID=" & currencyIdToFind & " was not found in the Currency List")

        End Function

        ''' <summary>
        ''' Looks up the exact CODE in the dictionary. A KeyNotFoundException becomes a
        ''' ReportGenerationException that names the missing code.
        ''' </summary>
        Friend Shared Function getCurrencyFromList(currencyCodeToFind As String) As Currency


            If Not currencyListLoaded Then
                loadCurrencies(Constants.ConnectionMode.Main)
            End If

            Try
                Return currencyDictionary(currencyCodeToFind)
            Catch ex As KeyNotFoundException
                Throw New ReportGenerationException("Currency with the CurrencyCode=" & currencyCodeToFind & " was not found in the Currency List")
            End Try

        End Function

        ''' <summary>
        ''' Compares the argument with NAME, which the cursor loader fills from the currency names
        ''' field. The first currency whose NAME is equal is returned; otherwise
        ''' ReportGenerationException is raised.
        ''' </summary>
        Friend Shared Function getCurrencyByCountryName(countryNameToFind As String) As Currency

            If Not currencyListLoaded Then
                loadCurrencies(Constants.ConnectionMode.Main)
            End If

            For Each cur As Currency In currencyList
                If cur.NAME = countryNameToFind Then
                    Return cur
                End If
            Next

            Throw New ReportGenerationException("Currency with the CountryName=" & countryNameToFind & " was not found in the Currency List")


        End Function

        Friend Shared Function getBaseCurrency() As Currency
            If Not currencyListLoaded Then
                loadCurrencies(Constants.ConnectionMode.Main)
            End If

            ' The base currency id from the setup data is held as a Short and widened back to
            ' Integer for getCurrencyById. A base id with no matching currency therefore raises
            ' ReportGenerationException.
            Dim ndx As Short = SetupDataFunctions.SetupData.getBaseCurrencyId()
            Return getCurrencyById(ndx)
        End Function

        Friend Shared Sub loadCurrencies(connectionMode As Constants.ConnectionMode)
            ' Unless the ForceCompanyReload setting is on, a product code from 21 through 31 sends
            ' the load to the record-file reader and returns. Any other code, or the setting being
            ' on, falls through to the cursor read. The connection mode only matters on the cursor
            ' path, where any mode other than Main passes True to GetHandle.
            If Not Settings.getBooleanValue(
            "SageDataObject_Currency-ForceCompanyReload") Then
                Dim sageVersion As Integer = SageAccountsSession.GetProductCode()
                Select Case sageVersion
                    Case 21 To 31
                        loadCurrenciesByDirectFileAccess(sageVersion)
                        Exit Sub
                End Select
            End If
            Dim currencies As New List(Of Currency)

            Dim sageCursor = SageAccountsSession.GetHandle(Not (connectionMode = Constants.ConnectionMode.Main), False).CursorSet(
                                                Constants.CursorNames.zzCurrencyNames)
            ' Do...Loop Until reads the current row before calling MoveNext, so the top row is
            ' always processed. Reading stops when MoveNext returns False.
            sageCursor.GotoTop()

            Do
                Dim thisCurrency As New Currency
                thisCurrency.CODE = sageCursor.Fields.Item(Constants.Sage50Fields.ZZCurrencyNames_ZSCURC).Value
                thisCurrency.EXCHANGE_RATE = sageCursor.Fields.Item(Constants.Sage50Fields.ZZCurrencyNames_ZSRATEC).Value
                thisCurrency.NAME = sageCursor.Fields.Item(Constants.Sage50Fields.ZZCurrencyNames_ZSNMC).Value
                thisCurrency.SYMBOL = sageCursor.Fields.Item(Constants.Sage50Fields.ZZCurrencyNames_ZSSYMC).Value
                thisCurrency.RecordNumber = sageCursor.getRecNumber
                'the id is the 0-based index of this object in the array of all currencies (table stores currencies in ID order) 
                thisCurrency.id = thisCurrency.RecordNumber - 1
                If thisCurrency.CODE <> String.Empty Then
                    ' Duplicates are filtered here with their own event id, and setCurrencies
                    ' filters them again.
                    If currencies.Contains(thisCurrency, New CurrencyCodeComparer()) Then
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, "Duplicate Currency - " & thisCurrency.CODE & " ignored", 38003, 38, 0)
                    Else
                        currencies.Add(thisCurrency)
                    End If
                End If

            Loop Until (Not sageCursor.MoveNext)
            setCurrencies(currencies)

        End Sub

        ''' <summary>
        ''' Reads every currency row as raw bytes and parses it with the parser for the given
        ''' product code. Each row's RecordNumber is its 1-based position and its id is one less;
        ''' for example, the third row becomes RecordNumber 3 and id 2. Rows with an empty CODE are
        ''' skipped, and repeated codes are left for setCurrencies to drop.
        ''' </summary>
        Friend Overloads Shared Sub loadCurrenciesByDirectFileAccess(sageVersion As Integer)
            Dim currencies As List(Of Currency) = New List(Of Currency)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Reading Currency Data Directly From .DTA File", 38000, 38, 0)
            Dim rowDataList As List(Of Byte()) = RecordFile.OpenRecords("Currency Reading",
                                                                         Sage50FileLayout.Sage50AccountsDtaFile.CURRENCY,
                                                                         -1, -1)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Interpreting Dictionary Data", 38001, 38, 0)
            For i = 1 To rowDataList.Count
                Dim rowData As Byte() = rowDataList.Item(i - 1)
                Dim rowCurrency As Currency = Nothing
                ' Each code from 21 to 31 has its own branch, the same range loadCurrencies sends
                ' here.
                Select Case sageVersion
                    Case 21
                        rowCurrency = SageRecordParser3.ParseCurrency(rowData)
                    Case 22
                        rowCurrency = RecordParser.ParseCurrency(rowData)
                    Case 23
                        rowCurrency = SageRecordParser4.ParseCurrency(rowData)
                    Case 24
                        rowCurrency = RecordParsers.ParseCurrency(rowData)
                    Case 25
                        rowCurrency = SageRecordParser2.ParseCurrency(rowData)
                    Case 26
                        rowCurrency = SageRecordReader.BuildCurrency(rowData)
                    Case 27
                        rowCurrency = SageRecordMapper.MapCurrency(rowData)
                    Case 28
                        rowCurrency = RecordMapper.ReadCurrency(rowData)
                    Case 29
                        rowCurrency = RecordLoader.LoadCurrency(rowData)
                    Case 30
                        rowCurrency = SageRecordMapper2.ParseCurrency(rowData)
                    Case 31
                        rowCurrency = RecordParser2.ParseCurrency(rowData)
                End Select
                ' Numbering follows position in the file, including rows skipped below, so ids
                ' stay aligned with file positions.
                rowCurrency.RecordNumber = i
                rowCurrency.id = rowCurrency.RecordNumber - 1
                If rowCurrency.CODE <> String.Empty Then
                    currencies.Add(rowCurrency)
                End If
            Next
            setCurrencies(currencies)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Finished reading Currency Data From .DTA File", 38002, 38, 0)

        End Sub
        ''' <summary>
        ''' Maps two specific two-character symbol strings to HTML numeric character references. Any
        ''' other symbol is returned unchanged.
        ''' </summary>
        Friend Shared Function getHtmlForCurrencySymbol(currencySymbol As String) As String
            Select Case currencySymbol
                Case ChrW(&HD83F) & ChrW(&HDDEC)
                    Return "&#163;"
                Case ChrW(&HD83E) & ChrW(&HDD4E)
                    Return "&#36;"
                Case Else
                    Return currencySymbol
            End Select
        End Function

        ''' <summary>
        ''' Returns the zero-based id, converted implicitly from Integer to String, as this object's
        ''' code.
        ''' </summary>
        Public Overrides Function toCode() As String
            Return id
        End Function
    End Class
End Module
