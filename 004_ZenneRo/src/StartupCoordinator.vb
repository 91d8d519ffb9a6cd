' Starts the service for one company and defines the request, discount and message types it uses.
' Initialize must run first: it builds the shared Globals components, each named from the current
' company id plus a fixed suffix. When operation 96 is licensed, it uses a named system mutex: the
' company 0 instance creates it, and every other company blocks until it exists. Depending on
' other licensed operations, it then creates the Importer, the database and its tables, and
' records each table key in Globals.Warnings for later HasTable checks. Shutdown, reached through
' GetInstance, closes the Importer and five of the components Initialize built, then releases the
' mutex. ErrorMessageBuilder turns a list of text and key pairs into one message string.
Imports System.IO
Imports System.Text
Imports System.Threading
Imports AdvantageCommonCode
Imports AdvantageCommonCode.Licencing
Imports AdvantageCommonCode.TransportClasses
Imports AnyBase

Friend NotInheritable Class StartupCoordinator

    Friend Company As ZenneRo.Company = Nothing
    ''' <summary>
    ''' ThreadStatic gives each thread its own company id, starting at 0, so SetThreadContext on one
    ''' thread does not change what GetThreadContext returns on another.
    ''' </summary>
    <ThreadStatic>
    Private Shared _currentCompanyId As Integer = 0
    ''' <summary>
    ''' Single instance created by Initialize and handed out by GetInstance; it stays Nothing until
    ''' Initialize runs.
    ''' </summary>
    Private Shared _orchestrator As StartupCoordinator = Nothing
    ''' <summary>
    ''' Set only on the company 0 path of Initialize; other companies leave it Nothing and only
    ''' check that a mutex with the same name exists.
    ''' </summary>
    Private Shared serviceMutex As Mutex = Nothing

    ''' <summary>
    ''' Stores the holder's index as this thread's company id; this overload and the Integer one end
    ''' in the same state.
    ''' </summary>
    Friend Shared Sub SetThreadContext(context As IndexHolder)
        _currentCompanyId = context.GetIndex()
    End Sub

    Friend Shared Sub SetThreadContext(companyId As Integer)
        _currentCompanyId = companyId
    End Sub

    ''' <summary>
    ''' Wraps the current thread's id in a new IndexHolder on each call, so a thread that never
    ''' called SetThreadContext gets a holder built from 0.
    ''' </summary>
    Friend Shared Function GetThreadContext() As IndexHolder
        Return New IndexHolder(_currentCompanyId)
    End Function

    ''' <summary>
    ''' Globals.CurrentCompany must already be set, because every component name is built from its
    ''' id. For a company id of 12, each name is 12 followed by that component's suffix string, so
    ''' each company gets its own set of names.
    ''' </summary>
    Friend Shared Sub Initialize()
        _orchestrator = New StartupCoordinator

        Globals.Gateway = New SchemaUpgradeScript(Globals.CurrentCompany.GetId() & StringTable.GetString(-54434443))
        Globals.UserSession = New CreditControllerSetup(Globals.CurrentCompany.GetId() & StringTable.GetString(-54434459))
        Globals.Reporting = New DatabaseUpgrade(Globals.CurrentCompany.GetId() & StringTable.GetString(-54434477))
        Globals.Database = New SageDataCache2(Globals.CurrentCompany.GetId() & StringTable.GetString(-54434496))
        Globals.Exporter = New DatabaseSetup(Globals.CurrentCompany.GetId() & StringTable.GetString(-54434381))
        Globals.PrimaryStore = New ImportSetupTask(Globals.CurrentCompany.GetId() & StringTable.GetString(-54434399))
        Globals.SecondaryStore = New ExportTask(Globals.CurrentCompany.GetId() & StringTable.GetString(-54434414))

        ' The licence is checked for Nothing before use; without a licence, or without operation
        ' 96, neither the mutex nor the ServiceLogger is set up.
        If Licence.getLicence() IsNot Nothing AndAlso Licence.getLicence().isOperationLicensed(Operation.getOperationById(CType(96, OperationId))) Then

            ' Company 0 creates the named mutex; any other company blocks in WaitForMutex until
            ' the company 0 instance has created it, so company 0 must start for the others to
            ' proceed.
            If Globals.CurrentCompany.GetId() = 0 Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.INFORMATION, StringTable.GetString(-54434311), 19995, 0, 0)
                ' The ServiceLogger is created only on the company 0 path, so Initialize leaves
                ' Globals.Logger unset for other companies.
                Globals.Logger = New ServiceLogger(StringTable.GetString(-54434342))
                ActivateMutex()
            Else
                WaitForMutex()
            End If
        End If

        ' The Importer exists only when the Exporter reports notifications enabled, which is why
        ' Exporter must be built above first. A FileNotFoundException from its constructor
        ' propagates out of Initialize, so the database steps below do not run.
        If Globals.Exporter.IsNotificationEnabled() Then
            Try
                Globals.Importer = New AdvantageRepository()
            Catch ex As FileNotFoundException
                Throw
            End Try
        End If

        ' Any exception from database setup is logged as critical and swallowed, so Initialize
        ' still completes without the database.
        If Licence.getLicence() IsNot Nothing AndAlso Licence.getLicence().isOperationLicensed(Operation.getOperationById(CType(106, OperationId))) Then

            Try
                InitializeDatabase()
            Catch e As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.CRITICAL, StringTable.GetString(-54434368) & e.ToString, 19997, 0, 0)
            End Try

        End If
    End Sub

    Private Shared Sub InitializeDatabase()
        ' Five settings values feed the connection detail, the second read as a number; the last
        ' constructor argument is passed as Nothing.
        Dim connectionDetail As SqlServerConnectionDetail = New SqlServerConnectionDetail(Settings.getValue(StringTable.GetString(-54361221)), Settings.getNumericValue(StringTable.GetString(-54361262)), Settings.getValue(StringTable.GetString(-54361165)), Settings.getValue(StringTable.GetString(-54361204)), Settings.getValue(StringTable.GetString(-54361115)), Nothing)

        Dim db As GenericCrud = New GenericCrud(connectionDetail)
        ' The database is created only when it is missing, so repeated starts reuse an existing
        ' one.
        If Not db.database.databaseExists() Then
            db.database.createDatabase()
        End If
        ' This is reached only after Initialize found a non-Nothing licence, so getLicence is not
        ' checked for Nothing here. Tables are created only when operation 107 is licensed, and
        ' each call is independent, so one failed table does not stop the rest.
        If Licence.getLicence().isOperationLicensed(Operation.getOperationById(CType(107, OperationId))) Then
            ' create tables
            CreateTableIfNotExists(Of CountryFunctions.Country)(db, StringTable.GetString(-54296107))
            CreateTableIfNotExists(Of SalesInvoiceFunctions.Invoice)(db, StringTable.GetString(-54385316))
            CreateTableIfNotExists(Of LineItemFunctions.LineItem)(db, StringTable.GetString(-54385183))
            ' LineItem backs this key as well as the previous one; each key gets its own entry in
            ' Globals.Warnings and its own createTable call.
            CreateTableIfNotExists(Of LineItemFunctions.LineItem)(db, StringTable.GetString(-54352605))
            CreateTableIfNotExists(Of AddressFunctions.SageAddress)(db, StringTable.GetString(-54352583))
            CreateTableIfNotExists(Of CustomerFunctions.Customer)(db, StringTable.GetString(-54300867))
            CreateTableIfNotExists(Of SalesOrderFunctions.SalesOrder)(db, StringTable.GetString(-54352623))
            CreateTableIfNotExists(Of TaxFunctions.TaxCode)(db, StringTable.GetString(-54338538))
        End If
    End Sub

    ''' <summary>
    ''' Records the key in Globals.Warnings before attempting creation, so HasTable reports the key
    ''' whether or not createTable succeeded. A key already in the list is not added again, and
    ''' failures are logged as errors and not rethrown.
    ''' </summary>
    Private Shared Sub CreateTableIfNotExists(Of T)(ByRef db As GenericCrud, key As String)

        If Globals.Warnings Is Nothing Then Globals.Warnings = New List(Of String)
        If Not Globals.Warnings.Contains(key) Then Globals.Warnings.Add(key)

        Try
            db.database.createTable(Of T)(False)
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54434703) & key & StringTable.GetString(-54312632) & ex.ToString(), 19998, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Answers from the key list built by CreateTableIfNotExists; before any table step has run,
    ''' the list is empty and every key returns False.
    ''' </summary>
    Friend Shared Function HasTable(key As String) As Boolean
        If Globals.Warnings Is Nothing Then Globals.Warnings = New List(Of String)

        Return Globals.Warnings.Contains(key)
    End Function

#Region "MUTEX"

    ''' <summary>
    ''' Creates the named mutex without taking ownership, because initiallyOwned is False, so it
    ''' serves only as a marker that other companies look up by name. An IOException is logged as
    ''' critical and rethrown as a RecoverableException with no message.
    ''' </summary>
    Private Shared Sub ActivateMutex()
        Try
            serviceMutex = New Mutex(False, StringTable.GetString(-54434631))
        Catch ioExcpetion As IOException
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.CRITICAL, StringTable.GetString(-54434677) & ioExcpetion.ToString(), 19996, 0, 0)
            Throw New RecoverableException()
        End Try
    End Sub

    ''' <summary>
    ''' Polls once a second with TryOpenExisting, using the same name lookup as ActivateMutex, and
    ''' returns as soon as the mutex exists. It has no timeout, so it blocks for as long as the
    ''' company 0 instance has not created the mutex.
    ''' </summary>
    Private Shared Sub WaitForMutex()
        Dim mutexAcquired As Boolean = False
        Dim existingMutex As Mutex = Nothing

        While mutexAcquired = False
            mutexAcquired = Mutex.TryOpenExisting(StringTable.GetString(-54434631), existingMutex)

            If mutexAcquired = False Then
                Thread.Sleep(1000)
            End If
        End While
    End Sub

#End Region

    ''' <summary>
    ''' Returns Nothing until Initialize has run.
    ''' </summary>
    Friend Shared Function GetInstance() As StartupCoordinator
        Return _orchestrator
    End Function

    ''' <summary>
    ''' The Importer is closed under the same condition that created it in Initialize; a missing
    ''' file fails its creation there and can leave it Nothing.
    ''' </summary>
    Friend Sub Shutdown()
        If Globals.Exporter IsNot Nothing AndAlso Globals.Exporter.IsNotificationEnabled() Then
            Globals.Importer?.CloseConnection(1)
        End If

        ' These five are used without Nothing checks, so Shutdown relies on Initialize having
        ' built them.
        Globals.UserSession.CloseConnection(1)
        Globals.Reporting.CloseConnection(1)
        Globals.Database.CloseConnection(1)
        Globals.Exporter.CloseConnection(1)
        Globals.Gateway.CloseConnection(1)

        ' The empty catch also absorbs the exception raised when serviceMutex is Nothing, as it is
        ' for companies other than 0 or when operation 96 is unlicensed. The field is set to
        ' Nothing afterwards in either case.
        Try
            serviceMutex.Dispose()
        Catch ignore As Exception
        End Try
        serviceMutex = Nothing
    End Sub
End Class

Module PurchaseOrderRightsModule

    ''' <summary>
    ''' Returns Nothing in every case, so callers must handle a Nothing list.
    ''' </summary>
    Friend Function GetPurchaseOrderUserRights() As List(Of PurchaseOrderFunctions.PurchaseOrderUserRights)
        Return Nothing
    End Function

End Module

''' <summary>
''' Holds the values of one document creation request; it does no validation, and each property
''' reads and writes one private field.
''' </summary>
Friend NotInheritable Class DocumentCreationRequest
    ''' <summary>
    ''' Each field backs one property below; callers go through the properties, whose names differ
    ''' from the field names.
    ''' </summary>
    Private _documentToCreate As DocumentToCreate
    Private _invoiceId As String
    Private _paymentReference As String
    Private _paymentObject As Object
    Private _paymentDate As String
    Private _paymentType As String
    Private _paymentAmount As Object
    Private _companyId As String
    Private _autoClose As Integer
    Private _ledgerDocument As LedgerDocumentFunctions.LedgerDocument

    ''' <summary>
    ''' Text properties start as String.Empty rather than Nothing, so a new request's strings can be
    ''' read without Nothing checks. Payload starts as an empty string and Total2 as the Boolean
    ''' False, both held as Object; the document type starts as -1 cast to DocumentToCreate.
    ''' </summary>
    Public Sub New()
        DocumentType2 = CType(-1, DocumentToCreate)
        Number2 = String.Empty
        Reference2 = String.Empty
        Payload = String.Empty
        Customer2 = String.Empty
        Supplier2 = String.Empty
        Total2 = False
        Notes2 = String.Empty
        Sequence2 = 0
        LinkedLedgerDocument2 = Nothing
    End Sub

    Public Property DocumentType2 As DocumentToCreate
        Get
            Return _documentToCreate
        End Get
        Set
            _documentToCreate = Value
        End Set
    End Property

    Public Property Number2 As String
        Get
            Return _invoiceId
        End Get
        Set
            _invoiceId = Value
        End Set
    End Property

    Public Property Reference2 As String
        Get
            Return _paymentReference
        End Get
        Set
            _paymentReference = Value
        End Set
    End Property

    ''' <summary>
    ''' Payload and Total2 are typed Object, so any value is accepted and callers must cast it on
    ''' read.
    ''' </summary>
    Public Property Payload As Object
        Get
            Return _paymentObject
        End Get
        Set
            _paymentObject = Value
        End Set
    End Property

    Public Property Customer2 As String
        Get
            Return _paymentDate
        End Get
        Set
            _paymentDate = Value
        End Set
    End Property

    Public Property Supplier2 As String
        Get
            Return _paymentType
        End Get
        Set
            _paymentType = Value
        End Set
    End Property

    Public Property Total2 As Object
        Get
            Return _paymentAmount
        End Get
        Set
            _paymentAmount = Value
        End Set
    End Property

    Public Property Notes2 As String
        Get
            Return _companyId
        End Get
        Set
            _companyId = Value
        End Set
    End Property

    Public Property Sequence2 As Integer
        Get
            Return _autoClose
        End Get
        Set
            _autoClose = Value
        End Set
    End Property

    Public Property LinkedLedgerDocument2 As LedgerDocumentFunctions.LedgerDocument
        Get
            Return _ledgerDocument
        End Get
        Set
            _ledgerDocument = Value
        End Set
    End Property
End Class

''' <summary>
''' Holds the values of one data cache update; like DocumentCreationRequest, it only stores values.
''' </summary>
Friend NotInheritable Class DataCacheRequest
    Private _cacheFilename As String
    Private _sagePath As String
    Private _data As List(Of DataCacheClasses.CacheFileSettings)
    Private _lastUpdated As DateTime
    Private _cacheExpiry As DateTime
    Private _updateType As DataCacheUpdateType
    ''' <summary>
    ''' StartedAt2 and ExpiresAt2 are not set here and keep DateTime.MinValue until assigned;
    ''' UpdateKind2 defaults to UPDATE and the other references to Nothing.
    ''' </summary>
    Public Sub New()
        CacheKey2 = Nothing
        Source2 = Nothing
        Entries2 = Nothing
        UpdateKind2 = DataCacheUpdateType.UPDATE
    End Sub

    Friend Property CacheKey2() As String
        Get
            Return _cacheFilename
        End Get
        Set
            _cacheFilename = Value
        End Set
    End Property

    Friend Property Source2() As String
        Get
            Return _sagePath
        End Get
        Set
            _sagePath = Value
        End Set
    End Property

    Friend Property Entries2() As List(Of DataCacheClasses.CacheFileSettings)
        Get
            Return _data
        End Get
        Set
            _data = Value
        End Set
    End Property

    Friend Property StartedAt2 As DateTime
        Get
            Return _lastUpdated
        End Get
        Set
            _lastUpdated = Value
        End Set
    End Property

    Friend Property ExpiresAt2 As DateTime
        Get
            Return _cacheExpiry
        End Get
        Set
            _cacheExpiry = Value
        End Set
    End Property

    Friend Property UpdateKind2() As DataCacheUpdateType
        Get
            Return _updateType
        End Get
        Set
            _updateType = Value
        End Set
    End Property

End Class

Partial Friend Module TransportDiscounts

    Partial Friend NotInheritable Class DiscountLevel
        Private _levelId As Integer
        Private _quantity As Decimal
        Private _discountPercentage As Decimal

        ''' <summary>
        ''' An invalid percentage is logged as critical and the constructor returns early. The level
        ''' keeps 0 for its id, quantity and percentage, and the caller gets no exception.
        ''' </summary>
        ''' <summary>
        ''' A discount outside 0 to 100 percent.
        ''' </summary>
        Friend Shared Function IsInvalidPercentage(percentage As Decimal) As Boolean
            ' Both bounds are allowed: 0 and 100 pass, while -0.01 and 100.01 are rejected.
            Return percentage < 0D OrElse percentage > 100D
        End Function

        ''' <summary>
        ''' The Short level id widens into the Integer field without loss.
        ''' </summary>
        Friend Sub New(levelId As Short, quantity As Decimal, discountPercentage As Decimal)
            If IsInvalidPercentage(discountPercentage) Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.CRITICAL, StringTable.GetString(-54018796) & discountPercentage.ToString() & StringTable.GetString(-54018708), 0, 0, 0)
                Return
            End If
            _levelId = levelId
            _quantity = quantity
            _discountPercentage = discountPercentage
        End Sub

        ''' <summary>
        ''' Copies the transport values without calling IsInvalidPercentage, so a level built this
        ''' way is not range checked.
        ''' </summary>
        Friend Sub New(level As TransportCategoryDiscountLevel)
            _levelId = level.levelId
            _quantity = level.quantity
            _discountPercentage = level.discountPerc
        End Sub
    End Class

    Friend NotInheritable Class DiscountSchedule
        Private _productCategoryId As Integer
        Private _levels As List(Of DiscountLevel)
        Private Shared _levelCache As Dictionary(Of Short, List(Of DiscountLevel)) = Nothing

        ''' <summary>
        ''' CInt converts the id string and throws InvalidCastException for non-numeric text; for
        ''' example, "42" gives 42.
        ''' </summary>
        Friend Sub New(productCategoryId As String, levels As List(Of DiscountLevel))
            _productCategoryId = CInt(productCategoryId)
            _levels = levels
        End Sub

        ''' <summary>
        ''' Expects exactly 20 values as ten quantity and percentage pairs. Level j takes its
        ''' quantity from values(2j) and its percentage from values(2j+1), so level 3 reads
        ''' values(6) and values(7).
        ''' </summary>
        Friend Sub New(productCategoryId As String, ParamArray values As Decimal())
            If values.Count() <> 20 Then
                Throw New ArgumentException(StringTable.GetString(-54018636))
            End If
            ' All ten percentages are checked before any level is built, so a bad value throws
            ' ArgumentException before any list exists. For the same reason, the DiscountLevel
            ' constructor's early return is never hit on this path.
            For i As Integer = 0 To 9
                If DiscountLevel.IsInvalidPercentage(values(i * 2 + 1)) Then
                    Throw New ArgumentException(StringTable.GetString(-54018673))
                End If
            Next
            _productCategoryId = CInt(productCategoryId)
            _levels = New List(Of DiscountLevel)
            For j As Integer = 0 To 9
                Dim level As DiscountLevel = New DiscountLevel(CShort(j), values(j * 2), values(j * 2 + 1))
                _levels.Add(level)
            Next
        End Sub

        ''' <summary>
        ''' Levels keep the order of schedule.levels, and this constructor checks neither their
        ''' count nor their percentages.
        ''' </summary>
        Friend Sub New(schedule As TransportCategoryDiscountSchedule)
            Dim levels As List(Of DiscountLevel) = New List(Of DiscountLevel)
            For Each level As TransportCategoryDiscountLevel In schedule.levels
                levels.Add(New DiscountLevel(level))
            Next
            _productCategoryId = schedule.productCategoryId
            _levels = levels
        End Sub
    End Class

End Module

Public NotInheritable Class ValidationException
    Inherits Exception
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Friend NotInheritable Class ErrorMessageBuilder

    ''' <summary>
    ''' Compares the key against each Case in order, calling StringTable.GetString for each until
    ''' one matches, and returns that case's text. Several keys share one message and one key maps
    ''' to String.Empty. An unmatched key returns Nothing, which callers can tell apart from the
    ''' empty result.
    ''' </summary>
    Friend Shared Function ResolveMessageText(key As String) As String
        Dim message As String = Nothing
        Select Case key
            Case StringTable.GetString(-54304274)
                message = StringTable.GetString(-54040166)
            Case StringTable.GetString(-54296764)
                message = StringTable.GetString(-54418932)
            Case StringTable.GetString(-54296655)
                message = StringTable.GetString(-54303763)
            Case StringTable.GetString(-54296696)
                message = StringTable.GetString(-54418823)
            Case StringTable.GetString(-54296585)
                message = StringTable.GetString(-54027965)
            Case StringTable.GetString(-54296616)
                message = StringTable.GetString(-54027863)
            Case StringTable.GetString(-54296698)
                message = StringTable.GetString(-54027888)
            Case StringTable.GetString(-54296637)
                message = StringTable.GetString(-54040099)
            Case StringTable.GetString(-54297064)
                message = StringTable.GetString(-54040099)
            Case StringTable.GetString(-54297036)
                message = StringTable.GetString(-54040119)
            Case StringTable.GetString(-54297088)
                message = StringTable.GetString(-54040119)
            Case StringTable.GetString(-54027382)
                message = StringTable.GetString(-54027894)
            Case StringTable.GetString(-54276854)
                message = StringTable.GetString(-54303883)
            Case StringTable.GetString(-54027265)
                message = StringTable.GetString(-54303883)
            Case StringTable.GetString(-54027308)
                message = StringTable.GetString(-54303883)
            Case StringTable.GetString(-54296981)
                message = StringTable.GetString(-54310544)
            Case StringTable.GetString(-54297000)
                message = StringTable.GetString(-54027777)
            Case StringTable.GetString(-54297016)
                message = StringTable.GetString(-54027777)
            Case StringTable.GetString(-54296900)
                message = StringTable.GetString(-54027837)
            Case StringTable.GetString(-54296916)
                message = StringTable.GetString(-54028266)
            Case StringTable.GetString(-54296932)
                message = StringTable.GetString(-54028188)
            Case StringTable.GetString(-54027716)
                message = StringTable.GetString(-54028108)
            Case StringTable.GetString(-54417761)
                message = StringTable.GetString(-54384890)
            Case StringTable.GetString(-54027752)
                message = StringTable.GetString(-54028144)
            Case StringTable.GetString(-54412822)
                message = StringTable.GetString(-54028157)
            Case StringTable.GetString(-54412543)
                message = StringTable.GetString(-54028056)
            Case StringTable.GetString(-54412700)
                message = StringTable.GetString(-54429530)
            Case StringTable.GetString(-54027765)
                message = StringTable.GetString(-54303883)
            Case StringTable.GetString(-54027683)
                message = StringTable.GetString(-54028079)
            Case StringTable.GetString(-54027706)
                message = StringTable.GetString(-54028091)
            Case StringTable.GetString(-54027604)
                message = String.Empty
            Case StringTable.GetString(-54027618)
                message = StringTable.GetString(-54028492)
            Case StringTable.GetString(-54027645)
                message = StringTable.GetString(-54028519)
            Case StringTable.GetString(-54027532)
                message = StringTable.GetString(-54028534)
            Case StringTable.GetString(-54027554)
                message = StringTable.GetString(-54028418)
            Case StringTable.GetString(-54027578)
                message = StringTable.GetString(-54028434)
            Case StringTable.GetString(-54027986)
                message = StringTable.GetString(-54028450)
            Case StringTable.GetString(-54028010)
                message = StringTable.GetString(-54028466)
            Case StringTable.GetString(-54027906)
                message = StringTable.GetString(-54410582)
            Case StringTable.GetString(-54027930)
                message = StringTable.GetString(-54303972)
            Case StringTable.GetString(-54296671)
                message = StringTable.GetString(-54028354)
        End Select
        Return message
    End Function

    ''' <summary>
    ''' Builds one string from an opening text, then for each kept tuple a marker, a label from
    ''' ValueClassifier.ClassifyValue on Item2, a separator, the message text and a closing piece,
    ''' and finally a fixed end text. An empty list gives only the opening and end text.
    ''' </summary>
    Friend Shared Function BuildMessage(errors As List(Of Tuple(Of String, String))) As String
        Dim builder As StringBuilder = New StringBuilder(StringTable.GetString(-54028369))
        For Each item As Tuple(Of String, String) In errors
            ' Tuples whose Item2 equals this fixed string are skipped entirely.
            If item.Item2 <> StringTable.GetString(-54028399) Then
                Dim kind As Integer = ValueClassifier.ClassifyValue(item.Item2)
                builder.Append(StringTable.GetString(-54028404))
                ' Only kinds 0, 1 and 2 add a label; any other result adds nothing, and the entry
                ' continues with the separator.
                Select Case kind
                    Case 0
                        builder.Append(StringTable.GetString(-54028344))
                    Case 1
                        builder.Append(StringTable.GetString(-54028347))
                    Case 2
                        builder.Append(StringTable.GetString(-54028752))
                End Select
                builder.Append(StringTable.GetString(-54398730))
                ' Item1, when present, is used as the text; otherwise Item2 is resolved as a key,
                ' and a Nothing result appends nothing, since StringBuilder.Append ignores a null
                ' string.
                If item.Item1 Is Nothing Then
                    builder.Append(ResolveMessageText(item.Item2))
                Else
                    builder.Append(item.Item1)
                End If
                builder.Append(StringTable.GetString(-54028756))
            End If
        Next
        builder.Append(StringTable.GetString(-54028776))
        Return builder.ToString()
    End Function
End Class

'''<summary>
'''  A strongly-typed resource class, for looking up localized strings, etc.
'''</summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
 Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
Friend Module ResourceStrings2

    ''' <summary>
    ''' Created on the first read of ResourceManager and reused afterwards.
    ''' </summary>
    Private resourceMan As Global.System.Resources.ResourceManager

    ''' <summary>
    ''' Nothing by default, in which case lookups use the current UI culture.
    ''' </summary>
    Private resourceCulture As Global.System.Globalization.CultureInfo

    '''<summary>
    '''  Returns the cached ResourceManager instance used by this class.
    '''</summary>
    Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                resourceMan = New Global.System.Resources.ResourceManager(StringTable.GetString(-54424963), GetType(ResourceStrings2).Assembly)
            End If

            Return resourceMan
        End Get
    End Property

    '''<summary>
    '''  Overrides the current thread's CurrentUICulture property for all
    '''  resource lookups using this strongly typed resource class.
    '''</summary>
    Friend Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set(ByVal value As Global.System.Globalization.CultureInfo)
            resourceCulture = value
        End Set
    End Property

    ''' <summary>
    ''' Each of these properties looks up one resource key through the shared ResourceManager and
    ''' Culture, and returns Nothing when the key is missing.
    ''' </summary>
    Friend ReadOnly Property StringOne() As String
        Get
            Return ResourceManager.GetString(StringTable.GetString(-54424970), resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property StringTwo() As String
        Get
            Return ResourceManager.GetString(StringTable.GetString(-54425006), resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property StringThree() As String
        Get
            Return ResourceManager.GetString(StringTable.GetString(-54424918), resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property StringFour() As String
        Get
            Return ResourceManager.GetString(StringTable.GetString(-54424944), resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property StringFive() As String
        Get
            Return ResourceManager.GetString(StringTable.GetString(-54424841), resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property StringSix() As String
        Get
            Return ResourceManager.GetString(StringTable.GetString(-54424875), resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property StringSeven() As String
        Get
            Return ResourceManager.GetString(StringTable.GetString(-54425287), resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property StringEight() As String
        Get
            Return ResourceManager.GetString(StringTable.GetString(-54425305), resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property StringNine() As String
        Get
            Return ResourceManager.GetString(StringTable.GetString(-54425342), resourceCulture)
        End Get
    End Property

End Module
