Imports System.Runtime.Serialization
Imports System.Reflection
Imports System.Security.Permissions

<Serializable()> _
<Global.System.Reflection.Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False)> _
Public Class MutexNotObtainedException
    Inherits Exception

#Region "Private instance variables"
    Private _theMessage As String
#End Region

#Region "Public constructors"
    ''' <summary>
    ''' The message goes to the Exception base, so Message and ToString report it.
    ''' </summary>
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    ''' <summary>
    ''' Passing an empty string leaves Message empty rather than the runtime's generic default text.
    ''' </summary>
    Public Sub New()
        MyBase.New(String.Empty)
    End Sub

    ''' <summary>
    ''' This is the constructor signature the serialization runtime looks for when it rebuilds an
    ''' instance from a stream.
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
    End Sub
#End Region

#Region "Base class overrides"
    ''' <summary>
    ''' The runtime calls this hook to write the exception's data when the exception is serialized.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
    End Sub
#End Region

    Private Property theMessage() As String
        Get
            Return _theMessage
        End Get
        Set(value As String)
            _theMessage = Value
        End Set
    End Property
End Class
