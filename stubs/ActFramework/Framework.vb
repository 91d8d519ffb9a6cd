' Stand-in for the Act! CRM framework (Act.Framework): a session on a database file that holds
' companies and contacts in memory, one store per database file for the life of the process.
Imports System.ComponentModel
Imports Act.Framework.Companies
Imports Act.Framework.Contacts
Imports Act.Framework.CustomEntities
Imports Act.Framework.Database
Imports Act.Framework.MutableEntities

Namespace Framework

    Public Enum RecordType
        Contact
        Company
    End Enum

    Public Class PADObjectException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>One database: its field descriptors and records.</summary>
    Friend NotInheritable Class ActStore
        Private Shared ReadOnly _stores As New Dictionary(Of String, ActStore)(StringComparer.OrdinalIgnoreCase)
        Friend ReadOnly Fields As New Dictionary(Of RecordType, List(Of FieldDescriptor))
        Friend ReadOnly Companies As New List(Of Company)
        Friend ReadOnly Contacts As New List(Of Contact)
        Friend NextId As Integer = 1

        Private Sub New()
            Fields(RecordType.Company) = New List(Of FieldDescriptor)
            Fields(RecordType.Contact) = New List(Of FieldDescriptor)
            For Each t As RecordType In {RecordType.Company, RecordType.Contact}
                For Each n As String In {"Create Date", "Modify Date"}
                    GetField(t, n, FieldNameType.Display)
                Next
            Next
        End Sub

        ''' <summary>
        ''' A store lives only in memory, one per full path for the whole process, and nothing is
        ''' ever written to the database file, whereas the real framework saves records to the
        ''' database.
        ''' </summary>
        Friend Shared Function Open(path As String) As ActStore
            SyncLock _stores
                If Not _stores.ContainsKey(path) Then _stores(path) = New ActStore()
                Return _stores(path)
            End SyncLock
        End Function

        ''' <summary>Finds a field by display name, column name or "TABLE.COLUMN"; an unknown name is added as a new field.</summary>
        Friend Function GetField(t As RecordType, name As String, kind As FieldNameType) As FieldDescriptor
            Dim table As String = If(t = RecordType.Company, "TBL_COMPANY", "TBL_CONTACT")
            For Each f As FieldDescriptor In Fields(t)
                If f.Matches(name) Then Return f
            Next
            Dim column As String = name
            If name.Contains(".") Then column = name.Substring(name.LastIndexOf("."c) + 1)
            column = column.Replace(" ", "").ToUpperInvariant()
            Dim d As FieldDescriptor = If(t = RecordType.Company, New CompanyFieldDescriptor(name, table, column), CType(New ContactFieldDescriptor(name, table, column), FieldDescriptor))
            Fields(t).Add(d)
            Return d
        End Function
    End Class

    Public Class ActFramework
        Private _store As ActStore

        Public ReadOnly Property IsLoggedOn As Boolean
            Get
                Return _store IsNot Nothing
            End Get
        End Property

        ''' <summary>Opens the database file; it must exist and a user name must be given.</summary>
        Public Sub LogOn(userName As String, password As String, databaseFile As String)
            ' Only the file's existence and a non-empty user name are checked; the password is
            ' never compared, unlike the real framework, which refuses a log-on with wrong
            ' credentials.
            If String.IsNullOrEmpty(databaseFile) OrElse Not IO.File.Exists(databaseFile) Then
                Throw New PADObjectException("The database '" & databaseFile & "' could not be found.")
            End If
            If String.IsNullOrEmpty(userName) Then Throw New PADObjectException("A user name is required to log on.")
            _store = ActStore.Open(IO.Path.GetFullPath(databaseFile))
        End Sub

        Public Sub LogOff()
            _store = Nothing
        End Sub

        Private Function Store() As ActStore
            If _store Is Nothing Then Throw New PADObjectException("Not logged on.")
            Return _store
        End Function

        Public ReadOnly Property Fields As FieldManager
            Get
                Return New FieldManager(Store())
            End Get
        End Property

        Public ReadOnly Property Companies As CompanyManager
            Get
                Return New CompanyManager(Store())
            End Get
        End Property

        Public ReadOnly Property Contacts As ContactManager
            Get
                Return New ContactManager(Store())
            End Get
        End Property

        Public ReadOnly Property CustomEntities As CustomEntityManager
            Get
                Return New CustomEntityManager()
            End Get
        End Property
    End Class

    Public Class FieldManager
        Private ReadOnly _store As ActStore
        Friend Sub New(store As ActStore)
            _store = store
        End Sub
        Public Function GetFields(t As RecordType) As FieldDescriptorCollection
            Return New FieldDescriptorCollection(_store.Fields(t))
        End Function
    End Class

    Public Interface IFilterCriteria
        Function Matches(entity As MutableEntity) As Boolean
    End Interface

    Public Class ComparisonFilterCriteria
        Implements IFilterCriteria
        Public Enum Operation
            EqualTo
            [Equals] = EqualTo
        End Enum
        Private ReadOnly _field As FieldDescriptor
        Private ReadOnly _value As Object
        ''' <summary>
        ''' The operation is dropped, so each criterion tests text equality ignoring case, where the
        ''' real framework applies the operation it is given.
        ''' </summary>
        Public Sub New(field As FieldDescriptor, op As Operation, value As Object)
            _field = field
            _value = value
        End Sub
        Public Function Matches(entity As MutableEntity) As Boolean Implements IFilterCriteria.Matches
            Return String.Equals(CStr(entity.Fields(_field.QualifiedName, False)), CStr(_value), StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Public Class DateFilterCriteria
        Implements IFilterCriteria
        Private ReadOnly _field As FieldDescriptor
        Private ReadOnly _from, _to As Date
        Public Sub New(field As FieldDescriptor, fromDate As Date, toDate As Date)
            _field = field
            _from = fromDate
            _to = toDate
        End Sub
        Public Function Matches(entity As MutableEntity) As Boolean Implements IFilterCriteria.Matches
            Dim v As Object = entity.Fields(_field.QualifiedName, False)
            Return TypeOf v Is Date AndAlso CDate(v) >= _from AndAlso CDate(v) <= _to
        End Function
    End Class

    Public Class SortCriteria
        Public Sub New(field As FieldDescriptor, direction As ListSortDirection)
            Me.Field = field
            Me.Direction = direction
        End Sub
        Public ReadOnly Property Field As FieldDescriptor
        Public ReadOnly Property Direction As ListSortDirection
    End Class

End Namespace

Namespace Framework.Database

    Public Class FieldDescriptor
        Friend Sub New(name As String, table As String, column As String)
            Me.Name = name
            TableName = table
            ColumnName = column
        End Sub
        Public ReadOnly Property Name As String
        Public ReadOnly Property TableName As String
        Public ReadOnly Property ColumnName As String
        Friend ReadOnly Property QualifiedName As String
            Get
                Return TableName & "." & ColumnName
            End Get
        End Property
        Friend Function Matches(n As String) As Boolean
            Return String.Equals(n, Name, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(n, ColumnName, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(n, QualifiedName, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Public Class FieldDescriptorCollection
        Inherits System.Collections.ObjectModel.ReadOnlyCollection(Of FieldDescriptor)
        Friend Sub New(items As IList(Of FieldDescriptor))
            MyBase.New(New List(Of FieldDescriptor)(items))
        End Sub
    End Class

End Namespace

Namespace Framework.MutableEntities

    Public Enum FieldNameType
        ColumnName
        Column = ColumnName
        Descriptor
        Display
    End Enum

    ''' <summary>A record: its field values keyed by "TABLE.COLUMN".</summary>
    Public MustInherit Class MutableEntity
        Private ReadOnly _recordType As RecordType
        Friend Store As ActStore
        Friend ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(store As ActStore, t As RecordType)
            Me.Store = store
            _recordType = t
        End Sub

        Public Property ID As Guid = Guid.NewGuid()

        Public ReadOnly Property Fields As FieldValues
            Get
                Return New FieldValues(Me)
            End Get
        End Property

        Friend Function Key(name As String) As String
            Return Store.GetField(_recordType, name, FieldNameType.Display).QualifiedName
        End Function

        Public Class FieldValues
            Private ReadOnly _owner As MutableEntity
            Friend Sub New(owner As MutableEntity)
                _owner = owner
            End Sub
            Default Public Property Item(name As String, kind As FieldNameType) As Object
                Get
                    Return Item(name, False)
                End Get
                Set(value As Object)
                    _owner.Values(_owner.Key(name)) = value
                End Set
            End Property
            Default Public ReadOnly Property Item(name As String, raw As Boolean) As Object
                Get
                    Dim v As Object = Nothing
                    _owner.Values.TryGetValue(_owner.Key(name), v)
                    Return v
                End Get
            End Property
        End Class

        ''' <summary>Stamps the dates and stores the record in its database.</summary>
        Public Sub Update()
            Dim now As Date = Date.Now
            If Not Values.ContainsKey(Key("Create Date")) Then Values(Key("Create Date")) = now
            Values(Key("Modify Date")) = now
            AddToStore()
        End Sub

        Protected MustOverride Sub AddToStore()
    End Class

End Namespace

Namespace Framework.Companies

    Public Class CompanyFieldDescriptor
        Inherits FieldDescriptor
        Friend Sub New(name As String, table As String, column As String)
            MyBase.New(name, table, column)
        End Sub
    End Class

    Public Class Company
        Inherits MutableEntity
        Friend Sub New(store As ActStore)
            MyBase.New(store, RecordType.Company)
        End Sub
        Public Property Name As String
            Get
                Return CStr(Fields("Company", False))
            End Get
            Set(value As String)
                Fields("Company", FieldNameType.Display) = value
            End Set
        End Property
        Protected Overrides Sub AddToStore()
            If Not Store.Companies.Contains(Me) Then Store.Companies.Add(Me)
        End Sub
        ''' <summary>
        ''' A contact counts as this company's when its Company text equals the company name,
        ''' ignoring case, and sort is ignored; the real framework follows stored company-contact
        ''' links, which this stub does not keep, so GetLinkedContacts gives the same list.
        ''' </summary>
        Public Function GetContacts(sort As SortCriteria()) As ContactList
            Return New ContactList(Store.Contacts.Where(Function(c) String.Equals(c.Company, Name, StringComparison.OrdinalIgnoreCase)))
        End Function
        Public Function GetLinkedContacts(sort As SortCriteria()) As ContactList
            Return GetContacts(sort)
        End Function
    End Class

    Public Class CompanyList
        Inherits List(Of Company)
        Friend Sub New(items As IEnumerable(Of Company))
            MyBase.New(items)
        End Sub
    End Class

    Public Class CompanyManager
        Private ReadOnly _store As ActStore
        Friend Sub New(store As ActStore)
            _store = store
        End Sub
        Public Function GetCompanyFieldDescriptor(name As String, kind As FieldNameType) As CompanyFieldDescriptor
            Return CType(_store.GetField(RecordType.Company, name, kind), CompanyFieldDescriptor)
        End Function
        ''' <summary>
        ''' The sort criteria are ignored: companies come back in the order Update first stored
        ''' them, not sorted as the real framework returns them.
        ''' </summary>
        Public Function GetCompanies(sort As SortCriteria(), filters As IFilterCriteria()) As CompanyList
            Return New CompanyList(_store.Companies.Where(Function(c) filters Is Nothing OrElse filters.All(Function(f) f.Matches(c))))
        End Function
        Public Function CreateCompany() As Company
            Return New Company(_store)
        End Function
    End Class

End Namespace

Namespace Framework.Contacts

    Public Class ContactFieldDescriptor
        Inherits FieldDescriptor
        Friend Sub New(name As String, table As String, column As String)
            MyBase.New(name, table, column)
        End Sub
    End Class

    Public Class Contact
        Inherits MutableEntity
        Friend Sub New(store As ActStore)
            MyBase.New(store, RecordType.Contact)
        End Sub
        ''' <summary>
        ''' FirstName, LastName and Company are plain properties kept outside Values, so Fields and
        ''' filters never see them; in the real framework these read and write the contact's own
        ''' fields.
        ''' </summary>
        Public Property FirstName As String
        Public Property LastName As String
        ''' <summary>Setting the full name splits it into first and last name at the last space.</summary>
        Public Property FullName As String
            Get
                Return (FirstName & " " & LastName).Trim()
            End Get
            Set(value As String)
                Dim i As Integer = value.Trim().LastIndexOf(" "c)
                FirstName = If(i < 0, value.Trim(), value.Substring(0, i).Trim())
                LastName = If(i < 0, String.Empty, value.Trim().Substring(i + 1))
            End Set
        End Property
        Public Property Company As String
        Protected Overrides Sub AddToStore()
            If Not Store.Contacts.Contains(Me) Then Store.Contacts.Add(Me)
        End Sub
        Public Function GetLinkedCompany() As CompanyList
            Return New CompanyList(Store.Companies.Where(Function(c) String.Equals(c.Name, Company, StringComparison.OrdinalIgnoreCase)))
        End Function
    End Class

    Public Class ContactList
        Inherits List(Of Contact)
        Friend Sub New(items As IEnumerable(Of Contact))
            MyBase.New(items)
        End Sub
    End Class

    Public Class ContactManager
        Private ReadOnly _store As ActStore
        Friend Sub New(store As ActStore)
            _store = store
        End Sub
        Public Function GetContactFieldDescriptor(name As String, kind As FieldNameType) As ContactFieldDescriptor
            Return CType(_store.GetField(RecordType.Contact, name, kind), ContactFieldDescriptor)
        End Function
        ''' <summary>
        ''' As with companies, sort is ignored and contacts come back in the order Update first
        ''' stored them.
        ''' </summary>
        Public Function GetContacts(sort As SortCriteria(), filters As IFilterCriteria()) As ContactList
            Return New ContactList(_store.Contacts.Where(Function(c) filters Is Nothing OrElse filters.All(Function(f) f.Matches(c))))
        End Function
        ''' <summary>A new contact joins the database when Update is called.</summary>
        Public Function CreateContact() As Contact
            Return New Contact(_store)
        End Function
    End Class

End Namespace

Namespace Framework.CustomEntities

    Public Class CustomEntityDescriptor
        Friend Sub New(name As String)
            Me.Name = name
        End Sub
        Public ReadOnly Property Name As String
    End Class

    Public Class CustomEntityFieldDescriptor
        Inherits FieldDescriptor
        Friend Sub New(name As String, table As String, column As String)
            MyBase.New(name, table, column)
        End Sub
    End Class

    Public Class CustomSubEntity
        Public Class CustomSubEntityInitializationState
        End Class
        Public Class FieldValues
            Friend ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Default Public ReadOnly Property Item(name As String, kind As FieldNameType) As Object
                Get
                    Dim v As Object = Nothing
                    Values.TryGetValue(name, v)
                    Return v
                End Get
            End Property
        End Class
        Public Sub New(state As CustomSubEntityInitializationState)
        End Sub
        Public ReadOnly Property Fields As New FieldValues
    End Class

    Public Class CustomEntityList(Of T As CustomSubEntity)
        Inherits List(Of T)
    End Class

    ''' <summary>Sub-entities of one kind; this stand-in holds none, so every company lists an empty set.</summary>
    Public Class CustomSubEntityManager(Of T As CustomSubEntity)
        Private ReadOnly _descriptor As CustomEntityDescriptor
        Friend Sub New(descriptor As CustomEntityDescriptor)
            _descriptor = descriptor
        End Sub
        Public Function GetCustomSubEntities(company As Company, sort As SortCriteria()) As CustomEntityList(Of T)
            Return New CustomEntityList(Of T)()
        End Function
        Public Function GetCustomEntityFieldDescriptor(name As String, kind As FieldNameType) As CustomEntityFieldDescriptor
            Return New CustomEntityFieldDescriptor(name, "TBL_" & _descriptor.Name.Replace(" ", "").ToUpperInvariant(), name.Replace(" ", "").ToUpperInvariant())
        End Function
    End Class

    Public Class CustomEntityManager
        Public Function GetCustomEntityDescriptor(name As String) As CustomEntityDescriptor
            Return New CustomEntityDescriptor(name)
        End Function
        Public Function GetSubEntityManager(Of T As CustomSubEntity)(descriptor As CustomEntityDescriptor) As CustomSubEntityManager(Of T)
            Return New CustomSubEntityManager(Of T)(descriptor)
        End Function
    End Class

End Namespace

Namespace [Shared].Collections

    Public NotInheritable Class CommonEnums
        Public Enum enumClassesToSupportLicencing
            ServicesHub = 76
        End Enum
    End Class

End Namespace
