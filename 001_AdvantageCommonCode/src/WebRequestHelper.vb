Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading

Partial Friend Module WebRequestHelper

  ''' <summary>
  ''' callWebService creates a new unsignalled event for each request and blocks on it, and
  ''' ResponseCallback or ReadCallBack sets it once the response has been read fully or has failed.
  ''' </summary>
  Public ResponseDone As ManualResetEvent = Nothing

  Partial Public NotInheritable Class RequestState
    ''' <summary>
    ''' Carries one request through the async callbacks: the request, response and stream, the read
    ''' buffer, the accumulated text and any error.
    ''' </summary>
    Public ResponseBuilder As StringBuilder
    Public Buffer As Byte()
    Public Request As HttpWebRequest
    Public Response As HttpWebResponse
    Public ResponseStream As Stream
    Public Result As String
    Public HasError As Boolean
    Public [Error] As Exception
    ''' <summary>
    ''' One stateful decoder per request lets a multi-byte UTF-8 character split across two
    ''' 1024-byte reads decode whole instead of turning into replacement characters.
    ''' </summary>
    Public Utf8Decoder As Decoder = Encoding.UTF8.GetDecoder()

    Public Sub New()
      Result = String.Empty
      HasError = False
      [Error] = Nothing
      Buffer = New Byte(1024) {}
      For i As Integer = 0 To 1023
        Buffer(i) = Nothing
      Next
      ResponseBuilder = New StringBuilder
      Request = Nothing
      ResponseStream = Nothing
    End Sub

    ''' <summary>
    ''' Result stays String.Empty until this copies the accumulated text into it.
    ''' </summary>
    Public Sub FinishResponse()
      Result = ResponseBuilder.ToString()
    End Sub
  End Class

  ''' <summary>
  ''' URL-encodes the query, places it as {0} in a resource-defined format and posts it to a
  ''' resource-defined address; web failures come back from callWebService as text, not exceptions.
  ''' </summary>
  Friend Function SendEncodedQuery(ByVal query As String) As String

    Dim addr As String = query
    Dim addr_prefix As String = ResourceStrings.GetString(853010315)
    Dim address_encoded As String = System.Web.HttpUtility.UrlEncode(addr)
    Dim params As String = String.Format(ResourceStrings.GetString(853010249), address_encoded)

    Return callWebService(addr_prefix, params)

  End Function


  Private Function callWebService(ByVal address As String, ByVal params As String) As String

    Dim result As String = New String(CType(String.Empty, Char()))
    Dim request As HttpWebRequest
    Dim ex As WebException

    Dim state As RequestState = New RequestState

    Try
      Dim target As System.Uri = New System.Uri(address)


      request = CType(WebRequest.Create(target), HttpWebRequest)

      ' When the resource-named setting is on, the system proxy is used: an empty user name means
      ' the process's default credentials, otherwise explicit ones, with the domain only when it
      ' is not empty.
      If Settings.getBooleanValue(ResourceStrings.GetString(853010303)) Then
        request.Proxy = WebRequest.GetSystemWebProxy()
        Dim user As String = Settings.getValue(ResourceStrings.GetString(853010287))
        Dim pass As String = Settings.getValue(ResourceStrings.GetString(853010178))
        Dim domain As String = Settings.getValue(ResourceStrings.GetString(853010233))


        If user = String.Empty Then
          request.Proxy.Credentials = CredentialCache.DefaultCredentials
        Else

          If Not domain = String.Empty Then
            request.Proxy.Credentials = New NetworkCredential(user, pass, domain)

          Else
            request.Proxy.Credentials = New NetworkCredential(user, pass)
          End If
        End If
      End If

      request.UserAgent = ResourceStrings.GetString(852990378)

      ' A body is sent only for non-empty params; method, content type and length are set, then
      ' the body is written before the response is requested, while empty params keep the default
      ' GET.
      If Not params = String.Empty Then

        ' Two resource-defined substitutions run on the already URL-encoded text before it becomes
        ' UTF-8 bytes.
        Dim paramsNormalized As String = params.Replace(ResourceStrings.GetString(853010218), ResourceStrings.GetString(853010130))
        paramsNormalized = paramsNormalized.Replace(ResourceStrings.GetString(853010140), ResourceStrings.GetString(853010116))

        Dim myData As Byte() = Encoding.UTF8.GetBytes(paramsNormalized)

        request.Method = ResourceStrings.GetString(853010126)
        request.ContentType = ResourceStrings.GetString(853010171)
        ' The length is the UTF-8 byte count, so multi-byte characters are sized correctly.
        request.ContentLength = myData.Length

        Dim requestStream As Stream = request.GetRequestStream()

        requestStream.Write(myData, 0, myData.Length)
        requestStream.Close()
      End If

      ' The callbacks fill this new state object, and it is the one read after the wait below.
      state = New RequestState()
      state.Request = request

      ' A fresh unsignalled event per call keeps a signal left over from an earlier request from
      ' releasing this wait.
      ResponseDone = New ManualResetEvent(False)
      request.BeginGetResponse(New AsyncCallback(AddressOf ResponseCallback), state)
      ' HttpWebRequest does not enforce Timeout on asynchronous calls, so this wait applies it. On
      ' timeout, Abort makes the pending callback fail, record the error and set the event, which
      ' the untimed second WaitOne then waits for.
      If Not ResponseDone.WaitOne(request.Timeout) Then
        request.Abort()
        ResponseDone.WaitOne()
      End If

      ' When either callback flagged an error, the result is a resource prefix plus the exception
      ' message, and any partial text in ResponseBuilder is discarded.
      If state.HasError Then
        result = ResourceStrings.GetString(853010051) & state.[Error].Message

      Else
        result = state.Result
      End If

    Catch wex As System.Net.WebException
      ex = wex

      ' An HTTP error status adds only a fixed resource text and logs a warning; other web
      ' failures build a longer text holding the message and the numeric WebExceptionStatus and
      ' log an error.
      If ex.Status = WebExceptionStatus.ProtocolError Then

        result &= ResourceStrings.GetString(853009384)
        AppLogger.Log(AppLogger.LogLevel.WARNING, ResourceStrings.GetString(853010081) & ex.Message & ResourceStrings.GetString(853009940) & CInt(ex.Status) & ResourceStrings.GetString(852993757), 0, 0, 0)


      Else
        result &= ResourceStrings.GetString(853009927)
        result &= ResourceStrings.GetString(853009953)
        result &= ex.Message
        result &= ResourceStrings.GetString(853009873)
        result &= CInt(ex.Status)
        result &= ResourceStrings.GetString(853009856)

        AppLogger.Log(AppLogger.LogLevel.[ERROR], ResourceStrings.GetString(853009867) & ex.Message & ResourceStrings.GetString(853009940) & CInt(ex.Status) & ResourceStrings.GetString(852993757), 0, 0, 0)
      End If

    Catch exG As System.Exception

      ' Any other failure, such as a malformed address rejected by New Uri, yields a
      ' resource-framed message and an error log entry.
      result &= ResourceStrings.GetString(853009818)
      result &= ResourceStrings.GetString(853009846)
      result &= exG.Message
      result &= ResourceStrings.GetString(853009856)

      AppLogger.Log(AppLogger.LogLevel.[ERROR], ResourceStrings.GetString(853009832) & exG.Message, 0, 0, 0)
    End Try

    Return result

  End Function

  ''' <summary>
  ''' Ends the response, stores it and its stream in state, and starts the first 1024-byte read with
  ''' ReadCallBack as continuation. On success it returns without setting the event, since
  ''' ReadCallBack does so at end of stream. On failure it records the error and sets the event
  ''' itself.
  ''' </summary>
  Private Sub ResponseCallback(ByVal asynchronousResult As IAsyncResult)

    Dim state As RequestState = Nothing

    Try
      ' State of request is asynchronous.
      state = CType(asynchronousResult.AsyncState, RequestState)
      Dim myHttpWebRequest As HttpWebRequest = state.Request

      state.Response = CType(myHttpWebRequest.EndGetResponse(asynchronousResult), HttpWebResponse)

      ' Read the response into a Stream object.
      Dim responseStream As Stream = state.Response.GetResponseStream()
      state.ResponseStream = responseStream

      ' Begin reading the contents of the response.
      responseStream.BeginRead(state.Buffer, 0, 1024, New AsyncCallback(AddressOf ReadCallBack), state)
      Return
    Catch ex As Exception

      If Not state Is Nothing Then
        state.HasError = True
        state.[Error] = ex
        state.ResponseBuilder.Append(ResourceStrings.GetString(853009818))
        state.ResponseBuilder.Append(ResourceStrings.GetString(853009953))
        state.ResponseBuilder.Append(ex.Message)
        state.ResponseBuilder.Append(ResourceStrings.GetString(853009856))
      End If

    End Try

    ResponseDone.[Set]()

  End Sub

  ''' <summary>
  ''' Each completed read decodes its bytes, appends them and starts the next read; a read of 0
  ''' bytes marks the end of the stream.
  ''' </summary>
  Private Sub ReadCallBack(ByVal asynchronousResult As IAsyncResult)

    Dim state As RequestState = Nothing

    Try


      state = CType(asynchronousResult.AsyncState, RequestState)
      Dim responseStream As Stream = state.ResponseStream
      Dim read As Integer = responseStream.EndRead(asynchronousResult)

      If read > 0 Then
        ' GetCharCount sizes the array from the decoder's state without changing it; GetChars then
        ' consumes the chunk and holds back incomplete trailing bytes for the next read.
        Dim chars As Char() = New Char(state.Utf8Decoder.GetCharCount(state.Buffer, 0, read) - 1) {}
        Dim charCount As Integer = state.Utf8Decoder.GetChars(state.Buffer, 0, read, chars, 0)
        state.ResponseBuilder.Append(chars, 0, charCount)

        responseStream.BeginRead(state.Buffer, 0, 1024, New AsyncCallback(AddressOf ReadCallBack), state)

        Return

      Else

        ' Result is filled only when more than one char arrived, so a body of zero or one char
        ' leaves it as String.Empty.
        If state.ResponseBuilder.Length > 1 Then
          state.ResponseBuilder.ToString()
          state.FinishResponse()
        End If
        responseStream.Close()
        ' The event is set only here at end of stream or in the Catch, never after an intermediate
        ' chunk.
        ResponseDone.[Set]()
      End If
    Catch ex As Exception

      If Not state Is Nothing Then
        state.HasError = True
        state.[Error] = ex
        state.ResponseBuilder.Append(ResourceStrings.GetString(853009818))
        state.ResponseBuilder.Append(ResourceStrings.GetString(853009953))
        state.ResponseBuilder.Append(ex.Message)
        state.ResponseBuilder.Append(ResourceStrings.GetString(853009856))
        ' The response is closed here because the normal close at end of stream will not be
        ' reached after a failed read.
        If Not state.Response Is Nothing Then state.Response.Close()
      End If
      ResponseDone.[Set]()

    End Try

  End Sub

End Module
