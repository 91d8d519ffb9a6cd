' Holds the shared data shapes for a local data cache. These are a file-type enum, per-table cache
' state, per-table load settings, filter options, and small buffer and record holders.
' ArrayContractResolver plugs into Json.NET so that dictionaries serialize as JSON arrays of their
' entries instead of as objects. The classes carry no logic beyond defaults, and fields
' initialized to Nothing are replaced by the constructor where a class has one.
Imports Newtonsoft.Json
Imports System.Text
Imports Newtonsoft.Json.Serialization
Imports System.Collections

Public Module DataCacheClasses

    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    <Serializable()>
    Public Enum SageDataCacheFileType
        ''' <summary>
        ''' Explicit values keep each member's number fixed, which matters because Json.NET writes
        ''' enums as integers by default.
        ''' </summary>
        ACCOUNTS = 0
        PAYROLL = 1
    End Enum

    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    <Serializable()>
    Public Class SageDataCacheFileData
        Public Property table As String
        Public Property sageDataPath As String
        Public Property timestamp As Date
        ''' <summary>
        ''' This property is Friend rather than Public, so Json.NET's default member selection
        ''' leaves the cached rows out of serialized output.
        ''' </summary>
        Friend Property data As List(Of SageDataObjectWithHash)
        Public Property existsInDatabase As Boolean
        Public Property updateRunning As Boolean
        Public Property mostRecentRefreshRequestedTimestamp As Date
        Public Property initialDataLoadDone As Boolean = False
    End Class

    Friend Class ArrayContractResolver
        Inherits DefaultContractResolver

        Protected Overrides Function CreateContract(objectType As Type) As JsonContract

            Dim interfaces = objectType.GetInterfaces()
            ' Matches either the non-generic IDictionary or any IDictionary(Of K, V). For example,
            ' Dictionary(Of String, Integer) implements IDictionary(Of String, Integer), whose
            ' generic definition is IDictionary(Of ,), so it gets an array contract.
            If interfaces.Any(Function(s) s = GetType(IDictionary) OrElse s.IsGenericType AndAlso s.GetGenericTypeDefinition() = GetType(IDictionary(Of ,))) Then
                ' An array contract makes Json.NET write the dictionary as a list of its key/value
                ' pair entries rather than as a JSON object, so keys need not be turned into
                ' property-name strings.
                Return MyBase.CreateArrayContract(objectType)
            End If

            Return MyBase.CreateContract(objectType)

        End Function

    End Class

    Friend Class CacheBuffer

        Public sb As StringBuilder = Nothing
        Public enumerators As List(Of Object) = Nothing
        Public sbiterator As Integer = 0
        Public fields As List(Of CacheRecord) = Nothing

        ''' <summary>
        ''' Replaces the Nothing initializers with empty collections and a zero position, so a fresh
        ''' buffer can be appended to without null checks.
        ''' </summary>
        Friend Sub New()
            sb = New StringBuilder()
            enumerators = New List(Of Object)()
            sbiterator = 0
            fields = New List(Of CacheRecord)()
        End Sub

    End Class

    Friend Class CacheRecord

        Public fieldName As String = Nothing
        Public fieldValue As List(Of Object) = Nothing

        Friend Sub New()
            fieldName = String.Empty
            fieldValue = New List(Of Object)()
        End Sub

        Friend Sub New(fieldName As String, fieldValue As List(Of Object))
            Me.fieldName = fieldName
            ' Stores the caller's list reference itself, so later changes made through either
            ' reference are seen by both.
            Me.fieldValue = fieldValue
        End Sub

    End Class

    Friend Class FilterOptions

        Public Property isPreset As Boolean = False
        Public Property preset As String = Nothing
        Public Property allFields As Boolean = False
        Public Property allChildren As String = Nothing
        Public Property accountsEnabled As Boolean = False
        Public Property accountsFolder As String = Nothing
        Public Property payrollEnabled As Boolean = False
        Public Property payrollFolder As String = Nothing

    End Class

    Friend Class ReservedPlaceholder

    End Class

    Friend Class CacheFileSettings

        Public Property tableName As String
        Public Property dataPath As String
        Public Property fileType As SageDataCacheFileType
        Public Property isEnabled As Boolean = False
        Public Property isRunning As Boolean = False
        Public Property retryCount As Integer = 0
        Public Property loadCompleted As Boolean = False
        Public Property priorToInitialDataLoad As Boolean = False
        Public Property keepInMemory As Boolean = False
        Public Property loadOrder As Integer = 0

    End Class

End Module
