' Jobs G1-G3 and O7 through guixt._InternalCBN with the GuiXT host stand-in.

Public Class HostTests
    ''' <summary>
    ''' Location of the assembly under test, passed as the dllpath argument so that
    ''' GetMethodMetaInfo describes the same assembly the calls dispatch into.
    ''' </summary>
    Private Shared ReadOnly ixrefenPath As String = GetType(ixrefen.guixt).Assembly.Location

    <Fact>
    Public Sub GetMethodMetaInfo_describes_odata_read_and_answers_E13_E14()
        Dim s = Session.Create()
        ' The arguments follow the declared order (method name, class name, dll path). The answer
        ' starts with S and digits on its own line, followed by tab-separated rows of number,
        ' name, type and Required, as the pattern below checks.
        Dim info As String = s.Call("ixrefen.dll", "guixt", "GetMethodMetaInfo", "read", "odata", ixrefenPath)
        Assert.Equal("", s.LastError)
        Assert.Matches("^S\d+\r\n1\t\w+\tString\tRequired\t", info)
        ' the same answer every time it is asked
        For i = 1 To 2
            ' Each error answer starts with its code and a tab: E13 for an unknown class, E14 for
            ' an unknown method, E11 for a dll path that does not exist.
            Assert.StartsWith("E13" & vbTab, s.Call("ixrefen.dll", "guixt", "GetMethodMetaInfo", "read", "nosuchclass", ixrefenPath))
            Assert.StartsWith("E14" & vbTab, s.Call("ixrefen.dll", "guixt", "GetMethodMetaInfo", "nosuchmethod", "odata", ixrefenPath))
            Assert.StartsWith("E11" & vbTab, s.Call("ixrefen.dll", "guixt", "GetMethodMetaInfo", "read", "odata", "/nosuch/ghost.dll"))
        Next
    End Sub
End Class

Public Class DispatchTests
    ''' <summary>
    ''' Writes three scripts into one shared temp folder on every call and returns that folder, so
    ''' every test sees the same content whatever ran before. double.txt returns its parameter
    ''' twice, onenter.txt copies customer into entered, and mark.txt writes done into _par1 and
    ''' returns ok.
    ''' </summary>
    Private Shared Function Folder() As String
        Dim f = IO.Path.Combine(IO.Path.GetTempPath(), "hosttests")
        IO.Directory.CreateDirectory(f)
        IO.File.WriteAllText(IO.Path.Combine(f, "double.txt"), "return &V[_par1]&V[_par1]" & vbLf)
        IO.File.WriteAllText(IO.Path.Combine(f, "onenter.txt"), "V[entered]=&V[customer]" & vbLf)
        IO.File.WriteAllText(IO.Path.Combine(f, "mark.txt"), "V[_par1]=done" & vbLf & "return ok" & vbLf)
        Return f
    End Function

    <Fact>
    Public Sub G1_positional_named_and_converted_parameters()
        Dim s = Session.Create()
        ' "1" arrives as a string and is converted to Info's Integer parameter
        Assert.Equal(s.Info(1), s.Call("ixrefen.dll", "guixt", "Info", "1"))
        ' named parameters in another order than declared
        Dim path = GetType(ixrefen.guixt).Assembly.Location
        ' The names after the colon map the following arguments in that order: path goes to
        ' dllpath, odata fills the slot marked "-", and read goes to methodname.
        Assert.StartsWith("S", s.Call("ixrefen.dll", "guixt", "GetMethodMetaInfo:dllpath,-,methodname", path, "odata", "read"))
        Assert.Equal("", s.LastError)
        ' "x" cannot become the Integer parameter, so LastError names the parameter after the
        ' VB.NET prefix.
        s.Call("ixrefen.dll", "guixt", "Info", "x")
        Assert.StartsWith("VB.NET Exception for parameter 'infotype'", s.LastError)
    End Sub

    <Fact>
    Public Sub G1_unknown_class_method_and_named_parameter_give_their_errormessage()
        Dim s = Session.Create()
        ' An unknown class gives an empty result. The messages are compared exactly, including the
        ' missing space before "not found".
        Assert.Equal("", s.Call("ixrefen.dll", "nosuchclass", "x"))
        Assert.Equal("Class 'nosuchclass'not found in dll ixrefen.dll", s.LastError)
        s.Call("ixrefen.dll", "guixt", "nosuchmethod")
        Assert.Equal("Method 'nosuchmethod'not found in class 'guixt' of dll ixrefen.dll", s.LastError)
        ' The message names the method in lower case as 'info', although the call spells it Info.
        s.Call("ixrefen.dll", "guixt", "Info:nosuch", "1")
        Assert.Equal("Named parameter 'nosuch' does not exist in method 'info'", s.LastError)
        ' an ODataException's text comes through without the VB.NET prefix
        s.Call("ixrefen.dll", "odata", "ConvertValues", "", "x")
        Assert.Equal("GuiXT: 'values' parameter is required", s.LastError)
        ' The prefix is followed by a literal backslash and n, not a line break, because VB string
        ' literals have no escapes.
        s.Call("ixrefen.dll", "guixt", "Process_array", "f", Nothing)
        Assert.StartsWith("VB.NET Exception. \n", s.LastError)
    End Sub

    <Fact>
    Public Sub G1_one_instance_per_session_keeps_its_state()
        ' Two sessions, each created by Session.Create; tools are loaded into a only.
        Dim a = Session.Create()
        Dim b = Session.Create()
        ' One tool is defined in the long text _aitools_, and RefreshTools answers "1" after
        ' reading it.
        a.Texts("_aitools_") = "{""tools"":[{""name"":""ai_customer"",""description"":""d"",""input_schema"":{""type"":""object"",""properties"":{}}}]}"
        Assert.Equal("1", a.Call("ixrefen.dll", "chatsession", "RefreshTools"))
        ' b's ToolList stays empty while a's lists the tool, so each session gets its own
        ' chatsession instance with its own state.
        Assert.Equal("", b.Call("ixrefen.dll", "chatsession", "ToolList"))
        Assert.Contains("ai_customer", CStr(a.Call("ixrefen.dll", "chatsession", "ToolList")))
    End Sub

    <Fact>
    Public Sub G2_variables_long_texts_and_value()
        ' The script folder given here is the base that FilePath resolves relative paths against.
        Dim s = Session.Create(Folder())
        s.Variables("customer") = "4711"
        s.Texts("notes") = "a" & vbLf & "b"
        Assert.Equal("4711", s.Call("ixrefen.dll", "guixt", "GetVariable", "customer"))
        s.Call("ixrefen.dll", "guixt", "SetVariable", "status", "open")
        Assert.Equal("open", s.Variables("status"))
        Assert.Equal("a" & vbLf & "b", s.Call("ixrefen.dll", "guixt", "GetText", "notes"))
        s.Call("ixrefen.dll", "guixt", "SetText", "notes2", "x")
        Assert.Equal("x", s.Texts("notes2"))
        Assert.Equal("No 4711", s.Call("ixrefen.dll", "guixt", "Value", "No &V[customer]"))
        ' A backslash in the relative path comes back as a forward slash, joined to the session
        ' folder.
        Assert.Equal(IO.Path.Combine(Folder(), "sub/f.txt"), s.Call("ixrefen.dll", "guixt", "FilePath", "sub\f.txt"))
    End Sub

    <Fact>
    Public Sub G3_input_process_info_and_host_state()
        Dim s = Session.Create(Folder())
        s.Variables("customer") = "17"
        ' Input returns True, keeps its string verbatim in Inputs and runs onenter.txt at once, so
        ' entered already holds customer's value 17.
        Assert.Equal(True, s.Call("ixrefen.dll", "guixt", "Input", "OK:/0,process=onenter.txt"))
        Assert.Equal("OK:/0,process=onenter.txt", s.Inputs.Single())
        Assert.Equal("17", s.Variables("entered"))
        ' "double" names double.txt without its extension; with _par1 = 21 the script returns
        ' &V[_par1]&V[_par1], that is "2121".
        Assert.Equal("2121", s.Call("ixrefen.dll", "guixt", "Process", "double", "21"))
        ' a value that the host function writes back reaches the caller's variable
        Dim todo = "todo"
        Assert.Equal("ok", New ixrefen.guixt().Process("mark", todo))
        Assert.Equal("done", todo)
        Assert.Equal("X", s.Call("ixrefen.dll", "guixt", "Info", 0))
        s.Call("ixrefen.dll", "guixt", "Retry", False)
        s.Call("ixrefen.dll", "guixt", "NoInputscriptProcessing")
        s.Call("ixrefen.dll", "guixt", "DoEvents")
        ' Retry False, NoInputscriptProcessing and a single DoEvents are each recorded in the
        ' session's state, so the count is 1.
        Assert.True(Not s.RetryStatus AndAlso s.NoInputscriptProcessing AndAlso s.DoEventsCount = 1)
        Dim target As New ixrefen.sapsearchhelp
        ' The first element of the stored handler entry is the target object itself, not a copy.
        Assert.Equal(True, s.Call("ixrefen.dll", "guixt", "SetEventHandler", target, "handler"))
        Assert.Same(target, s.EventHandlers.Single()(0))
        ' Enc and Dec with the same key give the text back; the test only checks that the
        ' encrypted form differs from the input.
        Dim enc As String = s.Call("ixrefen.dll", "guixt", "Enc", "secret", "k")
        Assert.NotEqual("secret", enc)
        Assert.Equal("secret", s.Call("ixrefen.dll", "guixt", "Dec", enc, "k"))
        Dim log = IO.Path.Combine(Folder(), "tools.log")
        ' The old log is deleted first, so a file left by an earlier run cannot affect the result.
        IO.File.Delete(log)
        s.Call("ixrefen.dll", "guixt", "LogFileTools", log)
        Assert.Equal(log, s.LogFile)
        Assert.Equal(GetType(ixrefen.guixt).Assembly.GetName().Version.ToString(), s.Call("ixrefen.dll", "guixt", "Version"))
    End Sub

    <Fact>
    Public Sub G6_GuiWindow_is_the_session_window()
        Dim s = Session.Create()
        ' GuiWindow returns a NativeWindow whose handle is the session's Hwnd.
        Dim w As System.Windows.Forms.NativeWindow = s.Call("ixrefen.dll", "guixt", "GuiWindow")
        Assert.Equal(New IntPtr(s.Hwnd), w.Handle)
    End Sub

    <Fact>
    Public Sub O7_ConvertValues_both_directions()
        Dim s = Session.Create()
        ' JSON in V2 wire form: a plain number, a /Date(ms)/ value and a PT duration.
        s.Variables("order") = "{""Amount"":1234.5,""OrderDate"":""\/Date(1735689600000)\/"",""T"":""PT10H30M00S""}"
        ' Positional arguments are source variable, target variable, options (empty), direction
        ' output and version v2. With no logon, the number becomes grouped with two decimals, the
        ' date becomes ISO form and the duration becomes hh:mm:ss.
        s.Call("ixrefen.dll", "odata", "ConvertValues", "order", "user", "", "output", "v2")
        Assert.Equal("{""Amount"":""1,234.50"",""OrderDate"":""2025-01-01"",""T"":""10:30:00""}", s.Variables("user"))
        s.Variables("input") = "{""Amount"":""1.234,50"",""OrderDate"":""31.12.2025""}"
        ' -decimalcommainput reads "1.234,50" as a decimal comma, and -date.OrderDate reads the
        ' dotted day-first date. The V2 result sends the decimal as a point string and the date as
        ' /Date(ms)/.
        s.Call("ixrefen.dll", "odata", "ConvertValues", "input", "v2", "-date.OrderDate -decimal.Amount -decimalcommainput", "input")
        Assert.Equal("{""Amount"":""1234.50"",""OrderDate"":""/Date(1767139200000)/""}", s.Variables("v2"))
        ' The same input with v4 gives the date in ISO form instead of /Date(ms)/.
        s.Call("ixrefen.dll", "odata", "ConvertValues", "input", "v4", "-date.OrderDate -decimal.Amount -decimalcommainput", "input", "v4")
        Assert.Equal("{""Amount"":""1234.50"",""OrderDate"":""2025-12-31""}", s.Variables("v4"))
    End Sub
End Class
