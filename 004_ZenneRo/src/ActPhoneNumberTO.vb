' Holds a single phone number's four values in a serializable object, each property reading and
' writing its private field directly with no checks; ActCompanyTO carries the same four members.
Imports System.Reflection

<Serializable(),
 System.Reflection.Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False)> _
Public Class ActPhoneNumberTO
    Inherits TransferObject

#Region "Class Level Properties"

    ''' <summary>
    ''' The string fields read Nothing until a setter runs.
    ''' </summary>
    Private [_NUMBERVALUE] As System.String = Nothing
    Private [_NUMBERDISPLAY] As System.String = Nothing
    Private [_SUFFIX] As System.String = Nothing
    ''' <summary>
    ''' Initialising with Nothing gives Int32's default, so an unset country code reads 0, the same
    ''' as an assigned 0.
    ''' </summary>
    Private [_COUNTRYCODE] As System.Int32 = Nothing
    Public Property [NUMBERVALUE] As System.String
        Get
            Return [_NUMBERVALUE]
        End Get
        Set(ByVal value As System.String)
            [_NUMBERVALUE] = Value
        End Set
    End Property
    Public Property [NUMBERDISPLAY] As System.String
        Get
            Return [_NUMBERDISPLAY]
        End Get
        Set(ByVal value As System.String)
            [_NUMBERDISPLAY] = Value
        End Set
    End Property
    Public Property [SUFFIX] As System.String
        Get
            Return [_SUFFIX]
        End Get
        Set(ByVal value As System.String)
            [_SUFFIX] = Value
        End Set
    End Property
    Public Property [COUNTRYCODE] As System.Int32
        Get
            Return [_COUNTRYCODE]
        End Get
        Set(ByVal value As System.Int32)
            [_COUNTRYCODE] = Value
        End Set
    End Property
#End Region


End Class
