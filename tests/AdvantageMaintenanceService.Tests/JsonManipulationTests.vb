''' <summary>
''' Checks the JSON helpers in both directions. The login request must carry the email address and
''' version 4. Unparseable licence text gives licence.found false with a non-null user. A user list
''' with operationSucceeded false throws RecoverableException carrying the server's errorMessage.
''' </summary>
Public Class JsonManipulationTests

    <Fact>
    Public Sub LoginRequestCarriesTheCredentialsAndABadReplyGivesAnEmptyLicence()
        Dim request = Newtonsoft.Json.Linq.JObject.Parse(JsonManipulation.SerializeLoginRequest("ann@example.com", "pw"))
        Assert.Equal("ann@example.com", CStr(request("emailAddress")))
        Assert.Equal(4, CInt(request("version")))
        Dim response = JsonManipulation.DeserializeLicenceResponse("not json")
        Assert.False(response.licence.found)
        Assert.NotNull(response.user)
    End Sub

    <Fact>
    Public Sub AUserListRefusedByTheServerCarriesTheServerMessage()
        Dim failure = Assert.Throws(Of AdvantageCommonCode.RecoverableException)(
            Function() JsonManipulation.ParseUserList("{""operationSucceeded"":false,""errorMessage"":""Licence expired""}"))
        Assert.Equal("Licence expired", failure.Message)
    End Sub

End Class
