''' <summary>
''' Exact match of entire fields for exact search value.
''' </summary>
''' <remarks></remarks>
Public Class ExactMatchFieldSearch
    Inherits DatabaseSearch

#Region "Public Constructors"

    ''' <summary>
    ''' Constructor for exact match search
    ''' </summary>
    ''' <param name="searchValue"></param>
    ''' <remarks></remarks>
    Public Sub New(connection As SecureDatabaseAccess, searchValue As String, Optional tableNameToSearch As String = "", Optional columnNameToSearch As String = "")
        ' Fixes the search type to ExactMatchField. The search runs in the base constructor, so
        ' results are ready when New returns.
        MyBase.New(connection, SearchType.ExactMatchField, searchValue, tableNameToSearch, columnNameToSearch)
    End Sub

#End Region

End Class
