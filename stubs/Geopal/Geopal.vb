' Stand-in for the Geopal web API client library, which is not served by any package registry. It
' sends a GET (or a POST of a JSON body) to the address it is made with, signed with the employee id and private key the
' caller sets, and returns the response body; the employee list classes are what callers
' deserialise that body into.
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text

Public Class GeopalClient
    Private ReadOnly address As String
    Private employeeId As String
    Private privateKey As String

    Public Sub New(address As String)
        Me.address = address
    End Sub

    Public Sub setEmployeeId(employeeId As String)
        Me.employeeId = employeeId
    End Sub

    Public Sub setPrivateKey(privateKey As String)
        Me.privateKey = privateKey
    End Sub

    ''' <summary>
    ''' Sends the JSON body with a POST, signed as get is, and returns the response body.
    ''' </summary>
    Public Function post(body As String) As String
        Using client As WebClient = SignedClient()
            client.Headers.Add(HttpRequestHeader.ContentType, "application/json")
            Return client.UploadString(address, "POST", body)
        End Using
    End Function

    ''' <summary>
    ''' The signature is the hex HMAC-SHA256, keyed with the private key, of the address, the
    ''' employee id and the UTC timestamp sent beside it.
    ''' </summary>
    Public Function [get]() As String
        Using client As WebClient = SignedClient()
            Return client.DownloadString(address)
        End Using
    End Function

    Private Function SignedClient() As WebClient
        Dim timestamp As String = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ")
        Dim client As New WebClient()
        Using hmac As New HMACSHA256(Encoding.UTF8.GetBytes(If(privateKey, String.Empty)))
            Dim signature As Byte() = hmac.ComputeHash(Encoding.UTF8.GetBytes(address & employeeId & timestamp))
            client.Encoding = Encoding.UTF8
            client.Headers.Add("X-Employee-Id", employeeId)
            client.Headers.Add("X-Timestamp", timestamp)
            client.Headers.Add("X-Signature", BitConverter.ToString(signature).Replace("-", "").ToLowerInvariant())
        End Using
        Return client
    End Function
End Class

Public Class GeopalRequestEmployees
    Public Property employees As List(Of GeopalEmployee)
End Class

Public Class GeopalEmployee
    Public Property id As Integer
    Public Property first_name As String
    Public Property last_name As String
End Class
