Imports System.Reflection
Imports System.Windows.Forms
Imports AdvantageCommonCode
Imports AdvantageCommonCode.legacy
Imports AdvantageCommonCode.Licencing
Imports AdvantageCommonCode.ServerCommunication
Imports Newtonsoft.Json

Module JsonManipulation
    ''' <summary>
    ''' Create the json string for a licence server login request
    ''' </summary>
    ''' <param name="email"></param>
    ''' <param name="password"></param>
    ''' <returns></returns>
    Friend Function SerializeLoginRequest(email As String, password As String) As String
        Dim request As RequestMessage

        request = New RequestMessage
        With request
            .messageType = StringResolver.ResolveString(-722366415)
            .productShortName = AppPaths.ProductShortName
            .machineName = Environment.MachineName
            .emailAddress = email
            ' The password is placed in the request JSON as given.
            .password = password
        End With
        Dim serialisedRequest As String = JsonConvert.SerializeObject(request, AppPaths.JSON_SERIALIZE_SETTINGS)

        Return serialisedRequest
    End Function


    ''' <summary>
    ''' Process the json returned by the licence server
    ''' </summary>
    ''' <param name="responseString"></param>
    ''' <returns></returns>
    Friend Function DeserializeLicenceResponse(responseString As String) As LicenceResponseMessage
        ' The result is never Nothing, and neither are its licence and user. Malformed JSON
        ' becomes an empty response, and a missing licence is marked as not found.
        Dim response As LicenceResponseMessage = Nothing
        Try
            response = JsonConvert.DeserializeObject(Of LicenceResponseMessage)(responseString, AppPaths.JSON_SERIALIZE_SETTINGS)
        Catch ex As Exception
            response = New LicenceResponseMessage
        End Try
        If (response Is Nothing) Then
            response = New LicenceResponseMessage
        End If
        If (response.licence Is Nothing) Then
            response.licence = New Licence
            response.licence.found = False
        End If
        If (response.user Is Nothing) Then
            response.user = New User
        End If
        Return response
    End Function

    Friend Function SerializeLicenceResponse(currentLicence As Licence, currentUser As User) As String
        ' This is serialised with the library defaults rather than
        ' AppPaths.JSON_SERIALIZE_SETTINGS.
        Return JsonConvert.SerializeObject(New LicenceResponseMessage With {.licence = currentLicence, .user = currentUser})
    End Function

#Region "Check Version only"
    ''' <summary>
    ''' Generate the json required to check the latest version against the server
    ''' </summary>
    ''' <returns></returns>
    Friend Function SerializeMachineRequest() As String
        Dim request As RequestMessage

        request = New RequestMessage
        With request
            ' This request carries no credentials and differs from the login request only in
            ' messageType.
            .messageType = StringResolver.ResolveString(-722366428)
            .productShortName = AppPaths.ProductShortName
            .machineName = Environment.MachineName
        End With
        Dim serialisedRequest As String = JsonConvert.SerializeObject(request, AppPaths.JSON_SERIALIZE_SETTINGS)

        Return serialisedRequest
    End Function

    <Obfuscation(Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False, Feature:="renaming")>
    <Serializable>
    Friend Class LatestVersion
        Public Property productName As String
        Public Property latestVersion As String
        Public Property filename As String
    End Class

    ''' <summary>
    ''' Process the json returned from the server to version checking request
    ''' </summary>
    ''' <param name="json"></param>
    ''' <returns></returns>
    Friend Function DeserializeLatestVersion(json As String) As JsonManipulation.LatestVersion
        Dim versionInfo As JsonManipulation.LatestVersion

        Try
            ' If the JSON fails to parse, the result is an empty LatestVersion whose fields are
            ' all Nothing, so callers must check them.
            versionInfo = JsonConvert.DeserializeObject(Of LatestVersion)(json, AppPaths.JSON_SERIALIZE_SETTINGS)
        Catch ex As Exception
            versionInfo = New LatestVersion
        End Try
        Return versionInfo
    End Function

#End Region

#Region "Check Version and update Database"

    ''' <summary>
    ''' Generate the json required to check the latest version against the server and update users
    ''' </summary>
    ''' <returns></returns>
    Friend Function SerializeCurrentUserRequest() As String
        Return JsonConvert.SerializeObject(BuildCurrentUserRequest(), AppPaths.JSON_SERIALIZE_SETTINGS)
    End Function

    ''' <summary>
    ''' Return a list of all users in the db
    ''' </summary>
    ''' <returns></returns>
    Friend Function GetAllUsers() As List(Of User)

        ''The returned list of users
        Dim foundUsers As List(Of User) = Nothing

        ''Response string
        Dim response As String = Nothing

        'Check if we are running in release environment
        If AdvantageCommonCode.Settings.getBooleanValue(StringResolver.ResolveString(-722365970)) Then

            ''Create a default version message
            Dim request As RequestMessage = BuildCurrentUserRequest()

            Try
                ''Use the AdvantageCommonCode to send the message and get a response
                response = SendRequestMessage(request, AppPaths.ProductShortName)
            Catch ex As RecoverableException
                response = String.Empty
            End Try

            ''Using the new Release communiction protocol to check for a response
            Try
                Dim processedResponse As LicenceResponseMessage = JsonConvert.DeserializeObject(Of LicenceResponseMessage)(response, AppPaths.JSON_SERIALIZE_SETTINGS)
                ' Success with no allUsers returns Nothing rather than an empty list.
                If processedResponse.operationSucceeded Then
                    ''The server was successful, so return the used list
                    foundUsers = processedResponse.allUsers
                Else
                    Throw New RecoverableException(processedResponse.message)
                End If
            Catch ex As Exception
                Throw New RecoverableException("Unable to receive a correct response from the Advantage Licence server")
            End Try


        Else


            ''Old Release communiction protocol uses http
            response = WebPostClient.PostFormData(SerializeCurrentUserRequest())
            foundUsers = ParseUserList(response)
        End If

        ''Return the users
        Return foundUsers
    End Function

    ''' <summary>
    '''  Send a request to the licence server and return the serialised response
    ''' </summary>
    ''' <param name="request"></param>
    ''' <returns></returns>
    Private Function SendRequestMessage(request As RequestMessage, serviceOrProduct As String) As String
        Dim response As String = Nothing

        Dim licenceReqMsg As LicenceRequestMessage = New LicenceRequestMessage
        licenceReqMsg.command = StringResolver.ResolveString(-722366058)
        ' Only webRequest is filled in, and the other request fields keep their defaults.
        licenceReqMsg.webRequest = request
        Dim licenceMessage As ServerMessage(Of LicenceResponseMessage) =
                    New ServerMessage(Of Licencing.LicenceResponseMessage)(licenceReqMsg, ServerCommunication.ServerMessage.releaseLicenceServer)

        'Show the users that the computer is working
        Cursor.Current = Cursors.WaitCursor

        Dim serverResponse As LicenceResponseMessage = licenceMessage.sendWithErrorHandler(True)

        'Show the users that the computer is back to normal
        Cursor.Current = Cursors.Arrow

        ' Returns Nothing on any reported failure, after showing the warning box. The caller's
        ' deserialisation then fails on that Nothing.
        If serverResponse.operationSucceeded Then
            ' The reply is serialised back into JSON so that GetAllUsers can parse both channels
            ' from a string.
            response = JsonConvert.SerializeObject(serverResponse, AppPaths.JSON_SERIALIZE_SETTINGS)
        Else
            Dim message As String = "Unable to obtain a response from the Release database."
            ' In VB a Nothing string compares equal to String.Empty, so the Reason line is left
            ' out for both Nothing and "". With a server message of "Expired" the text is: the
            ' first sentence, "Reason: Expired", then "Please try again later.", each on its own
            ' line.
            If serverResponse.message <> String.Empty Then
                message &= vbCrLf & "Reason: " & serverResponse.message
            End If
            message &= vbCrLf & "Please try again later."
            MessageBox.Show(message, StringResolver.ResolveString(-722364681), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
        Return response
    End Function

    ''' <summary>
    ''' Process the json returned from the server - return a list of admin users
    ''' </summary>
    ''' <param name="json"></param>
    ''' <returns></returns>
    Friend Function ParseUserList(json As String) As List(Of User)
        Dim users As List(Of User)

        Try
            Dim foundUsers As UserList = JsonConvert.DeserializeObject(Of UserList)(json, AppPaths.JSON_SERIALIZE_SETTINGS)
            If foundUsers.operationSucceeded Then
                ' The array is copied into a new list, so the caller owns the result.
                users = New List(Of User)(foundUsers.userList)
            Else
                Throw New RecoverableException(foundUsers.errorMessage)
            End If
        Catch ex As RecoverableException
            Throw
        Catch ex As Exception
            Throw New RecoverableException("Unable to receive a correct response from the Advantage Licence server")
        End Try

        Return users
    End Function

    ''' <summary>
    ''' Default message which is subsequently extended
    ''' </summary>
    ''' <returns></returns>
    Friend Function BuildCurrentUserRequest() As RequestMessage
        ' The current user's id and password travel in every user-list request, on both channels.
        Return New RequestMessage With {.messageType = StringResolver.ResolveString(-722366457),
                .productShortName = AppPaths.ProductShortName,
                .machineName = Environment.MachineName,
                .licenceId = Licence.getLicence().id,
                .currentUserId = Licence.getUser().id,
                .currentUserPassword = Licence.getUser().password}
    End Function

    <Obfuscation(Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False, Feature:="renaming")>
    <Serializable>
    Friend Class UserList
        Public Property operationSucceeded As Boolean

        Public Property errorMessage As String

        Public Property userList As User()
    End Class

#End Region
#Region "General"

    ''' <summary>
    ''' A server request in json format - easily deserialised
    ''' </summary>
    <Obfuscation(Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False, Feature:="renaming")>
    <Serializable>
    Friend Class RequestMessage
        ''' <summary>
        ''' message version
        ''' </summary>
        ''' <returns></returns>
        Public Property version As Integer = 4

        ''' <summary>
        ''' message command
        ''' </summary>
        ''' <returns></returns>
        Public Property messageType As String

        ''' <summary>
        ''' Email address for some requests
        ''' </summary>
        ''' <returns></returns>
        Public Property emailAddress As String

        ''' <summary>
        ''' Password for some requests
        ''' </summary>
        ''' <returns></returns>
        Public Property password As String

        ''' <summary>
        ''' Name of the requesting PC
        ''' </summary>
        ''' <returns></returns>
        Public Property machineName As String

        ''' <summary>
        ''' Product abbreviation
        ''' </summary>
        ''' <returns></returns>
        Public Property productShortName As String

        ''' <summary>
        ''' Ignore the password
        ''' </summary>
        ''' <returns></returns>
        Public Property ignorePassword As Boolean = False

        ''' <summary>
        ''' The current licences id
        ''' </summary>
        ''' <returns></returns>
        Public Property licenceId As Integer

        ''' <summary>
        ''' The current users id
        ''' </summary>
        ''' <returns></returns>
        Public Property currentUserId As Integer

        ''' <summary>
        ''' Password for the current user
        ''' </summary>
        ''' <returns></returns>
        Public Property currentUserPassword As String

    End Class

    <Obfuscation(Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False, Feature:="renaming")>
    <Serializable>
    Friend Class LicenceRequestMessage
        Inherits BasicRequestMessage

        Public Property webRequest As RequestMessage = Nothing
        ''' <summary>
        ''' Nothing assigned to an Integer is 0, so licenceId defaults to 0.
        ''' </summary>
        Public Property licenceId As Integer = Nothing
        Public Property licence As String = Nothing
        Public Property allUsersList As String = Nothing
    End Class

#End Region


End Module
