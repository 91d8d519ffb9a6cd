' Opens one SQL Server connection from the SqlServer, SqlDatabase, SqlUser and SqlPassword
' settings and keeps it in the shared Connection field. Every lookup here uses that field, so
' OpenConnection must run first. Counts of projects and employees are read once and reused behind
' loaded flags. Employee ids are memoised per name and per code in dictionaries created on first
' use.
Imports System.Data.SqlClient

Module DatabaseConnection
    Friend Connection As SqlConnection
    Private m_cachedIdLoaded As Boolean
    Private m_cachedId As Integer
    Private m_countLoaded As Boolean
    Private m_cachedCount As Integer
    Private m_totalLoaded As Boolean
    Private m_cachedTotal As Integer
    Private m_idsByName As Dictionary(Of String, Integer)
    Private m_idsByCode As Dictionary(Of String, Integer)

    Friend Sub OpenConnection()
        Dim server As String = AdvantageCommonCode.Settings.getValue("SqlServer")
        Dim database As String = AdvantageCommonCode.Settings.getValue("SqlDatabase")
        Dim userName As String = AdvantageCommonCode.Settings.getValue("SqlUser")
        Dim password As String = AdvantageCommonCode.Settings.getValue("SqlPassword")
        Dim connectionString As String = "Data Source=" & server & ";Initial Catalog=" & database & ";User ID=" & userName & ";Password=" & password
        Connection = New SqlConnection(connectionString)
        Connection.Open()
        ' Resetting these flags makes the next GetCachedId and GetCachedCount query the new
        ' connection. The employee total flag and the id dictionaries are left as they are.
        m_cachedIdLoaded = False
        m_countLoaded = False
    End Sub

    Friend Sub CloseConnection()
        Connection.Close()
    End Sub

    Friend Function GetCachedId() As Integer
        If Not m_cachedIdLoaded Then
            m_cachedId = 0
            Dim companyCode As String = AdvantageCommonCode.Settings.getValue("CompanyCode")
            ' Looks up the companies id for the CompanyCode setting. A code with no row throws
            ' FatalException instead of returning 0.
            Dim command As New SqlCommand("SELECT id FROM companies WHERE code = @code", Connection)
            command.Parameters.AddWithValue("@code", companyCode)
            Dim reader As SqlDataReader = command.ExecuteReader()
            If reader.Read() Then
                m_cachedId = CInt(reader(0))
            Else
                Throw New AdvantageCommonCode.FatalException("The company " & companyCode & " could not be found")
            End If
            reader.Close()
        End If
        Return m_cachedId
    End Function

    Friend Function GetCachedCount() As Integer
        If Not m_countLoaded Then
            ' COUNT(*) always yields a number, so the first call fixes the value until
            ' OpenConnection clears m_countLoaded.
            m_cachedCount = CInt(New SqlCommand("SELECT COUNT(*) FROM projects", Connection).ExecuteScalar())
            m_countLoaded = True
        End If
        Return m_cachedCount
    End Function

    Friend Function GetCachedTotal() As Object
        If Not m_totalLoaded Then
            ' The total is stored as Integer but returned as Object. Nothing here clears
            ' m_totalLoaded, so the first count is kept across reconnections.
            m_cachedTotal = CInt(New SqlCommand("SELECT COUNT(*) FROM employees", Connection).ExecuteScalar())
            m_totalLoaded = True
        End If
        Return m_cachedTotal
    End Function

    Friend Function GetIdByName(ByVal name As String) As Integer
        If m_idsByName Is Nothing Then
            m_idsByName = New Dictionary(Of String, Integer)()
        End If
        ' Keys are compared case-sensitively, so "ABC" and "abc" are queried and stored
        ' separately.
        If Not m_idsByName.ContainsKey(name) Then
            Dim command As New SqlCommand("SELECT id FROM employees WHERE name = @name", Connection)
            command.Parameters.AddWithValue("@name", name)
            ' With no matching row, ExecuteScalar returns Nothing and CInt turns it into 0. That 0
            ' is cached, so later calls for the same name return 0 without querying.
            m_idsByName(name) = CInt(command.ExecuteScalar())
        End If
        Return m_idsByName(name)
    End Function

    Friend Function GetIdByCode(ByVal code As String) As Integer
        If m_idsByCode Is Nothing Then
            m_idsByCode = New Dictionary(Of String, Integer)()
        End If
        If Not m_idsByCode.ContainsKey(code) Then
            Dim command As New SqlCommand("SELECT id FROM employees WHERE code = @code", Connection)
            command.Parameters.AddWithValue("@code", code)
            ' This uses the same memoising as GetIdByName but keys by employee code in its own
            ' dictionary, so an unknown code is also cached as 0.
            m_idsByCode(code) = CInt(command.ExecuteScalar())
        End If
        Return m_idsByCode(code)
    End Function

    Friend Function GetTrueLabel(ByVal value As Object) As String
        Dim label As String
        ' The comparison is late-bound on Object. A true value gives "Yes", and anything else
        ' gives Nothing rather than "No".
        If value = True Then
            label = "Yes"
        Else
            label = Nothing
        End If
        Return label
    End Function

    Friend MustInherit Class CacheBase
        Private m_loaded As Boolean
        Private m_count As Integer
        Private m_values As Dictionary(Of String, Object)

        Protected Sub New()
        End Sub
    End Class

End Module
