''' <summary>
''' A WebClient that turns off keep-alive on each request it creates, so the connection is not held
''' open for reuse after the response.
''' </summary>
Public Class NoKeepAliveWebClient
    Inherits System.Net.WebClient

    Protected Overrides Function GetWebRequest(ByVal address As Uri) As System.Net.WebRequest
        Dim HttpRequest As System.Net.HttpWebRequest = CType(MyBase.GetWebRequest(address), System.Net.HttpWebRequest)
        HttpRequest.KeepAlive = False
        Return HttpRequest
    End Function
End Class
