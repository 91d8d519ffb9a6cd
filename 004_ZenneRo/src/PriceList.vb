' Loads a shared, process-wide set of price lists and serves them to callers under a lock. The
' lists come from one of two sources. Unless a boolean setting is on, product codes 21 to 31 read
' the accounts data files directly and pick the record parser that matches the version. Otherwise
' a record set is walked through late-bound calls. Both paths finish in setPriceLists, which swaps
' in the new list, builds a lookup keyed by type character plus reference, and marks the cache as
' loaded.
Imports System.Reflection
Imports AdvantageCommonCode
Imports System.Web

''' <summary>
''' Class to hold the price lists
''' </summary>
''' <remarks></remarks>
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)> _
<Serializable()> _
Public Class PriceList
    Inherits SageDataObject


#Region "Constructor"


#End Region

#Region "Class Fields"

    ''' <summary>
    ''' The list, its lookup and the loaded flag are replaced together by setPriceLists while it
    ''' holds priceListLock.
    ''' </summary>
    Private Shared priceLists As List(Of PriceList) = Nothing
    Private Shared priceListLookup As Dictionary(Of String, PriceList) = Nothing
    Private Shared priceListsLoaded As Boolean = False
    Private Shared priceListLock As Object = New Object()

#End Region

    ''' <summary>
    ''' Reads the flag without taking the lock.
    ''' </summary>
    Friend Shared Function arePriceListsLoaded() As Boolean
        Return priceListsLoaded
    End Function

    ''' <summary>
    ''' Drops the existing instances without clearing them, so a list returned earlier by
    ''' getPriceLists keeps its contents. It takes no lock itself; setPriceLists calls it under the
    ''' lock.
    ''' </summary>
    Friend Shared Sub resetList()
        priceLists = Nothing
        priceListLookup = Nothing
        priceListsLoaded = False
    End Sub

#Region "Class Properties"

    Public Property currency As Short

    Public Property hasStaticPrices As Boolean

    Public Property name As String

    Public Property reference As String

    Public Property type As PriceFunctions.PriceListType

    ''' <summary>
    ''' The direct-file path sets this from the data record's 1-based position. The record-set path
    ''' reads it from the record set.
    ''' </summary>
    Public Property RecordNumber As Integer

#End Region

#Region "Override"

    Friend Overrides Function getRecordNumber() As Integer
        Return RecordNumber
    End Function

#End Region

    ''' <summary>
    ''' The load happens outside the lock, so two callers can both load. The caller receives the
    ''' shared list itself, not a copy.
    ''' </summary>
    Friend Shared Function getPriceLists(mode As Constants.ConnectionMode, forceReload As Boolean) As List(Of PriceList)
        If forceReload Or Not priceListsLoaded Then
            loadPriceListInformation(mode)
        End If
        SyncLock priceListLock
            Return priceLists
        End SyncLock
    End Function

    ''' <summary>
    ''' A Nothing argument is ignored, and the current lists stay in place.
    ''' </summary>
    Friend Shared Sub setPriceLists(newPriceLists As List(Of PriceList))
        If newPriceLists IsNot Nothing Then
            SyncLock priceListLock
                resetList()
                priceLists = newPriceLists
                Try
                    ' The key is the type's character followed by the reference, the same format
                    ' toCode produces. For example, type 85 with reference "ABC" gives Chr(85) &
                    ' "ABC". A duplicate key makes ToDictionary throw. In that case the list is
                    ' still kept, but the lookup is left empty and the error is logged.
                    priceListLookup = priceLists.ToDictionary(Function(item As PriceList) Chr(item.type) & item.reference)
                Catch ex As Exception
                    priceListLookup = New Dictionary(Of String, PriceList)()
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringResolver.GetString(-54523003) & ex.Message, 44005, 0, 0)
                End Try
                ' This is set even when the lookup failed to build, so getPriceLists will not
                ' reload on its own afterwards.
                priceListsLoaded = True
            End SyncLock
        End If
    End Sub

    Private Shared Sub loadPriceListInformation(mode As Constants.ConnectionMode)
        Dim lists As List(Of PriceList)
        Dim recordSet As Object

        ' When the setting is false and the product code is 21 to 31, the direct file reader is
        ' used and this method returns early. Any other code falls through to the record-set path.
        If Not Settings.getBooleanValue(StringResolver.GetString(-54304161)) Then
            Dim sageVersion As Integer = SageAccountsSession.GetProductCode()
            Select Case sageVersion
                Case 21 To 31
                    loadPriceListsByDirectFileAccess(sageVersion)
                    Return
            End Select
        End If

        lists = New List(Of PriceList)()
        recordSet = CallByName(SageAccountsSession.GetHandle(CBool(mode), False), StringResolver.GetString(-54523364), CallType.Get, StringResolver.GetString(-54352312))
        CallByName(recordSet, StringResolver.GetString(-54326975), CallType.Method)

        ' The body runs once before the first end-of-records check. A failure while reading one
        ' record is logged and the loop moves on, so a single bad record does not stop the load.
        Do
            Try
                Dim item As New PriceList()
                item.currency = CShort(CallByName(CallByName(CallByName(recordSet, StringResolver.GetString(-54304378), CallType.Get), StringResolver.GetString(-54304267), CallType.Get, StringResolver.GetString(-54326878)), StringResolver.GetString(-54304304), CallType.Get))
                item.hasStaticPrices = (CallByName(CallByName(CallByName(recordSet, StringResolver.GetString(-54304378), CallType.Get), StringResolver.GetString(-54304267), CallType.Get, StringResolver.GetString(-54523383)), StringResolver.GetString(-54304304), CallType.Get) = 1)
                item.name = CStr(CallByName(CallByName(CallByName(recordSet, StringResolver.GetString(-54304378), CallType.Get), StringResolver.GetString(-54304267), CallType.Get, StringResolver.GetString(-54326893)), StringResolver.GetString(-54304304), CallType.Get))
                item.reference = CStr(CallByName(CallByName(CallByName(recordSet, StringResolver.GetString(-54304378), CallType.Get), StringResolver.GetString(-54304267), CallType.Get, StringResolver.GetString(-54296655)), StringResolver.GetString(-54304304), CallType.Get))
                item.type = CType(CallByName(CallByName(CallByName(recordSet, StringResolver.GetString(-54304378), CallType.Get), StringResolver.GetString(-54304267), CallType.Get, StringResolver.GetString(-54353148)), StringResolver.GetString(-54304304), CallType.Get), PriceFunctions.PriceListType)
                item.RecordNumber = CInt(CallByName(recordSet, StringResolver.GetString(-54326900), CallType.Get))

                ' Entries with an empty reference are not added.
                If item.reference <> String.Empty Then
                    lists.Add(item)
                End If
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringResolver.GetString(-54523279) & ex.Message, 0, 0, 0)
            End Try
        Loop Until Not CallByName(recordSet, StringResolver.GetString(-54326799), CallType.Get)

        setPriceLists(lists)
    End Sub

    Private Shared Sub loadPriceListsByDirectFileAccess(sageVersion As Integer)
        Dim code As String
        Dim item As PriceList
        Dim record As Byte()
        Dim index As Integer
        Dim recordPosition As Integer
        Dim result As New List(Of PriceList)()

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringResolver.GetString(-54523305), 44000, 44, 0)
        Dim indexRecords As List(Of Byte()) = RecordFile.OpenRecords(StringResolver.GetString(-54523221), Sage50FileLayout.Sage50AccountsDtaFile.PRLSTIDX, -1, -1)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringResolver.GetString(-54523236), 44001, 44, 0)
        Dim dataRecords As List(Of Byte()) = RecordFile.OpenRecords(StringResolver.GetString(-54349655), Sage50FileLayout.Sage50AccountsDtaFile.PRLST, -1, -1)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringResolver.GetString(-54523182), 44002, 44, 0)

        ' Each index record names a price list code in bytes 1 to 8 and holds, at offset 10, the
        ' 1-based position of its data record.
        For index = 0 To indexRecords.Count - 1
            Dim indexRecord As Byte() = indexRecords(index)
            code = Sage50FileLayout.ReadCp1252String(indexRecord, 1, 8).Trim()
            ' Codes that contain Chr(255), or that equal a resolved marker string, are skipped.
            If Not (code.Contains(Chr(255)) Or code.Equals(StringResolver.GetString(-54304482))) Then
                recordPosition = Sage50FileLayout.ReadInt32(indexRecord, 10)
                ' The position must be between 1 and the number of data records. For example, with
                ' 5 data records, position 3 reads dataRecords(2), while 0 or 6 is skipped.
                If Not (recordPosition < 1 Or recordPosition > dataRecords.Count) Then
                    record = dataRecords(recordPosition - 1)
                    item = Nothing
                    ' The caller only reaches this method with versions 21 to 31, and each of
                    ' those has a case here.
                    Select Case sageVersion
                        Case 21
                            item = SageRecordParser3.ParsePriceList(record, code)
                        Case 22
                            item = RecordParser.ParsePriceList(record, code)
                        Case 23
                            item = SageRecordParser4.ParsePriceList(record, code)
                        Case 24
                            item = RecordParsers.ParsePriceList(record, code)
                        Case 25
                            item = SageRecordParser2.ParsePriceList(record, code)
                        Case 26
                            item = SageRecordReader.BuildPriceList(record, code)
                        Case 27
                            item = SageRecordMapper.MapPriceList(record, code)
                        Case 28
                            item = RecordMapper.ReadPriceList(record, code)
                        Case 29
                            item = RecordLoader.LoadPriceList(record, code)
                        Case 30
                            item = SageRecordMapper2.ParsePriceList(record, code)
                        Case 31
                            item = RecordParser2.ParsePriceList(record, code)
                    End Select
                    item.RecordNumber = recordPosition
                    result.Add(item)
                End If
            End If
        Next

        setPriceLists(result)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringResolver.GetString(-54523525), 44004, 44, 0)
    End Sub

    ''' <summary>
    ''' Gives the same type-character-plus-reference string that setPriceLists uses as the lookup
    ''' key.
    ''' </summary>
    Public Overrides Function toCode() As String
        Return Chr(type).ToString & reference
    End Function

End Class
