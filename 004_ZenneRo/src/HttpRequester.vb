''' <summary>
''' Sends a JSON request message (its messageType and licence id inside) to the web app and returns
''' the reply text. Failures reach the caller as WebException.
''' </summary>
Friend Module HttpRequester

    Friend Function SendRequest(ByVal json As String) As String
        Using webClient As New AdvantageCommonCode.NoKeepAliveWebClient
            webClient.Encoding = System.Text.Encoding.UTF8
            webClient.Headers.Add("user-agent", "QWxsb2NhdGU=")
            webClient.Headers.Add(Net.HttpRequestHeader.ContentType, "application/json")
            Return webClient.UploadString("https://webapp.example/", "POST", json)
        End Using
    End Function

End Module
