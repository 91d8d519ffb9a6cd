''' <summary>
''' Posts a URL-encoded query to a fixed service on the local machine and returns the response body
''' as a string. sendHTTPPost writes the request body synchronously, then starts an asynchronous
''' response. It blocks the calling thread on the module-level ManualResetEvent. respCallback gets
''' the response and starts chunked reads. readCallback appends each chunk and sets the event at end
''' of stream or on error. Failures come back as text starting with "Error", not as exceptions.
''' Calls must not overlap, because each one replaces the shared event.
''' </summary>
Friend Module WebRequestHelper

    ''' <summary>
    ''' Created per request in sendHTTPPost and set by the callback chain. It is the only link
    ''' between the waiting caller and the callbacks.
    ''' </summary>
    Public _responseSignal As Threading.ManualResetEvent = Nothing

    ''' <summary>
    ''' Gets passed an SQL string and returns the received XML.
    ''' Called from an External timesheet process such as Twinfield to then on receipt of the XML
    ''' for processing the XML and inserting into the database.
    ''' </summary>
    ''' <param name="xmlString">a query SQL string</param>
    ''' <returns>Returns the processed XML</returns>
    Friend Function SendEncodedQuery(ByVal xmlString As String) As String
        Dim postData = xmlString
        Dim url As String = "http://localhost/chCommsWCF/chCommsService.svc/ReceiveSqlQuery"
        ' The query travels as the single form field queryString, matching the form-urlencoded
        ' content type set below.
        Dim postDataText As String = System.Web.HttpUtility.UrlEncode(postData)
        Dim data As String = String.Format("queryString={0}", postDataText)
        Return sendHTTPPost(url, data)
    End Function

    ''' <summary>Sends a post HTTP request.</summary>
    ''' <param name="url">The end point to send the request to.</param>
    ''' <param name="postData">The post data</param>
    ''' <returns>The response as a string</returns>
    Private Function sendHTTPPost(ByVal url As String, ByVal postData As String) As String
        Dim httpResponse As String = String.Empty
        Dim state As New AsyncRequestState
        Try
            Dim request As System.Net.HttpWebRequest = DirectCast(System.Net.WebRequest.Create(New Uri(url)), System.Net.HttpWebRequest)
            request.UserAgent = "Advantage comms"
            ' An empty postData sends no body, and the request keeps HttpWebRequest's default
            ' method, GET.
            If Not postData = String.Empty Then
                request.Method = "POST"
                request.ContentType = "application/x-www-form-urlencoded"
                Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(postData)
                ' ContentLength is the UTF-8 byte count, not the string length. For example, "é"
                ' is one character but two bytes.
                request.ContentLength = data.Length
                Dim stream As IO.Stream = request.GetRequestStream()
                stream.Write(data, 0, data.Length)
                stream.Close()
            End If
            state = New AsyncRequestState
            state.Request = request
            ' Created before BeginGetResponse, so the callbacks can only set this request's event.
            _responseSignal = New Threading.ManualResetEvent(False)
            request.BeginGetResponse(New AsyncCallback(AddressOf respCallback), state)
            ' Waits with no timeout. Each callback path either sets the event or hands off to
            ' another read.
            _responseSignal.WaitOne()
            ' The error text is "Error" plus the message, without the response wrapper that the
            ' callbacks write into ResponseBuilder.
            If state.HasError Then
                httpResponse = "Error" & state.[Error].Message
            Else
                ' ResultText stays empty unless readCallback called CompleteResponse, which it
                ' does only when more than one character was received.
                httpResponse = state.ResultText
            End If
        Catch wex As System.Net.WebException
            httpResponse += "Error"
            httpResponse += "<response>"
            httpResponse += wex.Message
            httpResponse += "</response><responseCode>"
            httpResponse += CStr(wex.Status)
            httpResponse += "</responseCode>"
        Catch ex As Exception
            httpResponse += "Error"
            httpResponse += "<response>"
            httpResponse += ex.Message
            httpResponse += "</response>"
        End Try
        Return httpResponse
    End Function

    ''' <summary>
    ''' Called on the completion of the SendHTTPPost 
    ''' </summary>
    ''' <param name="async"></param>
    Private Sub respCallback(ByVal async As System.IAsyncResult)
        Dim state As AsyncRequestState = Nothing
        Try
            state = DirectCast(async.AsyncState, AsyncRequestState)
            Dim request As System.Net.HttpWebRequest = state.Request
            ' A status that did not raise an exception but is not OK is only logged, and the body
            ' is still read.
            state.Response = DirectCast(request.EndGetResponse(async), System.Net.HttpWebResponse)
            Dim statusCode As System.Net.HttpStatusCode = state.Response.StatusCode
            If Not statusCode = Net.HttpStatusCode.OK Then
                ReportLogger.ShowErrorMessage(LogLevel.errorMessage, "Response status code " + statusCode.ToString + " while receiving SQL Query", 0, 0, 0)
            End If
            Dim responseStream As IO.Stream = state.Response.GetResponseStream()
            state.ResponseStream = responseStream
            ' Reads up to 1024 bytes per chunk. readCallback continues the chain from here.
            responseStream.BeginRead(state.ReadBuffer, 0, 1024, New AsyncCallback(AddressOf readCallback), state)
        Catch ex As Exception
            ' Closes the error response so its connection is released.
            If TypeOf ex Is System.Net.WebException AndAlso DirectCast(ex, System.Net.WebException).Response IsNot Nothing Then
                DirectCast(ex, System.Net.WebException).Response.Close()
            End If
            If Not state Is Nothing Then
                state.HasError = True
                state.[Error] = ex
                state.ResponseBuilder.Append("Error")
                state.ResponseBuilder.Append("<response>")
                state.ResponseBuilder.Append(ex.Message)
                state.ResponseBuilder.Append("</response>")
            End If
            _responseSignal.Set()
        End Try
    End Sub

    ''' <summary>
    ''' Call on the read completion of the SendHTTPPost 
    ''' </summary>
    ''' <param name="async"></param>
    Private Sub readCallback(ByVal async As System.IAsyncResult)
        Dim state As AsyncRequestState = Nothing
        Try
            state = DirectCast(async.AsyncState, AsyncRequestState)
            Dim responseStream As IO.Stream = state.ResponseStream
            Dim read As Integer = responseStream.EndRead(async)
            ' A positive count appends the chunk and starts the next read. Zero marks end of
            ' stream.
            If read > 0 Then
                state.ResponseBuilder.Append(Text.Encoding.UTF8.GetString(state.ReadBuffer, 0, read))
                responseStream.BeginRead(state.ReadBuffer, 0, 1024, New AsyncCallback(AddressOf readCallback), state)
            Else
                ' An empty or one-character body never reaches CompleteResponse.
                If state.ResponseBuilder.Length > 1 Then
                    state.CompleteResponse()
                End If
                responseStream.Close()
                _responseSignal.Set()
            End If
        Catch ex As Exception
            If Not state Is Nothing Then
                If state.ResponseStream IsNot Nothing Then state.ResponseStream.Close()
                If state.Response IsNot Nothing Then state.Response.Close()
                state.HasError = True
                state.[Error] = ex
                state.ResponseBuilder.Append("Error")
                state.ResponseBuilder.Append("<response>")
                state.ResponseBuilder.Append(ex.Message)
                state.ResponseBuilder.Append("</response>")
            End If
            ' Sets the event on failure too, so the waiting caller is released and then sees
            ' HasError.
            _responseSignal.Set()
        End Try
    End Sub

    Partial Public Class AsyncRequestState
        Public ResponseBuilder As New System.Text.StringBuilder
        ''' <summary>
        ''' The bound 1024 gives 1025 bytes, and each read asks for at most 1024 of them.
        ''' </summary>
        Public ReadBuffer(1024) As Byte
        Public Request As System.Net.HttpWebRequest = Nothing
        Public Response As System.Net.HttpWebResponse = Nothing
        Public ResponseStream As IO.Stream = Nothing
        Public ResultText As String = String.Empty
        Public HasError As Boolean = False
        Public [Error] As Exception = Nothing
    End Class

End Module
