Imports System.Reflection
Imports System.ServiceProcess
Imports System.Runtime.InteropServices

Friend Module StringTable
    ''' <summary>
    ''' The list is filled once, when the module is first used, and kept for the life of the
    ''' process. If any ResolveString call throws, the module fails to initialise and every later
    ''' use of it fails too.
    ''' </summary>
    Private entries As New List(Of String) From {StringResolver.ResolveString(-722259219), StringResolver.ResolveString(-722259201), StringResolver.ResolveString(-722259248), StringResolver.ResolveString(-722259285), StringResolver.ResolveString(-722259353), StringResolver.ResolveString(-722292907), StringResolver.ResolveString(-722259343), StringResolver.ResolveString(-722291348), StringResolver.ResolveString(-722259298), StringResolver.ResolveString(-722291410), StringResolver.ResolveString(-722292989), StringResolver.ResolveString(-722293515), StringResolver.ResolveString(-722259316), StringResolver.ResolveString(-722289983), StringResolver.ResolveString(-722293636), StringResolver.ResolveString(-722293615)}

    Friend NotInheritable Class BackgroundServiceContext
        Private reminder As ReminderContext
        ''' <summary>
        ''' Only the reminder context is kept. The service argument is accepted but never stored, so
        ''' this object holds no reference to the service.
        ''' </summary>
        Friend Sub New(ByVal service As AdvantageMaintenanceService.BackgroundServiceManagement.BackgroundService, ByVal context As ReminderContext)
            reminder = context
        End Sub
    End Class
End Module

<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)> _
<Serializable()> _
Public Class ActCompanyTO
    Inherits TransferObject

    ''' <summary>
    ''' The class is Serializable, so binary serialization writes these private fields by name.
    ''' Renaming, retyping or removing one stops existing serialized data from reading back into
    ''' this class.
    ''' </summary>
    Private _COMPANYID As Guid
    Private _NAME As String
    Private _REGION As String
    Private _WEBADDRESS As String
    Private _EDITDATE As Date
    ''' <summary>
    ''' Unlike the other members, this property is Friend, so only code in this assembly can
    ''' reach it. Its field is still serialized. When never set, it holds Date.MinValue, that is
    ''' 1/1/0001 00:00.
    ''' </summary>
    Friend Property EDITDATE As Date
        Get
            Return _EDITDATE
        End Get
        Set(value As Date)
            _EDITDATE = value
        End Set
    End Property
    Private _CompanyEmail As String

    ''' <summary>
    ''' Short fields, like the Integer and Boolean fields below, start at 0 or False. A record
    ''' that was never filled in looks the same as one that really holds those values.
    ''' </summary>
    Private _BFPA As Short 'Company level
    Private _BFPDA As Short 'Company level
    Private _LINE1 As String
    Private _LINE2 As String
    Private _LINE3 As String
    Private _CITY As String
    Private _STATE As String
    Private _POSTALCODE As String
    Private _COLLEGE As Short
    Private _CONSULTANT As Short
    Private _ASSOCIATE As Short
    Private _HIERLEVEL As Integer
    Private _HIERPATH As String
    Private _HASSUBCOMPANY As Boolean
    Private _PASSWORD As String                 'NAE-1398

    'memberno 20100323
    Private _MEMBERSHIP_NO As String

    'Company Profile dir
    Private _PROFILE As String

    'Company AfterMarket Download dir url
    Private _PRODUCT_DIR_URL As String

    'Company phone, country code and ext (if they
    'need company contact person phone no we will
    'later ad link to ActPerson table )
    'Each company needs only one contact method so
    'we will have just phone no in the Company table

    'First phone no is our general data1
    Public Property NUMBERVALUE As String = Nothing
    ''' <summary>
    ''' These have the same names and types as the properties of ActPhoneNumberTO, so a phone
    ''' record's values fit here one to one. If either class changes, keep both sets matching.
    ''' Because these are auto-properties, the compiler adds hidden backing fields, and those
    ''' are serialized like the declared ones.
    ''' </summary>
    Public Property NUMBERDISPLAY As String = Nothing
    Public Property SUFFIX As String = Nothing
    ''' <summary>
    ''' Assigning Nothing to an Integer gives 0, so an unset country code and a stored 0 cannot
    ''' be told apart.
    ''' </summary>
    Public Property COUNTRYCODE As Integer = Nothing

    ''' <summary>
    ''' Guid is a value type. When never set, the ID is Guid.Empty, not Nothing, so check for an
    ''' empty ID against Guid.Empty.
    ''' </summary>
    Public Property COMPANYID() As Guid
        Get
            Return _COMPANYID
        End Get
        Set(ByVal Value As Guid)
            _COMPANYID = Value
        End Set
    End Property

    Public Property NAME() As String
        Get
            Return _NAME
        End Get
        Set(ByVal Value As String)
            _NAME = Value
        End Set
    End Property

    Public Property REGION() As String
        Get
            Return _REGION
        End Get
        Set(ByVal Value As String)
            _REGION = Value
        End Set
    End Property

    Public Property WEBADDRESS() As String
        Get
            Return _WEBADDRESS
        End Get
        Set(ByVal Value As String)
            _WEBADDRESS = Value
        End Set
    End Property


    Public Property CompanyEmail() As String
        Get
            Return _CompanyEmail
        End Get
        Set(ByVal Value As String)
            _CompanyEmail = Value
        End Set
    End Property

    Public Property BFPA() As Short
        Get
            Return _BFPA
        End Get
        Set(ByVal Value As Short)
            _BFPA = Value
        End Set
    End Property

    Public Property BFPDA() As Short
        Get
            Return _BFPDA
        End Get
        Set(ByVal Value As Short)
            _BFPDA = Value
        End Set
    End Property

    Public Property LINE1() As String
        Get
            Return _LINE1
        End Get
        Set(ByVal Value As String)
            _LINE1 = Value
        End Set
    End Property

    Public Property LINE2() As String
        Get
            Return _LINE2
        End Get
        Set(ByVal Value As String)
            _LINE2 = Value
        End Set
    End Property

    Public Property LINE3() As String
        Get
            Return _LINE3
        End Get
        Set(ByVal Value As String)
            _LINE3 = Value
        End Set
    End Property

    Public Property CITY() As String
        Get
            Return _CITY
        End Get
        Set(ByVal Value As String)
            _CITY = Value
        End Set
    End Property

    Public Property STATE() As String
        Get
            Return _STATE
        End Get
        Set(ByVal Value As String)
            _STATE = Value
        End Set
    End Property

    Public Property POSTALCODE() As String
        Get
            Return _POSTALCODE
        End Get
        Set(ByVal Value As String)
            _POSTALCODE = Value
        End Set
    End Property


    Public Property COLLEGE() As Short
        Get
            Return _COLLEGE
        End Get
        Set(ByVal Value As Short)
            _COLLEGE = Value
        End Set
    End Property

    Public Property CONSULTANT() As Short
        Get
            Return _CONSULTANT
        End Get
        Set(ByVal Value As Short)
            _CONSULTANT = Value
        End Set
    End Property

    Public Property ASSOCIATE() As Short
        Get
            Return _ASSOCIATE
        End Get
        Set(ByVal Value As Short)
            _ASSOCIATE = Value
        End Set
    End Property

    Public Property HIERLEVEL() As Integer
        Get
            Return _HIERLEVEL
        End Get
        Set(ByVal Value As Integer)
            _HIERLEVEL = Value
        End Set
    End Property


    Public Property HIERPATH() As String
        Get
            Return _HIERPATH
        End Get
        Set(ByVal Value As String)
            _HIERPATH = Value
        End Set
    End Property

    Public Property HASSUBCOMPANY() As Boolean
        Get
            Return _HASSUBCOMPANY
        End Get
        Set(ByVal Value As Boolean)
            _HASSUBCOMPANY = Value
        End Set
    End Property

    Public Property PASSWORD() As String
        Get
            Return _PASSWORD
        End Get
        Set(ByVal Value As String)
            _PASSWORD = Value
        End Set
    End Property

    'memberno 20100323
    Public Property MEMBERSHIP_NO() As String
        Get
            Return _MEMBERSHIP_NO
        End Get
        Set(ByVal Value As String)
            _MEMBERSHIP_NO = Value
        End Set
    End Property


    'Company Profile dir
    Public Property PROFILE() As String
        Get
            Return _PROFILE
        End Get
        Set(ByVal Value As String)
            _PROFILE = Value
        End Set
    End Property

    'Company AfterMarket Download dir url
    Public Property PRODUCT_DIR_URL() As String
        Get
            Return _PRODUCT_DIR_URL
        End Get
        Set(ByVal Value As String)
            _PRODUCT_DIR_URL = Value
        End Set
    End Property

End Class
''' <summary>
''' Object from PhoneNumber table
''' </summary>
''' <remarks></remarks>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)> _
<Serializable()> _
Public Class ActPhoneNumberTO
    Inherits TransferObject
    ''' <summary>
    ''' These field names are part of the serialized form, as in ActCompanyTO, and must stay
    ''' unchanged for stored data to keep loading.
    ''' </summary>
    Private _NUMBERVALUE As String
    Private _NUMBERDISPLAY As String
    Private _SUFFIX As String
    ''' <summary>
    ''' This stays 0 until it is set, and 0 also results from reading an empty record.
    ''' </summary>
    Private _COUNTRYCODE As Integer

    'Phone no value (we adding just numbers, without any formating, the user can enter 
    'a formatted phone no, our code will remove all formatings and add only the digits to 
    'this property )
    Public Property NUMBERVALUE() As String
        Get
            Return _NUMBERVALUE
        End Get
        Set(ByVal Value As String)
            ' The setter stores the value exactly as given. It does not strip formatting or
            ' check that only digits are present, so the caller must do that before assigning.
            _NUMBERVALUE = Value
        End Set
    End Property

    'Phone no display (bellow we offer special collection which return phone no we building 
    'based on client Country code and Phone no VALUE eg. a phone no value of plain digits would
    'return to the client such a collection with the formatted phone no )
    Public Property NUMBERDISPLAY() As String
        Get
            Return _NUMBERDISPLAY
        End Get
        Set(ByVal Value As String)
            _NUMBERDISPLAY = Value
        End Set
    End Property

    'Just Suffix like 888 in a phone no with ext 888
    Public Property SUFFIX() As String
        Get
            Return _SUFFIX
        End Get
        Set(ByVal Value As String)
            _SUFFIX = Value
        End Set
    End Property

    'Country code if the phone no is not located in US
    Public Property COUNTRYCODE() As Integer
        Get
            Return _COUNTRYCODE
        End Get
        Set(ByVal Value As Integer)
            _COUNTRYCODE = Value
        End Set
    End Property
End Class
