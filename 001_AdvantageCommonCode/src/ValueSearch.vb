''' <summary>
''' Database search always using SearchType.Value; connection, value and optional table and column
''' pass to the base.
''' </summary>
Public Class ValueSearch
    Inherits DatabaseSearch

    Public Sub New(ByVal connection As SecureDatabaseAccess, ByVal searchValue As Object, Optional ByVal tableNameToSearch As String = "", Optional ByVal columnNameToSearch As String = "")
        MyBase.New(connection, SearchType.Value, searchValue, tableNameToSearch, columnNameToSearch)
    End Sub
End Class
