' Carries one company record's values in a plain serializable holder. Each private field backs one
' property: the getter returns the field, and the setter stores the given value unchanged, with no
' validation, conversion or cross-field rule. Since nothing is computed, callers may fill and read
' the object in any order, and a field never set keeps its type's default. The last four members
' repeat those of ActPhoneNumberTO by name and type, but neither class derives from the other, so
' moving a number between them means copying each property in turn.
Imports System.Reflection

''' <summary>
''' Because the class is marked Serializable, formatter-based serialization writes every field by
''' name, private ones included, so renaming or retyping a field changes what a stored or sent copy
''' must match.
''' </summary>
<Serializable(),
 System.Reflection.Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False)>
Public Class ActCompanyTO
    Inherits TransferObject

#Region "Class Level Properties"

    Private [_COMPANYID] As System.Guid
    Private [_NAME] As System.String
    Private [_REGION] As System.String
    Private [_WEBADDRESS] As System.String
    ''' <summary>
    ''' A DateTime field cannot hold a missing value, so an unset edit date reads DateTime.MinValue.
    ''' </summary>
    Private [_EDITDATE] As System.DateTime
    Private [_CompanyEmail] As String
    ''' <summary>
    ''' The Int16 fields hold only -32768 to 32767. Converting a larger Integer such as 40000 to
    ''' Int16, as CShort or an implicit conversion does, throws OverflowException, because VB checks
    ''' integer overflow by default instead of wrapping.
    ''' </summary>
    Private [_BFPA] As System.Int16
    Private [_BFPDA] As System.Int16
    Private [_LINE1] As System.String
    Private [_LINE2] As System.String
    Private [_LINE3] As System.String
    Private [_CITY] As System.String
    Private [_STATE] As System.String
    Private [_POSTALCODE] As System.String
    Private [_COLLEGE] As System.Int16
    Private [_CONSULTANT] As System.Int16
    Private [_ASSOCIATE] As System.Int16
    Private [_HIERLEVEL] As System.Int32
    Private [_HIERPATH] As System.String
    Private [_HASSUBCOMPANY] As System.Boolean
    Private [_PASSWORD] As System.String
    Private [_MEMBERSHIP_NO] As System.String
    Private [_PROFILE] As System.String
    Private [_PRODUCT_DIR_URL] As System.String
    ''' <summary>
    ''' String fields start as Nothing even without an initializer, so these three assignments
    ''' change nothing, and a reader gets Nothing until a setter runs.
    ''' </summary>
    Private [_NUMBERVALUE] As System.String = Nothing
    Private [_NUMBERDISPLAY] As System.String = Nothing
    Private [_SUFFIX] As System.String = Nothing
    ''' <summary>
    ''' Assigning Nothing to an Int32 yields its default, so _COUNTRYCODE starts at 0, and an unset
    ''' country code cannot be told apart from a stored 0.
    ''' </summary>
    Private [_COUNTRYCODE] As System.Int32 = Nothing
    Public Property [COMPANYID] As System.Guid
        Get
            Return [_COMPANYID]
        End Get
        Set(ByVal value As System.Guid)
            [_COMPANYID] = Value
        End Set
    End Property
    Public Property [NAME] As System.String
        Get
            Return [_NAME]
        End Get
        Set(ByVal value As System.String)
            [_NAME] = Value
        End Set
    End Property
    Public Property [REGION] As System.String
        Get
            Return [_REGION]
        End Get
        Set(ByVal value As System.String)
            [_REGION] = Value
        End Set
    End Property
    Public Property [WEBADDRESS] As System.String
        Get
            Return [_WEBADDRESS]
        End Get
        Set(ByVal value As System.String)
            [_WEBADDRESS] = Value
        End Set
    End Property
    ''' <summary>
    ''' Friend limits EDITDATE to code in the same assembly, so outside callers can neither read nor
    ''' set it, though serialization still carries its field.
    ''' </summary>
    Friend Property [EDITDATE] As System.DateTime
        Get
            Return [_EDITDATE]
        End Get
        Set(ByVal value As System.DateTime)
            [_EDITDATE] = Value
        End Set
    End Property
    ''' <summary>
    ''' Unlike the bracketed members, this one is declared with the VB String alias, which is the
    ''' same System.String type; the brackets elsewhere only escape names and add no meaning.
    ''' </summary>
    Public Property CompanyEmail As String
        Get
            Return _CompanyEmail
        End Get
        Set(ByVal value As String)
            _CompanyEmail = value
        End Set
    End Property
    Public Property [BFPA] As System.Int16
        Get
            Return [_BFPA]
        End Get
        Set(ByVal value As System.Int16)
            [_BFPA] = Value
        End Set
    End Property
    Public Property [BFPDA] As System.Int16
        Get
            Return [_BFPDA]
        End Get
        Set(ByVal value As System.Int16)
            [_BFPDA] = Value
        End Set
    End Property
    Public Property [LINE1] As System.String
        Get
            Return [_LINE1]
        End Get
        Set(ByVal value As System.String)
            [_LINE1] = Value
        End Set
    End Property
    Public Property [LINE2] As System.String
        Get
            Return [_LINE2]
        End Get
        Set(ByVal value As System.String)
            [_LINE2] = Value
        End Set
    End Property
    Public Property [LINE3] As System.String
        Get
            Return [_LINE3]
        End Get
        Set(ByVal value As System.String)
            [_LINE3] = Value
        End Set
    End Property
    Public Property [CITY] As System.String
        Get
            Return [_CITY]
        End Get
        Set(ByVal value As System.String)
            [_CITY] = Value
        End Set
    End Property
    Public Property [STATE] As System.String
        Get
            Return [_STATE]
        End Get
        Set(ByVal value As System.String)
            [_STATE] = Value
        End Set
    End Property
    Public Property [POSTALCODE] As System.String
        Get
            Return [_POSTALCODE]
        End Get
        Set(ByVal value As System.String)
            [_POSTALCODE] = Value
        End Set
    End Property
    Public Property [COLLEGE] As System.Int16
        Get
            Return [_COLLEGE]
        End Get
        Set(ByVal value As System.Int16)
            [_COLLEGE] = Value
        End Set
    End Property
    Public Property [CONSULTANT] As System.Int16
        Get
            Return [_CONSULTANT]
        End Get
        Set(ByVal value As System.Int16)
            [_CONSULTANT] = Value
        End Set
    End Property
    Public Property [ASSOCIATE] As System.Int16
        Get
            Return [_ASSOCIATE]
        End Get
        Set(ByVal value As System.Int16)
            [_ASSOCIATE] = Value
        End Set
    End Property
    ''' <summary>
    ''' HIERLEVEL, HIERPATH and HASSUBCOMPANY are stored independently, and nothing here keeps them
    ''' consistent with one another; any agreement between them rests on the code that fills the
    ''' object.
    ''' </summary>
    Public Property [HIERLEVEL] As System.Int32
        Get
            Return [_HIERLEVEL]
        End Get
        Set(ByVal value As System.Int32)
            [_HIERLEVEL] = Value
        End Set
    End Property
    Public Property [HIERPATH] As System.String
        Get
            Return [_HIERPATH]
        End Get
        Set(ByVal value As System.String)
            [_HIERPATH] = Value
        End Set
    End Property
    Public Property [HASSUBCOMPANY] As System.Boolean
        Get
            Return [_HASSUBCOMPANY]
        End Get
        Set(ByVal value As System.Boolean)
            [_HASSUBCOMPANY] = Value
        End Set
    End Property
    ''' <summary>
    ''' The setter keeps the value exactly as passed, and the field is serialized along with the
    ''' rest of the object.
    ''' </summary>
    Public Property [PASSWORD] As System.String
        Get
            Return [_PASSWORD]
        End Get
        Set(ByVal value As System.String)
            [_PASSWORD] = Value
        End Set
    End Property
    Public Property [MEMBERSHIP_NO] As System.String
        Get
            Return [_MEMBERSHIP_NO]
        End Get
        Set(ByVal value As System.String)
            [_MEMBERSHIP_NO] = Value
        End Set
    End Property
    Public Property [PROFILE] As System.String
        Get
            Return [_PROFILE]
        End Get
        Set(ByVal value As System.String)
            [_PROFILE] = Value
        End Set
    End Property
    Public Property [PRODUCT_DIR_URL] As System.String
        Get
            Return [_PRODUCT_DIR_URL]
        End Get
        Set(ByVal value As System.String)
            [_PRODUCT_DIR_URL] = Value
        End Set
    End Property
    ''' <summary>
    ''' These four members match ActPhoneNumberTO's in name, type and starting value, so code
    ''' copying between the two classes can pair them by name.
    ''' </summary>
    Public Property [NUMBERVALUE] As System.String
        Get
            Return [_NUMBERVALUE]
        End Get
        Set(ByVal value As System.String)
            [_NUMBERVALUE] = value
        End Set
    End Property
    Public Property [NUMBERDISPLAY] As System.String
        Get
            Return [_NUMBERDISPLAY]
        End Get
        Set(ByVal value As System.String)
            [_NUMBERDISPLAY] = value
        End Set
    End Property
    Public Property [SUFFIX] As System.String
        Get
            Return [_SUFFIX]
        End Get
        Set(ByVal value As System.String)
            [_SUFFIX] = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as an Int32 with no range check, so any integer, including a negative one, is kept as
    ''' given.
    ''' </summary>
    Public Property [COUNTRYCODE] As System.Int32
        Get
            Return [_COUNTRYCODE]
        End Get
        Set(ByVal value As System.Int32)
            [_COUNTRYCODE] = value
        End Set
    End Property
#End Region


End Class
