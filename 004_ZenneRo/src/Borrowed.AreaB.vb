' BORROWED, NOT THE PROJECT'S CODE: minimal copies of area-A types (Constants.vb, EventLogWriter.vb,
' Globals.vb, CompanySettings.vb, StartupChecks.vb, SystemHelpers.vb) and of two 001 classes not yet
' compiling there (Settings, Licencing), that the area-B files need while those files are in
' NotCompilingYet. Only the members area B uses. The lead drops this file at merge in favour of
' area A's and 001's own.
Friend Module Constants

    Friend Enum ConnectionMode
        NONE = 0
        Normal = 1
        Direct
        LiveDatabase
        odbc
        MINDEE
        INTUIT_QBO
        SAGE_50_WEB
        SAGE_50_CLOUD
        SAGE_50_HOSTED
        _MYOB
    End Enum

    Friend Enum LoadingMode
        All
    End Enum

    Friend Enum StringConstants
        Unknown = 0
    End Enum

    Friend Enum SdoProgramType
        Unknown = 0
    End Enum

    Friend Enum ShareFlags
        EXCLUSIVE
        WRITE
        READ
        [SHARED]
        READ_WRITE
    End Enum

End Module

Partial Friend Module EventLogWriter

    Friend Enum LogLevel
        VERBOSE = 0
        TRACE = 0
        READ = 0
        DEBUG = 1
        INFO = 2
        Information = 2
        Informational = 2
        WARNING = 3
        ERR = 4
        [ERROR] = 4
        ERRORINFO = 4
        ERR_RECOVERABLE = 4
        Abnormal = 4
        ALERT = 5
    End Enum

    Friend Sub WriteLog(ByVal level As LogLevel, ByVal message As String, ByVal eventId As UInt16, ByVal taskId As Short, ByVal transactionID As Int32)
        Console.Error.WriteLine(level.ToString() & " " & eventId & ": " & message)
    End Sub

End Module

Namespace Global.AdvantageCommonCode

    Public Class Settings
        ' No settings document is loaded in this copy; 001's returns String.Empty then too.
        Public Shared Function getValue(parameterName As String) As String
            Return String.Empty
        End Function

        Public Shared Function getBooleanValue(parameterName As String) As Boolean
            Return False
        End Function

        Public Shared Sub updateSettings(Optional logFilePath As String = Nothing)
        End Sub
    End Class

    Public Module Licencing
        Public Class Licence
            ' No licence is held in this copy: the check refuses.
            Public Shared Function getSerialNumber(year As Integer) As String
                Throw New FatalException("No licence")
            End Function

            Public Shared Function getActivationKey(year As Integer) As String
                Throw New FatalException("No licence")
            End Function
        End Class
    End Module

End Namespace


' ---- generated below: copies of area-A members ----

Friend Class ComponentException
    Inherits RecordFile
    Protected Sub New()
    End Sub
    Protected Sub New(ByVal label As String, ByVal elementSizeBytes As Integer)
        MyBase.New(RecordFile.GetDataDirectory() & label, elementSizeBytes)
    End Sub
End Class

Friend Module Globals
    Friend CurrentCompany As ZenneRo.Company = Nothing
    Friend Database As SageDataCache2 = Nothing
    Friend Busy As Boolean = False
    Friend UserSession As Object = Nothing
End Module

Friend NotInheritable Class CompanySettings
    Friend Shared Function BuildKeySuffix(ByVal pCompanyNo As Integer) As String
        If pCompanyNo <= 0 Then
            BuildKeySuffix = String.Empty
        Else
            BuildKeySuffix = "Company" & pCompanyNo.ToString
        End If
    End Function
End Class

Friend Module StartupChecks
    Friend Function CheckLicense() As Boolean
        Throw New NotImplementedException()
    End Function
    Friend Function PrefixMessage(ByVal message As String) As String
        Return StringTable.GetString(-54052749) & message
    End Function
    Friend Function IsEnabled() As Boolean
        ' Always returns False.
        Return False
    End Function
    Friend Sub Notify(ByVal companyId As Integer, ByVal ticketType As Integer, ByVal message As String)
        Throw New NotImplementedException()
    End Sub
End Module

Friend Module SystemHelpers
    Friend Sub ReleaseComObject(ByRef comObject As Object)
        Try
            If Not comObject Is Nothing Then
                Dim remaining As Integer = 0

                ' Calls Runtime.InteropServices.Marshal.ReleaseComObject until the count reaches zero, so the runtime
                ' wrapper is fully released even if it was handed out several times.
                Do
                    remaining = Runtime.InteropServices.Marshal.ReleaseComObject(comObject)
                Loop While remaining > 0
            End If

            comObject = Nothing

        Catch
            ' Any release error is swallowed. The caller's variable is still cleared, and the
            ' Finally collection always runs.
            comObject = Nothing
        Finally
            GC.Collect()
        End Try
    End Sub
    Friend Sub CollectGarbage()
        Try

            ' Finalizers are drained before collecting so objects freed by them are reclaimed in
            ' the same pass.
            GC.WaitForPendingFinalizers()
            GC.Collect()

        Catch
            ' ignored
        End Try
    End Sub
    Friend Sub EnsureDirectory(ByVal path As String)

        ' Only IO and access failures become recoverable errors that carry the path. Other
        ' exceptions, such as an invalid path, propagate. Missing parent folders are created too.
        Try

            If Not System.IO.Directory.Exists(path) Then
                System.IO.Directory.CreateDirectory(path)
            End If

        Catch ioEx As IO.IOException

            Throw New AdvantageCommonCode.RecoverableException(StringTable.GetString(-54102160) & path & StringTable.GetString(-54432998))

        Catch accessEx As UnauthorizedAccessException

            Throw New AdvantageCommonCode.RecoverableException(StringTable.GetString(-54102160) & path & StringTable.GetString(-54432957))

        End Try

    End Sub
End Module

Friend Module JsonSettings
    Friend cac As String
    Friend DefaultOptions As New Newtonsoft.Json.JsonSerializerSettings With {.DateTimeZoneHandling = Newtonsoft.Json.DateTimeZoneHandling.Local, .DateFormatString = "yyyy-MM-dd", .NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore}
End Module

Friend NotInheritable Class FileHelpers
    Friend Shared Function UniqueFilePath(ByVal folderPath As String, ByVal fileName As String, ByVal extension As String, ByVal cnt As Integer) As String
        Dim cleanName As String = SanitizeFileName(fileName)
        Dim newFileName As String = folderPath & "\" & cleanName & extension
        ' The folder is created before the existence check so that the returned path can be
        ' written to straight away.
        SystemHelpers.EnsureDirectory(folderPath)
        While IO.File.Exists(newFileName)
            ' cnt is raised before use, so passing 0 makes the first alternative name use 1. The
            ' extension must include its dot.
            cnt += 1
            newFileName = folderPath & "\" & cleanName & "(" & cnt & extension
        End While
        Return newFileName
    End Function
    Friend Shared Sub WriteBytesToFile(ByRef b As Byte(), ByVal fileName As String)
        ' File.Create overwrites an existing file; a Nothing array leaves an empty file.
        Using fs As IO.FileStream = IO.File.Create(fileName)
            If b IsNot Nothing Then
                fs.Write(b, 0, b.Length)
            End If
        End Using
    End Sub
    Friend Shared Function SanitizeFileName(ByVal fileName As String) As String
        Dim invalidChars As Char() = IO.Path.GetInvalidFileNameChars()
        Dim replace As String = fileName
        For Each c As Char In invalidChars
            replace = replace.Replace(CStr(c), String.Empty)
        Next c
        Return replace
    End Function
End Class

Friend MustInherit Class DatabaseBase
    ' SageDataCache2 overrides these two; area A's DatabaseBase does not declare them yet.
    Protected Overridable Sub CreateSchema()
    End Sub
    Protected Overridable Sub OnSchemaLoaded()
    End Sub
    Friend Sub New(ByVal pDatabaseName As String, ByVal pIsMySqlDatabase As Boolean)
    End Sub
    Friend Shared Function CreateMySqlParameter(ByRef pValue As Object) As MySql.Data.MySqlClient.MySqlParameter
        Throw New NotImplementedException()
    End Function
    Friend Function ExecuteBatch(ByVal sqlCommand As String,
                                 ByVal parameters As List(Of Object),
                                 ByVal callingLine As Integer,
                                 ByVal getLastRowId As Boolean) As PageState
        Throw New NotImplementedException()
    End Function
    Friend SchemaVersion As String
    Friend Function ExecuteQuery(ByVal sqlStatement As String, ByVal sqlParameters As List(Of Object), ByVal callingLine As Integer) As DataTable
        Throw New NotImplementedException()
    End Function
    Protected Function ColumnExists(ByVal tableName As String, ByVal columnName As String) As Boolean
        Throw New NotImplementedException()
    End Function
    Friend Function ExecuteScalarString(ByVal sqlQuery As String, ByVal callingLine As Integer, ByVal logErrors As Boolean) As String
        Throw New NotImplementedException()
    End Function
End Class

Public Module DataHelpers
    Friend Function CutAtSeparator(ByVal text As String, ByVal separator As String, ByVal dropSeparator As Boolean) As String
        Throw New NotImplementedException()
    End Function
End Module
