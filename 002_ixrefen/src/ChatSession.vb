' Keeps one chat history with the gateway and runs a question-and-answer loop over it. AskAsync
' adds the user's message and sends the whole history with the tool definitions. When the reply
' asks for tools, it runs them, adds their results and sends again, until a plain answer arrives
' or the round limit is hit. The gateway client is built lazily on the first question, and
' Configure throws it away so new settings apply to the next one. Ask is the blocking entry point
' and re-reads the tool registry first. Any failure rolls the history back to where it stood
' before the question.
Imports System.Text

''' <summary>
''' Assistant-side session: the user's question, the gateway's live queue position,
''' the streamed answer text, and a GuiXt tool chain the model can call mid-stream.
''' The tools act on the host SAP GUI session. Progress is reported through the
''' Delta/StatusChanged/ToolExecuted events.
''' </summary>
Public Class ChatSession
    Implements IDisposable

    Public Const DefaultSystemPrompt As String = "You are a helpful assistant built into an SAP GUI session. You have tools to read data from SAP and to run actions in it. When the user asks for something a tool can do, call the tool instead of explaining how, and never say you cannot if a tool fits. Answer briefly."

    Private _gatewayUrl As String
    Private _apiKey As String
    Private _insecure As Boolean
    Private _client As GatewayClient
    Private _systemPrompt As String = DefaultSystemPrompt
    ''' <summary>
    ''' Reset puts the system message first, and every later message is appended behind it, so the
    ''' conversation carries over from one question to the next.
    ''' </summary>
    Private _messages As List(Of Object)      ' OpenAI-style history: system, user, assistant, tool …
    Private _guixtTools As GuiXtToolBridge
    Public Property Tools As New ToolChain()
    ''' <summary>
    ''' This is the number of tool-call rounds allowed for one question; reaching it throws instead
    ''' of sending the history again.
    ''' </summary>
    Private Const MaxRounds As Integer = 8
    Public Property Temperature As Double = 0.15
    Public Property ToolsError As String = ""

    Public Sub New()
        ' The default applies only when the variable is unset; a variable set to an empty string
        ' gives an empty URL.
        _gatewayUrl = If(Environment.GetEnvironmentVariable("LLAMA_GATEWAY"), "https://localhost:5001")
        _apiKey = If(Environment.GetEnvironmentVariable("LLAMA_API_KEY"), "")
        ' Only the exact value "1" turns certificate checking off.
        _insecure = (Environment.GetEnvironmentVariable("LLAMA_INSECURE") = "1")
        Reset()
    End Sub

    ''' <summary>Direct construction, for callers that do not go through Configure.</summary>
    Public Sub New(gatewayUrl As String, apiKey As String, Optional acceptAnyCertificate As Boolean = False, Optional systemPrompt As String = DefaultSystemPrompt)
        _gatewayUrl = gatewayUrl
        _apiKey = CleanKey(apiKey)
        _insecure = acceptAnyCertificate
        _systemPrompt = systemPrompt
        Reset()
    End Sub

    ''' <summary>Apply gateway settings. acceptAnyCertificate is "0" (off), "1" or "-1" (on).</summary>
    Public Function Configure(gatewayUrl As String, apiKey As String, Optional acceptAnyCertificate As String = "0") As String
        _gatewayUrl = gatewayUrl
        _apiKey = CleanKey(apiKey)
        ' Any other string, such as "true", leaves certificate checking on.
        _insecure = (acceptAnyCertificate = "1" OrElse acceptAnyCertificate = "-1")
        ' The client is disposed here, not rebuilt, so AskAsync creates a fresh one with the new
        ' URL, key and certificate setting.
        If _client IsNot Nothing Then
            _client.Dispose()
            _client = Nothing
        End If
        ' A sync failure is stored in ToolsError instead of thrown, so Configure still returns
        ' "ok".
        TrySyncGuiXtTools()
        Return "ok"
    End Function

    ''' <summary>Re-read the GuiXt tool registry. Returns the tool count.</summary>
    Public Function RefreshTools() As String
        If _guixtTools Is Nothing Then _guixtTools = New GuiXtToolBridge()
        Dim n As Integer = _guixtTools.Sync(Tools)
        ' The error text is cleared only after a successful Sync, so an earlier failure message
        ' stays visible until a sync works.
        ToolsError = ""
        Return n.ToString()
    End Function

    ''' <summary>The current GuiXt tool names.</summary>
    Public Function ToolList() As String
        Return Tools.Names()
    End Function

    ''' <summary>Log of the last answer's tool calls.</summary>
    Private ReadOnly _toolLog As New StringBuilder()
    Private Sub LogTool(round As Integer, name As String, args As String, result As String)
        SyncLock _toolLog
            ' The round number is shown one-based, so round 0 is logged as "round 1". Results
            ' longer than 150 characters keep their first 150 followed by "...", while the full
            ' length is still reported.
            _toolLog.Append("round ").Append(round + 1).Append(": ").Append(name).Append(" ").Append(args) _
                    .Append(" -> ").Append(result.Length).Append(" chars: ").Append(If(result.Length > 150, result.Substring(0, 150) & "...", result)).Append(vbLf)
        End SyncLock
    End Sub
    Public Function ToolLog() As String
        SyncLock _toolLog
            Return _toolLog.ToString()
        End SyncLock
    End Function

    ''' <summary>Replace the system prompt. An empty value restores the default.</summary>
    Public Function SetSystemPrompt(text As String) As String
        _systemPrompt = If(String.IsNullOrWhiteSpace(text), DefaultSystemPrompt, text)
        ' The new prompt reaches the model only through the first message, so the current
        ' conversation is discarded as well.
        Reset()
        Return "ok"
    End Function

    Private Sub TrySyncGuiXtTools()
        Try
            RefreshTools()
        Catch ex As Exception
            ToolsError = ex.GetType().Name & ": " & ex.Message
        End Try
    End Sub

    Private Shared Function CleanKey(key As String) As String
        If key Is Nothing Then Return ""
        ' Whitespace is trimmed, then quotes, then whitespace again, so an input of  " abc "  with
        ' its quotes ends up as abc.
        Return key.Trim().Trim(""""c).Trim()
    End Function

    Public Function NewChat() As String
        Reset()
        Return "ok"
    End Function

    Public Sub Reset()
        _messages = New List(Of Object) From {
            New Dictionary(Of String, Object) From {{"role", "system"}, {"content", _systemPrompt}}}
    End Sub

    Public Delegate Sub DeltaEventHandler(text As String)
    Public Delegate Sub StatusChangedEventHandler(state As String, queuePosition As Integer)
    Public Delegate Sub ToolExecutedEventHandler(name As String, arguments As String, result As String)
    Public Event Delta As DeltaEventHandler
    Public Event StatusChanged As StatusChangedEventHandler
    Public Event ToolExecuted As ToolExecutedEventHandler

    Public Function Ask(text As String) As String
        TrySyncGuiXtTools()
        ' Never Task.Wait()/.Result on the UI thread — run off-thread, block just the caller.
        Return Task.Run(Function() AskAsync(text, Threading.CancellationToken.None)).GetAwaiter().GetResult()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _client IsNot Nothing Then _client.Dispose()
        If _guixtTools IsNot Nothing Then _guixtTools.Dispose()
    End Sub

    ''' <summary>
    ''' One question + answer: add the prompt, stream the model's progress to
    ''' <see cref="Delta"/>/<see cref="StatusChanged"/>, run the tools the model calls,
    ''' and return the full answer text.
    ''' </summary>
    Public Async Function AskAsync(text As String, ct As Threading.CancellationToken) As Task(Of String)
        ' The client is built on demand, which also covers the case where Configure has just
        ' cleared it.
        If _client Is Nothing Then _client = New GatewayClient(_gatewayUrl, _apiKey, _insecure)
        SyncLock _toolLog
            _toolLog.Clear()
        End SyncLock
        ' This records the history length before the question, so the Catch block can remove every
        ' message this question added.
        Dim mark As Integer = _messages.Count
        _messages.Add(New Dictionary(Of String, Object) From {{"role", "user"}, {"content", text}})
        Try
            ' The definitions are read once per question, so tool changes made during the loop are
            ' not sent until the next question.
            Dim defs As List(Of Object) = Tools.Definitions()
            Dim round As Integer = 0
            Do
                Dim r = Await _client.ChatAsync(_messages, defs, Me.Temperature,
                    Sub(state, pos) RaiseEvent StatusChanged(state, pos),
                    Sub(piece) RaiseEvent Delta(piece), ct).ConfigureAwait(False)
                Dim content As String = r.Content
                Dim toolCalls = r.ToolCalls
                If toolCalls.Count > 0 Then
                    ' The assistant message carrying tool_calls has to come before the tool
                    ' messages, whose tool_call_id values refer back to it.
                    _messages.Add(New Dictionary(Of String, Object) From {
                        {"role", "assistant"}, {"content", content}, {"tool_calls", toolCalls}})
                    For Each c As Object In toolCalls
                        Dim co = Json.AsObject(c)
                        Dim fn = Json.AsObject(If(co IsNot Nothing AndAlso co.ContainsKey("function"), co("function"), Nothing))
                        Dim name As String = If(Json.Str(fn, "name"), "")
                        Dim argsJson As String = If(Json.Str(fn, "arguments"), "")
                        Dim args As Dictionary(Of String, Object) = New Dictionary(Of String, Object)()
                        Try
                            ' Arguments that are malformed JSON, or that are not a JSON object,
                            ' fall back to an empty dictionary, and the tool still runs.
                            If Not String.IsNullOrWhiteSpace(argsJson) Then args = If(Json.AsObject(Json.Parse(argsJson)), args)
                        Catch
                        End Try
                        Dim result As String = Tools.Execute(name, args)
                        RaiseEvent ToolExecuted(name, Json.Serialize(args), result)
                        LogTool(round, name, Json.Serialize(args), result)
                        _messages.Add(New Dictionary(Of String, Object) From {
                            {"role", "tool"}, {"tool_call_id", Json.Str(co, "id")}, {"content", result}})
                    Next
                    round += 1
                    ' The counter is checked after each round's tools have run. With MaxRounds at
                    ' 8, the eighth round's results are added and then the exception fires, which
                    ' triggers the rollback below.
                    If round >= MaxRounds Then Throw New GatewayException("Too many tool-call rounds.")
                    Continue Do
                End If
                _messages.Add(New Dictionary(Of String, Object) From {
                    {"role", "assistant"}, {"content", content}})
                ' The cut-off note is added only to the returned text; the history keeps the
                ' content as received.
                If r.FinishReason = "length" Then content &= " [answer cut off: length limit reached]"
                Return content
            Loop
        Catch
            ' This runs on cancellation and on any gateway or tool error. It removes the user
            ' message and all assistant and tool messages added after the mark, so a failed
            ' question leaves no half-finished exchange behind.
            While _messages.Count > mark
                _messages.RemoveAt(_messages.Count - 1)
            End While
            Throw
        End Try
    End Function
End Class
