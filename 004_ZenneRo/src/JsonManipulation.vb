' Builds and parses the JSON messages exchanged with the licensing server. Each Serialize function
' fills a fresh RequestMessage with a message type taken from the project resources plus only the
' fields that request needs, then serializes it with the shared JsonSettings.DefaultOptions;
' several read the current licence and user through Licence.getLicence and Licence.getUser. The
' three Deserialize functions turn response text back into typed objects and replace a parse
' failure with a default object instead of raising, while ParseUserList raises
' RecoverableException. GetUserList chains the user-list request, HttpRequester.SendRequest and
' ParseUserList into one call.
Imports System.Reflection
Imports AdvantageCommonCode
Imports AdvantageCommonCode.Licencing
Imports Newtonsoft.Json
Imports ServerJsonManipulation

Module JsonManipulation

    <Serializable>
    <Obfuscation(Exclude:=True, Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Friend Class RequestMessage
        ''' <summary>
        ''' No builder in this module assigns version, so every request carries the initial value 8.
        ''' </summary>
        Public Property version As Integer = 8
        Public Property messageType As String
        Public Property emailAddress As String
        Public Property billingFirstnames As String
        Public Property billingSurname As String
        Public Property password As String
        Public Property machineName As String
        Public Property ipAddressList As String
        Public Property productShortName As String
        ''' <summary>
        ''' Copied as given by SerializeEmailActivationRequest; BuildRequestMessage instead uses its
        ''' own flag of the same name to choose the message type and leaves this property False.
        ''' </summary>
        Public Property isEmailActivatedRequestOnly As Boolean
        Public Property activationKey As String
        Public Property supportUser As String
        ''' <summary>
        ''' Starts False, so only BuildRequestMessage and SerializeSupportUserRequest, which copy a
        ''' caller's flag, can send True.
        ''' </summary>
        Public Property ignorePassword As Boolean = False
        Public Property licenceId As Integer
        Public Property currentUserId As Integer
        Public Property currentUserPassword As String
        Public Property hubVersion As String
    End Class

    <Serializable>
    <Obfuscation(Exclude:=True, Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Friend Class LicenceRequestMessage
        Inherits BasicRequestMessage

        ''' <summary>
        ''' Holds a whole RequestMessage inside this wrapper, next to the licence and user-list text
        ''' that travel with it.
        ''' </summary>
        Public Property webRequest As RequestMessage = Nothing
        Public Property licenceId As Integer = 0
        Public Property licence As String = Nothing
        Public Property allUsersList As String = Nothing
    End Class

    <Serializable>
    <Obfuscation(Exclude:=True, Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Friend Class EmailAddressRegistrationResponse
        ''' <summary>
        ''' Every flag starts False and the machine name starts empty, so the default instance
        ''' returned on a parse failure reads as a response where nothing succeeded.
        ''' </summary>
        Public Property emailAddressAlreadyExisted As Boolean = False
        Public Property alreadyRegisteredMachineName As String = String.Empty
        Public Property emailAddressRegisteredNewOK As Boolean = False
        Public Property emailAddressActivated As Boolean = False
        Public Property passwordWrong As Boolean = False
    End Class

    <Serializable>
    <Obfuscation(Exclude:=True, Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Friend Class UserList
        ''' <summary>
        ''' ParseUserList checks this before touching userList, and turns a False value into an
        ''' exception that carries errorMessage.
        ''' </summary>
        Public Property operationSucceeded As Boolean
        Public Property errorMessage As String
        Public Property userList As User()
    End Class

    <Serializable>
    <Obfuscation(Exclude:=True, Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Friend Class LatestVersion
        Public Property productName As String
        Public Property latestVersion As String
        Public Property filename As String
    End Class

    Friend Function BuildRequestMessage(ByVal emailAddress As String, ByVal password As String, ByVal productShortName As String, ByVal isIgnorePassword As Boolean, ByVal isEmailActivatedRequestOnly As Boolean) As RequestMessage
        Dim requestMessage As New RequestMessage()
        ' The flag only chooses between the activation and registration message types; the rest of
        ' the message is filled the same way in both cases.
        If isEmailActivatedRequestOnly Then
            requestMessage.messageType = My.Resources.RequestMessageTypeEmailAddressActivation
        Else
            requestMessage.messageType = My.Resources.RequestMessageTypeEmailAddressRegistration
        End If
        requestMessage.productShortName = productShortName
        requestMessage.machineName = Environment.MachineName
        requestMessage.emailAddress = emailAddress
        requestMessage.password = password
        requestMessage.ignorePassword = isIgnorePassword

        Return requestMessage
    End Function

    Friend Function SerializeRequestMessage(ByVal emailAddress As String, ByVal password As String, ByVal productShortName As String, ByVal isIgnorePassword As Boolean, ByVal isEmailActivatedRequestOnly As Boolean) As String
        ' Same fields as BuildRequestMessage, returned as JSON text for sending rather than as an
        ' object.
        Return JsonConvert.SerializeObject(BuildRequestMessage(emailAddress, password, productShortName, isIgnorePassword, isEmailActivatedRequestOnly), JsonSettings.DefaultOptions)
    End Function

    Friend Function SerializeSupportUserRequest(ByVal emailAddress As String, ByVal password As String, ByVal supportUser As String, ByVal activationKey As String, ByVal productShortName As String, ByVal isIgnorePasswordField As Boolean) As String
        Dim requestMessage As New RequestMessage()
        requestMessage.messageType = My.Resources.RequestMessageTypeSupportActivation
        requestMessage.productShortName = productShortName
        requestMessage.machineName = Environment.MachineName
        requestMessage.emailAddress = emailAddress
        requestMessage.password = password
        requestMessage.supportUser = supportUser
        requestMessage.activationKey = activationKey
        ' Unlike the plain registration request, this one also carries the support user and
        ' activation key, under the support-activation message type.
        requestMessage.ignorePassword = isIgnorePasswordField

        Return JsonConvert.SerializeObject(requestMessage, JsonSettings.DefaultOptions)
    End Function

    Friend Function SerializeHubInfo(ByVal productShortName As String) As String
        Dim requestMessage As New RequestMessage()
        requestMessage.messageType = My.Resources.RequestMessageTypeLicenceRequest
        ' Sends the id of the licence currently held by Licence, so that licence has to be set
        ' before this is called.
        requestMessage.licenceId = Licence.getLicence.id
        Dim ipAddressList As New List(Of String)
        requestMessage.machineName = Environment.MachineName
        ' Only IPv4 addresses are kept; IPv6 entries from the host lookup are skipped.
        For Each ipAddr In System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName).AddressList
            If ipAddr.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                ipAddressList.Add(ipAddr.ToString())
            End If
        Next
        requestMessage.ipAddressList = String.Join(":", ipAddressList)
        Try
            Dim version As System.Version = System.Reflection.Assembly.GetEntryAssembly().GetName().Version
            requestMessage.hubVersion = version.Major & "." & version.Minor & "." & version.Build
        Catch ex As Exception
            ' Any failure reading the entry assembly's version sends this marker text in place of
            ' a version, and the request is still built.
            requestMessage.hubVersion = "FailedToFindHubVersion"

        End Try

        Return JsonConvert.SerializeObject(requestMessage, JsonSettings.DefaultOptions)
    End Function

    Friend Function DeserializeLicenceResponse(ByVal responseString As String) As LicenceResponseMessage
        Dim response As LicenceResponseMessage = Nothing
        Try
            ' A parse failure is not raised; the exception text is kept in message on an otherwise
            ' empty response.
            response = JsonConvert.DeserializeObject(Of LicenceResponseMessage)(responseString, JsonSettings.DefaultOptions)
        Catch ex As Exception
            response = New LicenceResponseMessage
            response.message = ex.Message
        End Try


        ' May have no match to LicenceResponse, so instantiate object

        If response Is Nothing Then
            ' A JSON null body leaves response Nothing, so a blank response is created to keep the
            ' guarantee that callers always get an object back.
            response = New LicenceResponseMessage
        End If

        ' May have no Licence, so instantiate that also 
        If response.licence Is Nothing Then
            response.licence = New Licence
            response.licence.found = False
        End If
        ' The user is filled in too, so after this point neither licence nor user is Nothing.
        If response.user Is Nothing Then
            response.user = New User
        End If

        Return response
    End Function

    Friend Function SerializeLicenceResponse(ByVal licence As Licence, ByVal user As User) As String
        ' The server-side counterpart of DeserializeLicenceResponse: it packs a licence and user
        ' into the same LicenceResponseMessage shape that function reads back.
        Dim serverResponse As New LicenceResponseMessage()
        serverResponse.licence = licence
        serverResponse.user = user
        Return JsonConvert.SerializeObject(serverResponse, JsonSettings.DefaultOptions)
    End Function

    Friend Function SerializeProductRequest(ByVal productShortName As String) As String
        Dim requestMessage As New RequestMessage()
        requestMessage.messageType = My.Resources.RequestMessageTypeLatestVersion
        requestMessage.productShortName = productShortName
        requestMessage.machineName = Environment.MachineName
        Return JsonConvert.SerializeObject(requestMessage, JsonSettings.DefaultOptions)
    End Function

    Friend Function DeserializeLatestVersion(ByVal responseString As String) As LatestVersion
        Dim latestVersion As LatestVersion
        Try
            ' Malformed text yields an empty LatestVersion whose three properties are all Nothing
            ' instead of an exception.
            latestVersion = JsonConvert.DeserializeObject(Of LatestVersion)(responseString, JsonSettings.DefaultOptions)
        Catch
            latestVersion = New LatestVersion
        End Try
        Return latestVersion
    End Function

    Friend Function SerializeUserListRequest(ByVal productShortName As String) As String
        Dim requestMessage As New RequestMessage()
        requestMessage.messageType = My.Resources.RequestMessageTypeGetAllUsers
        requestMessage.productShortName = productShortName
        requestMessage.machineName = Environment.MachineName
        ' The server is sent the current licence id plus the current user's id and password, all
        ' read from Licence, so both must be set before the list is requested.
        requestMessage.licenceId = Licence.getLicence.id
        requestMessage.currentUserId = Licence.getUser.id
        requestMessage.currentUserPassword = Licence.getUser.password
        Return JsonConvert.SerializeObject(requestMessage, JsonSettings.DefaultOptions)
    End Function

    Friend Function GetUserList(ByVal productShortName As String) As List(Of User)
        ' Any failure to send or parse surfaces as RecoverableException from ParseUserList, not as
        ' a Nothing list.
        Return ParseUserList(HttpRequester.SendRequest(SerializeUserListRequest(productShortName)))
    End Function

    Friend Function ParseUserList(ByVal userResponse As String) As List(Of User)

        Dim userList As List(Of User)
        Try
            Dim userListResponseMessage As UserList = JsonConvert.DeserializeObject(Of UserList)(userResponse, JsonSettings.DefaultOptions)
            ' A reply that parses but reports failure is turned into an exception carrying the
            ' server's own errorMessage.
            If userListResponseMessage.operationSucceeded Then
                ' The array is copied into a new list; a missing userList makes the list
                ' constructor throw, which the generic catch below reports.
                userList = New List(Of User)(userListResponseMessage.userList)

            Else
                Throw New RecoverableException(userListResponseMessage.errorMessage)
            End If
        Catch ex As RecoverableException
            Throw
        Catch
            Throw New RecoverableException("Sorry, there was a problem retrieving the User List")

        End Try
        Return userList
    End Function

    Friend Function SerializeBillingRequest(ByVal productShortName As String) As String
        Dim requestMessage As New RequestMessage()
        requestMessage.messageType = My.Resources.RequestMessageTypeBillingUpdate
        ' Billing names, email address and password are all taken from the current user held by
        ' Licence, not from parameters.
        requestMessage.billingFirstnames = Licence.getUser.billingFirstnames
        requestMessage.billingSurname = Licence.getUser.billingSurname
        requestMessage.emailAddress = Licence.getUser.emailAddress
        requestMessage.password = Licence.getUser.password
        requestMessage.productShortName = productShortName
        requestMessage.machineName = Environment.MachineName
        Return JsonConvert.SerializeObject(requestMessage, JsonSettings.DefaultOptions)
    End Function

    Public Function SerializeEmailActivationRequest(ByVal emailAddress As String, ByVal isEmailActivatedRequestOnly As Boolean, ByVal activationKey As String, ByVal productShortName As String) As String
        Dim requestMessage As New RequestMessage()
        ' The type is always the activation request, whatever isEmailActivatedRequestOnly holds;
        ' that flag is only passed on as a field.
        requestMessage.messageType = My.Resources.RequestMessageTypeEmailAddressActivation
        requestMessage.emailAddress = emailAddress
        requestMessage.productShortName = productShortName
        requestMessage.machineName = Environment.MachineName
        requestMessage.isEmailActivatedRequestOnly = isEmailActivatedRequestOnly
        requestMessage.activationKey = activationKey
        Return JsonConvert.SerializeObject(requestMessage, JsonSettings.DefaultOptions)
    End Function

    Friend Function DeserializeEmailRegistrationResponse(ByVal emailAddressActivationResponse As String) As EmailAddressRegistrationResponse

        Dim response As EmailAddressRegistrationResponse
        Try
            response = JsonConvert.DeserializeObject(Of EmailAddressRegistrationResponse)(emailAddressActivationResponse, JsonSettings.DefaultOptions)
        Catch
            ' On failure the all-False default is returned, so callers cannot tell a parse error
            ' from a server reply in which every flag was False.
            response = New EmailAddressRegistrationResponse()
        End Try

        Return response
    End Function

End Module
