''' <summary>
''' The current company of the accounting package: its number (the data version of its files, 22 to
''' 31), its data folder, and its database object, a stand-in from AccountingCom.
''' </summary>
Friend Module CompanyData

    Friend CompanyNumber As Integer = 0
    Private companyDatabase As AccountingCom.DtaCompanyDatabase = Nothing

    Friend Function getCompanyNumber() As Integer
        Return CompanyNumber
    End Function

    Friend Sub loadCompanyTables(tables As Object, exclusive As Boolean, openMode As Short, companyId As Integer, readOnlyAccess As Boolean, showErrors As Boolean)
        If companyDatabase Is Nothing Then
            companyDatabase = New AccountingCom.DtaCompanyDatabase()
        End If
    End Sub

    Friend Sub unloadCompanyTables(saveChanges As Boolean, release As Boolean, showErrors As Boolean)
        If release Then
            companyDatabase = Nothing
        End If
    End Sub

    Friend Function getCompanyDatabase(withLineNumbers As Boolean, exclusive As Boolean) As Object
        loadCompanyTables(Nothing, exclusive, 0S, 0, False, False)
        Return companyDatabase
    End Function

End Module

Friend Module CompanyPaths

    ''' <summary>
    ''' The data folder of the current company; file names are appended to it.
    ''' </summary>
    Friend CompanyDirectory As String = String.Empty

    Friend Function getCompanyDirectory() As String
        Return CompanyDirectory
    End Function

End Module

Friend Module CompanyTables

    ''' <summary>
    ''' The records of a table of the current company whose fields hold every value of the filter.
    ''' </summary>
    Friend Function getFilteredTable(tableName As String, filter As Dictionary(Of String, String), sortFields As Object) As AccountingCom.DtaFilteredTable
        Return New AccountingCom.DtaFilteredTable(CType(CompanyData.getCompanyDatabase(False, False), AccountingCom.DtaCompanyDatabase), tableName, filter)
    End Function

End Module

Namespace Constants
    Friend Enum lineNumberConstants
        withLineNumbers = 1
    End Enum
End Namespace
