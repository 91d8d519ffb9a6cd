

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

' Area A's RecordBatch (ZenneRoRequestResponseMessageClasses.vb) holds these lists as
' buyersToCopy/shelvesToCopy/usersToCopy; area B calls them under the names below.
Partial Class RecordBatch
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
