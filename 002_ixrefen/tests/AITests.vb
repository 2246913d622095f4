' Jobs A1-A3 through guixt._InternalCBN with the GuiXT host stand-in and the LLM gateway stand-in.
Imports System.IO
Imports System.Web.Script.Serialization

''' <summary>Starts the LLM gateway stand-in (node) on a free port with an API key.</summary>
Public Class GatewayFixture
    Implements IDisposable
    ''' <summary>
    ''' Key goes to the child process as LLM_GATEWAY_KEY and is also passed to chatsession as the
    ''' API key, so calls with this value are accepted and A2_failed_questions_leave_no_history's
    ''' "wrong" key is refused.
    ''' </summary>
    Public Const Key As String = "key-1"
    ''' <summary>
    ''' Set once in the constructor from node's first output line, and read by the A2 tests as the
    ''' gateway address.
    ''' </summary>
    Public ReadOnly Url As String
    Private ReadOnly node As Process

    ''' <summary>
    ''' Starts at the test binary directory and moves up one parent per pass until
    ''' stubs/LlmGateway/server.js exists there; TrimEnd drops a trailing separator so
    ''' GetDirectoryName really goes up a level.
    ''' </summary>
    Public Sub New()
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(dir, "stubs", "LlmGateway", "server.js"))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        ' The script path is quoted so a path with spaces stays one argument; the trailing 0 asks
        ' the server to listen on a port the system picks.
        Dim psi As New ProcessStartInfo("node", """" & Path.Combine(dir, "stubs", "LlmGateway", "server.js") & """ 0") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("LLM_GATEWAY_KEY") = Key
        node = Process.Start(psi)
        ' ReadLine blocks until the server prints its first line, so the constructor returns only
        ' once the address is known; Url keeps that line from the first "http" onward.
        Dim line = node.StandardOutput.ReadLine()
        Url = line.Substring(line.IndexOf("http"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill is skipped when node has already exited, because Kill on an exited process throws.
        If Not node.HasExited Then node.Kill()
        node.Dispose()
    End Sub
End Class

Public Class AITests
    Implements IClassFixture(Of GatewayFixture)

    ''' <summary>
    ''' One tool with a required string parameter "customer"; NewSession wraps such objects in
    ''' {"tools":[...]}.
    ''' </summary>
    Private Const Customer As String = "{""name"":""ai_customer"",""description"":""Customer"",""input_schema"":{""type"":""object"",""properties"":{""customer"":{""type"":""string""}},""required"":[""customer""]}}"
    ''' <summary>
    ''' &amp;V[customer] is filled from the host variable, so a call with customer=4711 returns the
    ''' 33-character text the A1 and A2 tests expect.
    ''' </summary>
    Private Const CustomerScript As String = "return Customer &V[customer] is Miller in Berlin"
    Private ReadOnly gw As GatewayFixture
    Private ReadOnly json As New JavaScriptSerializer()

    Public Sub New(gw As GatewayFixture)
        Me.gw = gw
    End Sub

    ''' <summary>A session whose catalogue holds the tools; scripts are name, text pairs.</summary>
    Private Shared Function NewSession(tools As String, ParamArray scripts() As String) As Session
        Dim folder = TempDir()
        ' Scripts come as name, text pairs, hence Step 2; ("ai_customer", CustomerScript) writes
        ' ai_customer.txt, and an odd count would index past the array.
        For i = 0 To scripts.Length - 1 Step 2
            File.WriteAllText(Path.Combine(folder, scripts(i) & ".txt"), scripts(i + 1))
        Next
        Dim s = Session.Create(folder)
        ' The catalogue lives in the text variable _aitools_; the tools argument is already
        ' comma-joined JSON objects.
        s.Texts("_aitools_") = "{""tools"":[" & tools & "]}"
        Return s
    End Function

    Private Shared Function TempDir() As String
        ' A fresh GUID per call gives every session and bridge root its own empty directory;
        ' nothing here deletes it afterwards.
        Dim d = Path.Combine(Path.GetTempPath(), "aitests_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>
    ''' Asserts that LastError is empty, so the test fails at the call that went wrong; tests that
    ''' expect an error call s.Call directly instead.
    ''' </summary>
    Private Shared Function Ok(s As Session, cls As String, method As String, ParamArray args() As Object) As Object
        Dim r = s.Call("ixrefen.dll", cls, method, args)
        Assert.Equal("", s.LastError)
        Return r
    End Function

    ''' <summary>Writes a request as a client does (temp file renamed to .json) and waits for its response.</summary>
    Private Function Request(sessionDir As String, id As String, content As String) As Dictionary(Of String, Object)
        Dim target = Path.Combine(sessionDir, "requests", id & ".json")
        ' Writing under .tmp and then renaming means the bridge only ever sees a finished .json
        ' file, never a half-written one.
        File.WriteAllText(target & ".tmp", content)
        File.Move(target & ".tmp", target)
        Dim resp = Path.Combine(sessionDir, "responses", id & ".json")
        ' Polls every 50 ms for at most 15 seconds; on timeout the loop ends and ReadAllText
        ' throws because the response file is missing, which fails the test.
        Dim until = DateTime.Now.AddSeconds(15)
        Do Until File.Exists(resp) OrElse DateTime.Now > until
            Threading.Thread.Sleep(50)
        Loop
        Return json.Deserialize(Of Dictionary(Of String, Object))(File.ReadAllText(resp))
    End Function

    Private Function StartBridge(s As Session) As String
        Dim root = TempDir()
        Ok(s, "claudebridge", "create", root)
        Ok(s, "claudebridge", "start")
        ' The bridge keeps one directory per session, named after the session's window handle; the
        ' tests place requests and look for files there.
        Return Path.Combine(root, "sessions", "TAB_" & s.Hwnd)
    End Function

    <Fact>
    Public Sub A1_bridge_answers_requests_with_the_sessions_tools()
        Dim s = NewSession(Customer, "ai_customer", CustomerScript)
        Dim dir = StartBridge(s)
        ' After start, ready answers "X", and commands.json is the catalogue text copied
        ' unchanged.
        Assert.Equal("X", Ok(s, "claudebridge", "ready"))
        Assert.Equal(s.Texts("_aitools_"), File.ReadAllText(Path.Combine(dir, "commands.json")))
        Assert.True(File.Exists(Path.Combine(dir, "bridge.ready")))
        Assert.Equal("pong", CStr(Request(dir, "001", "{""Cmd"":""ping""}")("Result")))
        Dim r = Request(dir, "002", "{""Cmd"":""ai_customer"",""Args"":{""customer"":""4711""}}")
        Assert.True(CBool(r("Ok")))
        Assert.Equal("Customer 4711 is Miller in Berlin", CStr(r("Result")))
        ' The first prompt gets the ticket T0001 and is stored under prompts in a file of the same
        ' name.
        Assert.Equal("T0001", Ok(s, "claudebridge", "submitprompt", "Check customer 4711"))
        Assert.Contains("Check customer 4711", File.ReadAllText(Path.Combine(dir, "prompts", "T0001.json")))
        ' stop makes ready return "" and removes the session directory.
        Ok(s, "claudebridge", "stop")
        Assert.Equal("", Ok(s, "claudebridge", "ready"))
        Assert.False(Directory.Exists(dir))
    End Sub

    <Fact>
    Public Sub A1_bridge_answers_bad_requests_with_an_error_and_lists_as_lists()
        ' ai_rows has no input_schema, and its script returns a JSON list, which the response
        ' keeps as a list.
        Dim s = NewSession(Customer & ",{""name"":""ai_rows""}", "ai_rows", "return [""a"",""b""]")
        Dim dir = StartBridge(s)
        Dim empty = Request(dir, "001", "{""Cmd"":""""}")
        Assert.False(CBool(empty("Ok")))
        Assert.Equal("ArgumentException: Missing Cmd", CStr(empty("Error")))
        Dim unknown = Request(dir, "002", "{""Cmd"":""ai_nosuch""}")
        Assert.False(CBool(unknown("Ok")))
        Assert.Contains("Unknown command 'ai_nosuch'", CStr(unknown("Error")))
        ' The body is cut off, so the response can only take its Id from the file name "003".
        Dim broken = Request(dir, "003", "{""Cmd"":")
        Assert.False(CBool(broken("Ok")))
        Assert.Equal("003", CStr(broken("Id")))
        ' The list comes back as a JSON array, so the deserialized value is enumerated and cast to
        ' strings, not read as one text.
        Assert.Equal({"a", "b"}, CType(Request(dir, "004", "{""Cmd"":""ai_rows""}")("Result"), IEnumerable).Cast(Of String)())
        Ok(s, "claudebridge", "stop")
    End Sub

    <Fact>
    Public Sub A1_dispose_during_a_long_command_lets_the_command_end()
        Dim f = TempDir()
        File.WriteAllText(Path.Combine(f, "ai_slow.txt"), "write " & Path.Combine(f, "started") & " x" & vbLf & "wait " & Path.Combine(f, "never") & " 7" & vbLf & "write " & Path.Combine(f, "ended") & " x" & vbLf & "return slow")
        ' Stop waits five seconds, then Dispose returns while the command still runs; after it the
        ' worker goes on to its next wait
        Assert.EndsWith("alive", RunInRunner(f, "T[_aitools_]={""tools"":[{""name"":""ai_slow""}]}",
            "call ixrefen.dll claudebridge.create " & Path.Combine(f, "root"), "call ixrefen.dll claudebridge.start",
            "call ixrefen.dll claudebridge.get_SessionDir", "write &V[_result]/requests/001.json {""Cmd"":""ai_slow""}",
            "wait " & Path.Combine(f, "started"), "call ixrefen.dll claudebridge.dispose", "wait " & Path.Combine(f, "ended"),
            "wait " & Path.Combine(f, "never") & " 1", "print alive"))
    End Sub

    ''' <summary>Runs a host script in the runner, a process of its own: an exception on one of
    ''' ixrefen's threads ends that process, where the test host would go on.</summary>
    Private Shared Function RunInRunner(folder As String, ParamArray lines() As String) As String
        ' The lines are written to main.txt and run by guixthost.exe under mono; each test passes
        ' its own folder.
        Dim script = Path.Combine(folder, "main.txt")
        File.WriteAllLines(script, lines)
        Dim runner = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "guixthost.exe")
        Using p = Process.Start(New ProcessStartInfo("mono", """" & runner & """ """ & script & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            ' Reading all output before WaitForExit keeps the child from blocking on a full output
            ' pipe.
            Dim out = p.StandardOutput.ReadToEnd().Trim()
            p.WaitForExit()
            ' A nonzero exit code fails the test, with the script's output as the message.
            Assert.True(p.ExitCode = 0, out)
            Return out
        End Using
    End Function

    <Fact>
    Public Sub A2_chat_answers_through_a_GuiXT_tool()
        ' These process-wide variables give the gateway and key to a chatsession that was never
        ' configured, and they stay set for later tests in the same process.
        Environment.SetEnvironmentVariable("LLAMA_GATEWAY", gw.Url)
        Environment.SetEnvironmentVariable("LLAMA_API_KEY", GatewayFixture.Key)
        Dim s = NewSession(Customer, "ai_customer", CustomerScript)
        ' refreshtools returns the number of tools it registered, as text.
        Assert.Equal("1", Ok(s, "chatsession", "refreshtools"))
        Assert.Equal("ai_customer", Ok(s, "chatsession", "toollist"))
        ' The question names the tool and an argument as name=value; the expected answer carries
        ' the tool's result back through the model.
        Dim answer = Ok(s, "chatsession", "ask", "Where is ai_customer customer=4711 located")
        Assert.Equal("ai_customer returned: Customer 4711 is Miller in Berlin", answer)
        ' The tool argument is set as a host variable before the script runs, and it stays set
        ' after the call.
        Assert.Equal("4711", s.Variables("customer"))
        ' Each log line gives the round, the tool, its JSON arguments and the result length; 33 is
        ' the length of "Customer 4711 is ... in Berlin".
        Assert.StartsWith("round 1: ai_customer {""customer"":""4711""} -> 33 chars: Customer 4711", CStr(Ok(s, "chatsession", "toollog")))
    End Sub

    <Fact>
    Public Sub A2_tools_kept_after_a_broken_catalogue_still_run()
        Dim s = NewSession(Customer, "ai_customer", CustomerScript)
        ' configure hands over the address and key directly, without the environment variables.
        Ok(s, "chatsession", "configure", gw.Url, GatewayFixture.Key)
        Assert.Equal("1", Ok(s, "chatsession", "refreshtools"))
        ' An unclosed array makes refreshtools fail with LastError set, yet the tool registered
        ' before stays callable.
        s.Texts("_aitools_") = "{""tools"":["
        s.Call("ixrefen.dll", "chatsession", "refreshtools")
        Assert.NotEqual("", s.LastError)
        Assert.Equal("ai_customer returned: Customer 4711 is Miller in Berlin", Ok(s, "chatsession", "ask", "Where is ai_customer customer=4711 located"))
    End Sub

    <Fact>
    Public Sub A2_new_chat_and_system_prompt_start_a_new_history()
        Dim s = NewSession(Customer)
        Assert.Equal("ok", Ok(s, "chatsession", "configure", gw.Url, GatewayFixture.Key))
        ' The gateway's reply reports how many questions the history holds and how many tools were
        ' offered.
        Assert.Contains("(question 1 of this chat, 1 tools offered)", CStr(Ok(s, "chatsession", "ask", "Hello")))
        Assert.Contains("question 2 ", CStr(Ok(s, "chatsession", "ask", "Hello again")))
        Assert.Equal("ok", Ok(s, "chatsession", "newchat"))
        Assert.Contains("question 1 ", CStr(Ok(s, "chatsession", "ask", "Hello")))
        ' Setting a system prompt also starts a new history, so the count returns to 1.
        Assert.Equal("ok", Ok(s, "chatsession", "setsystemprompt", "Answer in German."))
        Assert.Contains("question 1 ", CStr(Ok(s, "chatsession", "ask", "Hello")))
    End Sub

    <Fact>
    Public Sub A2_failed_questions_leave_no_history()
        ' The script's result names ai_loop again, so each round asks for another call of the same
        ' tool.
        Dim s = NewSession("{""name"":""ai_loop""}", "ai_loop", "return call ai_loop again")
        Ok(s, "chatsession", "configure", gw.Url, GatewayFixture.Key)
        ' every result names the tool again: the eighth round stops the question
        s.Call("ixrefen.dll", "chatsession", "ask", "Start ai_loop")
        ' The question fails on round 8, and the log still records that round.
        Assert.Contains("Too many tool-call rounds.", s.LastError)
        Assert.Contains("round 8: ai_loop", CStr(Ok(s, "chatsession", "toollog")))
        ' The failed question added no history, so the next one counts as question 1.
        Assert.Contains("question 1 ", CStr(Ok(s, "chatsession", "ask", "Hello")))
        Ok(s, "chatsession", "configure", gw.Url, "wrong")
        s.Call("ixrefen.dll", "chatsession", "ask", "Hello")
        ' The gateway's 401 text reaches LastError along with a hint to check the key.
        Assert.Contains("(401): invalid API key. Check the API key.", s.LastError)
        ' the key is cleaned of blanks and quotes
        Ok(s, "chatsession", "configure", gw.Url, " """ & GatewayFixture.Key & """ ")
        ' Question 2, because only the successful "Hello" above is in the history; the 401
        ' question added nothing.
        Assert.Contains("question 2 ", CStr(Ok(s, "chatsession", "ask", "Hello")))
    End Sub

    <Fact>
    Public Sub A2_catalogue_names_are_sanitised_and_bare_tools_get_the_dummy_parameter()
        ' 73 characters, longer than the 64 that tool names are cut to.
        Dim longName = "ai_" & New String("x"c, 70)
        ' "ai.list" and "ai list" both become ai_list; the later entry gets the suffix _2, and the
        ' script file keeps the catalogue name "ai list".
        Dim s = NewSession("{""name"":""ai.list""},{""name"":""ai list""},{""name"":""" & longName & """}," & Customer,
                           "ai list", "return listed &V[note]")
        Ok(s, "chatsession", "configure", gw.Url, GatewayFixture.Key)
        ' The names are sorted ordinally before comparison, so this test does not depend on the
        ' order toollist returns.
        Dim names = CStr(Ok(s, "chatsession", "toollist")).Split(","c)
        Array.Sort(names, StringComparer.Ordinal)
        Assert.Equal({"ai_customer", "ai_list", "ai_list_2", longName.Substring(0, 64)}, names)
        ' the model fills the dummy parameter; the host never sees it
        Assert.Equal("ai_list_2 returned: listed ", Ok(s, "chatsession", "ask", "Run ai_list_2 note=hi"))
        Assert.False(s.Variables.ContainsKey("note"))
    End Sub

    <Fact>
    Public Sub A2_dispose_during_a_long_tool_call_lets_the_call_end()
        ' Runs in a separate process so that an exception on a library thread would end it and the
        ' missing "alive" would fail the test.
        Dim f = TempDir()
        ' the tool's script ends the chat while the tool runs: the tool bridge waits two seconds
        ' for its worker, which still runs the tool and then takes the next call from its queue
        File.WriteAllText(Path.Combine(f, "ai_slow.txt"), "call ixrefen.dll chatsession.dispose" & vbLf & "wait " & Path.Combine(f, "never") & " 1" & vbLf & "return slow")
        ' "alive" is printed last, so it is present only if the process survived the dispose and
        ' the tool call that followed it.
        Assert.EndsWith("alive", RunInRunner(f, "T[_aitools_]={""tools"":[{""name"":""ai_slow""}]}",
            "call ixrefen.dll chatsession.configure " & gw.Url & " " & GatewayFixture.Key, "call ixrefen.dll chatsession.ask ""Run ai_slow""",
            "wait " & Path.Combine(f, "never") & " 2", "print alive"))
    End Sub

    <Fact>
    Public Sub A2_long_tool_results_are_cut()
        Dim s = NewSession("{""name"":""ai_big""}", "ai_big", "return &V[big]")
        ' The result has 20000 characters; the answer keeps the first 12000 and adds a line saying
        ' where it was cut.
        s.Variables("big") = New String("x"c, 20000)
        Ok(s, "chatsession", "configure", gw.Url, GatewayFixture.Key)
        Dim answer As String = Ok(s, "chatsession", "ask", "Run ai_big")
        Assert.Equal("ai_big returned: " & New String("x"c, 12000) & vbLf & "[result cut off after 12000 characters]", answer)
    End Sub

    <Fact>
    Public Sub A3_tool_chain_follows_the_catalogue()
        ' Each refresh replaces the registered tools: one tool first, then exactly the two in the
        ' new catalogue.
        Dim s = NewSession(Customer)
        Assert.Equal("1", Ok(s, "chatsession", "refreshtools"))
        s.Texts("_aitools_") = "{""tools"":[{""name"":""ai_rows""},{""name"":""ai_time""}]}"
        Assert.Equal("2", Ok(s, "chatsession", "refreshtools"))
        ' toollist joins the names with commas in catalogue order.
        Assert.Equal("ai_rows,ai_time", Ok(s, "chatsession", "toollist"))
        ' a catalogue that is not JSON keeps the tools registered before
        s.Texts("_aitools_") = "{""tools"":["
        s.Call("ixrefen.dll", "chatsession", "refreshtools")
        ' LastError is set, but toollist below still reports the two earlier tools.
        Assert.NotEqual("", s.LastError)
        Assert.Equal("ai_rows,ai_time", Ok(s, "chatsession", "toollist"))
    End Sub
End Class
