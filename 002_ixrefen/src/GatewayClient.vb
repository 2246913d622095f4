Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Threading

''' <summary>
''' Client of the LLM gateway: OpenAI-style POST {url}/v1/chat/completions with
''' stream=true. The server-sent events carry the queue position while the request
''' waits ({"status":..., "queue_position":n}), then the answer deltas, tool_calls and
''' finish_reason. The last request and response are kept in the temp folder
''' (ixrefen_gateway\request.json, response.txt) for the technical detail.
''' </summary>
Friend Class GatewayClient
    Implements IDisposable

    Private ReadOnly _url As String
    Private ReadOnly _handler As HttpClientHandler
    Private ReadOnly _http As HttpClient

    Public Sub New(url As String, apiKey As String, insecure As Boolean)
        _url = If(url, "").TrimEnd("/"c)
        _handler = New HttpClientHandler()
        ' With insecure set, the callback returns True for every server certificate, so
        ' certificate validation never rejects the connection.
        If insecure Then _handler.ServerCertificateCustomValidationCallback = Function(m, c, ch, e) True
        ' There is no overall timeout because a streamed answer, including the wait in the gateway
        ' queue, ends only when the stream closes or ct is cancelled.
        _http = New HttpClient(_handler) With {.Timeout = Timeout.InfiniteTimeSpan}
        ' The Bearer header is set once on the client and goes with every request; an empty or
        ' Nothing key sends no Authorization header.
        If Not String.IsNullOrEmpty(apiKey) Then _http.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue("Bearer", apiKey)
    End Sub

    Public Shared ReadOnly Property TraceDir As String
        Get
            Return Path.Combine(Path.GetTempPath(), "ixrefen_gateway")
        End Get
    End Property

    ''' <summary>
    ''' Builds the request, writes the trace, sends it, and either throws a GatewayException or
    ''' streams the reply; onStatus receives the queue status and position, onDelta each content
    ''' piece as it arrives, and either may be Nothing.
    ''' </summary>
    Public Async Function ChatAsync(messages As List(Of Object), toolDefs As List(Of Object), temperature As Double,
                                    onStatus As Action(Of String, Integer), onDelta As Action(Of String),
                                    ct As CancellationToken) As Task(Of ChatReply)
        Dim body As New Dictionary(Of String, Object) From {
            {"messages", messages}, {"temperature", temperature}, {"stream", True}}
        ' The tools key is left out entirely when there are no tool definitions, rather than sent
        ' as an empty array.
        If toolDefs IsNot Nothing AndAlso toolDefs.Count > 0 Then body("tools") = toolDefs
        Dim requestJson As String = Json.Serialize(body)
        Directory.CreateDirectory(TraceDir)
        ' request.json is overwritten before sending, so it holds the last attempted request even
        ' when the gateway cannot be reached.
        File.WriteAllText(Path.Combine(TraceDir, "request.json"), requestJson)
        ' Collects either the status line and body of a refused request or every raw stream line;
        ' it is written in the Finally block, so response.txt also exists after an exception,
        ' empty if nothing was received.
        Dim responseLog As New StringBuilder()
        Dim endpoint As String = _url & "/v1/chat/completions"
        Try
            Using req As New HttpRequestMessage(HttpMethod.Post, endpoint)
                req.Content = New StringContent(requestJson, Encoding.UTF8, "application/json")
                Dim resp As HttpResponseMessage
                Try
                    ' ResponseHeadersRead returns as soon as the headers arrive, so the body can
                    ' be read as a stream while the gateway is still writing it.
                    resp = Await _http.SendAsync(req, HttpCompletionOption.ResponseHeadersRead, ct).ConfigureAwait(False)
                Catch ex As HttpRequestException
                    ' The inner exception's message is preferred when present, as it names the
                    ' underlying cause rather than the generic request failure.
                    Dim cause As String = If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message)
                    Throw New GatewayException("The AI gateway at " & _url & " cannot be reached (" & cause & "). Check the gateway address and that the service runs.")
                End Try
                Using resp
                    If Not resp.IsSuccessStatusCode Then
                        Dim text As String = Await resp.Content.ReadAsStringAsync().ConfigureAwait(False)
                        responseLog.Append(CInt(resp.StatusCode)).Append(" ").Append(resp.ReasonPhrase).Append(vbLf).Append(text)
                        Throw New GatewayException(FailureText(CInt(resp.StatusCode), resp.ReasonPhrase, text))
                    End If
                    Return Await ReadStream(resp, responseLog, onStatus, onDelta, ct).ConfigureAwait(False)
                End Using
            End Using
        Finally
            ' A failed trace write is swallowed so that it cannot replace the reply or the
            ' exception already on its way out.
            Try
                File.WriteAllText(Path.Combine(TraceDir, "response.txt"), responseLog.ToString())
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' The detail is taken from an OpenAI-style body {"error":{"message":...}}; any parse failure
    ''' or missing message falls back to the reason phrase, e.g. 401 with message "bad key" gives
    ''' "The AI gateway refused the request (401): bad key. Check the API key. Request and response
    ''' are in ...".
    ''' </summary>
    Private Function FailureText(status As Integer, reason As String, body As String) As String
        Dim detail As String = ""
        Try
            Dim err = Json.AsObject(Json.AsObject(Json.Parse(body))("error"))
            detail = Json.Str(err, "message")
        Catch
        End Try
        If String.IsNullOrEmpty(detail) Then detail = reason
        Dim hint As String = ""
        If status = 401 OrElse status = 403 Then hint = " Check the API key."
        If status = 429 OrElse status = 503 Then hint = " The gateway is busy, try again later."
        Return "The AI gateway refused the request (" & status & "): " & detail & "." & hint &
               " Request and response are in " & TraceDir & "."
    End Function

    Private Async Function ReadStream(resp As HttpResponseMessage, log As StringBuilder,
                                      onStatus As Action(Of String, Integer), onDelta As Action(Of String),
                                      ct As CancellationToken) As Task(Of ChatReply)
        Dim reply As New ChatReply()
        Dim content As New StringBuilder()
        ' Keyed by the tool_calls index, so fragments of one call spread over many events are
        ' joined in the same slot, and the final list comes out in index order whatever the
        ' arrival order.
        Dim calls As New SortedDictionary(Of Integer, Dictionary(Of String, Object))
        Using stream = Await resp.Content.ReadAsStreamAsync().ConfigureAwait(False)
            Using reader As New StreamReader(stream, Encoding.UTF8)
                Do
                    ' Cancellation is checked before each line; the read itself is not given ct,
                    ' so it is noticed only once the next line arrives.
                    ct.ThrowIfCancellationRequested()
                    Dim line As String = Await reader.ReadLineAsync().ConfigureAwait(False)
                    If line Is Nothing Then Exit Do
                    log.Append(line).Append(vbLf)
                    ' Only data lines carry payload; other lines such as event names, comments and
                    ' blank separators are logged but skipped.
                    If Not line.StartsWith("data:") Then Continue Do
                    Dim data As String = line.Substring(5).Trim()
                    ' A stream that closes without [DONE] also ends, through the Nothing line
                    ' above.
                    If data = "[DONE]" Then Exit Do
                    Dim ev As Dictionary(Of String, Object)
                    Try
                        ev = Json.AsObject(Json.Parse(data))
                    Catch ex As Exception
                        Throw New GatewayException("The AI gateway sent an answer that could not be read. Request and response are in " & TraceDir & ".")
                    End Try
                    If ev Is Nothing Then Continue Do
                    If ev.ContainsKey("error") Then
                        Dim msg As String = Json.Str(Json.AsObject(ev("error")), "message")
                        Throw New GatewayException("The AI gateway stopped the answer: " & If(msg, "unknown error") & ". Request and response are in " & TraceDir & ".")
                    End If
                    If ev.ContainsKey("status") AndAlso onStatus IsNot Nothing Then onStatus(Json.Str(ev, "status"), Json.Int(ev, "queue_position"))
                    Dim choices As IList = Json.List(ev, "choices")
                    ' Pure queue status events carry no choices and stop here.
                    If choices Is Nothing OrElse choices.Count = 0 Then Continue Do
                    Dim choice = Json.AsObject(choices(0))
                    Dim fr As String = Json.Str(choice, "finish_reason")
                    ' Only a non-empty finish_reason is stored, so a later event without one does
                    ' not clear it.
                    If Not String.IsNullOrEmpty(fr) Then reply.FinishReason = fr
                    Dim delta = Json.AsObject(If(choice IsNot Nothing AndAlso choice.ContainsKey("delta"), choice("delta"), Nothing))
                    If delta Is Nothing Then Continue Do
                    Dim piece As String = Json.Str(delta, "content")
                    If Not String.IsNullOrEmpty(piece) Then
                        content.Append(piece)
                        If onDelta IsNot Nothing Then onDelta(piece)
                    End If
                    Dim tcs As IList = Json.List(delta, "tool_calls")
                    If tcs Is Nothing Then Continue Do
                    For Each tcObj In tcs
                        Dim tc = Json.AsObject(tcObj)
                        If tc Is Nothing Then Continue For
                        Dim index As Integer = Json.Int(tc, "index")
                        Dim acc As Dictionary(Of String, Object) = Nothing
                        ' The first fragment of an index creates an empty skeleton so that the
                        ' later fragments can simply be appended.
                        If Not calls.TryGetValue(index, acc) Then
                            acc = New Dictionary(Of String, Object) From {
                                {"id", ""}, {"type", "function"},
                                {"function", New Dictionary(Of String, Object) From {{"name", ""}, {"arguments", ""}}}}
                            calls(index) = acc
                        End If
                        Dim id As String = Json.Str(tc, "id")
                        If Not String.IsNullOrEmpty(id) Then acc("id") = id
                        Dim fn = Json.AsObject(If(tc.ContainsKey("function"), tc("function"), Nothing))
                        Dim accFn = CType(acc("function"), Dictionary(Of String, Object))
                        If fn IsNot Nothing Then
                            ' Name and arguments are concatenated across fragments, e.g. arguments
                            ' "{\"a\":" then "1}" give "{\"a\":1}"; the arguments stay a JSON
                            ' string and are not parsed here.
                            accFn("name") = CStr(accFn("name")) & If(Json.Str(fn, "name"), "")
                            accFn("arguments") = CStr(accFn("arguments")) & If(Json.Str(fn, "arguments"), "")
                        End If
                    Next
                Loop
            End Using
        End Using
        reply.Content = content.ToString()
        ' The calls are added in ascending index order, as the SortedDictionary keeps them.
        reply.ToolCalls.AddRange(calls.Values)
        Return reply
    End Function

    ''' <summary>
    ''' The client is disposed before the handler it was built on.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _http.Dispose()
        _handler.Dispose()
    End Sub

End Class
