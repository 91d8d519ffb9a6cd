' Keeps process-wide caches of stock categories and product codes read from the accounts data,
' either through a late-bound record handle from SageAccountsSession or by reading the data files
' directly, and writes product changes back. StockCategory and ProductCode each hold shared
' collections behind a loaded flag: a get method loads on first use or when forced, and every load
' ends by handing a fresh list to a set method that rebuilds all lookups. Which load path runs
' depends on a settings flag and the version number from SageAccountsSession.GetProductCode. Each
' product also carries five discount tables of ten breaks and bill-of-materials components, used
' to compute discount rates, BOM cost and how many could be assembled, and to assemble stock
' recursively. Four built-in special products made from setup data appear only in the "including
' special products" collections.
Imports System.Reflection
Imports System.Text
Imports AdvantageCommonCode
Imports AdvantageCommonCodeCSharp
Imports ZenneRo.Constants

Module ProductFunctions

    ''' <summary>
    ''' One numbered stock category; the shared fields below are the single cache of all categories
    ''' for the process, filled by loadStockCategories and replaced whole by setStockCategories.
    ''' </summary>
    <Serializable()>
    <Obfuscation(Feature:="renaming", [ApplyToMembers]:=True, Exclude:=True, StripAfterObfuscation:=False)>
    Public Class StockCategory
        Inherits SageDataObject

        Public Property categoryNumber As Short
        Public Property categoryDescription As String
        Private Shared stockCategories As List(Of StockCategory)
        ''' <summary>
        ''' Keyed by categoryNumber and sorted, so getStockCategories returns categories in
        ''' ascending number order whatever order the load produced.
        ''' </summary>
        Private Shared stockCategoryLookup As SortedDictionary(Of Short, StockCategory)
        ''' <summary>
        ''' Only the copy-out in getStockCategories takes this lock; loading and setStockCategories
        ''' run without it.
        ''' </summary>
        Private Shared stockCategoryLock As New Object
        ''' <summary>
        ''' setStockCategories sets this False while it rebuilds and True when done, even when the
        ''' rebuild failed; resetList sets it False so the next read reloads.
        ''' </summary>
        Private Shared stockCategoriesLoaded As Boolean = False
        Public Sub New()

        End Sub
#Region "SEL.invisible.section"
        ''' <summary>
        ''' A category has no record number of its own, so any caller asking for one gets
        ''' NotImplementedException.
        ''' </summary>
        Friend Overrides Function getRecordNumber() As Integer
            Throw New NotImplementedException(NI002_InvalidRecordNameForStockCodeFileLoad)
        End Function
#End Region

        Public ReadOnly Property categoryNumberAsInteger As Integer
            Get
                ' CInt widens the Short, the Integer is then parsed back from its text form, so
                ' the result equals categoryNumber, e.g. 3 gives 3.
                Return Integer.Parse(CInt(categoryNumber))
            End Get
        End Property

        Friend Shared Function isStockCategoryListLoaded() As Boolean
            Return stockCategoriesLoaded
        End Function

        Friend Shared Function getStockCategories(sdoConnectionMode As ConnectionMode,
                                                  forceReload As Boolean) As List(Of StockCategory)
            ' Loading runs outside the lock; forceReload rebuilds the lookup even when it is
            ' already loaded.
            If forceReload Or Not stockCategoriesLoaded Then loadStockCategories(sdoConnectionMode)

            SyncLock stockCategoryLock
                ' A new list is built from the sorted values on each call, so callers can add or
                ' remove entries without touching the cache, though the category objects
                ' themselves are shared.
                Return stockCategoryLookup.Values.ToList
            End SyncLock
        End Function

        Friend Shared Function getStockCategory(stockCategoryId As Short) As StockCategory
            Dim category As StockCategory = Nothing
            ' An id of zero or below returns Nothing without loading anything; getStockCategoryId
            ' turns that into 0.
            If stockCategoryId > 0 Then
                ' A lookup with fewer than two entries counts as not loaded and is reloaded
                ' through the default connection, so data with a single category reloads on every
                ' call.
                If Not stockCategoriesLoaded OrElse stockCategoryLookup.Count < 2 Then loadStockCategories(ConnectionMode.defaultConnection)
                Try
                    category = stockCategoryLookup.Item(stockCategoryId)
                Catch ex As KeyNotFoundException
                    ' An id that is positive but absent from the lookup ends as a
                    ' ReportGenerationException naming the id.
                    Throw New ReportGenerationException(NI068_StockCategory & stockCategoryId.ToString & q078_NoMatchingCodeInList)
                End Try
            End If
            Return category
        End Function

        ''' <summary>
        ''' Returns 0 for an empty code and for every failure, whether the product is unknown, its
        ''' category is 0, or its category id is missing; failures are logged at Information level
        ''' instead of thrown.
        ''' </summary>
        Friend Shared Function getStockCategoryId(stockCode As String) As Short
            Dim stockCategoryId As Short = 0
            If Not String.IsNullOrEmpty(stockCode) Then
                Try
                    ' getProductInfoFromList loads the product list if needed and completes a
                    ' partly loaded product, so STOCK_CAT is filled even for products that came
                    ' from the index alone.
                    Dim category As StockCategory = getStockCategory(ProductCode.getProductInfoFromList(stockCode).STOCK_CAT)
                    If category IsNot Nothing Then stockCategoryId = category.categoryNumber
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, String.Format(NI265_UnableToGetStockCategoryOfAProduct, stockCode), 48041, 0, 0)
                End Try
            End If
            Return stockCategoryId
        End Function

        ''' <summary>
        ''' Nothing becomes an empty list. Duplicate categoryNumber values make ToDictionary throw;
        ''' that is logged, the lookup is left empty and the flag still ends True, so the next
        ''' getStockCategory sees fewer than two entries and reloads.
        ''' </summary>
        Friend Shared Sub setStockCategories(newStockCategories As List(Of StockCategory))
            stockCategories = Nothing
            ' Readers that test the flag see False while the lookup is being replaced.
            stockCategoriesLoaded = False
            stockCategories = newStockCategories
            If stockCategories Is Nothing Then stockCategories = New List(Of StockCategory)
            Try
                stockCategoryLookup = New SortedDictionary(Of Short, StockCategory)(stockCategories.ToDictionary(Of Short)(Function(c) c.categoryNumber))
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, NI244_FailedToSetUpStockCategoriesList & CStr(stockCategories.Count) + NI267_LoadedRegardless, 49009, 0, 0)
                stockCategoryLookup = New SortedDictionary(Of Short, StockCategory)
            End Try
            stockCategoriesLoaded = True
        End Sub
        ''' <summary>
        ''' After this, getStockCategories and getStockCategory both reload on their next call
        ''' because the flag is False.
        ''' </summary>
        Friend Shared Sub resetList()
            stockCategories = Nothing
            stockCategoryLookup = Nothing
            stockCategoriesLoaded = False
        End Sub
        ''' <summary>
        ''' Unless the setting named by V1_Iris_SettingName is true, versions 21 to 31 read the
        ''' category file directly and return; any other version, or the setting being true, reads
        ''' through the record handle.
        ''' </summary>
        Private Shared Sub loadStockCategories(sdoConnectionMode As ConnectionMode)
            If Not AdvantageCommonCode.Settings.getBooleanValue(V1_Iris_SettingName) Then
                Dim sageVersion As Integer = SageAccountsSession.GetProductCode()
                Select Case sageVersion
                    Case 21 To 31
                        loadStockCategoriesByDirectFileAccess(sageVersion)
                        Exit Sub
                End Select
            End If

            Dim newCategory As StockCategory
            Dim i As Integer
            Dim stockCatName As String
            Dim stockCategoryList As New List(Of StockCategory)

            ' The connection mode converted to Boolean (non-zero is True) picks the handle, then
            ' the selection named by L51_STKCAT is opened for reading.
            Dim accountsObject As Object = SageAccountsSession.GetHandle(CBool(sdoConnectionMode), False).GDP_SELECTION(L51_STKCAT)
            accountsObject.GSD_READ(OpenMode2.sdoRead)

            ' Records are visited by position from 1 to fv_RATE, and the position becomes the
            ' category number, so skipped unnamed records leave gaps instead of renumbering later
            ' categories.
            For i = 1 To accountsObject.fv_RATE
                accountsObject.GOT_RECORD_N(i)
                stockCatName = accountsObject.F_SELECTION.D_FIELD(Cat_Name).F_FIELD
                ' Example: record 1 with an empty name, record 2 named "Tools" and record 3 empty
                ' give category 1 with an empty description and category 2 "Tools"; record 3 is
                ' dropped.
                If stockCatName <> String.Empty Or i = 1 Then
                    'Categories with a name are added; the first record is added even without one.
                    newCategory = New StockCategory
                    newCategory.categoryNumber = CShort(i)
                    newCategory.categoryDescription = stockCatName
                    stockCategoryList.Add(newCategory)
                End If
            Next
            ' The file is closed before the new list is published, and setStockCategories then
            ' rebuilds the sorted lookup from it.
            accountsObject.GOT_FILE_CLOSE()
            accountsObject = Nothing
            setStockCategories(stockCategoryList)
        End Sub

        ''' <summary>
        ''' Reads every record of the STKCAT data file and picks the name parser by version; row
        ''' index plus one becomes the category number, matching the 1-based numbering of the handle
        ''' path.
        ''' </summary>
        Private Shared Sub loadStockCategoriesByDirectFileAccess(sageVersion As Integer)
            Dim newStockCategory As StockCategory
            Dim stockCategoryDataRow As Byte()
            Dim i As Integer
            Dim stockCategoryName As String
            Dim stockCategoryList As New List(Of StockCategory)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, NI243_BeginningLoadOfStockCategoriesAsDirectFileAccess, 49000, 49, 0)
            ' The file name comes from the string table and the record layout from
            ' Sage50FileLayout; -1, -1 is passed for both range arguments, as every direct read
            ' here does.
            Dim stockDtaFileBytes As List(Of Byte()) = RecordFile.OpenRecords(StringTable.GetString(-54358251), Sage50FileLayout.Sage50AccountsDtaFile.STKCAT, -1, -1)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, NI242_LoadedFileDataFromSageStockCategoryDtaFile, 49001, 49, 0)
            Dim fileEnd As Integer = stockDtaFileBytes.Count - 1
            For i = 0 To fileEnd
                stockCategoryDataRow = stockDtaFileBytes.Item(i)
                stockCategoryName = Nothing
                ' Only versions 21 to 31 reach here from loadStockCategories; any other value
                ' matches no case and leaves the name Nothing.
                Select Case sageVersion
                    Case 21 : stockCategoryName = SageRecordParser3.ParseReference(stockCategoryDataRow)
                    Case 22 : stockCategoryName = RecordParser.ParseReference(stockCategoryDataRow)
                    Case 23 : stockCategoryName = SageRecordParser4.ParseTrimmedText(stockCategoryDataRow)
                    Case 24 : stockCategoryName = RecordParsers.ParseTrimmedText(stockCategoryDataRow)
                    Case 25 : stockCategoryName = SageRecordParser2.ParseTrimmedText(stockCategoryDataRow)
                    Case 26 : stockCategoryName = SageRecordReader.ParseTrimmedText(stockCategoryDataRow)
                    Case 27 : stockCategoryName = SageRecordMapper.ReadTrimmedText(stockCategoryDataRow)
                    Case 28 : stockCategoryName = RecordMapper.ReadText(stockCategoryDataRow)
                    Case 29 : stockCategoryName = RecordLoader.ReadLeadingText(stockCategoryDataRow)
                    Case 30 : stockCategoryName = SageRecordMapper2.ParseTrimmedText(stockCategoryDataRow)
                    Case 31 : stockCategoryName = RecordParser2.ParseTrimmedText(stockCategoryDataRow)
                End Select
                ' In VB string comparison Nothing equals String.Empty, so a row whose name came
                ' back Nothing or empty is skipped unless it is the first row.
                If stockCategoryName <> String.Empty Or i = 0 Then
                    'Categories with a name are added; the first record is added even without one.
                    newStockCategory = New StockCategory
                    newStockCategory.categoryNumber = CShort(i + 1)
                    newStockCategory.categoryDescription = stockCategoryName
                    stockCategoryList.Add(newStockCategory)
                End If
            Next
            setStockCategories(stockCategoryList)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, NI241_SucessfulLoadAndSetOfStockCategoriesAsDirectFileAccess, 49002, 49, 0)
        End Sub

        ''' <summary>
        ''' The code form of a category is just its number as text, e.g. "7".
        ''' </summary>
        Public Overrides Function toCode() As String
            Return CStr(CInt(categoryNumber))
        End Function

        Public Overrides Function ToString() As String
            ' Display form is the number, a tab, then the description, e.g. "2" tab "Tools".
            Return CStr(CInt(categoryNumber)) + vbTab + categoryDescription
        End Function

    End Class 'End of StockCategory class.

#Region "Product codes - about"
    '===============================================================================================================================================
    'Product codes are used for pricing and, when enabled, stock control.
    '===============================================================================================================================================
#End Region

    ''' <summary>
    ''' One stock record; the shared members form the process-wide product cache. setProductCodes
    ''' keeps six collections in step: plain and with specials, each as a list, a dictionary by
    ''' STOCK_CODE and an active-only dictionary (INACTIVE_FLAG = 0). Instances from the index file
    ''' start with fullyLoaded False and are completed on demand.
    ''' </summary>
    <Serializable()>
    <Obfuscation(Feature:="renaming", [ApplyToMembers]:=True, Exclude:=True, StripAfterObfuscation:=False)>
    Public Class ProductCode
        Inherits SageDataObject
        Implements IComparable(Of ProductCode), IEqualityComparer(Of ProductCode)

        ''' <summary>
        ''' Orders by STOCK_CODE with String.CompareTo, which is culture-sensitive, so List.Sort()
        ''' with no comparer sorts products by code.
        ''' </summary>
        Friend Overloads Function CompareTo(other As ProductCode) As Integer Implements IComparable(Of ProductCode).CompareTo
            'Needed to provide default sort ability for any sort argumentless.
            Return STOCK_CODE.CompareTo(other.STOCK_CODE)
        End Function
#Region "constructors for"

        ''' <summary>
        ''' INDEX_FILE_NAME uses the same string table id that loadProductIndex and
        ''' loadStockRecordByDirectFileAccess open as the stock index; these four values are what
        ''' loadBatchFromSageFile passes to LoadBatch.
        ''' </summary>
        Friend Shared Property INDEX_FILE_NAME As String = StringTable.GetString(-54523575)
        Friend Shared Property INDEX_FILE_TYPE As Integer = 80
        Friend Shared DATA_FILE_NAME As String = INCLUDE_STOCK
        Friend Shared Property DATA_FILE_TYPE As Integer = 82
        ''' <summary>
        ''' Held by setProductCodes while rebuilding and by getProductCodes while choosing what to
        ''' return; updateProductCode and addProductToList change the collections without it.
        ''' </summary>
        Friend Shared productLock As New Object
        ''' <summary>
        ''' productCodes holds ordinary products only, with the special codes removed;
        ''' productCodesIncludingSpecialProducts holds the specials first, then the ordinary
        ''' products.
        ''' </summary>
        Private Shared productCodes As List(Of ProductCode) = Nothing, productCodesIncludingSpecialProducts As List(Of ProductCode) = Nothing
        ''' <summary>
        ''' All four dictionaries are keyed by STOCK_CODE as read, case-sensitive and untrimmed; the
        ''' two active lookups hold only products whose INACTIVE_FLAG is 0.
        ''' </summary>
        Private Shared productCodesDictionary As Dictionary(Of String, ProductCode) = Nothing,
                       productCodesDictionaryIncludingSpecialProducts As Dictionary(Of String, ProductCode) = Nothing,
                       productCodesActiveLookup As Dictionary(Of String, ProductCode) = Nothing,
                       productCodesActiveLookupIncludingSpecialProducts As Dictionary(Of String, ProductCode) = Nothing
        ''' <summary>
        ''' Built once by setupSpecialProductsList and kept across resetList, so the special
        ''' products keep the tax codes read when they were first built.
        ''' </summary>
        Private Shared specialProducts As List(Of ProductCode) = Nothing
        Friend Shared productCodeListLoaded As Boolean = False
        ''' <summary>
        ''' The four codes setProductCodes strips from the ordinary collections, that
        ''' isSpecialProduct tests, and that isServiceProduct handles without a lookup.
        ''' </summary>
        Friend Shared specialProductCodesList As New List(Of String) From {PrepayDummyProductCodeReference, activityCodeForWages, activityCodeForEmployer, activityCodeForPAYE}

        Public Sub New()
            'Parameterless.  For the benefit of serialisation.
        End Sub
        ''' <summary>
        ''' Builds an in-memory product without touching the accounts data: item type is stored as
        ''' text of the number (2 becomes "2"), and five discount tables are added in order, each
        ''' with ten zero breaks, so setDiscountBreak and getDiscountPercentage can index them by
        ''' letter.
        ''' </summary>
        Friend Sub New(stockCode As String,
                       productDescription As String,
                       taxCodeNumber As Short,
                       itemType As Short,
                       _fullyLoaded As Boolean)
            'Short object with generated data.
            STOCK_CODE = stockCode
            DESCRIPTION = productDescription
            ITEM_TYPE = CStr(CInt(itemType))
            TAX_CODE = taxCodeNumber
            Me.addDiscountTable(A001_DiscountTableCode)
            Me.addDiscountTable(A002_DiscountTableCode)
            Me.addDiscountTable(A003_DiscountTableCode)
            Me.addDiscountTable(A004_DiscountTableCode)
            Me.addDiscountTable(A005_DiscountTableCode)
            fullyLoaded = _fullyLoaded
        End Sub
#End Region

        Public Property STOCK_CODE As String
        Public Property ASSEMBLY_LEVEL As Short
        Public Property AVERAGE_COST_PRICE As Decimal
        Public Property CUSTOM_1 As String
        Public Property CUSTOM_2 As String
        Public Property CUSTOM_3 As String
        Public Property DEPT_NUMBER As Short
        Public Property DESCRIPTION As String
        Public Property INACTIVE_FLAG As Short
        Public Property ITEM_TYPE As String
        Public Property LINK_LEVEL As Short
        Public Property LAST_PURCHASE_PRICE As Decimal
        Public Property LOCATION As String
        Public Property NOMINAL_CODE As String
        Public Property PURCHASE_NOMINAL_CODE As String
        Public Property PURCHASE_REF As String
        Public Property SALES_PRICE As Double
        Public Property STOCK_CAT As Short
        Public Property SUPPLIER_PART_NUMBER As String
        Public Property TAX_CODE As Short
        Public Property UNIT_OF_SALE As String
        Public Property RecordNumber As Integer
        Friend Overrides Function getRecordNumber() As Integer
            Return RecordNumber
        End Function
        ''' <summary>
        ''' A product with a Nothing or empty code counts as a null object.
        ''' </summary>
        Friend ReadOnly Property isNullObject As Boolean
            Get
                Return String.IsNullOrEmpty(STOCK_CODE)
            End Get
        End Property
        ''' <summary>
        ''' An empty code is never a service. Of the special codes only activityCodeForPAYE is,
        ''' matching the item type 2 it is built with. Any other code is looked up in the cache
        ''' (loading it first if needed) and is a service when its ITEM_TYPE converts to 2; an
        ''' unknown code gives False.
        ''' </summary>
        Friend ReadOnly Property isServiceProduct As Boolean
            Get
                Dim isService As Boolean = False
                If STOCK_CODE = String.Empty Then
                    'ok, as will be processed as "charge"
                ElseIf specialProductCodesList.Contains(STOCK_CODE) Then
                    If STOCK_CODE = activityCodeForPAYE Then isService = True
                Else
                    If Not productCodeListLoaded Then loadProductCodes(ConnectionMode.defaultConnection, LoadingMode.sdo)
                    Try
                        If CDbl(productCodesDictionaryIncludingSpecialProducts.Item(STOCK_CODE).ITEM_TYPE) = 2 Then isService = True
                    Catch ex As KeyNotFoundException
                    End Try
                End If
                Return isService
            End Get
        End Property
#Region "Oddies, discount tables etc."
        Public Property QTY_ALLOCATED As Double
        Public Property QTY_IN_STOCK As Double
        Public Property QTY_ON_ORDER As Double
        ''' <summary>
        ''' Filled in A to E order by the constructor or by loadFullDataFromSdoRecord;
        ''' setDiscountBreak and updateProductRecordValues find a table by its position in this
        ''' list, not by tableCode.
        ''' </summary>
        Public Property discountTables As List(Of DiscountTable) = Nothing
        Public Property isBom As Boolean = False
        ''' <summary>
        ''' Keyed by 1-based component position; updateProductRecordValues reads keys 1 to Count, so
        ''' the keys must run from 1 without gaps.
        ''' </summary>
        Public Property components As Dictionary(Of Integer, BomComponent) = Nothing
        Friend Property bomsBelongingTo As List(Of ProductCode) = Nothing
        Friend Property recordExists As Boolean = False
        ''' <summary>
        ''' Set by calculateBomCostPrice as the sum of component costs.
        ''' </summary>
        Friend Property calculatedCostPrice As Double
        ''' <summary>
        ''' Set by calculateMaxAssemble on each call.
        ''' </summary>
        Friend Property maxAssemble As Integer
        Friend Property codeGridRowNumber As Integer
        ''' <summary>
        ''' The loaders copy the current code and description into these new_ fields.
        ''' </summary>
        Friend Property new_STOCK_CODE As String
        Friend Property new_DESCRIPTION As String
        Friend Property new_INACTIVE_FLAG As Short
        ''' <summary>
        ''' False for products built from the index file alone; getProductInfoFromList calls
        ''' loadFullData on such a product and loadFullDataFromSdoRecord sets this True at its end.
        ''' </summary>
        Friend Property fullyLoaded As Boolean = False
#End Region

        Public ReadOnly Property STOCK_CAT_AS_INTEGER As Integer
            Get
                ' Same value as STOCK_CAT, widened to Integer through a parse of its text.
                Return Integer.Parse(CInt(STOCK_CAT))
            End Get
        End Property

        ''' <summary>
        ''' Loads the cache if needed and returns the first entry in enumeration order of the
        ''' dictionary that includes specials, or Nothing when that dictionary is empty.
        ''' </summary>
        Friend Shared Function findFirstProduct(includeInactive As Boolean) As ProductCode
            Dim firstProduct As Object = Nothing
            If Not productCodeListLoaded Then loadProductCodes(ConnectionMode.defaultConnection, LoadingMode.sdo)
            If productCodesDictionaryIncludingSpecialProducts.Count > 0 Then firstProduct = productCodesDictionaryIncludingSpecialProducts.FirstOrDefault.Value
            Return CType(firstProduct, ProductCode)
        End Function

        ''' <summary>
        ''' Trims the code, then looks only in the ordinary dictionary, so special codes are not
        ''' found. Returns Nothing when the cache is not loaded and never loads it; an unknown code
        ''' throws KeyNotFoundException.
        ''' </summary>
        Friend Shared Function getProductFromLookup(stockCode As String) As ProductCode
            Dim productInfo As Object = Nothing
            If productCodeListLoaded Then productInfo = productCodesDictionary.Item(stockCode.Trim)
            Return CType(productInfo, ProductCode)
        End Function
        Public Function GetHashCode(ByVal c As ProductCode) As Integer Implements IEqualityComparer(Of ProductCode).GetHashCode
            Return STOCK_CODE.GetHashCode
        End Function
        Friend Shared Function isProductListLoaded() As Boolean
            Return productCodeListLoaded
        End Function
        ''' <summary>
        ''' Creates the list on first use and appends, so the order of calls fixes each table's
        ''' position.
        ''' </summary>
        Friend Sub addDiscountTable(tableCode As String)
            If discountTables Is Nothing Then discountTables = New List(Of DiscountTable)
            discountTables.Add(New DiscountTable(tableCode))
        End Sub
        ''' <summary>
        ''' The table letter becomes a position from its character code: "A" is 65, so 65 - 64 = 1
        ''' and index 0; "E" gives 5 and index 4. Anything outside A to E throws FatalException.
        ''' Levels are 1-based, so level 10 writes break index 9; the tables must already exist in A
        ''' to E order.
        ''' </summary>
        Friend Sub setDiscountBreak(tableCode As String,
                                    discountBreakLevel As Integer,
                                    discountQuantity As Double,
                                    discountRate As Double)
            Dim i As Integer = Asc(tableCode) - 64
            If i < 1 Or i > 5 Then Throw New FatalException(CD001_InvalidCodeAdvised + tableCode + X086_ShouldBeAlphaUpperOnly)
            discountTables.Item(i - 1).discountBreaks.Item(discountBreakLevel - 1).quantity = CDec(discountQuantity)
            discountTables.Item(i - 1).discountBreaks.Item(discountBreakLevel - 1).rate = CDec(discountRate)
        End Sub
        ''' <summary>
        ''' Walks all ten breaks in list order and keeps the rate of the last one whose quantity is
        ''' positive and not above the requested quantity; zero-quantity breaks are ignored. With
        ''' breaks 10 at 5 and 50 at 8, quantity 60 gives 8, 20 gives 5 and 5 gives 0. No tables at
        ''' all gives 0.
        ''' </summary>
        Friend Function getDiscountPercentage(tableCode As String,
                                              quantity As Decimal) As Decimal
            'Provides discount rate for one of the tableCodes based on a quantity entry being more than break quantity 'X' and, not having finished then testing 'X+1'.
            Dim rate As Decimal = 0D
            If discountTables IsNot Nothing Then
                Dim tableNumber As Integer = Asc(tableCode) - 64
                If tableNumber < 1 Or tableNumber > 5 Then Throw New FatalException(CD001_InvalidCodeAdvised + tableCode + X086_ShouldBeAlphaUpperOnly)
                For Each thisBreak As DiscountBreak In discountTables.Item(tableNumber - 1).discountBreaks
                    If quantity >= thisBreak.quantity And thisBreak.quantity > 0 Then rate = thisBreak.rate
                Next thisBreak
            End If
            Return rate
        End Function
#Region "Special, service, BOM, product property functions"

        ''' <summary>
        ''' Loads the cache if needed and checks the dictionary that includes specials, so special
        ''' codes count as taken; the match is exact, case-sensitive and untrimmed.
        ''' </summary>
        Friend Shared Function productListContainsProductCode(productCodeToFind As String) As Boolean

            If Not productCodeListLoaded Then loadProductCodes(ConnectionMode.defaultConnection, LoadingMode.sdo)
            Return productCodesDictionaryIncludingSpecialProducts.ContainsKey(productCodeToFind)
        End Function

#End Region

        ''' <summary>
        ''' With includeInactive the cached lists themselves are returned, so a caller changing them
        ''' changes the cache and later resets clear them; without it a new list is built from the
        ''' active dictionary on each call.
        ''' </summary>
        Friend Shared Function getProductCodes(sdoConnectionMode As ConnectionMode,
                                          forceReload As Boolean,
                                          includeSpecialProducts As Boolean,
                                          productLoadingMode As LoadingMode,
                                          includeInactive As Boolean,
                                          Optional restrict As Boolean = False,
                                          Optional allowedList As List(Of String) = Nothing) As List(Of ProductCode)
            ' Loading runs before the lock is taken; forceReload rebuilds the cache even when it
            ' is already loaded.
            If forceReload Or Not productCodeListLoaded Then loadProductCodes(sdoConnectionMode, productLoadingMode)
            SyncLock productLock
                If restrict Then
                    ' restrictByAllowedList calls back into getProductCodes and takes productLock
                    ' again on the same thread; SyncLock is re-entrant, so this nests instead of
                    ' blocking.
                    Return restrictByAllowedList(allowedList, includeSpecialProducts, productLoadingMode, includeInactive)
                Else
                    If includeSpecialProducts Then
                        If includeInactive Then
                            Return productCodesIncludingSpecialProducts
                        Else
                            Return productCodesActiveLookupIncludingSpecialProducts.Values.ToList
                        End If
                    Else
                        If includeInactive Then
                            Return productCodes
                        Else
                            Return productCodesActiveLookup.Values.ToList
                        End If
                    End If
                End If
            End SyncLock
        End Function

        ''' <summary>
        ''' Nothing leaves the cache as it was. Otherwise the whole cache is rebuilt under
        ''' productLock, every product gets the same fullyLoaded value, the special codes are
        ''' removed from the ordinary collections, and the lookups that include specials are built
        ''' by putting specialProducts in front.
        ''' </summary>
        Friend Shared Sub setProductCodes(newProductCodes As List(Of ProductCode),
                                          fullyLoadedValueToSetForAll As Boolean)
            If newProductCodes IsNot Nothing Then
                SyncLock productLock
                    ' resetList also builds specialProducts when they do not exist yet, which the
                    ' concatenation further down needs.
                    resetList()
                    ' Distinct with ProductCodeComparer keeps only the first product for each
                    ' STOCK_CODE, e.g. two "BOLT" rows keep the first.
                    productCodes = newProductCodes.Distinct(New ProductCodeComparer).ToList
                    For Each product As ProductCode In productCodes
                        product.fullyLoaded = fullyLoadedValueToSetForAll
                    Next
                    Try
                        productCodesDictionary = productCodes.ToDictionary(Of String)(Function(c) c.STOCK_CODE)
                    Catch ex As Exception
                        Throw New FatalException(NI229_DuplicateProductCodeFoundOrod + ex.Message)
                    End Try
                    productCodeListLoaded = True
                    ' Special codes found in the accounts data are dropped so the built-in special
                    ' products are the only ones with those codes; otherwise the concatenated list
                    ' would hold each of those codes twice and the dictionary built from it would
                    ' throw FatalException.
                    If productCodesDictionary.ContainsKey(activityCodeForWages) Then
                        productCodes.Remove(productCodesDictionary.Item(activityCodeForWages))
                        productCodesDictionary.Remove(activityCodeForWages)
                    End If
                    If productCodesDictionary.ContainsKey(activityCodeForEmployer) Then
                        productCodes.Remove(productCodesDictionary.Item(activityCodeForEmployer))
                        productCodesDictionary.Remove(activityCodeForEmployer)
                    End If
                    If productCodesDictionary.ContainsKey(activityCodeForPAYE) Then
                        productCodes.Remove(productCodesDictionary.Item(activityCodeForPAYE))
                        productCodesDictionary.Remove(activityCodeForPAYE)
                    End If
                    If productCodesDictionary.ContainsKey(PrepayDummyProductCodeReference) Then
                        productCodes.Remove(productCodesDictionary.Item(PrepayDummyProductCodeReference))
                        productCodesDictionary.Remove(PrepayDummyProductCodeReference)
                    End If
                    Try
                        ' Only INACTIVE_FLAG 0 counts as active; if building fails the active
                        ' lookup is left empty and the error is logged instead of thrown.
                        productCodesActiveLookup = productCodesDictionary.Where(Function(c) c.Value.INACTIVE_FLAG = 0) _
                            .ToDictionary(Function(c) c.Key, Function(c) c.Value)
                    Catch ex As Exception
                        productCodesActiveLookup = New Dictionary(Of String, ProductCode)
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, ex1024_ProductListCreationFailed + ex.Message, 49010, 0, 0)
                    End Try
                    ' Specials come first, then the ordinary products, which is the order
                    ' findFirstProduct and the unfiltered list with specials see.
                    productCodesIncludingSpecialProducts = specialProducts.Concat(productCodes).ToList
                    Try
                        productCodesDictionaryIncludingSpecialProducts = productCodesIncludingSpecialProducts.ToDictionary(Of String)(Function(c) c.STOCK_CODE)
                    Catch ex As Exception
                        Throw New FatalException(NI230_DuplicateProductCodeFoundOrod + ex.Message)
                    End Try
                    Try
                        ' Same active filter as the ordinary lookup, and the same fallback to an
                        ' empty lookup with an error log when it fails.
                        productCodesActiveLookupIncludingSpecialProducts = productCodesDictionaryIncludingSpecialProducts.Where(Function(c) c.Value.INACTIVE_FLAG = 0) _
                            .ToDictionary(Function(c) c.Key, Function(c) c.Value)
                    Catch ex As Exception
                        productCodesActiveLookupIncludingSpecialProducts = New Dictionary(Of String, ProductCode)
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54524124) + ex.Message, 49011, 0, 0)
                    End Try
                End SyncLock
            End If
        End Sub

        Friend Shared Sub updateProductCode(updatedProductCode As ProductCode)
            If productCodesDictionary.ContainsKey(updatedProductCode.STOCK_CODE) Then
                ' The lookups are replaced. The lists keep the instance they already hold, and
                ' an unknown code throws.
                productCodesDictionary(updatedProductCode.STOCK_CODE) = updatedProductCode
                productCodesDictionaryIncludingSpecialProducts(updatedProductCode.STOCK_CODE) = updatedProductCode
                ' Removing first and re-adding only when active moves a code between active and
                ' inactive in one step: an update that sets INACTIVE_FLAG to 1 takes it out of
                ' both active lookups.
                productCodesActiveLookup.Remove(updatedProductCode.STOCK_CODE)
                If updatedProductCode.INACTIVE_FLAG = 0 Then productCodesActiveLookup(updatedProductCode.STOCK_CODE) = updatedProductCode
                productCodesActiveLookupIncludingSpecialProducts.Remove(updatedProductCode.STOCK_CODE)
                If updatedProductCode.INACTIVE_FLAG = 0 Then productCodesActiveLookupIncludingSpecialProducts(updatedProductCode.STOCK_CODE) = updatedProductCode
            Else
                Throw New ReportGenerationException(I032_StockCodeToUpdate & updatedProductCode.STOCK_CODE & X043_CouldNotBeFoundInAccessibleList)
            End If
        End Sub

        ''' <summary>
        ''' Does nothing before the first load; once loaded, the product goes into all four ordinary
        ''' and combined collections and into the active lookups when INACTIVE_FLAG is 0. A code
        ''' already present makes Dictionary.Add throw after productCodes already holds the new
        ''' product.
        ''' </summary>
        Friend Shared Sub addProductToList(newProductCode As ProductCode)
            If Not isProductListLoaded() Then Exit Sub
            productCodes.Add(newProductCode)
            productCodesDictionary.Add(newProductCode.STOCK_CODE, newProductCode)
            productCodesIncludingSpecialProducts.Add(newProductCode)
            productCodesDictionaryIncludingSpecialProducts.Add(newProductCode.STOCK_CODE, newProductCode)
            If newProductCode.INACTIVE_FLAG = 0 Then productCodesActiveLookup.Add(newProductCode.STOCK_CODE, newProductCode)
            If newProductCode.INACTIVE_FLAG = 0 Then productCodesActiveLookupIncludingSpecialProducts.Add(newProductCode.STOCK_CODE, newProductCode)
        End Sub

        ''' <summary>
        ''' Clearing before dropping empties the list object that getProductCodes handed out for
        ''' includeInactive, so callers still holding it see it empty. specialProducts are kept, and
        ''' only built here when absent.
        ''' </summary>
        Friend Shared Sub resetList()
            If productCodes IsNot Nothing Then productCodes.Clear()
            If productCodesDictionary IsNot Nothing Then productCodesDictionary.Clear()
            If productCodesActiveLookup IsNot Nothing Then productCodesActiveLookup.Clear()
            If productCodesActiveLookupIncludingSpecialProducts IsNot Nothing Then productCodesActiveLookupIncludingSpecialProducts.Clear()
            productCodes = Nothing
            productCodesDictionary = Nothing
            productCodesIncludingSpecialProducts = Nothing
            productCodesDictionaryIncludingSpecialProducts = Nothing
            productCodesActiveLookup = Nothing
            productCodesActiveLookupIncludingSpecialProducts = Nothing
            productCodeListLoaded = False
            If specialProducts Is Nothing Then setupSpecialProductsList()
        End Sub

        ''' <summary>
        ''' Only the sdo and directFile modes load anything; any other mode leaves the cache as it
        ''' is.
        ''' </summary>
        Friend Shared Sub loadProductCodes(sdoConnectionMode As ConnectionMode,
                                           productLoadingMode As LoadingMode)
            Select Case productLoadingMode
                Case LoadingMode.sdo : loadProducts(sdoConnectionMode)
                Case LoadingMode.directFile : loadProductIndex(sdoConnectionMode)
            End Select
        End Sub

        ''' <summary>
        ''' Builds lightweight products from the stock index alone: the code from 30 characters at
        ''' offset 0 and the data-file record number as an Int32 at offset 31. Products are stored
        ''' with fullyLoaded False, so getProductInfoFromList fetches the rest one product at a
        ''' time.
        ''' </summary>
        Private Shared Sub loadProductIndex(sdoConnectionMode As ConnectionMode)
            Dim productCodes As New List(Of ProductCode)
            Dim dataRow As Byte()
            Dim product As ProductCode
            Dim dataFilePath As String = RecordFile.GetDataDirectory()
            Dim indexFileData As New RecordFile(dataFilePath + StringTable.GetString(-54523575), Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.STKINDEX))
            Dim allowCustomFileInfo As List(Of Byte()) = indexFileData.ReadRecords(-1, -1)
            For Each dataRow In allowCustomFileInfo
                product = New ProductCode
                product.STOCK_CODE = Sage50FileLayout.ReadCp1252String(dataRow, 0, 30).Trim
                ' Codes containing character &HFF or the w008_DralaNixMarker text are skipped, as
                ' are codes that are empty after trimming.
                If product.STOCK_CODE.Contains(Chr(&HFF)) Or product.STOCK_CODE.Contains(w008_DralaNixMarker) Then Continue For
                product.RecordNumber = Sage50FileLayout.ReadInt32(dataRow, 31)
                product.new_STOCK_CODE = product.STOCK_CODE
                ' DESCRIPTION has not been read from the index, so new_DESCRIPTION starts as
                ' Nothing here.
                product.new_DESCRIPTION = product.DESCRIPTION
                If product.STOCK_CODE <> String.Empty Then
                    productCodes.Add(product)
                End If
            Next
            setProductCodes(productCodes, False)
        End Sub
        ''' <summary>
        ''' Versions 19 to 31 read the stock files directly and return unless the setting named by
        ''' V1_Iris_SettingName is true; the category load starts at version 21 instead.
        ''' </summary>
        Private Shared Sub loadProducts(sdoConnectionMode As ConnectionMode)
            '===============================================================================================================================================
            'Initial top level product codes load function.
            '===============================================================================================================================================
            If Not AdvantageCommonCode.Settings.getBooleanValue(V1_Iris_SettingName) Then
                Dim sageVersion As Integer = SageAccountsSession.GetProductCode()
                Select Case sageVersion
                    Case 19 To 31
                        loadStockRecordByDirectFileAccess(sageVersion)
                        Exit Sub
                End Select
            End If
            '===============================================================================================================================================
            Dim productCodes As New List(Of ProductCode)
            ' Walks the L1_STOCK selection from its first record through the handle chosen by the
            ' connection mode.
            Dim accountsObject As Object = SageAccountsSession.GetHandle(CBool(sdoConnectionMode), False).GDP_SELECTION(L1_STOCK)
            accountsObject.GOT_FIRST()
            Do
                Dim product As New ProductCode
                ' Only records whose Acc_record_type field is 0 are taken, and of those only ones
                ' with a non-empty code.
                If accountsObject.F_SELECTION.D_FIELD(Acc_record_type).F_FIELD = 0 Then
                    product.loadFullDataFromSdoRecord(accountsObject)
                    If product.STOCK_CODE <> String.Empty Then productCodes.Add(product)
                End If
            Loop Until Not accountsObject.GOT_EOF
            ' Specials are built before setProductCodes so the concatenation there has them.
            setupSpecialProductsList()
            setProductCodes(productCodes, True)
        End Sub
#Region "loadFullData.sdo or direct"
        ''' <summary>
        ''' Copies every field of the record currently selected in productRecord into this instance.
        ''' INACTIVE_FLAG is read only for version 21 and above; otherwise it keeps its existing
        ''' value, which is 0 for a new instance.
        ''' </summary>
        Private Sub loadFullDataFromSdoRecord(ByRef productRecord As Object)
            STOCK_CODE = productRecord.F_SELECTION.D_FIELD(Stock_code).F_FIELD
            ASSEMBLY_LEVEL = productRecord.F_SELECTION.D_FIELD(Assembly_level).F_FIELD
            CUSTOM_1 = productRecord.F_SELECTION.D_FIELD(Custom1).F_FIELD
            CUSTOM_2 = productRecord.F_SELECTION.D_FIELD(Custom2).F_FIELD
            CUSTOM_3 = productRecord.F_SELECTION.D_FIELD(Custom3).F_FIELD
            DEPT_NUMBER = productRecord.F_SELECTION.D_FIELD(Dept_Number).F_FIELD
            DESCRIPTION = productRecord.F_SELECTION.D_FIELD(Description).F_FIELD
            If SageAccountsSession.GetProductCode() >= 21 Then INACTIVE_FLAG = CShort(DocumentFileSync.GetPropertyValue(productRecord, Inactive_flag_custom21))
            ITEM_TYPE = productRecord.F_SELECTION.D_FIELD(Item_type).F_FIELD
            LINK_LEVEL = productRecord.F_SELECTION.D_FIELD(Link_level).F_FIELD
            LAST_PURCHASE_PRICE = productRecord.F_SELECTION.D_FIELD(Last_purchase_price).F_FIELD
            LOCATION = productRecord.F_SELECTION.D_FIELD(Location).F_FIELD
            NOMINAL_CODE = productRecord.F_SELECTION.D_FIELD(Nominal_Code).F_FIELD
            PURCHASE_NOMINAL_CODE = productRecord.F_SELECTION.D_FIELD(Purchase_link).F_FIELD
            PURCHASE_REF = productRecord.F_SELECTION.D_FIELD(Purchase_ref).F_FIELD
            QTY_ALLOCATED = productRecord.F_SELECTION.D_FIELD(Qty_allocated).F_FIELD
            QTY_IN_STOCK = productRecord.F_SELECTION.D_FIELD(Qty_in_stock).F_FIELD
            QTY_ON_ORDER = productRecord.F_SELECTION.D_FIELD(Qty_on_order).F_FIELD
            SALES_PRICE = productRecord.F_SELECTION.D_FIELD(Sales_price).F_FIELD
            STOCK_CAT = productRecord.F_SELECTION.D_FIELD(Stock_cat).F_FIELD
            SUPPLIER_PART_NUMBER = productRecord.F_SELECTION.D_FIELD(Supplier_quant_1).F_FIELD
            TAX_CODE = productRecord.F_SELECTION.D_FIELD(Tax_code).F_FIELD
            UNIT_OF_SALE = productRecord.F_SELECTION.D_FIELD(Unit_of_sale).F_FIELD
            RecordNumber = productRecord.GOT_RECORD_NO

            ' Part fields are read from 1 to 50 and the scan stops at the first empty code, so
            ' components gets keys 1 to n with no gaps and isBom is True when at least one was
            ' found. Parts 1 and 2 filled and 3 empty give keys 1 and 2.
            If components Is Nothing Then components = New Dictionary(Of Integer, BomComponent)
            isBom = False
            Dim bomCodeString As String
            For i As Integer = 1 To 50
                bomCodeString = productRecord.F_SELECTION.D_FIELD(Part_of_bom & CStr(i)).F_FIELD
                If bomCodeString = String.Empty Then
                    Exit For
                End If
                Dim bomAmount As Decimal = productRecord.F_SELECTION.D_FIELD(Part_qty & CStr(i)).F_FIELD
                components.Add(i, New BomComponent(bomCodeString, bomAmount))
                isBom = True
            Next

            Dim dTNumberAlphaISO As Integer
            Dim discountLevel As Integer
            Dim alphaCode As String
            ' Each table letter is 64 plus its number, 1 giving "A" and 5 giving "E". A quantity
            ' field name joins Disc_level, the letter, sqb, the level and rsb; a rate field name
            ' ends in a string-table suffix instead of rsb.
            For dTNumberAlphaISO = 1 To 5 'A to E
                alphaCode = Chr(64 + dTNumberAlphaISO)
                addDiscountTable(alphaCode)
                For discountLevel = 1 To 10
                    Dim discQty As Double = productRecord.F_SELECTION.D_FIELD(Disc_level & alphaCode & sqb & discountLevel & rsb).F_FIELD
                    Dim discRate As Double = productRecord.F_SELECTION.D_FIELD(Disc_level & alphaCode & sqb & discountLevel & StringTable.GetString(-54524622)).F_FIELD
                    setDiscountBreak(alphaCode, discountLevel, discQty, discRate)
                Next
            Next

            ' Set only at the end, so a failure part way through leaves the product marked as not
            ' fully loaded.
            fullyLoaded = True
            new_STOCK_CODE = STOCK_CODE
            new_DESCRIPTION = DESCRIPTION
        End Sub

        ''' <summary>
        ''' Fetches this product's own record by STOCK_CODE through the chosen handle and fills
        ''' every field from it. A code that is not in the accounts data throws
        ''' RecordFormatException and the instance is left unchanged.
        ''' </summary>
        Friend Sub loadFullData(sdoConnectionMode As ConnectionMode)
            Dim productRecord As Object = SageAccountsSession.GetHandle(CBool(sdoConnectionMode), False).GDP_SELECTION(L1_STOCK)
            ' Writing the key field before GOT_RECORD is how the record to fetch is chosen.
            productRecord.F_SELECTION.D_FIELD(Stock_code).F_FIELD = STOCK_CODE
            If productRecord.GOT_RECORD(False) Then
                Try
                    ' InvalidRecordException from the load is passed on, and any other failure
                    ' is logged and passed on, so a partly filled product is not returned, and
                    ' fullyLoaded is not set if the failure came before the end of the load.
                    loadFullDataFromSdoRecord(productRecord)
                Catch ex As InvalidRecordException
                    Throw
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, sX005_CannotGetDataFromSage + ex.Message, 0, 0, 0)
                    Throw
                End Try
            Else
                Throw New RecordExceptions.RecordFormatException(StringTable.GetString(-54313346) & STOCK_CODE & sX010_CouldNotBeFoundOnSage)
            End If
            productRecord = Nothing
        End Sub

        ''' <summary>
        ''' Walks every index row: each names a stock code and a 1-based record number in the stock
        ''' data file, and the matching data row is parsed for the running version. Rows that fail
        ''' to parse, contain character &amp;HFF, equal one string-table value, or point outside the
        ''' data file are skipped.
        ''' </summary>
        Private Shared Sub loadStockRecordByDirectFileAccess(sageVersion As Integer)
            '===============================================================================================================================================
            'Direct loading by reading Sage product code files.
            '===============================================================================================================================================
            Dim i As Integer
            Dim stockCodeString As String
            Dim indexRecordNumber As Integer
            Dim productList As New List(Of ProductCode)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, NI239_BeginningLoadOfStockCodesAsDirectFileAccess, 49003, 49, 0)
            ' Both files are read whole up front, so the index row and the data row are matched in
            ' memory and nothing is read per product.
            Dim indexStockDtaFileBytes As List(Of Byte()) = RecordFile.OpenRecords(StringTable.GetString(-54523575), Sage50FileLayout.Sage50AccountsDtaFile.STKINDEX, -1, -1)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, NI238_LoadedIndexDataFromSageStockCodeDtaFile, 49004, 49, 0)
            Dim stockDtaFileBytes As List(Of Byte()) = RecordFile.OpenRecords(INCLUDE_STOCK, Sage50FileLayout.Sage50AccountsDtaFile.STOCK, -1, -1)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, NI237_LoadedFileDataFromSageStockCodeDtaFile, 49005, 49, 0)
            Dim fileEnd As Integer = indexStockDtaFileBytes.Count - 1
            For i = 0 To fileEnd
                Dim stockIndexDataRow As Byte() = indexStockDtaFileBytes.Item(i)
                stockCodeString = Nothing
                Try
                    stockCodeString = getProductReferenceFromIndex(stockIndexDataRow)
                Catch
                    Continue For
                End Try
                If stockCodeString.Contains(Chr(&HFF)) Or stockCodeString.Equals(StringTable.GetString(-54524460)) Then Continue For
                indexRecordNumber = getProductDataFileRecordNumberFromIndex(stockIndexDataRow)
                ' With a 100-record data file, record numbers 0 and 101 are skipped and 100 reads
                ' list item 99.
                If indexRecordNumber < 1 Or indexRecordNumber > stockDtaFileBytes.Count() Then Continue For
                Dim stockDataRow As Byte() = stockDtaFileBytes.Item(indexRecordNumber - 1)
                Dim productCodeReturned As ProductCode = getProductFromDtaRecord(sageVersion, stockDataRow, stockCodeString, indexRecordNumber, False)
                productList.Add(productCodeReturned)
            Next

            ' Direct loading reads full records, so every product is marked fully loaded.
            setProductCodes(productList, True)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, NI236_SucessfulLoadAndSetOfStockCodesAsDirectFileAccess, 49007, 49, 0)
        End Sub

        ''' <summary>
        ''' Same layout loadProductIndex reads: 30 characters at offset 0, trimmed.
        ''' </summary>
        Friend Shared Function getProductReferenceFromIndex(indexRow As Byte()) As String
            Return Sage50FileLayout.ReadCp1252String(indexRow, 0, 30).Trim
        End Function

        ''' <summary>
        ''' The data-file record number is the Int32 at offset 31.
        ''' </summary>
        Friend Shared Function getProductDataFileRecordNumberFromIndex(indexRow As Byte()) As Integer
            Return Sage50FileLayout.ReadInt32(indexRow, 31)
        End Function

        ''' <summary>
        ''' The signature matches the delegate that loadBatchFromSageFile hands to LoadBatch, hence
        ''' the Object reference and SageDataObject result. A version outside 19 to 31 leaves the
        ''' result Nothing, and setting RecordNumber then throws NullReferenceException.
        ''' </summary>
        Friend Shared Function getProductFromDtaRecord(sageVersion As Integer,
                                                       dataFileRow As Byte(),
                                                       indexStockRef As Object,
                                                       dataFileRecordNumber As Integer,
                                                       isDataCacheLoad As Boolean) As SageDataObject
            Dim returnedProductCode As ProductCode = Nothing
            Select Case sageVersion
                Case 19 : returnedProductCode = LedgerRecordReader.BuildProductCode(dataFileRow, CType(indexStockRef, String))
                Case 20 : returnedProductCode = SageRecordParser.ReadProductCode(dataFileRow, CType(indexStockRef, String))
                Case 21 : returnedProductCode = SageRecordParser3.ParseProduct(dataFileRow, CType(indexStockRef, String))
                Case 22 : returnedProductCode = RecordParser.ParseProductCode(dataFileRow, CType(indexStockRef, String))
                Case 23 : returnedProductCode = SageRecordParser4.ParseProductCode(dataFileRow, CType(indexStockRef, String))
                Case 24 : returnedProductCode = RecordParsers.ParseProductCode(dataFileRow, CType(indexStockRef, String))
                Case 25 : returnedProductCode = SageRecordParser2.ParseProduct(dataFileRow, CType(indexStockRef, String))
                Case 26 : returnedProductCode = SageRecordReader.BuildProductCode(dataFileRow, CType(indexStockRef, String))
                Case 27 : returnedProductCode = SageRecordMapper.MapProduct(dataFileRow, CType(indexStockRef, String))
                Case 28 : returnedProductCode = RecordMapper.ReadProduct(dataFileRow, CType(indexStockRef, String))
                Case 29 : returnedProductCode = RecordLoader.LoadProduct(dataFileRow, CType(indexStockRef, String))
                Case 30 : returnedProductCode = SageRecordMapper2.ParseProduct(dataFileRow, CType(indexStockRef, String))
                Case 31 : returnedProductCode = RecordParser2.ParseProduct(dataFileRow, CType(indexStockRef, String))
            End Select
            returnedProductCode.RecordNumber = dataFileRecordNumber
            Return returnedProductCode
        End Function

        ''' <summary>
        ''' Builds the four special products only once. The wages, employer and PAYE tax codes come
        ''' from setup fields S1, S2 and S3; PAYE gets item type 2 and the others 1; prepay gets tax
        ''' code 0. All are marked fully loaded, so they are never fetched from the accounts data.
        ''' </summary>
        Private Shared Sub setupSpecialProductsList()
            If specialProducts Is Nothing Then
                specialProducts = New List(Of ProductCode)
                Dim wagesTaxCode As Short = SetupDataFunctions.SetupData.getSetupData(ConnectionMode.defaultConnection, False).S1_TAX_CODE
                specialProducts.Add(New ProductCode(activityCodeForWages, S040_DefaultDescriptionForWagesCharge, wagesTaxCode, 1, True))
                Dim employerTaxCode As Short = SetupDataFunctions.SetupData.getSetupData(ConnectionMode.defaultConnection, False).S2_TAX_CODE
                specialProducts.Add(New ProductCode(activityCodeForEmployer, S050_DefaultDescriptionForEmployerCharge, employerTaxCode, 1, True))
                Dim payeTaxCode As Short = SetupDataFunctions.SetupData.getSetupData(ConnectionMode.defaultConnection, False).S3_TAX_CODE
                specialProducts.Add(New ProductCode(activityCodeForPAYE, S042_PAYEprompt, payeTaxCode, 2, True))
                specialProducts.Add(New ProductCode(PrepayDummyProductCodeReference, PrepayDummyProductCodeDescription, 0, 1, True))
            End If
        End Sub

        ''' <summary>
        ''' Returns the shared list itself, not a copy.
        ''' </summary>
        Friend Shared Function getSpecialProductsList() As List(Of ProductCode)
            If specialProducts Is Nothing Then setupSpecialProductsList()
            Return specialProducts
        End Function

        Friend Shared Function getSpecialProductsListWithHash() As List(Of SageDataObjectWithHash)
            Dim listToPopulate As New List(Of SageDataObjectWithHash)
            For Each specialProduct As ProductCode In getSpecialProductsList()
                ' Each special product is wrapped with 0 as the second constructor argument.
                Dim productWithHash As New SageDataObjectWithHash(specialProduct, 0)
                listToPopulate.Add(productWithHash)
            Next
            Return listToPopulate
        End Function
#End Region
#Region "Handling of records"

        ''' <summary>
        ''' Loads the cache if needed and looks the code up exactly, specials included. A partly
        ''' loaded product is completed in place with loadFullData, so the cached instance stays
        ''' complete for later callers; an unknown code throws ReportGenerationException.
        ''' </summary>
        Friend Shared Function getProductInfoFromList(codeToFind As String) As ProductCode
            Dim product As ProductCode = Nothing
            If Not productCodeListLoaded Then loadProductCodes(ConnectionMode.defaultConnection, LoadingMode.sdo)
            If productCodesDictionaryIncludingSpecialProducts.TryGetValue(codeToFind, product) Then
                If Not product.fullyLoaded Then product.loadFullData(ConnectionMode.defaultConnection)
            Else
                Throw New ReportGenerationException(sC002_ProductCode & codeToFind & q078_NoMatchingCodeInList)
            End If
            Return product
        End Function

        ''' <summary>
        ''' Keeps products whose STOCK_CODE is in allowedProductCodes, matched case-sensitively by
        ''' List.Contains. Nothing for the allowed list gives an empty result, not every product.
        ''' </summary>
        Friend Shared Function restrictByAllowedList(allowedProductCodes As List(Of String),
                                                            includeSpecialProducts As Boolean,
                                                            productLoadingMode As LoadingMode,
                                                            includeInactive As Boolean) As List(Of ProductCode)
            Dim filteredList As List(Of ProductCode) = getProductCodes(ConnectionMode.defaultConnection, False, includeSpecialProducts, productLoadingMode, includeInactive)
            Dim restrictedList As New List(Of ProductCode)
            If allowedProductCodes IsNot Nothing Then
                For Each product As ProductCode In filteredList
                    If allowedProductCodes.Contains(product.STOCK_CODE) Then
                        If includeInactive Then
                            restrictedList.Add(product)
                        Else
                            ' getProductCodes has already applied the active filter when
                            ' includeInactive is False, so this check leaves that list unchanged.
                            If product.INACTIVE_FLAG = 0 Then restrictedList.Add(product)
                        End If
                    End If
                Next
            End If
            Return restrictedList
        End Function

        ''' <summary>
        ''' Works without the cache being loaded, since it only checks the fixed list of four codes.
        ''' </summary>
        Friend Shared Function isSpecialProduct(stockCode As String) As Boolean
            Return specialProductCodesList.Contains(stockCode)
        End Function

        ''' <summary>
        ''' Fills category, department, both nominal codes, tax code and unit of sale for a new
        ''' product from setup data; no other field is changed.
        ''' </summary>
        Friend Sub setDefaults()
            STOCK_CAT = SetupDataFunctions.SetupData.getSetupData(ConnectionMode.defaultConnection, False).STOCK_CATEGORY
            DEPT_NUMBER = SetupDataFunctions.SetupData.getSetupData(ConnectionMode.defaultConnection, False).STOCK_DEPARTMENT
            NOMINAL_CODE = SetupDataFunctions.SetupData.getSetupData(ConnectionMode.defaultConnection, False).STOCK_NOMINAL
            PURCHASE_NOMINAL_CODE = SetupDataFunctions.SetupData.getSetupData(ConnectionMode.defaultConnection, False).STOCK_PURCHASE_NOMINAL
            TAX_CODE = SetupDataFunctions.SetupData.getSetupData(ConnectionMode.defaultConnection, False).STOCK_TAXCODE
            UNIT_OF_SALE = SetupDataFunctions.SetupData.getSetupData(ConnectionMode.defaultConnection, False).STOCK_UNITS
        End Sub

        Friend Sub setComponent(componentIndex As Integer,
                                component As BomComponent)
            ' Adds or replaces at the given position; updateProductRecordValues expects positions
            ' 1 to Count with no gaps.
            If components Is Nothing Then components = New Dictionary(Of Integer, BomComponent)
            components(componentIndex) = component
        End Sub

        ''' <summary>
        ''' GST_FROM_BLANK starts a new record, and updateProductRecordValues writes the fields,
        ''' saves them and sets RecordNumber. The product then joins the cache, which does nothing
        ''' if the cache has not been loaded.
        ''' </summary>
        Friend Sub createProductRecordInSage()
            Dim productRecord As Object = SageAccountsSession.GetHandle(False, False).GDP_INSERT(L1_STOCK)
            If productRecord.GST_FROM_BLANK Then
                updateProductRecordValues(productRecord)
            Else
                Throw New InvalidRecordException(X040_FailedToCreateStockCodeRecord)
            End If
            addProductToList(Me)
            SystemHelpers.ReleaseComObject(productRecord)
            productRecord = Nothing
        End Sub

        ''' <summary>
        ''' Finds the existing record by STOCK_CODE and locks it for edit before writing. Not found
        ''' and not editable throw InvalidRecordException with different messages; the cache is left
        ''' unchanged.
        ''' </summary>
        Friend Sub updateProductRecordInSage()
            Dim productRecord As Object = SageAccountsSession.GetHandle(False, False).GDP_UPDATE(L1_STOCK)
            productRecord.F_SELECTION.D_FIELD(Stock_code).F_FIELD = STOCK_CODE
            If productRecord.GOT_RECORD(False) Then
                If productRecord.GST_FOR_EDIT() Then
                    updateProductRecordValues(productRecord)
                Else
                    Throw New InvalidRecordException(X041_ProductCodeRecord & STOCK_CODE & X067_CouldNotBeSelectedForEdit)
                End If
            Else
                Throw New InvalidRecordException(StringTable.GetString(-54525085) & STOCK_CODE & X067_CouldNotBeSelectedForEdit)
            End If
            SystemHelpers.ReleaseComObject(productRecord)
            productRecord = Nothing
        End Sub

        ''' <summary>
        ''' Renames stock codes in the raw stock data file. For each record, every ColumnUpdate's
        ''' original value is compared with the record's own code and with up to 50 component code
        ''' slots; each match is overwritten with the new value padded to 30, and only changed
        ''' records are written back.
        ''' </summary>
        Friend Shared Sub updateProductCodesFileByDirectFileAccess(columnUpdates As List(Of ColumnUpdate))
            Dim n As Integer
            Dim j As Integer
            Dim thisColumnUpdate As ColumnUpdate
            Dim assy As String
            ' The data directory is built from a setting plus V10_DefaultPath, not from
            ' RecordFile.GetDataDirectory as loadProductIndex uses.
            Dim dataFilePath As String = AdvantageCommonCode.Settings.getValue(x072_NeedsToContainAnywhereInPath) + V10_DefaultPath
            Dim dtaFileInfo As New RecordFile(dataFilePath + INCLUDE_STOCK, Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.STOCK))
            Dim commitAfterNumberOfRecords As Boolean
            Dim allDataFileByteArrays As List(Of Byte()) = dtaFileInfo.ReadRecords(-1, -1)
            ' Both offsets come from the layout registered under the same string-table name, one
            ' for the Stock_code field and one for the Disc_code_A field.
            Dim stockCodeAtOffset As Integer = Sage50FileLayout.GetFieldSize(StringTable.GetString(-54443580), ProductFunctions.Stock_code)
            Dim discountTableStockCodeStringAtOffset As Integer = Sage50FileLayout.GetFieldSize(StringTable.GetString(-54443580), Disc_code_A)
            Dim thisFileInfoStockCodeString As String
            Dim discountTableStockCodeString As String
            For n = 0 To allDataFileByteArrays.Count - 1
                'Go through every record in the file, comparing each for the current stock code.
                Dim dataFileByteArrayRow As Byte() = allDataFileByteArrays.Item(n)
                thisFileInfoStockCodeString = Sage50FileLayout.ReadCp1252String(dataFileByteArrayRow, stockCodeAtOffset, 30)
                commitAfterNumberOfRecords = False
                For Each thisColumnUpdate In columnUpdates
                    ' Both sides are padded to 30 so "ABC" matches "ABC" followed by spaces; a
                    ' value longer than 30 keeps its length and never matches a 30-character
                    ' field.
                    discountTableStockCodeString = thisColumnUpdate.originalValue().PadRight(30)
                    If thisFileInfoStockCodeString.PadRight(30) = discountTableStockCodeString Then
                        Sage50FileLayout.WriteFixedString(dataFileByteArrayRow,
                                         thisColumnUpdate.newValue().PadRight(30),
                                         stockCodeAtOffset,
                                         30)
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, G043_StockCodeUpdateOriginalNew & n.ToString & X034_ComputedRecord & thisFileInfoStockCodeString.Trim & V160_ToNewStockCode & thisColumnUpdate.newValue().Trim & X035_Found, 0, 0, 0)
                        commitAfterNumberOfRecords = True
                    End If
                    ' Component slots are 31 bytes apart, so slot 2 starts at base plus 62. An
                    ' empty slot ends the scan, and setting j to 50 makes Next step it to 51 and
                    ' leave the loop, so only the first matching slot per update is replaced.
                    For j = 0 To 49
                        assy = Sage50FileLayout.ReadCp1252String(dataFileByteArrayRow, discountTableStockCodeStringAtOffset + ((j * 31)), 30)
                        If assy.Trim = String.Empty Then
                            j = 50
                        ElseIf assy.PadRight(30) = discountTableStockCodeString Then
                            Sage50FileLayout.WriteFixedString(dataFileByteArrayRow,
                                             thisColumnUpdate.newValue().PadRight(30),
                                             discountTableStockCodeStringAtOffset + (j * 31),
                                             30)
                            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, G042_StockCodeAssembleComponentOriginal & thisFileInfoStockCodeString.Trim & StringTable.GetString(-54524961) & (j + 1).ToString & StringTable.GetString(-54524988) & assy.Trim & V160_ToNewStockCode & thisColumnUpdate.newValue().Trim & X035_Found, 0, 0, 0)
                            commitAfterNumberOfRecords = True
                            j = 50
                        End If
                    Next
                Next
                ' The list index starts at 0, so n + 1 is the record position handed to
                ' WriteRecord.
                If commitAfterNumberOfRecords Then
                    dtaFileInfo._isLoaded = False
                    dtaFileInfo.WriteRecord(dataFileByteArrayRow, n + 1, RecordFile.DataFileWriteMode.Overwrite)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Edits the record when it exists and creates it from blank when it does not; either way
        ''' updateProductRecordValues writes and saves. Unlike createProductRecordInSage, the cache
        ''' is not touched.
        ''' </summary>
        Friend Sub updateProductRecordInSageCreatingIfNotPresent()
            Dim productRecord As Object = SageAccountsSession.GetHandle(False, False).GDP_UPDATE(L1_STOCK)
            productRecord.F_SELECTION.D_FIELD(Stock_code).F_FIELD = STOCK_CODE
            If productRecord.GOT_RECORD(False) Then
                If productRecord.GST_FOR_EDIT() Then
                    updateProductRecordValues(productRecord)
                Else
                    Throw New InvalidRecordException(X041_ProductCodeRecord & STOCK_CODE & X067_CouldNotBeSelectedForEdit)
                End If
            ElseIf productRecord.GST_FROM_BLANK() Then
                updateProductRecordValues(productRecord)
            Else
                Throw New InvalidRecordException(G052_ProductCodeRecord & STOCK_CODE & G053_RecordUpdateWriteBlankFailed)
            End If
            SystemHelpers.ReleaseComObject(productRecord)
            productRecord = Nothing
        End Sub

        ''' <summary>
        ''' Passes the name through removeCharacters with vbTab, upper-cases it and cuts it to 30.
        ''' While the code is taken, a number is appended and the base shortened so the total stays
        ''' 30: "WIDGET" taken tries "WIDGET0", then "WIDGET1"; a 30-character base tries its first
        ''' 29 plus "0", and at i = 10 its first 28 plus "10".
        ''' </summary>
        Friend Shared Function generateUniqueStockCodeFromName(productName As String) As String
            Dim stockCodeCreated As String = productName.removeCharacters(vbTab).ToUpper
            Dim stockCode As String = stockCodeCreated.Substring(0, Math.Min(30, stockCodeCreated.Length))
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, V136_TryingStock + stockCode + X035_Found, 29520, 29, 0)

            ' The candidate made on the last pass, i = 999, is only checked by the test after the
            ' loop.
            For i As Integer = 0 To 999 ' 1000 feels unlikely, even a lot of similarly-named products is still unlikely to need more than, say, 5 iterations
                If Not productListContainsProductCode(stockCode) Then Exit For
                stockCode = stockCodeCreated.Substring(0, Math.Min(30 - i.ToString.Length, stockCodeCreated.Length)) + i.ToString
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, V136_TryingStock + stockCode + X035_Found, 29522, 29, 0)
            Next

            ' Special codes count as taken too, since productListContainsProductCode checks the
            ' dictionary that includes them.
            If productListContainsProductCode(stockCode) Then Throw New RecoverableException(F990_UniqueStockCodeCouldNotBeGenerated)
            Return stockCode
        End Function

        ' For updating tally data
        Friend Sub updateQuantityField(fieldToUpdate As String, quantityOnOrderDifference As Decimal)
            ' Adds the difference, which may be negative, to the named field of the stored record,
            ' not to this instance's quantity properties, which keep their loaded values. A field
            ' holding 5 with a difference of -2 is saved as 3.
            Dim productRecord As Object = SageAccountsSession.GetHandle(False, False).GDP_UPDATE(L1_STOCK)
            Dim recordObject As Object = productRecord.F_SELECTION
            recordObject.D_FIELD(Stock_code).F_FIELD = STOCK_CODE
            If productRecord.GOT_RECORD(False) Then
                If productRecord.GST_FOR_EDIT() Then
                    ' The late-bound += reads the field's current value and writes back the sum in
                    ' the edit buffer before GST_UPDATE saves it.
                    recordObject.D_FIELD(fieldToUpdate).F_FIELD += quantityOnOrderDifference
                    If Not productRecord.GST_UPDATE() Then Throw New InvalidRecordException(B429_FailedToSaveLevy)
                Else
                    Throw New InvalidRecordException(B341_UnableToPreUpdateLevy)
                End If
            Else
                Throw New InvalidRecordException(StringTable.GetString(-54525638))
            End If
            SystemHelpers.ReleaseComObject(recordObject)
            SystemHelpers.ReleaseComObject(productRecord)
            productRecord = Nothing
        End Sub

        ''' <summary>
        ''' Writes this instance's fields into the record's edit buffer, saves with GST_UPDATE and
        ''' reads back the record number. CUSTOM_2, CUSTOM_3 and the quantity fields are not written
        ''' here.
        ''' </summary>
        Private Sub updateProductRecordValues(ByRef productRecordToUpdate As Object)
            Dim recordObject As Object = productRecordToUpdate.F_SELECTION

            recordObject.D_FIELD(Stock_code).F_FIELD = STOCK_CODE
            recordObject.D_FIELD(Assembly_level).F_FIELD = ASSEMBLY_LEVEL
            recordObject.D_FIELD(Dept_Number).F_FIELD = DEPT_NUMBER
            recordObject.D_FIELD(Description).F_FIELD = DESCRIPTION
            recordObject.D_FIELD(Item_type).F_FIELD = ITEM_TYPE
            recordObject.D_FIELD(Link_level).F_FIELD = LINK_LEVEL
            recordObject.D_FIELD(Last_purchase_price).F_FIELD = LAST_PURCHASE_PRICE
            recordObject.D_FIELD(Location).F_FIELD = LOCATION
            recordObject.D_FIELD(Nominal_Code).F_FIELD = NOMINAL_CODE
            recordObject.D_FIELD(Purchase_link).F_FIELD = PURCHASE_NOMINAL_CODE
            recordObject.D_FIELD(Purchase_ref).F_FIELD = PURCHASE_REF
            recordObject.D_FIELD(Sales_price).F_FIELD = SALES_PRICE
            recordObject.D_FIELD(Stock_cat).F_FIELD = STOCK_CAT
            recordObject.D_FIELD(Supplier_quant_1).F_FIELD = SUPPLIER_PART_NUMBER
            recordObject.D_FIELD(Tax_code).F_FIELD = TAX_CODE
            recordObject.D_FIELD(Unit_of_sale).F_FIELD = UNIT_OF_SALE
            recordObject.D_FIELD(Custom1).F_FIELD = CUSTOM_1

            If discountTables IsNot Nothing Then
                Dim tableNumber As Integer
                Dim breakNumber As Integer
                For tableNumber = 1 To 5 ' A-E (every table assumed present)
                    Dim alphaCode As String = Chr(64 + tableNumber)
                    For breakNumber = 1 To 10 ' 1 to 10 break levels
                        recordObject.D_FIELD(Disc_level & alphaCode & sqb & breakNumber & rsb).F_FIELD = discountTables.Item(tableNumber - 1).discountBreaks.Item(breakNumber - 1).quantity
                        recordObject.D_FIELD(Disc_level & alphaCode & sqb & breakNumber & StringTable.GetString(-54524622)).F_FIELD = discountTables.Item(tableNumber - 1).discountBreaks.Item(breakNumber - 1).rate
                    Next
                Next
            End If

            If components IsNot Nothing Then
                Dim j As Integer
                Dim k As Integer
                ' Each position 1 to Count is read from components by key, so a gap makes Item
                ' throw KeyNotFoundException.
                For j = 1 To components.Count
                    recordObject.D_FIELD(Part_of_bom & CStr(j)).F_FIELD = components.Item(j).componentCode
                    recordObject.D_FIELD(Part_qty & CStr(j)).F_FIELD = components.Item(j).quantity
                Next
                ' Slots after the last component are blanked with quantity 0, so components
                ' removed in memory also disappear from the record: three components clear slots 4
                ' to 50.
                For k = components.Count + 1 To 50
                    recordObject.D_FIELD(Part_of_bom & CStr(k)).F_FIELD = String.Empty
                    recordObject.D_FIELD(Part_qty & CStr(k)).F_FIELD = 0
                Next
            End If
            ' RecordNumber is read back only after a successful save, which gives a newly created
            ' record its number.
            If Not productRecordToUpdate.GST_UPDATE() Then Throw New InvalidRecordException(B429_FailedToSaveLevy)
            RecordNumber = productRecordToUpdate.GOT_RECORD_NO
            SystemHelpers.ReleaseComObject(recordObject)
        End Sub

        ''' <summary>
        ''' Writes a smaller set of fields than updateProductRecordValues: it includes CUSTOM_2 and
        ''' CUSTOM_3 but leaves out item type, assembly and link levels, purchase reference, sales
        ''' price, discount tables and components.
        ''' </summary>
        Private Sub updateDralaNixProductRecordValues(ByRef productRecordToUpdate As Object)
            productRecordToUpdate.F_SELECTION.D_FIELD(Stock_code).F_FIELD = STOCK_CODE
            productRecordToUpdate.F_SELECTION.D_FIELD(Dept_Number).F_FIELD = DEPT_NUMBER
            productRecordToUpdate.F_SELECTION.D_FIELD(Description).F_FIELD = DESCRIPTION
            productRecordToUpdate.F_SELECTION.D_FIELD(Last_purchase_price).F_FIELD = LAST_PURCHASE_PRICE
            productRecordToUpdate.F_SELECTION.D_FIELD(Location).F_FIELD = LOCATION
            productRecordToUpdate.F_SELECTION.D_FIELD(Nominal_Code).F_FIELD = NOMINAL_CODE
            productRecordToUpdate.F_SELECTION.D_FIELD(Purchase_link).F_FIELD = PURCHASE_NOMINAL_CODE
            productRecordToUpdate.F_SELECTION.D_FIELD(Stock_cat).F_FIELD = STOCK_CAT
            productRecordToUpdate.F_SELECTION.D_FIELD(Supplier_quant_1).F_FIELD = SUPPLIER_PART_NUMBER
            productRecordToUpdate.F_SELECTION.D_FIELD(Tax_code).F_FIELD = TAX_CODE
            productRecordToUpdate.F_SELECTION.D_FIELD(Unit_of_sale).F_FIELD = UNIT_OF_SALE
            productRecordToUpdate.F_SELECTION.D_FIELD(Custom1).F_FIELD = CUSTOM_1
            productRecordToUpdate.F_SELECTION.D_FIELD(Custom2).F_FIELD = CUSTOM_2
            productRecordToUpdate.F_SELECTION.D_FIELD(Custom3).F_FIELD = CUSTOM_3
            If Not productRecordToUpdate.GST_UPDATE() Then Throw New InvalidRecordException(B429_FailedToSaveLevy)
            RecordNumber = productRecordToUpdate.GOT_RECORD_NO
        End Sub

        ''' <summary>
        ''' Sums LAST_PURCHASE_PRICE times quantity over the direct components only, without costing
        ''' sub-assemblies from their own parts: 2 at 1.50 and 1 at 4.00 give 7.00. The total is
        ''' stored in calculatedCostPrice and returned as text with A003_DiscountTableCode as the
        ''' format string; a non-BOM returns W217_na.
        ''' </summary>
        Public Function calculateBomCostPrice() As String
            calculateBomCostPrice = String.Empty
            If isBom Then
                If components.Count > 0 Then
                    Dim totalRate As Decimal = 0
                    Dim lineRate As Decimal
                    For Each component As BomComponent In components.Values
                        ' An unknown component code throws ReportGenerationException from
                        ' getProductInfoFromList, and that product is fully loaded if it was not
                        ' already.
                        lineRate = getProductInfoFromList(component.componentCode).LAST_PURCHASE_PRICE * component.quantity
                        totalRate += lineRate
                    Next
                    calculatedCostPrice = totalRate
                    calculateBomCostPrice = totalRate.ToString(A003_DiscountTableCode)
                Else
                    Throw New RecoverableException(N478_AssemblyCodeError & STOCK_CODE & X088_DoesNotHaveComponents)
                End If
            Else
                calculateBomCostPrice = W217_na
            End If
        End Function

        ''' <summary>
        ''' For each non-service component, free stock is in stock minus allocated, plus whatever
        ''' that component could itself be assembled from when it is a BOM, divided by the per-unit
        ''' quantity and floored at zero; the smallest result wins. Needing 2 each with 7 free gives
        ''' 3, and needing 1 with 10 free gives 10, so 3.
        ''' </summary>
        Public Function calculateMaxAssemble() As Integer
            If components.Count > 0 Then
                ' Service components set no limit, so a BOM made only of services returns
                ' Integer.MaxValue.
                Dim amountThatCouldBeAssembled As Integer = Integer.MaxValue
                For Each component As BomComponent In components.Values
                    Dim componentProduct As ProductCode = getProductInfoFromList(component.componentCode)
                    If Not componentProduct.isServiceProduct Then
                        Dim amountHeldAllowingForAllocations As Decimal = componentProduct.QTY_IN_STOCK - componentProduct.QTY_ALLOCATED
                        If componentProduct.isBom Then amountHeldAllowingForAllocations += componentProduct.calculateMaxAssemble()
                        Dim maxAssembleForComponent As Integer = Math.Max(0, Math.Floor(amountHeldAllowingForAllocations / component.quantity))
                        amountThatCouldBeAssembled = Math.Min(amountThatCouldBeAssembled, maxAssembleForComponent)
                    End If
                Next
                maxAssemble = amountThatCouldBeAssembled
                Return maxAssemble
            Else
                Throw New ApplicationException(StringTable.GetString(-54525509) & STOCK_CODE & X088_DoesNotHaveComponents)
            End If
        End Function

        ''' <summary>
        ''' Uses the per-unit quantity of each component times quantityToAssemble, first assembling
        ''' only the shortfall of any BOM component without enough free stock, then writes one usage
        ''' movement per component and one assembled movement for this product. A non-BOM component
        ''' short of stock is still used, so its QTY_IN_STOCK can fall below zero.
        ''' </summary>
        Friend Function assemble(quantityToAssemble As Integer,
                                 reference As String,
                                 transferDate As Date) As String
            Dim componentQty As Decimal
            Dim assemblyNarrative As New StringBuilder("Quantity " & CStr(quantityToAssemble) & " assembled from " & STOCK_CODE & vbCrLf)
            Dim narrative As String
            Dim component As BomComponent
            Dim didChildAssemblies As Boolean = False

            ' Narrative is the code, a tab, the description and N477_FromAssemble, capped at 60
            ' characters for the stock movements.
            narrative = STOCK_CODE & vbTab & DESCRIPTION & N477_FromAssemble
            If narrative.Length > 60 Then narrative = narrative.Substring(0, 60)

            For Each component In components.Values
                ' An empty component code ends the walk; later components are not used.
                If component.componentCode = String.Empty Then
                    Exit For
                End If
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, L467_AboutToAssembleFromComponent + component.componentCode, 0, 0, 0)
                ' Three assemblies needing 2.5 each use 7.5.
                componentQty = component.quantity * CDec(quantityToAssemble)
                Dim componentProduct As ProductCode = getProductInfoFromList(component.componentCode)
                If componentProduct.QTY_IN_STOCK - componentProduct.QTY_ALLOCATED < componentQty Then
                    'This must include assemble of child assemblies for not only this one but the chain.
                    If componentProduct.isBom Then
                        If Not didChildAssemblies Then
                            assemblyNarrative.Append(ControlChars.Lf)
                            didChildAssemblies = True
                        End If
                        ' Only the shortfall is built, not the whole requirement. Needing 10
                        ' with 12 in stock and 5 allocated leaves 7 free, so 3 are built. The
                        ' shortfall is rounded up, so a shortfall of 2.5 becomes 3.
                        Dim quantityRequired As Integer = CInt(Math.Ceiling(componentQty - (componentProduct.QTY_IN_STOCK - componentProduct.QTY_ALLOCATED)))
                        Dim parentNarrative As String = StringTable.GetString(-54525891) & CStr(quantityRequired) & StringTable.GetString(-54525913) & componentProduct.STOCK_CODE
                        assemblyNarrative.Append(parentNarrative + vbCrLf)
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, parentNarrative, 0, 0, 0)
                        ' The child is the cached instance returned by getProductInfoFromList, so
                        ' its own assemble raises its QTY_IN_STOCK before the usage below
                        ' subtracts from the same object; its narrative is appended to this one.
                        assemblyNarrative.Append(componentProduct.assemble(quantityRequired, reference, transferDate))
                    End If
                End If
                ' Changes the cached product in memory; WriteStockUpdate records the movement at
                ' the component's last purchase price.
                componentProduct.QTY_IN_STOCK -= CDec(componentQty)
                StockUpdateFunctions.WriteStockUpdate(componentProduct, componentQty, reference, narrative, transferDate, StockMovementType.assembleUsedTo, componentProduct.LAST_PURCHASE_PRICE, 0, 0)
            Next component

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, L457_AboutToAssembleToRawComponent + STOCK_CODE, 0, 0, 0)

            ' This product's movement is written before its in-memory stock rises by the assembled
            ' quantity.
            StockUpdateFunctions.WriteStockUpdate(Me, quantityToAssemble, reference, "From assembled", transferDate, StockMovementType.assemblePartTo, LAST_PURCHASE_PRICE, 0, 0)
            QTY_IN_STOCK += quantityToAssemble
            Return assemblyNarrative.ToString
        End Function

#End Region
#Region "IEqualityComparer(Of ProductCode)"

        ''' <summary>
        ''' Compares STOCK_CODE with String.Equals, which is ordinal and case-sensitive, so "abc"
        ''' and "ABC" differ; a Nothing code on x throws.
        ''' </summary>
        Public Function Equals(ByVal x As ProductCode, ByVal y As ProductCode) As Boolean Implements IEqualityComparer(Of ProductCode).Equals
            If x.STOCK_CODE.Equals(y.STOCK_CODE) Then
                Return True
            Else
                Return False
            End If
        End Function

#End Region

#Region "Flattening into display formats"

        ''' <summary>
        ''' Code, then the supplier part number between its prefix and suffix when present, then a
        ''' tab and the description.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim p As New StringBuilder(STOCK_CODE)
            If Not String.IsNullOrEmpty(SUPPLIER_PART_NUMBER) Then p.Append(S068_SupplierPartNumberPrefix + SUPPLIER_PART_NUMBER + S069_SupplierPartNumberSuffix)
            p.Append(vbTab + DESCRIPTION)
            Return p.ToString()
        End Function
        Public Overrides Function toCode() As String
            Return STOCK_CODE
        End Function

#End Region

        ''' <summary>
        ''' Hands the index and data file names and types, plus the same index readers and record
        ''' builder the direct loader uses, to SageDataObject.LoadBatch, starting from
        ''' nextRecordNumberToLoad; Nothing fills the third function slot.
        ''' </summary>
        Friend Shared Function loadBatchFromSageFile(nextRecordNumberToLoad As Integer) As SageDataBatch
            Return SageDataObject.LoadBatch(nextRecordNumberToLoad,
                                            INDEX_FILE_NAME,
                                            INDEX_FILE_TYPE,
                                            DATA_FILE_NAME,
                                            DATA_FILE_TYPE,
                                            AddressOf getProductReferenceFromIndex,
                                            AddressOf getProductDataFileRecordNumberFromIndex,
                                            Nothing,
                                            AddressOf getProductFromDtaRecord)
        End Function
    End Class 'End of ProductCode class.

    Partial Public NotInheritable Class CacheState
        Private _key As String
        Private _text As String
        Private _isSet As Boolean
        Private _amounts As Dictionary(Of String, Decimal)

        ''' <summary>
        ''' Calls SetState three times in order, with False, with a Nothing typed as the dictionary,
        ''' and with a new empty dictionary; each call's overload is chosen by the argument's type.
        ''' </summary>
        Friend Sub New()
            SetState(False)
            SetState(CType(Nothing, Dictionary(Of String, Decimal)))
            SetState(New Dictionary(Of String, Decimal))
        End Sub
    End Class

    ''' <summary>
    ''' Used by Distinct in setProductCodes: equality is ordinal and case-sensitive on STOCK_CODE
    ''' and the hash comes from the same string, so "abc" and "ABC" are kept as two products.
    ''' </summary>
    Public NotInheritable Class ProductCodeComparer
        Implements IEqualityComparer(Of ProductCode)

        Public Overloads Function Equals(x As ProductCode, y As ProductCode) As Boolean Implements IEqualityComparer(Of ProductCode).Equals
            If x.STOCK_CODE.Equals(y.STOCK_CODE) Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Overloads Function GetHashCode(product As ProductCode) As Integer Implements IEqualityComparer(Of ProductCode).GetHashCode
            Return product.STOCK_CODE.GetHashCode
        End Function
    End Class

    ''' <summary>
    ''' One part of a bill of materials: the component's stock code and how many are used per unit
    ''' of the parent, which assemble and calculateMaxAssemble multiply or divide by.
    ''' </summary>
    <Serializable()>
    <Obfuscation(Feature:="renaming", [ApplyToMembers]:=True, Exclude:=True, StripAfterObfuscation:=False)>
    Public Class BomComponent
        Public Sub New()
        End Sub

        Public Sub New(componentCode As String,
                       quantity As Decimal)
            Me.componentCode = componentCode
            Me.quantity = quantity
        End Sub

        Public Property componentCode As String
        Public Property quantity As Decimal
    End Class 'component code for BOM

    ''' <summary>
    ''' The parameterless constructor leaves discountBreaks Nothing; the tableCode constructor
    ''' creates ten breaks numbered 1 to 10 with zero quantity and rate.
    ''' </summary>
    <Serializable()>
    <Obfuscation(Feature:="renaming", [ApplyToMembers]:=True, Exclude:=True, StripAfterObfuscation:=False)>
    Public Class DiscountTable
        Public Sub New()
        End Sub

        Public Sub New(tableCode As String)
            Me.tableCode = tableCode
            discountBreaks = New List(Of DiscountBreak)
            For i As Integer = 1 To 10
                discountBreaks.Add(New DiscountBreak(CShort(i)))
            Next
        End Sub

        Public Property tableCode As String
        Public Property discountBreaks As List(Of DiscountBreak) = Nothing
    End Class 'discount table for product codes

    ''' <summary>
    ''' One break: quantity is the threshold and rate the discount; getDiscountPercentage ignores a
    ''' break whose quantity is zero.
    ''' </summary>
    <Serializable()>
    <Obfuscation(Feature:="renaming", [ApplyToMembers]:=True, Exclude:=True, StripAfterObfuscation:=False)>
    Public Class DiscountBreak
        Public Sub New()
            ' Do nothing
        End Sub

        Public Sub New(breakLevel As Short)
            Me.breakLevel = breakLevel
        End Sub

        Public Property breakLevel As Short
        Public Property quantity As Decimal
        Public Property rate As Decimal
    End Class 'breaklevel within discount table
End Module
