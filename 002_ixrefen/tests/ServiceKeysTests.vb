' Jobs G4 (service mode), G7 (keys and windows) and G9 (search help) with the GuiXT host stand-in.
Imports StandIn

Public Class ServiceKeysTests
    ''' <summary>
    ''' Writes two input scripts into a temp folder on every call, overwriting earlier copies, so
    ''' every test starts from the same files. order.txt fills status from two variables, and
    ''' twice.txt returns its first parameter twice.
    ''' </summary>
    Private Shared Function Folder() As String
        Dim f = IO.Path.Combine(IO.Path.GetTempPath(), "servicetests")
        IO.Directory.CreateDirectory(f)
        IO.File.WriteAllText(IO.Path.Combine(f, "order.txt"), "V[status]=order &V[order] for &V[customer]" & vbLf)
        IO.File.WriteAllText(IO.Path.Combine(f, "twice.txt"), "return &V[_par1]&V[_par1]" & vbLf)
        Return f
    End Function

    Private Shared Function LoggedOn() As ixrefen.guixt
        ' A first argument of True makes logon possible. With False, Logon reports that GuiXT is
        ' not activated, as the registry test shows.
        Service.Install(True, Folder())
        Dim g As New ixrefen.guixt
        ' An empty string from Logon means success.
        Assert.Equal("", g.Logon("/H/127.0.0.1/S/3200", "100", "miller", "pw", "EN"))
        Return g
    End Function

    <Fact>
    Public Sub G4_a_program_drives_GuiXT_through_the_service()
        Dim g = LoggedOn()
        Assert.Equal("miller", g.GetVariableMsg("_user"))
        Assert.True(g.SetVariableMsg("customer", "1000"))
        ' The pair order=4711 is passed as a variable, and the trailing unpaired argument still
        ' leaves the call succeeding with an empty result.
        Assert.Equal("", g.InputScript("order.txt", "order", "4711", "unpaired"))
        Assert.Equal("order 4711 for 1000", g.GetVariable("status"))
        ' The upper-case name still finds twice.txt, and _par1 is "21", so the result is "2121".
        Assert.Equal("2121", g.ProcessScript("TWICE", "21"))
        Assert.Equal("InputScript nosuch.txt not found", g.InputScript("nosuch.txt"))
        Assert.True(g.Logoff())
        ' A second Logoff fails, and every later script call reports the missing logon.
        Assert.False(g.Logoff())
        Assert.StartsWith("SAP GUI logon missing or failed.", g.InputScript("order.txt"))
    End Sub

    <Fact>
    Public Sub G4_registry_and_logon_errors()
        Service.Install(False, Folder())
        Assert.Equal("GuiXT not activated in SAP GUI options", New ixrefen.guixt().Logon("x", "100", "miller", "pw", "EN"))
        Service.Install(True, Folder())
        ' An empty password is refused with the system's logon message.
        Assert.Equal("Name or password is incorrect", New ixrefen.guixt().Logon("x", "100", "miller", "", "EN"))
    End Sub

    <Fact>
    Public Sub G4_short_values_come_by_atom_long_ones_by_file()
        Dim g = LoggedOn()
        Dim longText = New String("x"c, 300) & vbLf & "end"
        ' A 304-character value containing a line break makes the round trip intact, and so does
        ' text with non-ASCII letters.
        Assert.True(g.SetTextMsg("t", longText))
        Assert.Equal(longText, g.GetTextMsg("t"))
        Assert.True(g.SetTextMsg("t", "São João"))
        Assert.Equal("São João", g.GetTextMsg("t"))
        ' The relative path is resolved under the script folder, and its backslash is turned into
        ' a forward slash.
        Assert.Equal(IO.Path.Combine(Folder(), "a/b.txt"), g.FilePathMsg("a\b.txt"))
        g.Logoff()
    End Sub

    <Fact>
    Public Sub G4_timeout_and_terminated_service_window()
        Dim g = LoggedOn()
        Dim w = Windows.FromHandle(g.guixtservicehwnd.ToInt64())
        ' A busy session with a one-second timeout makes InputScript give up with a message naming
        ' the script.
        CType(w.Control, Session).Busy = True
        g.guixtservicetimeout = 1
        Assert.Equal("Timeout after 1 seconds. InputScript: order.txt", g.InputScript("order.txt"))
        ' Once the service window is destroyed, every call reports that SAP GUI has terminated.
        Windows.Destroy(w)
        Assert.Equal("SAP GUI terminated, please logon again", g.ProcessScript("twice", "1"))
    End Sub

    <Fact>
    Public Sub G7_keys_chars_and_clicks_land_on_the_named_window()
        Dim s = Session.Create()
        Dim edit = Windows.Create("Edit", "", s.Window)
        Dim inner = Windows.Create("SAPALVGrid", "", Windows.Create("Shell", "", s.Window))
        s.Call("ixrefen.dll", "guixt", "Enter", New IntPtr(edit.Handle))
        s.Call("ixrefen.dll", "guixt", "SendString", New IntPtr(edit.Handle), "ab" & vbTab)
        s.Call("ixrefen.dll", "guixt", "SetFocus", New IntPtr(edit.Handle))
        ' Enter arrives as key 13, and the tab in the string arrives as key 9 rather than as a
        ' character.
        Assert.Equal({"KEYDOWN 13", "CHAR a", "CHAR b", "KEYDOWN 9", "SETFOCUS"}, edit.Log.ToArray())
        Assert.Equal("Edit", s.Call("ixrefen.dll", "guixt", "GetWindowClass", New IntPtr(edit.Handle)))
        ' The search goes deeper than direct children: the grid sits inside a Shell window.
        Assert.Equal(New IntPtr(inner.Handle), CType(s.Call("ixrefen.dll", "guixt", "SearchChildWindowByClassname", New IntPtr(s.Hwnd), "SAPALVGrid"), IntPtr))
        Assert.Equal(IntPtr.Zero, CType(s.Call("ixrefen.dll", "guixt", "SearchChildWindowByClassname", New IntPtr(s.Hwnd), "None"), IntPtr))
        ' {CLASS=} sends to the child of that class, {CLICK} clicks where the keys went
        Assert.Equal("", s.Call("ixrefen.dll", "guixt", "WindowSendKeys", "{WAIT=10}{CLASS=Edit}x{CLICK}"))
        ' Skip(5) passes over the five earlier entries. {CLASS=Edit} brought the edit to the
        ' foreground, and {CLICK} clicked it.
        Assert.Equal({"FOREGROUND", "CLICK"}, edit.Log.Skip(5).ToArray())
        ' an unknown class leaves the keys with the session window
        s.Call("ixrefen.dll", "guixt", "WindowSendKeys", "{CLASS=Nothing}y{DOUBLECLICK}")
        ' With no Edit-like child found, the session window gets the foreground and {DOUBLECLICK}
        ' logs as two clicks.
        Assert.Equal({"FOREGROUND", "CLICK", "CLICK"}, s.Window.Log.ToArray())
    End Sub

    <Fact>
    Public Sub G7_popup_keys_go_to_the_window_that_comes_up()
        Dim s = Session.Create()
        Windows.Foreground = s.Window
        ' {POPUP} holds back the keys that follow it until a new foreground window appears, so
        ' they reach a popup created only after this call.
        s.Call("ixrefen.dll", "guixt", "WindowSendKeys", "{POPUP}{CLICK}x")
        Dim popup = Windows.Create("#32770", "Confirm")
        Windows.Foreground = popup
        Dim until = DateTime.Now.AddSeconds(5)
        ' The keys arrive asynchronously, so the test polls for up to five seconds until both
        ' entries are logged.
        Do While popup.Log.Count < 2 AndAlso DateTime.Now < until
            Threading.Thread.Sleep(20)
        Loop
        Assert.Equal({"CLICK", "FOREGROUND"}, popup.Log.ToArray())
    End Sub

    <Fact>
    Public Sub G9_search_help_fills_the_object_and_raises_ValueSelected()
        Dim s = Session.Create()
        ' The search help data is a header line followed by rows of key and name, separated by
        ' semicolons.
        s.Texts("searchhelp.DEBI") = "KUNNR;NAME1" & vbLf & "1000;Miller" & vbLf & "1010;Lopez" & vbLf & "1020;Meyer"
        s.Call("ixrefen.dll", "guixt", "Version")
        Dim sh As New ixrefen.sapsearchhelp With {.searchhelp = "DEBI", .techname = "KUNNR", .selname1 = "NAME1", .selvalue1 = "M*"}
        Dim raised As ixrefen.sapsearchhelp = Nothing
        AddHandler sh.ValueSelected, Sub(x) raised = x
        ' M* matches two rows, 1000 and 1020, and picking "2" selects the second of them, 1020.
        s.Variables("_searchhelp_pick") = "2"
        Assert.Equal(True, sh.execute())
        Assert.Same(sh, raised)
        Assert.Equal("1020", sh.selectedvalue)
        ' name1 and value1 hold the technical field and the picked key, while name2 and value2
        ' hold the selection column and its value.
        Assert.Equal({"KUNNR", "1020", "NAME1", "Meyer"}, {sh.name1, sh.value1, sh.name2, sh.value2})
        raised = Nothing
        sh.selvalue1 = "Nobody"
        ' "Nobody" matches no row, so selectedvalue is emptied and ValueSelected is not raised.
        sh.execute()
        Assert.Equal("", sh.selectedvalue)
        Assert.Null(raised)
    End Sub
End Class
