''' <summary>
''' Sends one HTTP request whose address, user agent and body template come from StringResolver, and
''' returns the response body as a string. PostFormData url-encodes a single value into a form body
''' and passes it to SendRequest. SendRequest applies the proxy settings, writes the body, starts an
''' asynchronous fetch and then blocks until that fetch finishes. Response and Read run as callbacks
''' and pass everything back through one FetchState: the response, a 1024-byte read window, the
''' decoded text and an error flag. Failures come back as text in the returned string and are
''' written to EventLogWriter rather than thrown.
''' </summary>
Module WebPostClient

#Region "Methods"

    ''' <summary>
    ''' Returns whatever SendRequest returns, so the caller gets failures as text rather than
    ''' exceptions; the URL is fixed and only the value varies.
    ''' </summary>
    Friend Function PostFormData(ByVal ParameterName As String) As String
        Dim parameterValue = ParameterName
        Dim url = StringResolver.ResolveString(-721956967)

        ' Encoding first stops characters such as & or = inside the value from being read as
        ' separators once it is placed in the form template.
        Dim encodedValue = System.Web.HttpUtility.UrlEncode(parameterValue)

        Dim parameterString = String.Format(StringResolver.ResolveString(-721957029), encodedValue)
        Return SendRequest(url, parameterString)
    End Function
    Private Function SendRequest(ByVal URL As String, ByVal ParameterString As String) As String

        Dim boResult As String = String.Empty
        Dim request As System.Net.HttpWebRequest
        Dim boState As New FetchState

        Try
            Dim uri As System.Uri = Nothing
            Dim myWebProxy As System.Net.IWebProxy = Nothing

            'If the settings say we have a proxy turn it on
            If AdvantageCommonCode.Settings.getBooleanValue(StringResolver.ResolveString(-721993332)) Then
                ' With the proxy setting off, the request keeps the Proxy that WebRequest.Create
                ' assigns, and no credentials are set on it below.
                myWebProxy = System.Net.WebRequest.GetSystemWebProxy()
                uri = New Uri(URL)
            Else
                uri = New Uri(URL)
            End If

            request = System.Net.WebRequest.Create(uri)
            If myWebProxy IsNot Nothing Then request.Proxy = myWebProxy

            ' This is the same setting as above, so credentials are only set when request.Proxy
            ' was just set to the system proxy.
            If AdvantageCommonCode.Settings.getBooleanValue(StringResolver.ResolveString(-721993332)) Then
                Dim boProxyUser As String = AdvantageCommonCode.Settings.getValue(StringResolver.ResolveString(-721991986))
                Dim boProxyPassword As String = AdvantageCommonCode.Settings.getValue(StringResolver.ResolveString(-721992099))
                Dim boProxyDomain As String = AdvantageCommonCode.Settings.getValue(StringResolver.ResolveString(-721991700))

                ' An empty user name means the password and domain settings are ignored.
                If boProxyUser = String.Empty Then
                    'there isnt a proxy username set so we will use the default credentials (which will be the windows logon of whoever is running this process)
                    request.Proxy.Credentials = System.Net.CredentialCache.DefaultCredentials
                Else
                    'There is a proxy username, so we will use that and the password that is in the settings to authent
                    If boProxyDomain <> String.Empty Then
                        'There is something in the proxy domain, so we will use that too if we need to
                        request.Proxy.Credentials = New System.Net.NetworkCredential(boProxyUser, boProxyPassword, boProxyDomain)
                    Else
                        ' Without a domain, the two-argument credential is used and its domain is
                        ' left empty.
                        request.Proxy.Credentials = New System.Net.NetworkCredential(boProxyUser, boProxyPassword)
                    End If
                End If

            End If

            request.UserAgent = StringResolver.ResolveString(-721957043)

            ' With an empty parameter string no body is written, and Method stays at the
            ' HttpWebRequest default of GET.
            If ParameterString <> String.Empty Then

                'Encode the parameters as form data
                Dim encodedParameters As String = ParameterString.Replace(StringResolver.ResolveString(-721954458), StringResolver.ResolveString(-721957061))
                ' These replacements run on text that is already url-encoded, so they act on the
                ' encoder's output and not on the raw value.
                encodedParameters = encodedParameters.Replace(StringResolver.ResolveString(-721957071), StringResolver.ResolveString(-721957079))

                'Build the request
                request.Method = StringResolver.ResolveString(-722227062)
                request.ContentType = StringResolver.ResolveString(-721957081)

                'Get the body of the HTTP request containing parameters 
                Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(encodedParameters)
                ' ContentLength must be the UTF-8 byte count and not the character count, and it
                ' must be set before GetRequestStream; for example, "é" is one character but two
                ' bytes.
                request.ContentLength = data.Length

                Using Stream As System.IO.Stream = request.GetRequestStream()
                    Stream.Write(data, 0, data.Length)
                    Stream.Close()
                End Using

            End If

            boState = New FetchState
            ' The request is stored so that Response can call EndGetResponse on it.
            boState.Request = request

            ' The event is created unsignalled, so WaitOne blocks until a callback calls Set.
            boState.Signal = New System.Threading.ManualResetEvent(False)
            request.BeginGetResponse(AddressOf Response, boState)
            ' WaitOne is bounded by the request timeout. Within it, WaitOne returns only when Response
            ' or Read calls Set, so every exit from those callbacks must start another read or call Set.
            If Not boState.Signal.WaitOne(request.Timeout) Then
                ' Abort cancels the outstanding fetch; the timeout exception thrown next is caught
                ' below and reported through the non-ProtocolError branch.
                request.Abort()
                Throw New System.Net.WebException("The operation has timed out.", System.Net.WebExceptionStatus.Timeout)
            End If

            ' Only the callbacks set HasError; in that case the result is a resolved prefix plus
            ' the exception message. On success the result is the decoded body, or String.Empty if
            ' nothing was read.
            If (boState.HasError) Then
                boResult = StringResolver.ResolveString(-721957633) & boState.Error.Message
            Else
                boResult = boState.Result
            End If

        Catch ex As System.Net.WebException

            ' ProtocolError means the server answered with an error status; it is logged as a
            ' warning and only a resolved message is returned, without ex.Message.
            If ex.Status = System.Net.WebExceptionStatus.ProtocolError Then
                'Error at the other end
                boResult += StringResolver.ResolveString(-721957671)
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringResolver.ResolveString(-721957784) & ex.Message & StringResolver.ResolveString(-721957869) & ex.Status & StringResolver.ResolveString(-722241989), 0, 0, 0)
            Else
                boResult += StringResolver.ResolveString(-721957886)
                boResult += StringResolver.ResolveString(-721957400) & ex.Message
                boResult += StringResolver.ResolveString(-721957416) & ex.Status
                boResult += StringResolver.ResolveString(-722388979)
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringResolver.ResolveString(-721957425) & ex.Message & StringResolver.ResolveString(-721957869) & ex.Status & StringResolver.ResolveString(-722241989), 0, 0, 0)
            End If

        Catch ex As Exception

            ' This catches anything else thrown while creating, configuring or sending the
            ' request. Callback failures do not land here, because they run on other threads and
            ' report through FetchState.
            boResult += StringResolver.ResolveString(-721957474)
            boResult += StringResolver.ResolveString(-721957510) & ex.Message
            boResult += StringResolver.ResolveString(-722388979)

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringResolver.ResolveString(-721957528) & ex.Message, 0, 0, 0)

        End Try

        Return boResult

    End Function
    ''' <summary>
    ''' Callback for BeginGetResponse: it obtains the response and starts the first read into
    ''' ReadBuffer, handing the same FetchState on to Read.
    ''' </summary>
    Private Sub Response(ByVal ar As System.IAsyncResult)

        Dim boState As FetchState = Nothing

        Try

            boState = DirectCast(ar.AsyncState, FetchState)
            Dim request As System.Net.HttpWebRequest = boState.Request
            boState.Response = request.EndGetResponse(ar)
            Dim s As System.IO.Stream = boState.Response.GetResponseStream
            boState.ResponseStream = s

            ' Each read takes at most 1024 bytes, and Read keeps the chain going until the stream
            ' reports zero bytes.
            s.BeginRead(boState.ReadBuffer, 0, 1024, New AsyncCallback(AddressOf Read), boState)

        Catch ex As Exception

            ' The failure is recorded for SendRequest, the response is closed, and Set releases
            ' the waiting thread.
            If Not (boState Is Nothing) Then
                boState.HasError = True
                boState.Error = ex
                boState.ResponseText.Append(StringResolver.ResolveString(-721957474))
                boState.ResponseText.Append(StringResolver.ResolveString(-721957400))
                boState.ResponseText.Append(ex.Message)
                boState.ResponseText.Append(StringResolver.ResolveString(-722388979))
                If boState.Response IsNot Nothing Then boState.Response.Close()
                boState.Signal.Set()
            End If


        End Try

    End Sub
    ''' <summary>
    ''' Callback for each BeginRead: it decodes the bytes just read and appends them, then either
    ''' starts the next read or, at end of stream, stores the text and signals.
    ''' </summary>
    Private Sub Read(ByVal ar As System.IAsyncResult)

        Dim boState As FetchState = Nothing

        Try

            boState = DirectCast(ar.AsyncState, FetchState)

            Dim s As System.IO.Stream = boState.ResponseStream
            ' EndRead returns 0 only at end of stream, which is what ends the chain of reads.
            Dim iRead As Integer = s.EndRead(ar)

            If (iRead > 0) Then
                ' The array is sized to the characters the decoder can complete now. If a chunk
                ' ends with 2 of a 3-byte character's bytes, the decoder holds them and they are
                ' counted with the next chunk, and a chunk holding only such bytes yields a
                ' zero-length array.
                Dim chars(boState.Utf8Decoder.GetCharCount(boState.ReadBuffer, 0, iRead) - 1) As Char
                boState.Utf8Decoder.GetChars(boState.ReadBuffer, 0, iRead, chars, 0)
                boState.ResponseText.Append(chars)
                s.BeginRead(boState.ReadBuffer, 0, 1024, New AsyncCallback(AddressOf Read), boState)
                Return
            Else
                Dim strContent As String
                ' Result stays String.Empty when the body is empty.
                If (boState.ResponseText.Length > 0) Then
                    strContent = boState.ResponseText.ToString
                    boState.Result = strContent
                End If
                s.Close()
                boState.Signal.Set()
            End If

        Catch ex As Exception

            If Not (boState Is Nothing) Then
                boState.HasError = True
                boState.Error = ex
                boState.ResponseText.Append(StringResolver.ResolveString(-721957474))
                boState.ResponseText.Append(StringResolver.ResolveString(-721957400))
                boState.ResponseText.Append(ex.Message)
                boState.ResponseText.Append(StringResolver.ResolveString(-722388979))
                ' Both the stream and the response are closed, because the failure may come after
                ' the stream was opened.
                If boState.ResponseStream IsNot Nothing Then boState.ResponseStream.Close()
                If boState.Response IsNot Nothing Then boState.Response.Close()
                boState.Signal.Set()
            End If

        End Try

    End Sub

#End Region

#Region "State class"

    ''' <summary>
    ''' Holds everything the callbacks and SendRequest share. Each read starts only after the
    ''' previous one finishes, so the callbacks write to it one at a time, and SendRequest reads it
    ''' after Signal is set.
    ''' </summary>
    Public NotInheritable Class FetchState

#Region "Variables"

        Public ResponseText As Text.StringBuilder
        Public ReadBuffer As Byte()
        Public Request As System.Net.HttpWebRequest
        Public Response As System.Net.HttpWebResponse
        Public ResponseStream As System.IO.Stream
        Public Result As String = String.Empty
        Public HasError As Boolean = False
        Public [Error] As Exception = Nothing
        Public Signal As Threading.ManualResetEvent = Nothing
        ''' <summary>
        ''' Each fetch needs its own decoder, because the decoder keeps the bytes of an unfinished
        ''' character between reads.
        ''' </summary>
        Public Utf8Decoder As Text.Decoder = Text.Encoding.UTF8.GetDecoder()

#End Region

#Region "Constructor"

        Public Sub New()

            ReDim ReadBuffer(1024)
            For i As Integer = 0 To 1023
                ReadBuffer(i) = Nothing
            Next

            ResponseText = New Text.StringBuilder
            Request = Nothing
            ResponseStream = Nothing

        End Sub

#End Region

    End Class

#End Region

End Module
