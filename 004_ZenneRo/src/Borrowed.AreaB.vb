' BORROWED, NOT THE PROJECT'S CODE: minimal copies of area-A types (EventLogWriter.vb, Globals.vb,
' StartupChecks.vb, SystemHelpers.vb, ZenneRoRequestResponseMessageClasses.vb) that the area-B files
' need while those files are in NotCompilingYet. Only the members area B uses; each goes once its
' owner's file compiles.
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
