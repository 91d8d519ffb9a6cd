' Copies each listed customer's credit limit and balance onto the one Bullhorn client corporation
' whose customText10 holds that customer's account reference, handling customers one at a time.
' ProcessCustomerAccounts walks the ids and calls UpdateBullhornClient for each.
' UpdateBullhornClient reuses the shared REST session when a ping shows it is alive. Otherwise it
' logs on through a chain of fallbacks: access token, then refresh token, then a new authorization
' code. All methods share the two static WebClients and the static token and session fields, so
' InitializeWcBl must run before any request, and a logon must set restUrl and restToken before
' the query and update calls.
Imports System.Net
Imports System.Web
Imports AdvantageCommonCode
Imports Newtonsoft.Json

Public NotInheritable Class BullhornIntegrationService

    'Updates the Bullhorn client corporations with the credit limit and balance of the matching Advantage customers.
#Region "   Fields "

    'WebClient for HTML Request to Bullhorn
    Private Shared wcBl As WebClient = Nothing
    'WebClient for the JSON updates sent to Bullhorn
    Private Shared wcBlJson As WebClient = Nothing

    ''' <summary>
    ''' Nothing until the first logon attempt, which loads it from the per-company settings;
    ''' replaced and saved back whenever a refresh or authorization-code exchange returns new
    ''' tokens.
    ''' </summary>
    Private Shared accessToken As String = Nothing
    Private Shared refreshToken As String = Nothing
    ''' <summary>
    ''' Reloaded from settings by each method that builds an OAuth URL, so a changed setting takes
    ''' effect on the next token request.
    ''' </summary>
    Private Shared applicationKey As String = Nothing
    Private Shared redirectURI As String = Nothing

    ''' <summary>
    ''' Session token and base URL returned by the access-token logon; every ping, query and update
    ''' URL is built from them, and RestPing treats a Nothing restUrl as no session.
    ''' </summary>
    Private Shared restToken As String = Nothing
    Private Shared restUrl As String = Nothing

#End Region

    ''' <summary>
    ''' Union gives a set union, so an id that is in both lists is processed once. The loop stops at
    ''' the first customer whose update reports failure, and that result is returned, so later
    ''' customers wait for the next run.
    ''' </summary>
    Friend Shared Function ProcessCustomerAccounts(ByVal clientIDs_active As List(Of String), ByVal clientIDs_prospect As List(Of String), ByVal updatedClientIDs As List(Of String)) As Boolean

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Starting Bullhorn Update", 46800, 0, 0)
        Dim success As Boolean = True

        For Each advantageCustId As String In clientIDs_active.Union(clientIDs_prospect)
            success = UpdateBullhornClient(advantageCustId)
            If Not success Then Exit For
        Next

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Ending Bullhorn Update", 46802, 0, 0)
        Return success

    End Function

    ''' <summary>
    ''' Returns True when the record was updated, and also when the customer has zero or several
    ''' matches, so the caller's loop carries on past them. Returns False when no session can be
    ''' obtained, when the update is not confirmed, or when any exception is raised and logged.
    ''' </summary>
    Private Shared Function UpdateBullhornClient(ByVal advantageCustId As String) As Boolean

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "UpdateBullhornClient Starting For Id " & advantageCustId & ".", 46801, 0, 0)
        Dim success As Boolean = False
        Dim advantageCust As CustomerFunctions.Customer
        Dim bhClient As BullhornClient
        Dim patchUrl As String
        Dim patchUrlCustId As String
        Dim strpost As String
        Dim response As BullhornClientResponse
        Dim putUrl As String
        Dim goodSessionAlreadyExists As Boolean
        ' When the PrimaryVersion setting is "Dallas", both the lookup key and the record id are
        ' replaced with fixed values, so every customer writes to the same record.
        Dim testMode As Boolean = (Settings.getValue("PrimaryVersion") = "Dallas")

        Try

            InitializeWcBl()
            ' GetRecord must succeed before any network call; a missing customer throws and is
            ' caught below as a failure.
            advantageCust = Globals.Database.GetRecord(Of CustomerFunctions.Customer)(StringTable.GetString(-54300867), advantageCustId)

            If advantageCust Is Nothing Then
                Throw New Exception("UpdateBullhornClient Failed (Impossible Exception: " & advantageCustId & ")")
            End If

            ' The ping is tried first so an existing session is reused; the full logon chain runs
            ' only when there is no restUrl yet, the ping fails, or the session has expired.
            goodSessionAlreadyExists = RestPing()

            If Not goodSessionAlreadyExists Then
                goodSessionAlreadyExists = BullhornLogonWithJson()
            End If

            If goodSessionAlreadyExists Then

                patchUrlCustId = advantageCust.ACCOUNT_REF
                If testMode Then patchUrlCustId = "1SEV"

                ' Asks only for the id field, so each returned client carries just its id; the
                ' token is masked with *** before the URL is logged.
                patchUrl = restUrl & "query/ClientCorporation?where=customText10=" _
                    & WebUtility.UrlEncode(patchUrlCustId) & "&fields=id&BhRestToken=" & restToken
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "JSON PatchUrl: " & Replace(patchUrl, restToken, "***") & ".", 46821, 0, 0)

                strpost = wcBl.DownloadString(patchUrl)
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "JSON PatchUrl Response: " & strpost & ".", 46822, 0, 0)

                response = JsonConvert.DeserializeObject(Of BullhornClientResponse)(strpost)

                ' total counts all matches, so exactly one match is needed before the update can
                ' safely pick data(0).
                If response.total = 1 Then

                    bhClient = response.data(0)

                    If testMode Then bhClient.id = 8148

                    putUrl = restUrl & "entity/ClientCorporation/" & bhClient.id & "?BhRestToken=" & restToken
                    ' Values become text through string concatenation. For example, id 8148,
                    ' credit limit 5000 and balance 1200 give {"customText13":"8148",
                    ' "customText5":"5000", "customText12":"1200"}, which also writes the record's
                    ' own id into customText13.
                    strpost = "{""customText13"":""" & bhClient.id & """, ""customText5"":""" & advantageCust.CREDIT_LIMIT & """, ""customText12"":""" & advantageCust.BALANCE & """}"

                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "JSON PutData: " & strpost & " - JSON PutUrl: " & Replace(putUrl, restToken, "***"), 46811, 0, 0)

                    ' UploadString with two arguments sends a POST with the JSON client's
                    ' content-type header; only a reply whose changeType is "UPDATE" counts as
                    ' success.
                    Dim updateResponse As BullhornUpdateResponse = JsonConvert.DeserializeObject(Of BullhornUpdateResponse)(wcBlJson.UploadString(putUrl, strpost))

                    If updateResponse.changeType = "UPDATE" Then
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "UpdateBullhornClient Update Succeeded", 46812, 0, 0)
                        success = True
                    End If

                Else
                    If response.total = 0 Then
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "UpdateBullhornClient Failed (Advantage " & advantageCustId & " has no corresponding value in Bullhorn)", 46809, 0, 0)
                    Else
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "UpdateBullhornClient Failed (Advantage " & advantageCustId & " corresponds to too many records in Bullhorn)", 46810, 0, 0)
                    End If
                    ' An unmatched or ambiguous customer is logged but treated as handled, so one
                    ' such customer does not stop the whole batch.
                    success = True
                End If

            Else
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "UpdateBullhornClient Failed (couldn't get a good session)", 46813, 0, 0)
            End If

        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "UpdateBullhornClient Failed: " & ex.ToString, 46803, 0, 0)
        End Try

        Return success

    End Function

    ''' <summary>
    ''' Creates each shared client only once. The content-type header is added when the JSON client
    ''' is built and stays on it for later uploads, which is why lookups and OAuth calls go through
    ''' the other client.
    ''' </summary>
    Private Shared Sub InitializeWcBl()

        If wcBl Is Nothing Then
            wcBl = New WebClient()
            wcBl.Encoding = System.Text.Encoding.UTF8
        End If

        If wcBlJson Is Nothing Then
            wcBlJson = New WebClient()
            wcBlJson.Encoding = System.Text.Encoding.UTF8
            wcBlJson.Headers.Add(HttpRequestHeader.ContentType, StringTable.GetString(-54266830))
        End If

    End Sub


    ''' <summary>
    ''' Returns False without a request when no logon has happened yet. Any network or parse error
    ''' is swallowed and also gives False, so the caller falls back to a full logon instead of
    ''' failing.
    ''' </summary>
    Private Shared Function RestPing() As Boolean

        Dim goodSessionExists As Boolean = False

        If Not restUrl Is Nothing Then

            Try

                Dim pingUrl As String = restUrl & "Ping?BhRestToken=" & restToken
                Dim strPost As String = wcBl.DownloadString(pingUrl)

                Dim jsonPingResponse As BullhornPingResponse = JsonConvert.DeserializeObject(Of BullhornPingResponse)(strPost)

                ' sessionExpires is unsigned, so any nonzero value is taken as a live session.
                If jsonPingResponse.sessionExpires > 0 Then goodSessionExists = True

            Catch

            End Try

        End If

        Return goodSessionExists

    End Function

    ''' <summary>
    ''' Tokens are read from settings only while accessToken is still Nothing; later calls use the
    ''' in-memory values that the token methods keep current.
    ''' </summary>
    Private Shared Function BullhornLogonWithJson() As Boolean

        Dim success As Boolean = False

        If accessToken Is Nothing Then
            accessToken = Settings.getValue("BullhornAccessToken" & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
            refreshToken = Settings.getValue("BullhornRefreshToken" & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
        End If

        ' The fallback order is: access-token logon; if it throws, a refresh-token exchange; if
        ' that throws, a new authorization code followed by a refresh-token exchange. After either
        ' exchange the access-token logon is retried, and only that retry can set success. False
        ' is returned when obtaining new tokens throws or the final logon throws.
        Try
            GetLogonWithAccessToken()
            success = True

        Catch

            Try
                GetLogonWithRefreshToken()

            Catch

                Try
                    GetNewTokens()
                    GetLogonWithRefreshToken()

                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "TryBullhornLogonWithJson Failed (Cannot Get New Tokens)! " & ex.ToString, 46814, 0, 0)
                    Return success
                End Try

            End Try

            Try
                GetLogonWithAccessToken()
                success = True
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "GetLogonWithAccessToken after Getting A New Refresh Token Failed! " & ex.ToString, 46815, 0, 0)
            End Try

        End Try

        Return success

    End Function

    ''' <summary>
    ''' Signs in with the stored credentials by sending an empty POST to the activation endpoint,
    ''' then takes the authorization code from the query string of the final response URI and
    ''' exchanges it for tokens.
    ''' </summary>
    Private Shared Sub GetNewTokens()

        Dim postAddress As String
        Dim auth0Id As String = Settings.getValue("Auth0Code" & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
        Dim response As HttpWebResponse
        Dim tempUri As String
        Dim password As String = Settings.getValue(StringTable.GetString(-54266668) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
        applicationKey = Settings.getValue("BullhornApplicationKey" & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "JSON Getting New Tokens - Auth0 Id: " & auth0Id, 46816, 0, 0)
        Dim appSecret As String = Settings.getValue("BullhornAppSecret" & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
        postAddress = Replace("https://request.bullhornstaffing.com/activate/mfa?pin=VALUEPIN&response_type=code&client_id=APPKEY&username=USERNAME&password=PW", "APPSECRET", appSecret)
        postAddress = Replace(postAddress, "APPKEY", applicationKey)
        postAddress = Replace(postAddress, "USERNAME", WebUtility.UrlEncode(auth0Id))
        postAddress = Replace(postAddress, "PW", WebUtility.UrlEncode(password))

        wcBl.UploadString(postAddress, String.Empty)
        response = GetResponseInfo(wcBl)

        ' A missing response ends the method without raising, so the caller goes on to the
        ' refresh-token exchange with whatever tokens are already held.
        If response Is Nothing Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "GetNewTokens Failed (Response Was Nothing)", 46818, 0, 0)
            Exit Sub

        End If

        ' ResponseUri is the address the request finally landed on after redirects, which is where
        ' the code parameter appears.
        tempUri = HttpUtility.ParseQueryString(response.ResponseUri.Query)("code")
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "JSON Got Temporary AuthorizationCode", 46817, 0, 0)
        GetTokensWithAuthorizationCode(tempUri)

    End Sub

    ''' <summary>
    ''' WebClient does not expose its last response, so this reads the non-public m_WebResponse
    ''' field by reflection. It returns Nothing when that field does not exist on the running
    ''' framework's WebClient.
    ''' </summary>
    Private Shared Function GetResponseInfo(ByVal wc As WebClient) As HttpWebResponse

        ' Retrieve information from the response
        Dim response As HttpWebResponse = Nothing
        Dim fi As System.Reflection.FieldInfo = wc.GetType().GetField("m_WebResponse", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)

        If fi IsNot Nothing Then
            response = DirectCast(fi.GetValue(wc), HttpWebResponse)
        End If

        Return response

    End Function


    ''' <summary>
    ''' Exchanges a one-time authorization code for an access and refresh token pair through
    ''' placeholder replacement in the token URL. An empty reply is logged and the method returns
    ''' without raising.
    ''' </summary>
    Private Shared Sub GetTokensWithAuthorizationCode(ByVal temporaryAuthCode As String)

        applicationKey = Settings.getValue("BullhornApplicationKey" & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
        redirectURI = Settings.getValue("BullhornRedirectUri" & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "GetTokensWithAuthCode Starting", 46819, 0, 0)
        Dim appSecret As String = Settings.getValue("BullhornAppSecret" & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
        Dim postAddress As String

        postAddress = Replace("https://auth.bullhornstaffing.com/oauth/token?client_id=APPKEY&client_secret=APPSECRET&grant_type=authorization_code&code=AUTHCODE&redirect_uri=REDIRECTURI", "APPSECRET", appSecret)
        postAddress = Replace(postAddress, "AUTHCODE", temporaryAuthCode)
        postAddress = Replace(postAddress, "APPKEY", applicationKey)
        postAddress = Replace(postAddress, "REDIRECTURI", redirectURI)
        Dim temp As String
        temp = wcBl.UploadString(postAddress, String.Empty)

        If ExtensionMethods.isNullEmptyOrWhiteSpace(temp) Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "GetTokensWithAuthCode Failed (Response Was Empty)", 46820, 0, 0)
            Exit Sub
        End If

        Dim jsonToken As OAuthTokenResponse = JsonConvert.DeserializeObject(Of OAuthTokenResponse)(temp)

        ' The new pair replaces the in-memory tokens and is saved to the settings store, so later
        ' runs and the fallback chain start from it.
        accessToken = jsonToken.access_token
        refreshToken = jsonToken.refresh_token
        Settings.setValue("BullhornAccessToken" & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()), accessToken)
        Settings.setValue("BullhornRefreshToken" & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()), refreshToken)

        Settings.saveSettings()

    End Sub

    Private Shared Sub GetLogonWithAccessToken()

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Try access token", 46805, 0, 0)
        Dim blaccessURL As String = Settings.getValue("BullhornLoginInfo" & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
        Dim postAddress As String = Replace("https://rest45.bullhornstaffing.com/rest-services/login?version=2.0&access_token=", "rest45.bullhornstaffing.com/rest-services/login?version=2.0&access_token=", blaccessURL, 1, -1, CompareMethod.Binary) _
            + WebUtility.UrlEncode(accessToken)
        Dim temp As String = wcBl.DownloadString(postAddress)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "JSON - Got Logon With AccessToken", 46806, 0, 0)

        Dim restLogonResponse As BhRestLogonResponse = JsonConvert.DeserializeObject(Of BhRestLogonResponse)(temp)
        ' These two values become the shared session that RestPing and UpdateBullhornClient build
        ' their URLs from.
        restToken = restLogonResponse.BhRestToken
        restUrl = restLogonResponse.restUrl

    End Sub


    ''' <summary>
    ''' Trades the stored refresh token for a new pair and saves both; an HTTP error throws to the
    ''' caller, which then tries the authorization-code path.
    ''' </summary>
    Private Shared Sub GetLogonWithRefreshToken()

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Try Refresh token", 46807, 0, 0)
        applicationKey = Settings.getValue("BullhornApplicationKey" & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
        redirectURI = Settings.getValue("BullhornRedirectUri" & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))

        Dim appSecret As String = Settings.getValue("BullhornAppSecret" & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
        Dim postAddress As String = Replace("https://auth.bullhornstaffing.com/oauth/token?grant_type=refresh_token&refresh_token=", "APPSECRET", appSecret, 1, -1, CompareMethod.Binary) _
        + WebUtility.UrlEncode(refreshToken) + "&client_id=" + applicationKey + "&client_secret=" + appSecret
        Dim temp As String = wcBl.UploadString(postAddress, String.Empty)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "JSON - Got Logon With RefreshToken", 46808, 0, 0)
        Dim jsonToken As OAuthTokenResponse = JsonConvert.DeserializeObject(Of OAuthTokenResponse)(temp)
        accessToken = jsonToken.access_token
        refreshToken = jsonToken.refresh_token
        Settings.setValue("BullhornAccessToken" & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()), accessToken)
        Settings.setValue("BullhornRefreshToken" & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()), refreshToken)

        Settings.saveSettings()

    End Sub

#Region "   JSON Structures "
    ''' <summary>
    ''' Property names match the keys of the OAuth token reply so JsonConvert can fill them; only
    ''' access_token and refresh_token are read by the logon code.
    ''' </summary>
    Friend NotInheritable Class OAuthTokenResponse
        Public Property access_token() As String
            Get
                Return _access_token
            End Get
            Set(ByVal value As String)
                _access_token = value
            End Set
        End Property
        Private _access_token As String
        Public Property token_type() As String
            Get
                Return _token_type
            End Get
            Set(ByVal value As String)
                _token_type = value
            End Set
        End Property
        Private _token_type As String
        Public Property expires_in() As Integer
            Get
                Return _expires_in
            End Get
            Set(ByVal value As Integer)
                _expires_in = value
            End Set
        End Property
        Private _expires_in As Integer
        Public Property refresh_token() As String
            Get
                Return _refresh_token
            End Get
            Set(ByVal value As String)
                _refresh_token = value
            End Set
        End Property
        Private _refresh_token As String
    End Class


    <Serializable>
    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False, Feature:="renaming")>
    Friend Class BhRestLogonResponse
        Public Property BhRestToken() As String

        Public Property restUrl() As String

    End Class

    <Serializable>
    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False, Feature:="renaming")>
    Friend Class BullhornClientResponse

        Public Property total() As Integer

        Public Property start() As Integer

        Public Property count() As Integer

        Public Property data() As List(Of BullhornClient)

    End Class

    <Serializable>
    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False, Feature:="renaming")>
    Friend Class BullhornClient

        Public Property id() As Integer

        Public Property customText10() As String

        Public Property customText12() As String

        Public Property customText13() As String

        Public Property customText5() As String

        Public Property name() As String

        ''' <summary>
        ''' Joins the id, the name and the four custom text fields into one readable line.
        ''' </summary>
        Public Overrides Function ToString() As String

            Return Me.id & " - " & Me.name & " - customText5 : " & Me.customText5 & " - customText13 : " & Me.customText13 & " - customText12 : " & Me.customText12 & " - customText10 : " & Me.customText10

        End Function

    End Class

    <Serializable>
    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False, Feature:="renaming")>
    Friend Class BullhornPingResponse

        Public Property sessionExpires() As UInt32

    End Class

    <Serializable>
    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False, Feature:="renaming")>
    Friend Class BullhornUpdateResponse

        Public Property changedEntityType() As String

        Public Property changedEntityId() As Integer

        Public Property changeType() As String

    End Class
#End Region

End Class
