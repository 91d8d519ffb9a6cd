' Holds one SQL Server connection built from four values: server, database, user and password,
' taken either from Settings or from the constructor. Callers must call OpenConnection before any
' query method and CloseConnection afterwards, because every command is bound to the shared
' _sqlConnection field. Parameters arrive as name/value pairs, and each name gets an "@" prefix
' before it is added to the command. QueryList maps rows through a function the caller supplies,
' while ReadTransferObjects chooses a fixed column layout from a key string; both rely on
' ReadString and ReadDate to turn nulls and bad values into defaults. ValueHolder is a separate
' class with two string slots.
Imports AdvantageCommonCode

Public NotInheritable Class DataAccess

    ' The same SQL Server settings that DatabaseConnection reads.
    Private Const KEYNAME_HOSTNAME As String = "SqlServer"
    Private Const KEYNAME_DATABASE As String = "SqlDatabase"
    Private Const KEYNAME_SERVER_USER As String = "SqlUser"
    Private Const KEYNAME_SERVER_PASSWORD As String = "SqlPassword"
    Private Const SQL_PARAMETER_DELIMITER As String = "@"

    ''' <summary>
    ''' Stays Nothing until OpenConnection runs, and every command built in this class uses it, so
    ''' query methods need an open connection first.
    ''' </summary>
    Private _sqlConnection As SqlClient.SqlConnection

    Private databaseName As String
    Private databaseServer As String
    Private databasePassword As String
    Private databaseUser As String

    ''' <summary>
    ''' Only reads the four settings; no connection is opened here.
    ''' </summary>
    Public Sub New()
        _sqlConnection = Nothing
        databaseName = Nothing
        databaseServer = Nothing
        databasePassword = Nothing
        databaseUser = Nothing

        databaseServer = Settings.getValue(KEYNAME_HOSTNAME)
        databaseName = Settings.getValue(KEYNAME_DATABASE)
        databasePassword = Settings.getValue(KEYNAME_SERVER_PASSWORD)
        databaseUser = Settings.getValue(KEYNAME_SERVER_USER)


    End Sub

    ''' <summary>
    ''' The argument order is server, database, password, user, so the password comes before the
    ''' user.
    ''' </summary>
    Public Sub New(ds As String, db As String, dp As String, du As String)
        _sqlConnection = Nothing
        databaseName = Nothing
        databaseServer = Nothing
        databasePassword = Nothing
        databaseUser = Nothing

        databaseServer = ds
        databaseName = db
        databasePassword = dp
        databaseUser = du
    End Sub

    ''' <summary>
    ''' Reads parameters.Count, so parameters must not be Nothing; QueryList and ExecuteCommand
    ''' replace Nothing with an empty list before calling this.
    ''' </summary>
    Private Function createCommand(sql As String, isStoredProc As Boolean, parameters As List(Of KeyValuePair(Of String, Object))) As SqlClient.SqlCommand
        Dim returnValue As New SqlClient.SqlCommand(sql, _sqlConnection)
        If isStoredProc Then returnValue.CommandType = CommandType.StoredProcedure

        If parameters.Count > 0 Then
            For Each parm In parameters
                returnValue.Parameters.AddWithValue(SQL_PARAMETER_DELIMITER & parm.Key, parm.Value)
            Next
        End If

        Return returnValue
    End Function

    Friend Sub OpenConnection()
        Dim connstring As String
        ' For example, server "db1" and database "sales" give
        ' "SERVER=db1;DATABASE=sales;UID=…;PWD=…"; the values are joined as they are.
        connstring = "SERVER=" & databaseServer & ";DATABASE=" & databaseName & ";UID=" & databaseUser & ";PWD=" & databasePassword

        ' Each call puts a new connection in the field and does not close the old one, so each
        ' OpenConnection should be paired with CloseConnection.
        _sqlConnection = New SqlClient.SqlConnection(connstring)
        _sqlConnection.Open()
    End Sub

    Friend Sub CloseConnection()
        ' Fails with a null reference if OpenConnection was never called.
        _sqlConnection.Close()
    End Sub

    'regular sql datareader. read.
    Friend Function QueryList(Of T)(dataToReader As Func(Of IDataRecord, T), sql As String,
                                    isStoredProc As Boolean,
                                    parameters As List(Of KeyValuePair(Of String, Object))) As List(Of T)

        ' Comes back empty when the query returns no rows.
        Dim returnValue As New List(Of T)

        If parameters Is Nothing Then
            parameters = New List(Of KeyValuePair(Of String, Object))
        End If

        ' Using disposes the reader even when the mapper throws, so the connection is free for the
        ' next command.
        Using _rdr As SqlClient.SqlDataReader = createCommand(sql, isStoredProc, parameters).ExecuteReader

            'use the lambda expression that was passed in by the caller to map the
            'data into the type T (generically).
            While _rdr.Read()
                ' The same reader moves forward on each Read, so the mapper must copy values out
                ' rather than keep c.
                Dim c As IDataRecord = _rdr
                Dim item As T = dataToReader(c)
                returnValue.Add(item)
            End While

        End Using

        Return returnValue
    End Function

    ''' <summary>
    ''' Discards the affected row count, and errors reach the caller.
    ''' </summary>
    Friend Sub ExecuteCommand(sql As String, isStoredProc As Boolean, parameters As List(Of KeyValuePair(Of String, Object)))
        If parameters Is Nothing Then
            parameters = New List(Of KeyValuePair(Of String, Object))
        End If

        createCommand(sql, isStoredProc, parameters).ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Always runs as text SQL. Any exception is caught and written to the event log at Information
    ''' level, so the caller cannot tell that it failed.
    ''' </summary>
    Friend Sub ExecuteNonQueryLogged(sql As String, parameters As List(Of KeyValuePair(Of String, Object)))
        Dim cmd As New SqlClient.SqlCommand(sql, _sqlConnection)

        If parameters IsNot Nothing Then
            For Each parm In parameters
                cmd.Parameters.AddWithValue(SQL_PARAMETER_DELIMITER & parm.Key, parm.Value)
            Next
        End If

        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "exception in no non query: " & ex.ToString(), 0, 0, 0)

        End Try
    End Sub

    ''' <summary>
    ''' The mapDefinition key chooses which fields to fill, and columns are read by position, so the
    ''' SQL select list must match the order used in each Case. A key that matches no Case gives a
    ''' plain TransferObject for each row.
    ''' </summary>
    Friend Function ReadTransferObjects(mapDefinition As String, sql As String, parameters As List(Of KeyValuePair(Of String, Object))) As List(Of TransferObject)
        Dim returnValue As New List(Of TransferObject)
        Dim aTO As TransferObject = Nothing
        Dim _rdr As SqlClient.SqlDataReader
        Dim cmd As New SqlClient.SqlCommand(sql, _sqlConnection)

        If Not parameters Is Nothing Then
            For Each parm In parameters
                cmd.Parameters.AddWithValue(SQL_PARAMETER_DELIMITER & parm.Key, parm.Value)
            Next
        End If

        ' The reader is not in a Using block; the Finally below closes it on both success and
        ' failure.
        _rdr = cmd.ExecuteReader

        Try
            While _rdr.Read()
                Dim c As IDataRecord = _rdr

                Select Case mapDefinition

                    Case "brands"
                        aTO = New BrandTO

                        With DirectCast(aTO, BrandTO)
                            .id = _rdr.GetInt32(0)
                            .name = ReadString(_rdr, 1)
                        End With

                    Case "brand_company"
                        aTO = New BrandCompanyTO

                        With DirectCast(aTO, BrandCompanyTO)
                            .id = _rdr.GetInt32(0)
                            .brand_id = _rdr.GetInt32(1)
                            .company_id = _rdr.GetGuid(2)
                        End With
                    Case "products"
                        aTO = New ProductTO

                        With DirectCast(aTO, ProductTO)
                            .id = _rdr.GetInt32(0)
                            .code = ReadString(_rdr, 1)
                            .name = ReadString(_rdr, 2)
                        End With
                    Case "product_company"
                        aTO = New ProductCompanyTO

                        With DirectCast(aTO, ProductCompanyTO)
                            .id = _rdr.GetInt32(0)
                            .product_id = _rdr.GetInt32(1)
                            .company_id = _rdr.GetGuid(2)
                        End With
                    ' The status column is read as a byte. If it can't be read, StatusCode falls
                    ' back to 0. If the date can't be read, CreatedAt falls back to
                    ' SqlDateTime.MinValue.
                    Case "syscompany_sync"
                        aTO = New TransferRecord

                        With DirectCast(aTO, TransferRecord)
                            .RecordId(_rdr.GetGuid(0))
                            Try
                                .CreatedAt(ReadDate(_rdr, 1))
                            Catch e As Exception
                                .CreatedAt(SqlTypes.SqlDateTime.MinValue)
                            End Try
                            Try
                                .StatusCode(_rdr.GetByte(2))
                            Catch e As Exception
                                .StatusCode(0)
                            End Try
                        End With
                    Case "active_companies"
                        aTO = New TransferRecord

                        With DirectCast(aTO, TransferRecord)
                            .RecordId(_rdr.GetGuid(0))
                        End With

                    ' Reads 24 columns, 0 to 23. Most boolean flags are stored as Int16 1 or 0,
                    ' but HASSUBCOMPANY stays Boolean. Fields read with ReadString(…, False)
                    ' become an empty string when null, while NAME, HIERPATH and PASSWORD become
                    ' Nothing.
                    Case "actCompanyData"
                        aTO = New ActCompanyTO()
                        Dim aCTO As ActCompanyTO = aTO
                        With aCTO
                            .COMPANYID = _rdr.GetGuid(0)
                            .NAME = ReadString(_rdr, 1)
                            .REGION = ReadString(_rdr, 2, False)
                            .WEBADDRESS = ReadString(_rdr, 3, False)
                            .EDITDATE = ReadDate(_rdr, 4)
                            .CompanyEmail = ReadString(_rdr, 5, False)
                            .BFPA = Convert.ToInt16(_rdr.GetBoolean(6))
                            .BFPDA = Convert.ToInt16(_rdr.GetBoolean(7))
                            .LINE1 = ReadString(_rdr, 8, False)
                            .LINE2 = ReadString(_rdr, 9, False)
                            .LINE3 = ReadString(_rdr, 10, False)
                            .CITY = ReadString(_rdr, 11, False)
                            .STATE = ReadString(_rdr, 12, False)
                            .POSTALCODE = ReadString(_rdr, 13, False)
                            .COLLEGE = Convert.ToInt16(_rdr.GetBoolean(14))
                            .CONSULTANT = Convert.ToInt16(_rdr.GetBoolean(15))
                            .ASSOCIATE = Convert.ToInt16(_rdr.GetBoolean(16))
                            .HIERLEVEL = _rdr.GetInt32(17)
                            .HIERPATH = ReadString(_rdr, 18)
                            .HASSUBCOMPANY = _rdr.GetBoolean(19)
                            .PASSWORD = ReadString(_rdr, 20)
                            .MEMBERSHIP_NO = ReadString(_rdr, 21, False)
                            .PROFILE = ReadString(_rdr, 22, False)
                            .PRODUCT_DIR_URL = ReadString(_rdr, 23, False)
                        End With
                    Case "actPhoneData"
                        aTO = New ActPhoneNumberTO()
                        With DirectCast(aTO, ActPhoneNumberTO)
                            .NUMBERVALUE = ReadString(_rdr, 0)
                            .NUMBERDISPLAY = ReadString(_rdr, 1)
                            .SUFFIX = ReadString(_rdr, 2)

                            ' The column is read as Int16, so it must be a smallint; a null or
                            ' other type throws and ends the whole read.
                            .COUNTRYCODE = _rdr.GetInt16(3)
                        End With

                    'company_sync_brands
                    Case "company_sync_brands"
                        aTO = New BrandTO
                        With DirectCast(aTO, BrandTO)
                            .id = _rdr.GetInt32(0)
                        End With

                    'company_sync_brand_company
                    Case "company_sync_brand_company"
                        aTO = New BrandCompanyTO
                        With DirectCast(aTO, BrandCompanyTO)
                            .id = _rdr.GetInt32(0)
                        End With

                    'company_sync_products
                    Case "company_sync_products"
                        aTO = New ProductTO
                        With DirectCast(aTO, ProductTO)
                            .id = _rdr.GetInt32(0)
                        End With

                    'company_sync_product_company
                    Case "company_sync_product_company"
                        aTO = New ProductCompanyTO
                        With DirectCast(aTO, ProductCompanyTO)
                            .id = _rdr.GetInt32(0)
                        End With
                    Case Else
                        aTO = New TransferObject
                End Select

                returnValue.Add(aTO)
            End While
        Catch ex As Exception
            ' Rethrows with the original stack after the Finally closes the reader.
            Throw
        Finally
            _rdr.Close()
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' IIf evaluates both branches, so GetString runs even on a null column and throws; the Catch
    ''' then decides the result. With ThrowOnErr True, null gives Nothing and a non-null failure
    ''' rethrows. With ThrowOnErr False, any failure gives String.Empty.
    ''' </summary>
    Friend Shared Function ReadString(ByRef _rdr As IDataReader, column As Integer, Optional ThrowOnErr As Boolean = True) As String
        Try
            Return IIf(_rdr.IsDBNull(column), Nothing, _rdr.GetString(column))
        Catch
            If ThrowOnErr Then
                ' For example, an integer column read here with ThrowOnErr True is not null, so
                ' the cast error goes up to the caller.
                If Not _rdr.IsDBNull(column) Then Throw
                Return Nothing
            Else
                ' Here a null and a wrong-type column give the same result, an empty string.
                Return String.Empty
            End If
        End Try
    End Function

    ''' <summary>
    ''' Like ReadString, a null column makes GetDateTime throw inside IIf, so both null and
    ''' unreadable values come back as SqlDateTime.MinValue.
    ''' </summary>
    Friend Shared Function ReadDate(ByRef _rdr As IDataReader, column As Integer) As DateTime
        Try
            Return IIf(_rdr.IsDBNull(column), SqlTypes.SqlDateTime.MinValue, _rdr.GetDateTime(column))
        Catch
            Return SqlTypes.SqlDateTime.MinValue
        End Try
    End Function

End Class

''' <summary>
''' Two string slots with a getter and setter for each; nothing shown here connects them to
''' DataAccess.
''' </summary>
Friend NotInheritable Class ValueHolder

    Private _databaseServer As String

    Private _databaseName As String

    ''' <summary>
    ''' Returns Nothing until SetPrimaryValue has been called.
    ''' </summary>
    Friend Function GetPrimaryValue() As String
        Return _databaseServer
    End Function

    Friend Sub SetPrimaryValue(ByVal Value As String)
        _databaseServer = Value
    End Sub

    ''' <summary>
    ''' Returns Nothing until SetSecondaryValue has been called.
    ''' </summary>
    Friend Function GetSecondaryValue() As String
        Return _databaseName
    End Function

    Friend Sub SetSecondaryValue(ByVal Value As String)
        _databaseName = Value
    End Sub

End Class
