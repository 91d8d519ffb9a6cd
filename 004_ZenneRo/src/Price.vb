' Holds one stored price record for a stock item, plus a process-wide cache of all such records,
' and works out a record's current selling price from its discount rule and rounding settings.
' getPrices fills the shared cache on first use or when asked, through one of three loaders. The
' first reads the price index and price data files directly when the product code is 21 to 31 and
' the override setting is off. The second reads every record through the SDO record object, and
' the third reads only the index keys and record numbers. Each loader hands its list to setPrices,
' which swaps it in under pricesLock, rebuilds the reference lookup and marks the cache loaded.
' calculateCurrentPrice then chooses the stored price or a recalculation, and the recalculation
' rounds through roundPrice.
Imports AdvantageCommonCode

<Serializable>
<System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
Public Class Price
    Inherits SageDataObject

    <Serializable>
    <System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Enum DiscountAppType
        ''' <summary>
        ''' Members take the implicit values 0 to 6 in this order, and loadFullDataFromSdoRecord
        ''' assigns the stored DISCAPPLY number straight into discountType, so reordering or
        ''' inserting members changes which rule a stored record gets.
        ''' </summary>
        FIXED
        STANDARD
        DECREASE_PERCENT
        DECREASE_VALUE
        MARKUP_COST
        MARKUP_VALUE
        MARKUP_SALES
    End Enum

#Region "Static Loading and caching"


    ''' <summary>
    ''' The cached list last passed to setPrices; it is Nothing until a load succeeds and again
    ''' after resetList.
    ''' </summary>
    Private Shared prices As List(Of Price) = Nothing
    ''' <summary>
    ''' Maps each cached price's reference to its Price; setPrices rebuilds it from the same list,
    ''' or leaves it empty when the build fails.
    ''' </summary>
    Private Shared pricesLookup As Dictionary(Of String, Price) = Nothing
    ''' <summary>
    ''' True once setPrices has stored a list; getPrices reloads only while this is False or when
    ''' forceReload is set.
    ''' </summary>
    Private Shared pricesLoaded As Boolean = False
    ''' <summary>
    ''' Guards the swap of prices, pricesLookup and pricesLoaded in setPrices and the read of prices
    ''' in getPrices; the loaders themselves run outside it.
    ''' </summary>
    Private Shared pricesLock As Object = New Object

    Friend Shared Function arePricesLoaded() As Boolean
        Return pricesLoaded
    End Function

    ''' <summary>
    ''' This takes no lock. setPrices calls it while holding pricesLock. The old list and lookup are
    ''' dropped, not cleared, so a list that getPrices returned earlier keeps its contents.
    ''' </summary>
    Friend Shared Sub resetList()
        prices = Nothing
        pricesLookup = Nothing
        pricesLoaded = False

    End Sub

#End Region

#Region "Properties"

    Public Property discountType As Price.DiscountAppType
    Public Property extRef As String
    Public Property reference As String
    Public Property rounderAdjustment As Decimal
    Public Property rounderDirection As PriceFunctions.RounderDirection
    Public Property rounderMethod As PriceFunctions.RounderMethod
    Public Property rounderMultipleOf As Decimal
    Public Property stockCode As String
    Public Property storedPrice As Decimal
    Public Property type As PriceFunctions.PriceListType
    ''' <summary>
    ''' A percentage for DECREASE_PERCENT and the two percentage markups, an amount for
    ''' DECREASE_VALUE and MARKUP_VALUE, and the whole price for FIXED.
    ''' </summary>
    Public Property value As Decimal
    Public Property RecordNumber As Integer
    ''' <summary>
    ''' False for items built by loadPriceIndex, which fill only reference, type, extRef, stockCode
    ''' and RecordNumber; True after a full SDO or direct file load.
    ''' </summary>
    Friend Property fullyLoaded As Boolean

    Friend Overrides Function getRecordNumber() As Integer
        Return Me.RecordNumber
    End Function

#End Region

#Region "Price Calculation"

    ''' <summary>
    ''' SPECIAL prices are always recalculated. For other types the price list found by type and
    ''' extRef decides: when it has static prices the stored STORPRICE value is returned unchanged,
    ''' otherwise the rule is applied to the given sales and cost prices.
    ''' </summary>
    Friend Function calculateCurrentPrice(ByVal salesPrice As Decimal, ByVal costPrice As Decimal) As Decimal
        Dim currentPrice As Decimal
        If Me.type = PriceFunctions.PriceListType.SPECIAL Then
            currentPrice = recalculateCurrentPrice(salesPrice, costPrice)
        ElseIf PriceFunctions.PriceListCache.getPriceList(Me.type, Me.extRef).hasStaticPrices Then
            currentPrice = Me.storedPrice
        Else
            currentPrice = recalculateCurrentPrice(salesPrice, costPrice)
        End If
        Return currentPrice
    End Function

    ''' <summary>
    ''' Example: salesPrice 50 with DECREASE_PERCENT and value 10 gives 50 * 90 / 100 = 45 before
    ''' rounding. costPrice 20 with MARKUP_COST and value 25 gives 20 * 125 / 100 = 25. FIXED
    ''' returns value as it is, with no rounding.
    ''' </summary>
    Friend Function recalculateCurrentPrice(ByVal salesPrice As Decimal, ByVal costPrice As Decimal) As Decimal
        Dim currentPrice As Decimal = 0
        Select Case Me.discountType
            Case DiscountAppType.FIXED
                currentPrice = Me.value
            Case DiscountAppType.STANDARD
                currentPrice = roundPrice(salesPrice, Me.rounderMethod, Me.rounderDirection, Me.rounderAdjustment, Me.rounderMultipleOf)
            Case DiscountAppType.DECREASE_PERCENT
                currentPrice = roundPrice(salesPrice * (100 - Me.value) / 100, Me.rounderMethod, Me.rounderDirection, Me.rounderAdjustment, Me.rounderMultipleOf)
            Case DiscountAppType.DECREASE_VALUE
                currentPrice = roundPrice(salesPrice - Me.value, Me.rounderMethod, Me.rounderDirection, Me.rounderAdjustment, Me.rounderMultipleOf)
            Case DiscountAppType.MARKUP_COST
                currentPrice = roundPrice(costPrice * (100 + Me.value) / 100, Me.rounderMethod, Me.rounderDirection, Me.rounderAdjustment, Me.rounderMultipleOf)
            Case DiscountAppType.MARKUP_VALUE
                currentPrice = roundPrice(costPrice + Me.value, Me.rounderMethod, Me.rounderDirection, Me.rounderAdjustment, Me.rounderMultipleOf)
            Case DiscountAppType.MARKUP_SALES
                currentPrice = roundPrice(salesPrice * (100 + Me.value) / 100, Me.rounderMethod, Me.rounderDirection, Me.rounderAdjustment, Me.rounderMultipleOf)
            Case Else
                ' Any discountType outside the seven members ends here, and its numeric value is
                ' placed in the message.
                Throw New FatalException(StringTable.GetString(-54522123) & CStr(CInt(Me.discountType)) & StringTable.GetString(-54522152))
        End Select
        Return currentPrice
    End Function

    ''' <summary>
    ''' Returns 0 for a rounderMethod other than ROUND_TO or MULTIPLES_OF. rounderAdjustment is
    ''' added only on the MULTIPLES_OF path.
    ''' </summary>
    Friend Function roundPrice(ByVal basePrice As Decimal, ByVal rounderMethod As PriceFunctions.RounderMethod, ByVal rounderDirection As PriceFunctions.RounderDirection, ByVal rounderAdjustment As Decimal, ByVal rounderMultipleOf As Decimal) As Object
        Dim roundedPrice As Decimal = 0
        Select Case rounderMethod
            Case PriceFunctions.RounderMethod.ROUND_TO
                Dim workingPrice As Decimal = basePrice
                ' The price is scaled to units of the multiple so it can be rounded to a whole
                ' number. Example: 12.34 with multiple 0.05 gives 246.8, so UP yields 247 * 0.05 =
                ' 12.35 and DOWN yields 246 * 0.05 = 12.30. With multiple 0 the price is rounded
                ' to whole units, so 12.34 UP gives 13.
                If rounderMultipleOf <> 0 Then
                    workingPrice = workingPrice / rounderMultipleOf
                End If
                Dim wholeValue As Integer = 0
                ' A direction other than the three handled leaves wholeValue at 0, so the result
                ' is 0.
                Select Case rounderDirection
                    Case PriceFunctions.RounderDirection.UP
                        wholeValue = Convert.ToInt32(Math.Ceiling(workingPrice))
                    Case PriceFunctions.RounderDirection.DOWN
                        wholeValue = Convert.ToInt32(Math.Floor(workingPrice))
                    Case PriceFunctions.RounderDirection.NEAREST
                        ' AwayFromZero makes an exact half round outward, so 2.5 becomes 3 rather
                        ' than banker's 2.
                        wholeValue = Convert.ToInt32(Math.Round(workingPrice, MidpointRounding.AwayFromZero))
                End Select
                If rounderMultipleOf <> 0 Then
                    roundedPrice = CDec(wholeValue) * rounderMultipleOf
                Else
                    roundedPrice = CDec(wholeValue)
                End If
            Case PriceFunctions.RounderMethod.MULTIPLES_OF
                ' The rounded multiple comes from the private overload below, and then the
                ' adjustment is added. Example: 12.34 to nearest 0.5 gives 12.5, and an adjustment
                ' of -0.01 makes 12.49.
                roundedPrice = roundPrice(basePrice, rounderMultipleOf, rounderDirection)
                roundedPrice = roundedPrice + rounderAdjustment
        End Select
        Return roundedPrice
    End Function

    ''' <summary>
    ''' A zero multiple, or a price already on a multiple, is returned unchanged. Otherwise the two
    ''' neighbouring multiples are built from the remainder. Example: 12.34 with multiple 0.5 has
    ''' remainder 0.34, so upper is 12.5 and lower is 12.0.
    ''' </summary>
    Private Function roundPrice(ByVal basePrice As Decimal, ByVal multiplesOf As Decimal, ByVal roundingDirection As PriceFunctions.RounderDirection) As Decimal
        Dim roundedPrice As Decimal
        If multiplesOf = 0 OrElse basePrice Mod multiplesOf = 0 Then
            roundedPrice = basePrice
        Else
            Dim upperValue As Decimal = basePrice + (multiplesOf - (basePrice Mod multiplesOf))
            Dim lowerValue As Decimal = basePrice - (basePrice Mod multiplesOf)
            Dim chosenValue As Decimal = 0
            Select Case roundingDirection
                Case PriceFunctions.RounderDirection.UP
                    chosenValue = upperValue
                Case PriceFunctions.RounderDirection.DOWN
                    chosenValue = lowerValue
                Case PriceFunctions.RounderDirection.NEAREST
                    ' Ties go to the upper value. Example: 12.25 with multiple 0.5 is 0.25 from
                    ' both 12.5 and 12.0, so 12.5 is chosen.
                    If Math.Abs(upperValue - basePrice) <= Math.Abs(basePrice - lowerValue) Then
                        chosenValue = upperValue
                    Else
                        chosenValue = lowerValue
                    End If
            End Select
            roundedPrice = chosenValue
        End If
        Return roundedPrice
    End Function

#End Region

#Region "Static Loading and caching"

    Friend Shared Function getPrices(
                            ByVal connectionMode As Constants.ConnectionMode,
                            ByVal loadingMode As Constants.LoadingMode,
                            ByVal forceReload As Boolean) As List(Of Price)

        ' A loadingMode other than LoadFull or LoadIndexOnly loads nothing, and the current cache,
        ' possibly Nothing, is returned.
        If forceReload = True Or pricesLoaded = False Then
            Select Case loadingMode
                Case Constants.LoadingMode.LoadFull
                    loadFullPriceList(connectionMode)
                Case Constants.LoadingMode.LoadIndexOnly
                    Dim supportsDirectFileAccess As Boolean = False
                    ' When the override setting is off and the product code is 21 to 31, the
                    ' direct file loader runs even for an index-only request. Its items come back
                    ' fully loaded, and the index read below is skipped.
                    If NOT Settings.getBooleanValue("OVERRIDE_SAGE_50_VERIFICATION") Then
                        Dim swExtract As Integer = SageAccountsSession.GetProductCode()
                        Select Case swExtract
                            Case 21 To 31
                                loadPricesByDirectFileAccess(swExtract)
                                supportsDirectFileAccess = True
                        End Select
                    End If

                    If NOT supportsDirectFileAccess Then
                        loadPriceIndex(connectionMode)
                    End If

            End Select
        End If
        Dim result As List(Of Price)
        ' Returns the list object itself, not a copy. A later setPrices replaces the shared
        ' reference, so a list already returned keeps its contents.
        SyncLock (pricesLock)
            result = prices
        End SyncLock

        Return result


    End Function

    Private Shared Sub loadPriceIndex(ByVal connectionMode As Constants.ConnectionMode)
        Dim newPriceItem As Price
        Dim newPriceList As New List(Of Price)
        Dim newRecord As Byte()
        Dim sWinDir As String = RecordFile.GetDataDirectory()
        Dim sFiles As New RecordFile(sWinDir & "\" & "ahpxp", Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.PRICEIDX))

        ' Every record of the index file is read; each record holds the reference text at the
        ' start and a record number as an Int32 at offset 40.
        Dim allBytesInIndexFile As List(Of Byte()) = sFiles.ReadRecords(-1, -1)
        For Each newRecord In allBytesInIndexFile
            newPriceItem = New Price
            newPriceItem.reference = Sage50FileLayout.ReadCp1252String(newRecord, 0, 39).Trim
            ' References holding Chr(255) or the text 255P anywhere are dropped from the list.
            If newPriceItem.reference.Contains(Chr(255)) Or newPriceItem.reference.Contains("255P") Then
                'dont include these invalid records
            Else
                ' The reference is split by position: the character code of its first character
                ' becomes the list type, characters 1 to 8 become extRef, and the rest becomes
                ' stockCode.
                newPriceItem.type = Asc(newPriceItem.reference.Substring(0, 1))
                newPriceItem.extRef = newPriceItem.reference.Substring(1, 8).Trim
                newPriceItem.stockCode = newPriceItem.reference.Substring(9).Trim
                newPriceItem.RecordNumber = Sage50FileLayout.ReadInt32(newRecord, 40)
                newPriceList.Add(newPriceItem)
            End If
        Next

        ' Index items are stored with fullyLoaded False, since no discount or rounding fields were
        ' read.
        setPrices(newPriceList, False)

    End Sub

    Friend Shared Sub setPrices(ByVal newPrices As List(Of Price), ByVal fullyLoadedValueToSetForAll As Boolean)
        ' A Nothing list is ignored and leaves the existing cache and loaded flag as they were.
        If newPrices IsNot Nothing Then
            SyncLock (pricesLock)
                ' resetList drops the previous list without clearing it, so a list that getPrices
                ' returned earlier keeps its contents.
                resetList()
                prices = newPrices
                For Each priceItem In prices
                    priceItem.fullyLoaded = fullyLoadedValueToSetForAll
                Next
                Try
                    ' ToDictionary throws when two prices share a reference or a reference is
                    ' Nothing. In that case the lookup falls back to an empty dictionary and a
                    ' warning is logged, while the list is still kept and marked loaded.
                    pricesLookup = prices.ToDictionary(Function(c) c.reference)
                Catch ex As Exception
                    pricesLookup = New Dictionary(Of String, Price)
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Unable to create Prices Dictionary object (pricesLookup). " & ex.Message, 45005, 0, 0)
                End Try
                pricesLoaded = True
            End SyncLock
        End If
    End Sub


    Private Shared Sub loadFullPriceList(ByVal connectionMode As Constants.ConnectionMode)

        ' Same direct file check as in getPrices; when it applies, this method returns after that
        ' loader, without touching the SDO record.
        If Settings.getBooleanValue("OVERRIDE_SAGE_50_VERIFICATION") = False Then
            Dim swExtract As Integer = SageAccountsSession.GetProductCode()
            Select Case swExtract
                Case 21 To 31
                    loadPricesByDirectFileAccess(swExtract)
                    Exit Sub
            End Select
        End If

        Dim newPriceList As New List(Of Price)
        Dim priceRecord As Object = CallByName(SageAccountsSession.GetHandle(CBool(connectionMode), False), StringTable.GetString(-54522545), CallType.Get, "EnableVirtualFolder")
        CallByName(priceRecord, StringTable.GetString(-54326975), CallType.Method)

        ' The loop body runs before the first end check, so one record is always read. A record
        ' with an empty reference is skipped, and one that throws is logged and skipped without
        ' stopping the loop.
        Do
            Try
                Dim newPriceItem As New Price
                newPriceItem.loadFullDataFromSdoRecord(priceRecord)
                If newPriceItem.reference = String.Empty Then
                Else
                    newPriceList.Add(newPriceItem)
                End If
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Error while loading SDO Record for full price list. " & ex.ToString, 0, 0, 0)
            End Try

        Loop Until Not CallByName(priceRecord, StringTable.GetString(-54326799), CallType.Get)

        setPrices(newPriceList, True)

    End Sub
#End Region

#Region "Loading and Initial Setup"

    ''' <summary>
    ''' Looks up this item's own reference as the key; the cached list is not changed.
    ''' </summary>
    Friend Sub loadFullData(ByVal connectionMode As Constants.ConnectionMode)
        Dim priceRecord As Object = CallByName(SageAccountsSession.GetHandle(CBool(connectionMode), False), StringTable.GetString(-54522469), CallType.Get, "EnableVirtualFolder")

        CallByName(priceRecord, StringTable.GetString(-54304378), CallType.Get).field("REFERENCE").fieldValue = Me.reference
        If priceRecord.Found(False) Then
            Try
                Me.loadFullDataFromSdoRecord(priceRecord)
            Catch ex As InvalidRecordException
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Error while loading SDO Record for full price list. " & ex.ToString, 0, 0, 0)
            End Try
        Else
            ' A missing reference is reported to the caller rather than logged.
            Throw New ReportGenerationException("Price """ & Me.reference & """ cannot be found")
        End If
        priceRecord = Nothing

    End Sub

    ''' <summary>
    ''' Fields are read one by one in this order, so a failure part-way leaves the earlier fields
    ''' set and fullyLoaded still at its old value. The stored numbers for DISCAPPLY, RD_RNDDIR,
    ''' RD_METHOD and TYPE are assigned directly to the enum properties.
    ''' </summary>
    Private Sub loadFullDataFromSdoRecord(ByRef priceRecord As Object)
        Me.discountType = CallByName(priceRecord, StringTable.GetString(-54304378), CallType.Get).field("DISCAPPLY").fieldValue
        Me.extRef = CallByName(priceRecord, StringTable.GetString(-54304378), CallType.Get).field("EXTERNREF").fieldValue
        Me.reference = CallByName(priceRecord, StringTable.GetString(-54304378), CallType.Get).field("REFERENCE").fieldValue
        Me.rounderAdjustment = CallByName(priceRecord, StringTable.GetString(-54304378), CallType.Get).field("RD_ADJUST").fieldValue
        Me.rounderDirection = CallByName(priceRecord, StringTable.GetString(-54304378), CallType.Get).field("RD_RNDDIR").fieldValue
        Me.rounderMethod = CallByName(priceRecord, StringTable.GetString(-54304378), CallType.Get).field("RD_METHOD").fieldValue
        Me.rounderMultipleOf = CallByName(priceRecord, StringTable.GetString(-54304378), CallType.Get).field("RD_MULT").fieldValue
        Me.stockCode = CallByName(priceRecord, StringTable.GetString(-54304378), CallType.Get).field("STOCKCODE").fieldValue
        Me.storedPrice = CallByName(priceRecord, StringTable.GetString(-54304378), CallType.Get).field("STORPRICE").fieldValue
        Me.type = CallByName(priceRecord, StringTable.GetString(-54304378), CallType.Get).field("TYPE").fieldValue
        Me.value = CallByName(priceRecord, StringTable.GetString(-54304378), CallType.Get).field("VALUE").fieldValue
        Me.RecordNumber = priceRecord.recordNumber
        Me.fullyLoaded = True
    End Sub

    Private Shared Sub loadPricesByDirectFileAccess(ByVal sageVersion As Integer)

        ' This local list shadows the shared prices field; the cache changes only through the
        ' setPrices call at the end.
        Dim prices As New List(Of Price)

        ' The Verbose entries with ids 45000 to 45004 mark how far this load got.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "OK", 45000, 45, 0)

        Dim fullPriceIndex As List(Of Byte()) = RecordFile.OpenRecords("\" & "ahpxp", Sage50FileLayout.Sage50AccountsDtaFile.PRICEIDX, -1, -1)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "OK", 45001, 45, 0)

        Dim fullPriceList As List(Of Byte()) = RecordFile.OpenRecords(StringTable.GetString(-54349671), Sage50FileLayout.Sage50AccountsDtaFile.PRICE, -1, -1)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "OK", 45002, 45, 0)

        For Each priceIdxRecord In fullPriceIndex

            Dim priceCode As String = Sage50FileLayout.ReadCp1252String(priceIdxRecord, 0, 39).Trim
            ' Only a code exactly equal to 255P is skipped here, while loadPriceIndex skips any
            ' reference containing it.
            If priceCode.Contains(Chr(255)) Or priceCode.Equals("255P") Then
                'invalid record
            Else
                Dim recNo As Integer = Sage50FileLayout.ReadInt32(priceIdxRecord, 40)
                ' The index holds a 1-based record number into the price data file. Zero, negative
                ' values and numbers past the last record are skipped, and number 1 maps to item
                ' 0.
                If recNo < 1 OrElse recNo > fullPriceList.Count Then
                    'invalid record pointed at
                Else
                    'record exists, load and process
                    Dim fullPriceRecord As Byte() = fullPriceList.Item(recNo - 1)
                    Dim newPriceItem As Price = Nothing

                    ' Each product code in 21 to 31 has its own record parser. The record number
                    ' is set afterwards because the parsers receive only the record bytes and the
                    ' price code.
                    Select Case sageVersion
                        Case 21 : newPriceItem = SageRecordParser3.ParsePrice(fullPriceRecord, priceCode)
                        Case 22 : newPriceItem = RecordParser.ParsePrice(fullPriceRecord, priceCode)
                        Case 23 : newPriceItem = SageRecordParser4.ParsePrice(fullPriceRecord, priceCode)
                        Case 24 : newPriceItem = RecordParsers.ParsePrice(fullPriceRecord, priceCode)
                        Case 25 : newPriceItem = SageRecordParser2.ParsePrice(fullPriceRecord, priceCode)
                        Case 26 : newPriceItem = SageRecordReader.BuildPrice(fullPriceRecord, priceCode)
                        Case 27 : newPriceItem = SageRecordMapper.MapPrice(fullPriceRecord, priceCode)
                        Case 28 : newPriceItem = RecordMapper.ReadPrice(fullPriceRecord, priceCode)
                        Case 29 : newPriceItem = RecordLoader.LoadPrice(fullPriceRecord, priceCode)
                        Case 30 : newPriceItem = SageRecordMapper2.ParsePrice(fullPriceRecord, priceCode)
                        Case 31 : newPriceItem = RecordParser2.ParsePrice(fullPriceRecord, priceCode)
                    End Select

                    newPriceItem.RecordNumber = recNo

                    prices.Add(newPriceItem)
                End If

            End If
        Next

        setPrices(prices, True)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "OK", 45004, 45, 0)

    End Sub

    ''' <summary>
    ''' The reference is the text key used for this record.
    ''' </summary>
    Public Overrides Function toCode() As String
        Return Me.reference
    End Function

#End Region

End Class
