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

Friend Module Globals
    Friend CurrentCompany As ZenneRo.Company = Nothing
End Module

Friend Module CompanySettings
    Friend Function BuildKeySuffix(ByVal pCompanyNo As Integer) As String
        If pCompanyNo <= 0 Then
            BuildKeySuffix = String.Empty
        Else
            BuildKeySuffix = "Company" & pCompanyNo.ToString
        End If
    End Function
End Module

Friend Module StartupChecks
    Friend Function CheckLicense() As Boolean
        Throw New NotImplementedException()
    End Function

    Friend Function PrefixMessage(ByVal message As String) As String
        Return StringTable.GetString(-54052749) & message
    End Function

    Friend Function IsEnabled() As Boolean
        Return False
    End Function

    Friend Sub Notify(ByVal companyId As Integer, ByVal ticketType As Integer, ByVal message As String)
        Throw New NotImplementedException()
    End Sub
End Module

Friend Module SystemHelpers
    Friend Sub ReleaseComObject(ByRef comObject As Object)
        comObject = Nothing
    End Sub

    Friend Sub CollectGarbage()
        GC.WaitForPendingFinalizers()
        GC.Collect()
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

' Area A's RecordBatch (ZenneRoRequestResponseMessageClasses.vb) holds these lists as
' buyersToCopy/shelvesToCopy/usersToCopy; area B calls them under the names below.
Friend NotInheritable Class RecordBatch
    Private recordsToAdd As New List(Of String)
    Private recordsToUpdate As New List(Of String)
    Private recordsToDelete As New List(Of String)

    Friend Function getRecordsToAdd() As List(Of String)
        Return recordsToAdd
    End Function

    Friend Function getRecordsToUpdate() As List(Of String)
        Return recordsToUpdate
    End Function

    Friend Function getRecordsToDelete() As List(Of String)
        Return recordsToDelete
    End Function
End Class
