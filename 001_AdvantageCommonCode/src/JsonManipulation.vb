' Builds the JSON request messages sent to a licensing hub server and parses its JSON replies into
' licence, user, version and registration objects. Each request builder fills a RequestMessage
' with a message type read from ResourceStrings, the local machine name and whatever fields that
' request needs, then serializes it with the shared DisplayDefaults.JsonSettings. Several builders
' read the current licence or user through Licencing.Licence, so those must already be loaded when
' they run. GetUsers covers the whole path: it builds a user-list request, sends it through
' WebRequestHelper.SendEncodedQuery and passes the reply to ParseUserList. Most parsers turn a
' deserialization error into a default object, but ParseUserList throws RecoverableException
' instead.
Imports Newtonsoft.Json
Imports System.Net
Imports System.Net.Sockets

Module JsonManipulation
    ''' <summary>
    ''' Message that carries a RequestMessage together with a licence id, licence text and user
    ''' list, on top of whatever BasicRequestMessage holds.
    ''' </summary>
    <Serializable, System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)> _
    Friend Class LicenceRequestMessage
        Inherits ServerCommunication.BasicRequestMessage

        Property webRequest As RequestMessage = Nothing
        Property licenceId As Integer = 0
        Property licence As String = Nothing
        Property allUsersList As String = Nothing

    End Class

    ''' <summary>
    ''' One shape serves every outgoing request. Each builder sets only the fields its message type
    ''' uses and leaves the rest at their defaults. With Json.NET's default naming, the property
    ''' names here become the JSON keys, so renaming one changes what the server receives.
    ''' </summary>
    <Serializable, System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Friend Class RequestMessage
        ''' <summary>
        ''' Every message starts with version 8, and nothing in this module changes it.
        ''' </summary>
        Public Property version As Integer = 8
        Property messageType As String
        Property emailAddress As String
        Property billingFirstnames As String
        Property billingSurname As String
        Property password As String
        Property machineName As String
        Property ipAddressList As String
        Property productShortName As String
        Property isEmailActivatedRequestOnly As Boolean
        Property activationKey As String
        Property supportUser As String
        Property ignorePassword As Boolean = False
        Public Property licenceId As Integer
        Public Property currentUserId As Integer
        Public Property currentUserPassword As String
        Public Property hubVersion As String

    End Class 'RequestMessage

    ''' <Summary>
    ''' Used when the product checks in with the Hub Server asking if a licence is present for this email address provided
    ''' </Summary>
    Friend Function SerializeRequest(ByVal emailAddress As String, ByVal password As String, ByVal productShortName As String, ByVal ignorePassword As Boolean, ByVal registerNewUser As Boolean) As String

        ' Building is delegated to BuildRequestMessage so that callers that need the object,
        ' rather than its JSON text, get the same field setup.
        Return JsonConvert.SerializeObject(BuildRequestMessage(emailAddress, password, productShortName, ignorePassword, registerNewUser), DisplayDefaults.JsonSettings)

    End Function

    Friend Function BuildRequestMessage(ByVal emailAddress As String, ByVal password As String, ByVal productShortName As String, ByVal ignorePassword As Boolean, ByVal registerNewUser As Boolean) As RequestMessage

        Dim userCheckIn As New RequestMessage
        ' registerNewUser only chooses between two message type strings. Every other field is set
        ' the same way in both cases.
        If registerNewUser = True Then
            userCheckIn.messageType = ResourceStrings.GetString(852995432)
        Else
            userCheckIn.messageType = ResourceStrings.GetString(852995359)
        End If
        userCheckIn.productShortName = productShortName
        userCheckIn.machineName = Environment.MachineName
        userCheckIn.emailAddress = emailAddress
        userCheckIn.password = password
        userCheckIn.ignorePassword = ignorePassword

        Return userCheckIn

    End Function

    Friend Function SerializeSupportRequest(ByVal emailAddress As String, ByVal password As String, ByVal supportUser As String, ByVal activationKey As String, ByVal productShortName As String, ByVal ignorePassword As Boolean) As String

        ' A support request carries the same core fields as a check-in, plus supportUser and
        ' activationKey.
        Return JsonConvert.SerializeObject(New RequestMessage With {.messageType = ResourceStrings.GetString(852995378), _
                                                                     .productShortName = productShortName, _
                                                                     .machineName = Environment.MachineName, _
                                                                     .emailAddress = emailAddress, _
                                                                     .password = password, _
                                                                     .supportUser = supportUser, _
                                                                     .activationKey = activationKey, _
                                                                     .ignorePassword = ignorePassword}, DisplayDefaults.JsonSettings)

    End Function

    Friend Function SerializeHostInfo(ByVal licenceId As String) As String

        Dim licenceRequest As New RequestMessage

        licenceRequest.messageType = ResourceStrings.GetString(852995286)
        ' The id comes from the currently loaded licence, so getLicence must return a licence
        ' before this runs.
        licenceRequest.licenceId = Licencing.Licence.getLicence().id
        licenceRequest.machineName = Environment.MachineName

        ' Grab the list of ip addresses
        Dim ipAddressStringList As New List(Of String)
        For Each thing As IPAddress In Dns.GetHostEntry(Dns.GetHostName()).AddressList
            If thing.AddressFamily = AddressFamily.InterNetwork Then
                ipAddressStringList.Add(thing.ToString())
            End If
        Next
        ' The addresses are joined with a separator read from resources, and an empty address list
        ' gives an empty string.
        licenceRequest.ipAddressList = String.Join(ResourceStrings.GetString(852984321), ipAddressStringList)

        Try
            Dim version As System.Version = System.Reflection.Assembly.GetEntryAssembly.GetName.Version
            licenceRequest.hubVersion = version.Major & ResourceStrings.GetString(852995316) & version.Minor & ResourceStrings.GetString(852995316) & version.Build
        Catch ex As Exception
            ' When the version can't be read, a fixed resource string is sent instead, so the
            ' request is still produced.
            licenceRequest.hubVersion = ResourceStrings.GetString(852993254)
        End Try

        Return JsonConvert.SerializeObject(licenceRequest, DisplayDefaults.JsonSettings)

    End Function

    Friend Function ParseLicenceResponse(ByVal response As String) As Licencing.LicenceResponseMessage

        Dim responseMessage As Licencing.LicenceResponseMessage = Nothing
        ' Never returns Nothing, and licence and user are always set on the result. A parse error
        ' becomes an empty response whose message holds the exception text.
        Try
            ' parse into the response message object
            responseMessage = JsonConvert.DeserializeObject(Of Licencing.LicenceResponseMessage)(response, DisplayDefaults.JsonSettings)
        Catch ex As Exception
            responseMessage = New Licencing.LicenceResponseMessage
            responseMessage.message = ex.Message
        End Try

        ' An empty reply can deserialize to Nothing without throwing, and this check covers that
        ' case.
        If responseMessage Is Nothing Then
            responseMessage = New Licencing.LicenceResponseMessage
        End If
        ' A missing licence is replaced with one marked found = False, so callers can test found
        ' instead of checking for Nothing.
        If responseMessage.licence Is Nothing Then
            responseMessage.licence = New Licencing.Licence
            responseMessage.licence.found = False
        End If
        If responseMessage.user Is Nothing Then
            responseMessage.user = New Licencing.User
        End If
        Return responseMessage

    End Function

    ''' <summary>
    ''' The reverse direction: a licence and user are wrapped in a response object and serialized
    ''' with the same settings the parser uses.
    ''' </summary>
    Friend Function SerializeLicenceResponse(ByVal licence As Licencing.Licence, ByVal user As Licencing.User) As String
        Return JsonConvert.SerializeObject(New Licencing.LicenceResponseMessage With {.licence = licence, .user = user}, DisplayDefaults.JsonSettings)
    End Function

    ''' <summary>
    ''' The latest-version request needs only the message type, product name and machine name.
    ''' </summary>
    Friend Function SerializeProductRequest(ByVal productShortName As String) As String

        Dim versionRequest As New RequestMessage

        versionRequest.messageType = ResourceStrings.GetString(852995324)
        versionRequest.productShortName = productShortName
        versionRequest.machineName = Environment.MachineName

        Return JsonConvert.SerializeObject(versionRequest, DisplayDefaults.JsonSettings)

    End Function

    ''' <summary>
    ''' Holds the server's reply about the newest release of a product.
    ''' </summary>
    <Serializable, System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Friend Class LatestVersion
        Public Property productName As String
        Public Property latestVersion As String
        Public Property filename As String
    End Class

    Friend Function ParseLatestVersion(ByVal JSON As String) As LatestVersion

        Dim latestVersion As LatestVersion
        ' Malformed JSON gives an empty LatestVersion whose fields are Nothing. A reply that
        ' deserializes to Nothing is returned as Nothing, unlike in ParseLicenceResponse.
        Try
            latestVersion = Newtonsoft.Json.JsonConvert.DeserializeObject(Of LatestVersion)(JSON, DisplayDefaults.JsonSettings)
        Catch ex As Exception
            latestVersion = New JsonManipulation.LatestVersion
        End Try
        Return latestVersion

    End Function

    Friend Function SerializeUserListRequest(ByVal productShortName As String) As String

        Dim licenceRequest As New RequestMessage

        licenceRequest.messageType = ResourceStrings.GetString(852995227)
        licenceRequest.productShortName = productShortName
        licenceRequest.machineName = Environment.MachineName
        ' The request uses the current licence id and the current user's id and password, so both
        ' must be loaded before this call.
        licenceRequest.licenceId = Licencing.Licence.getLicence().id
        licenceRequest.currentUserId = Licencing.Licence.getUser().id
        licenceRequest.currentUserPassword = Licencing.Licence.getUser().password

        Return JsonConvert.SerializeObject(licenceRequest, DisplayDefaults.JsonSettings)

    End Function

    Friend Function GetUsers(ByVal productShortName As String) As List(Of Licencing.User)

        ' Makes one round trip. Any failure reaches the caller as RecoverableException raised by
        ' ParseUserList.
        Return ParseUserList(WebRequestHelper.SendEncodedQuery(SerializeUserListRequest(productShortName)))

    End Function

    ''' <summary>
    ''' Reply envelope in which userList is only used when operationSucceeded is True, and
    ''' errorMessage carries the server's reason otherwise.
    ''' </summary>
    <Serializable, System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Friend Class UserList
        Public Property operationSucceeded As Boolean
        Public Property errorMessage As String
        Public Property userList As Licencing.User()
    End Class

    Friend Function ParseUserList(ByVal json As String) As List(Of Licencing.User)

        Try
            Dim userList As UserList = JsonConvert.DeserializeObject(Of UserList)(json, DisplayDefaults.JsonSettings)
            If userList.operationSucceeded = True Then
                ' Copies the array into a new list. If userList is Nothing, the constructor throws
                ' and the generic handler below reports it.
                ParseUserList = New List(Of Licencing.User)(userList.userList)
            Else
                Throw New RecoverableException(userList.errorMessage)
            End If
        Catch ex As RecoverableException
            ' Rethrows the server's own error unchanged, so the general handler below doesn't
            ' replace its message.
            Throw
        Catch ex As Exception
            ' Any other failure, such as bad JSON or a Nothing envelope, is reported with one
            ' fixed resource message.
            Throw New RecoverableException(ResourceStrings.GetString(852995250))
        End Try

    End Function

    Friend Function SerializeUserDetailsRequest(ByVal productShortName As String) As String

        Dim usercheckIn As New RequestMessage

        usercheckIn.messageType = ResourceStrings.GetString(852995164)

        ' The billing names, email address and password are all taken from the currently loaded
        ' user.
        usercheckIn.billingFirstnames = Licencing.Licence.getUser().billingFirstnames
        usercheckIn.billingSurname = Licencing.Licence.getUser().billingSurname
        usercheckIn.emailAddress = Licencing.Licence.getUser().emailAddress
        usercheckIn.password = Licencing.Licence.getUser().password
        usercheckIn.productShortName = productShortName
        usercheckIn.machineName = Environment.MachineName

        Return JsonConvert.SerializeObject(usercheckIn, DisplayDefaults.JsonSettings)

    End Function

    ''' <summary>
    ''' Unlike the other members of this module, this function is Public. It sends the activation
    ''' key and the isEmailActivatedRequestOnly flag with the email address.
    ''' </summary>
    Public Function SerializeEmailActivationRequest(ByVal emailAddress As String, ByVal isEmailActivatedRequestOnly As Boolean, ByVal activationKey As String, ByVal productShortName As String) As String

        Dim usercheckIn As New RequestMessage

        usercheckIn.messageType = ResourceStrings.GetString(852995193)

        usercheckIn.emailAddress = emailAddress
        usercheckIn.productShortName = productShortName
        usercheckIn.machineName = Environment.MachineName
        usercheckIn.isEmailActivatedRequestOnly = isEmailActivatedRequestOnly
        usercheckIn.activationKey = activationKey

        Return JsonConvert.SerializeObject(usercheckIn, DisplayDefaults.JsonSettings)

    End Function
    Friend Function ParseEmailRegistrationResponse(ByVal JSON As String) As EmailAddressRegistrationResponse

        Dim emailAddressRegistrationResponse As EmailAddressRegistrationResponse
        Try
            ' Follows the same fallback as ParseLatestVersion: on a parse error, every flag reads
            ' False and the machine name is empty.
            emailAddressRegistrationResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of EmailAddressRegistrationResponse)(JSON, DisplayDefaults.JsonSettings)
        Catch ex As Exception
            emailAddressRegistrationResponse = New JsonManipulation.EmailAddressRegistrationResponse
        End Try
        Return emailAddressRegistrationResponse

    End Function

    ''' <summary>
    ''' The defaults mean that keys missing from the server's JSON read as False or as an empty
    ''' string, not Nothing.
    ''' </summary>
    <Serializable, System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Friend Class EmailAddressRegistrationResponse
        Public Property emailAddressAlreadyExisted As Boolean = False
        Public Property alreadyRegisteredMachineName As String = String.Empty
        Public Property emailAddressRegisteredNewOK As Boolean = False
        Public Property emailAddressActivated As Boolean = False
        Public Property passwordWrong As Boolean = False
    End Class

End Module


''' <summary>
''' Only carries a message and adds nothing to Exception.
''' </summary>
Public Class LicenceException
    Inherits Exception
    Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

''' <summary>
''' Same shape as LicenceException, so a catch block can tell a missing licence apart by its type
''' alone.
''' </summary>
Public Class LicenceNotFoundException
    Inherits Exception
    Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
