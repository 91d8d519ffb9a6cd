Imports AdvantageCommonCode
Imports HubManager.Constants

''' <summary>
''' The session with the accounting package: reads the version marker and the company header of a
''' data folder, and logs on through the package's COM data objects. The marker file and the COM
''' names are the package's own, hidden the same way the service's session hides them.
''' </summary>
Friend Module SageConnection

    Private _versionCode As Integer = 0
    Private _engine As Object = Nothing
    Private _session As Object = Nothing

    ''' <summary>
    ''' The product version of the open session, else the marker of the current company's data
    ''' folder.
    ''' </summary>
    Friend Function GetVersionCode() As Integer
        If _engine IsNot Nothing Then Return _versionCode
        Return CInt(ReadFileMarker(AppState.CurrentCompany.GetDataPath()))
    End Function

    ''' <summary>The first byte of the folder's marker file, as a decimal number.</summary>
    Friend Function ReadFileMarker(ByVal dataPath As String) As String
        Return CStr(ReadMarkerBytes(dataPath, 0, 1)(0))
    End Function

    ''' <summary>The company name: the 60 bytes after the marker's first three, trimmed.</summary>
    Friend Function ReadCompanyHeader(ByVal dataPath As String) As String
        Return System.Text.Encoding.GetEncoding(1252).GetString(ReadMarkerBytes(dataPath, 3, 60)).Trim(ChrW(0), " "c)
    End Function

    Private Function ReadMarkerBytes(ByVal dataPath As String, ByVal offset As Integer, ByVal count As Integer) As Byte()
        Dim file As String = dataPath & ResourceStrings.GetString(-54035798)
        If Not System.IO.File.Exists(file) Then
            Throw New RecoverableException(ResourceStrings.GetString(-54035811) & file & ResourceStrings.GetString(-54035747))
        End If
        Dim bytes(count - 1) As Byte
        Using fs As New System.IO.FileStream(file, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
            fs.Seek(offset, System.IO.SeekOrigin.Begin)
            fs.Read(bytes, 0, count)
        End Using
        Return bytes
    End Function

    ''' <summary>
    ''' Opens the engine for the folder's version and a workspace on it. With Credentials, it also
    ''' logs on with the user name and password. A missing engine throws
    ''' DetailedRecoverableException with the version, so the caller can offer its download.
    ''' </summary>
    Friend Sub InitialiseAccounts(ByVal kind As ConnectionType, ByVal dataPath As String, ByVal userName As String, ByVal password As String,
                                  ByVal settingsSecure As Boolean, ByVal referenceNumber As Integer, ByVal referenceSubNumber As Integer, ByVal wasExclusive As Boolean)
        _versionCode = CInt(ReadFileMarker(dataPath))
        If _engine Is Nothing Then
            Try
                _engine = CreateObject(ResourceStrings.GetString(-54035607) & CStr(_versionCode))
            Catch ex As Exception
                Throw New DetailedRecoverableException(ex.Message, CStr(_versionCode))
            End Try
        End If
        _session = CallByName(CallByName(_engine, ResourceStrings.GetString(-54034482), CallType.Get), ResourceStrings.GetString(-54034920), CallType.Get, ResourceStrings.GetString(-54034923))
        If kind = ConnectionType.Credentials Then
            If Not CBool(CallByName(_session, ResourceStrings.GetString(-54042553), CallType.Get, dataPath, userName, password, userName)) Then
                Throw New RecoverableException(ResourceStrings.GetString(-54042217))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Closes the workspace; with resetConnection the engine is released too.
    ''' </summary>
    Friend Sub ResetConnection(ByVal wasExcluded As Boolean, ByVal resetConnection As Boolean, ByVal logout As Boolean)
        If _session IsNot Nothing Then
            Try
                CallByName(_session, ResourceStrings.GetString(-54036514), CallType.Method)
            Catch
            End Try
            _session = Nothing
        End If
        If resetConnection Then _engine = Nothing
    End Sub

    Friend Function GetSessionHandle(ByVal wasExclusive As Boolean, ByVal recreate As Boolean) As Object
        If _session Is Nothing AndAlso Not recreate Then Throw New RecoverableException(ResourceStrings.GetString(-54040332))
        Return _session
    End Function

    Friend Function GetAccountsEngine() As Object
        Return _engine
    End Function

End Module
