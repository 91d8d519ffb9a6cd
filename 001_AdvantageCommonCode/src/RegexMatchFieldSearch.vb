''' <summary>
''' A DatabaseSearch fixed to the RegexMatchField search type. Its optional table and column names
''' default to empty strings and go straight to the base.
''' </summary>
Public Class RegexMatchFieldSearch
    Inherits DatabaseSearch

    Public Sub New(ByVal connection As SecureDatabaseAccess,
                   ByVal searchValue As String,
                   Optional ByVal tableNameToSearch As String = "",
                   Optional ByVal columnNameToSearch As String = "")
        MyBase.New(connection, SearchType.RegexMatchField, searchValue, tableNameToSearch, columnNameToSearch)
    End Sub
End Class
