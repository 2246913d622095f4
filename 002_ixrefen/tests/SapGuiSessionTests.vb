' Jobs S1-S12 and G8: sapguisession on the SAP GUI Scripting stand-in, over the screen model of the
' example scripts, through guixt._InternalCBN with the GuiXT host stand-in.

Public Class SapGuiSessionTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for every Fact, so each test gets its own host
    ''' session and a freshly loaded screen model, and earlier tests cannot change the screens a
    ''' later one starts from.
    ''' </summary>
    Private ReadOnly s As Session = Session.Create()

    ''' <summary>
    ''' Climbs from the test binary's folder until an ancestor holds stubs/GuiXT, then loads the
    ''' example screen model into this session's window. The tests therefore have to run from
    ''' somewhere below that folder.
    ''' </summary>
    Public Sub New()
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        Do Until IO.Directory.Exists(IO.Path.Combine(dir, "stubs", "GuiXT"))
            ' BaseDirectory ends with a separator. Without TrimEnd, GetDirectoryName would return
            ' the same folder again and the loop would never climb.
            dir = IO.Path.GetDirectoryName(dir.TrimEnd(IO.Path.DirectorySeparatorChar))
        Loop
        StandIn.ScreenModel.Load(IO.Path.Combine(dir, "stubs", "GuiXT", "examples", "sapgui_model.json"), s.Window)
    End Sub

    ''' <summary>
    ''' Reaches sapguisession in ixrefen.dll through the host's call path, the way a script does,
    ''' and fails the test as soon as the host records an error, with that error as the message.
    ''' Property reads use a get_ prefix. A name such as Enter:-,IgnoreWarning,ReturnError is passed
    ''' whole, with its extra values following in args.
    ''' </summary>
    Private Function C(method As String, ParamArray args As Object()) As Object
        Dim r = s.Call("ixrefen.dll", "sapguisession", method, args)
        Assert.True(s.LastError = "", s.LastError)
        Return r
    End Function

    ''' <summary>
    ''' Takes session n of the first connection from the running SAPGUI object; index 0 is the
    ''' session the tests attach to.
    ''' </summary>
    Private Shared Function SapSession(Optional n As Integer = 0) As SAPFEWSELib.GuiSession
        Return CType(GetObject("SAPGUI"), SAPFEWSELib.GuiApplication).GetScriptingEngine().Connections(0).Sessions(n)
    End Function

    ''' <summary>The script's session instance, attached to the SAP GUI session of the window.</summary>
    Private Sub Attach(Optional tcode As String = Nothing)
        ' connectGuiSession has to return True. When a transaction is given, it is entered with /n
        ' so the test starts on that transaction's first screen.
        Assert.True(C("connectGuiSession", SapSession()))
        If tcode IsNot Nothing Then Assert.True(C("Enter", "/n" & tcode))
    End Sub

    ''' <summary>
    ''' Builds an instance straight from the connection and session, outside the host call path, so
    ''' tests can use its typed members and overloads directly.
    ''' </summary>
    Private Shared Function Direct() As ixrefen.sapguisession
        Return New ixrefen.sapguisession(SapSession().Parent, SapSession())
    End Function

    ''' <summary>
    ''' Gives an untyped table holding only the named columns. The read methods fill only the
    ''' columns they recognise, and S8 shows an unknown column left empty.
    ''' </summary>
    Private Shared Function Table(ParamArray columns As String()) As Data.DataTable
        Dim dt As New Data.DataTable
        For Each name In columns
            dt.Columns.Add(name)
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Returns the column's values as strings in row order; a DBNull cell becomes "" through
    ''' ToString.
    ''' </summary>
    Private Shared Function Column(dt As Data.DataTable, name As String) As String()
        Return dt.Rows.Cast(Of Data.DataRow).Select(Function(r) r(name).ToString()).ToArray()
    End Function

    Private Shared Function Slots(f As S10Net.Folder, name As String) As String()
        Return f.Rows.Select(Function(r) CStr(r.ic.SlotByName(name).Value)).ToArray()
    End Function

    <Fact>
    Public Sub S1_licence_is_refused_and_the_own_logon_stops_there()
        ' The refusal sticks. The next Enter fails with the message checked below, a separately
        ' built instance refuses its own logon with the same text, and no second connection is
        ' opened.
        Assert.False(C("SetLicense", "ACME.20991231.ABCDEFGH"))
        ' Called without C because this call is expected to record an error.
        s.Call("ixrefen.dll", "sapguisession", "Enter", "/nVA03")
        Assert.EndsWith("SetLicense() with Qualeto license key missing", s.LastError)
        Dim own As New ixrefen.sapguisession("/H/sapserver/S/3200", "001", "DEVELOPER", "secret", "EN")
        Dim msg = ""
        Assert.False(own.Logon(msg))
        Assert.Equal("SetLicense() with Qualeto license key missing", msg)
        Assert.Equal(1, CType(GetObject("SAPGUI"), SAPFEWSELib.GuiApplication).Connections.Count)
    End Sub

    <Fact>
    Public Sub S2_attach_to_the_running_session()
        Attach()
        Assert.Equal("SAPLSMTR_NAVIGATION.0100", C("get_ScreenId"))
        Assert.Equal("SAP Easy Access", Direct().ScreenTitle)
        ' a session that cannot be attached (busy) leaves the script's session detached
        C("NewSession", "VA05")
        ' Session 1, opened by NewSession just above, is marked busy so that the attach below is
        ' refused.
        SapSession(1).Busy = True
        Dim shown As String = Nothing
        ' The refused attach shows a modal message box that would block the test. The timer fires
        ' inside the box's message loop, reads its text by reflection and closes it.
        Dim closer As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler closer.Tick, Sub()
                                    For Each box In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                                        ' the text of Mono's message box form
                                        shown = CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
                                        box.Close()
                                    Next
                                End Sub
        closer.Start()
        Assert.False(C("connectGuiSession", SapSession(1)))
        closer.Dispose()
        Assert.StartsWith("GuiSession not found", shown)
        ' An empty title means the instance now holds no session, although it was attached to
        ' session 0 before.
        Assert.Equal("", C("get_ScreenTitle"))
    End Sub

    <Fact>
    Public Sub S3_NewSession_opens_a_second_session_on_the_transaction()
        Attach()
        ' C hands back the new instance. The caller's own instance stays on its screen, as the
        ' following asserts show.
        Dim second As ixrefen.sapguisession = C("NewSession", "VA05")
        Assert.Equal("List of Sales Orders", second.ScreenTitle)
        Assert.Equal(2, SapSession().Parent.Sessions.Count)
        Assert.Equal("SAP Easy Access", C("get_ScreenTitle"))
        ' in the host framework, whose error messages do not throw, a refused session ends the wait
        Dim g = Direct()
        ' Sets the private privS10Active field so g takes the host framework's error path, where a
        ' refused session returns Nothing instead of throwing.
        GetType(ixrefen.sapguisession).GetField("privS10Active", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(g, 1)
        ' Two sessions are already open, so these four calls bring the count to six. The seventh
        ' is refused, and its error line reaches the user session's lines with the "E : " prefix.
        For i = 3 To 6
            Assert.NotNull(g.NewSession("VA05"))
        Next
        Assert.Null(g.NewSession("VA05"))
        Assert.Contains("E : Maximum number of sessions reached", S10Net.Any.UserSession.ic.Lines)
    End Sub

    <Fact>
    Public Sub S4_Enter_sends_ok_codes_and_reads_the_status_bar()
        Attach()
        ' a lower-case transaction code is reached as well (it used to log on again)
        Assert.True(C("Enter", "/nva03"))
        Assert.Equal("SAPMV45A.0102", C("get_ScreenId"))
        ' With both flags True, the error on the status bar makes Enter return False instead of
        ' raising an error, so C's LastError check still passes.
        Assert.False(C("Enter:-,IgnoreWarning,ReturnError", "", True, True))
        Assert.Equal("Fill in all required entry fields", C("get_MessageText"))
        ' /n leaves VA03 first, so the unknown code ZZ99 is entered from the start screen. Its
        ' type and text come from the status bar.
        C("Enter", "/n")
        Assert.False(C("Enter:-,IgnoreWarning,ReturnError", "ZZ99", True, True))
        Assert.Equal("E", C("get_MessageType"))
        Assert.Equal("Transaction ZZ99 does not exist", C("get_MessageText"))
    End Sub

    <Fact>
    Public Sub Enter_confirms_warnings_and_info_popups_and_reports_error_popups()
        Dim g = Direct()
        Dim msg = ""
        g.Enter("/nVA01")
        g.SetField("VBAK-AUART", "TA")
        ' With the first flag False, Enter stops at the warning: it returns False, MessageType
        ' stays W and msg receives the warning text.
        Assert.False(g.Enter("", False, True, False, msg))
        Assert.Equal("W", g.MessageType)
        Assert.Equal("Requested delivery date lies in the past", msg)
        ' the warning is confirmed by a second Enter, the information popup by a third
        Assert.True(g.Enter("", True, True, True, msg))
        Assert.Equal("Create Standard Order: Overview", g.ScreenTitle)
        Assert.Equal("Credit check passed with a note", g.MessageText)
        g.Enter("/nSP02")
        ' An error popup makes Enter return False even with every flag True, and its text arrives
        ' in msg.
        Assert.False(g.Enter("=DELE", True, True, True, msg))
        Assert.Equal("Spool request 12345 could not be deleted", msg)
    End Sub

    <Fact>
    Public Sub S5_status_bar_tabs_and_the_controls_of_the_screen()
        Attach("VA03")
        C("SetField", "VBAK-VBELN", "4711")
        C("Enter")
        C("Click", "wnd[0]/mbar/menu[1]/menu[0]")
        ' The menu click leaves a success message. The six status bar properties are read through
        ' get_ calls and compared in this order, and the second parameter is empty.
        Assert.Equal({"S", "V1", "042", "Order status: open", "open", ""},
                     {"MessageType", "MessageId", "MessageNumber", "MessageText", "MessageParameter1", "MessageParameter2"}.Select(Function(p) C("get_" & p)).ToArray())
        ' Tabs are addressed by their name, and only the first tab is active after the order is
        ' opened.
        Assert.True(C("get_IsTabActive", "T\01"))
        Assert.False(C("get_IsTabActive", "T\02"))
        Dim g = Direct()
        Assert.NotNull(g.GuiTableControl("TCTRL_U_ERF_AUFTRAG"))
        ' An unknown table control name gives Nothing rather than an error.
        Assert.Null(g.GuiTableControl("NOSUCH"))
        g.Enter("/nVA05")
        ' The order list screen of VA05 holds exactly one grid view and one tree.
        Assert.Equal(1, g.GuiGridViews.Count)
        Assert.Equal(1, g.GuiTrees.Count)
    End Sub

    <Fact>
    Public Sub S6_field_names_NAME_NAMEn_LONGTEXT_and_ids()
        Attach("VA03")
        C("SetField", "VBAK-VBELN", "4711")
        C("Enter")
        ' NAME is the first field of that name, NAME.n the n-th in screen position
        Assert.Equal("Lampen-Markt / Hafenstr. 7", C("GetField", "RV45A-TXTPA"))
        ' The plain name gives the same value as .2, not .1, so the plain lookup and the
        ' positional numbering do not pick the same field first. With only two such fields, .3
        ' yields "".
        Assert.Equal("Becker Berlin / Unter den Linden 5", C("GetField", "RV45A-TXTPA.1"))
        Assert.Equal("Lampen-Markt / Hafenstr. 7", C("GetField", "RV45A-TXTPA.2"))
        Assert.Equal("", C("GetField", "RV45A-TXTPA.3"))
        ' A full control id works wherever a field name does.
        Assert.Equal("1000", C("GetField", "wnd[0]/usr/ctxtKUAGV-KUNNR"))
        ' An unknown field yields "" without recording an error, since C checks LastError.
        Assert.Equal("", C("GetField", "NO-SUCH-FIELD"))
        ' GetFieldIcon returns the name of the icon shown in the field.
        Assert.Equal("S_B_CHCK", C("GetFieldIcon", "VBKD-BSTKD"))
        ' a field that is not changeable keeps its value
        C("SetField", "KUAGV-KUNNR", "2000")
        ' The value is still the old 1000 after the SetField call above it.
        Assert.Equal("1000", C("GetField", "KUAGV-KUNNR"))
        C("SetField", "VBAK-AUGRU", "003")
        Assert.Equal("003", C("GetField", "VBAK-AUGRU"))
        ' The text flag returns the combo box entry's shown text instead of its key 003.
        Assert.Equal("Late delivery", C("GetField:-,text", "VBAK-AUGRU", True))
        ' LONGTEXT is the text edit, here on the second tab
        Assert.Equal("", C("GetField", "LONGTEXT"))
        ' The text edit exists only on the second tab. Before this click, LONGTEXT found nothing
        ' and read "".
        C("Click", "T\02")
        C("SetField", "LONGTEXT", "Deliver to gate 5.")
        ' After the switch, LONGTEXT.1 reaches the same edit that plain LONGTEXT just wrote.
        Assert.Equal("Deliver to gate 5.", C("GetField", "LONGTEXT.1"))
    End Sub

    <Fact>
    Public Sub S7_clicks_on_buttons_radio_buttons_toolbars_and_fields()
        Attach("VA01")
        C("Click", "RV45A-RB_RUSH")
        ' Clicking one radio button clears the other button of its group.
        Assert.Equal({"", "X"}, {C("GetField", "RV45A-RB_STD"), C("GetField", "RV45A-RB_RUSH")})
        C("Enter", "/nVA05")
        ' EXPORT opens the toolbar menu and XXL is its entry that exports the six rows.
        C("Click", "EXPORT")
        C("Click", "XXL")
        Assert.Equal("6 rows exported to spreadsheet", C("get_MessageText"))
        C("Click", "DELETE")
        ' The unchanged message shows that the DELETE click left no new status message.
        Assert.Equal("6 rows exported to spreadsheet", C("get_MessageText"))
        C("Enter", "/nVA03")
        C("Click", "BT_SUCH")
        Assert.Equal("Search by customer", C("get_MessageText"))
        C("SetField", "VBAK-VBELN", "4711")
        C("Enter")
        ' a double click on a table cell opens the material
        C("DoubleClick", "wnd[0]/usr/tabsTAXI_TABSTRIP_OVERVIEW/tabpT\01/subSAPMV45A:4400/tblSAPMV45ATCTRL_U_ERF_AUFTRAG/ctxtRV45A-MABNR[1,2]")
        ' The cell index reads [column,row], so this is column 1 of row 2, and the double click
        ' leads to the material screen.
        Assert.Equal("M-03", C("GetField", "RMMG1-MATNR"))
    End Sub

    <Fact>
    Public Sub S8_grid_read_cells_clicks_and_folder()
        Attach("VA05")
        ' "nosuch" matches no grid column, so it checks what happens to unknown columns.
        Dim dt = Table("vbeln", "nosuch", "name1")
        Assert.True(C("ReadGrid", dt))
        ' All six grid rows arrive in grid order. The lower-case table names match the columns
        ' that later calls give in upper case.
        Assert.Equal({"4711", "4712", "4713", "4714", "4715", "4716"}, Column(dt, "vbeln"))
        Assert.Equal("Lampen-Markt", dt.Rows(5)("name1"))
        ' The unknown column stays DBNull in every row, which Column and ToString turn into "".
        Assert.Equal("", dt.Rows(5)("nosuch").ToString())
        C("SetGridCell", 1, "NETWR", "999.00")
        ' Row indexes start at 0, so row 1 is the second order.
        Assert.Equal("999.00", C("GetGridCell", 1, "NETWR"))
        Assert.Equal("", C("GetGridCell", 0, "VBELN", 1))
        Dim f As New S10Net.Folder("NETWR", "NAME1")
        ' GridToFolder makes one folder row per grid row, filling only the named slots.
        Assert.True(C("GridToFolder", f))
        Assert.Equal({"Becker Berlin", "Lampen-Markt"}, Slots(f, "NAME1").Take(2).ToArray())
        ' The folder holds the value set above, so GridToFolder reads the grid's current cells.
        Assert.Equal("999.00", Slots(f, "NETWR")(1))
        C("ClickGridCell", 2, "NAME1")
        Assert.Equal("Customer Becker Berlin selected", C("get_MessageText"))
        C("DoubleClickGridCell", 3, "VBELN")
        ' Row 3 is the fourth order in the list, 4714, and the double click opens it on the order
        ' screen.
        Assert.Equal("4714", C("GetField", "VBAK-VBELN"))
    End Sub

    <Fact>
    Public Sub S9_table_control_read_cells_rows_and_folder()
        Attach("VA03")
        C("SetField", "VBAK-VBELN", "4711")
        C("Enter")
        Dim dt = Table("posnr", "mabnr", "abgru", "abgru_text", "fixd")
        ' The item table is named explicitly, and its six items arrive as six rows.
        Assert.True(C("ReadTable", dt, "TCTRL_U_ERF_AUFTRAG"))
        Assert.Equal({"10", "20", "30", "40", "50", "60"}, Column(dt, "posnr"))
        ' "_text" reads a combo box cell's text, whichever column it is
        Assert.Equal({"", "", "Poor quality", "", "Delivery date too late", ""}, Column(dt, "abgru_text"))
        ' Row 4 holds the key 01, while its abgru_text column above holds the matching text.
        Assert.Equal("01", dt.Rows(4)("abgru"))
        ' A checked checkbox cell reads as X.
        Assert.Equal("X", dt.Rows(0)("fixd"))
        ' An unknown table name makes ReadTable return False.
        Assert.False(C("ReadTable", Table("posnr"), "NOSUCH"))
        Dim f As New S10Net.Folder("MABNR", "ABGRU_TEXT")
        ' Without a table name, TableToFolder still finds the item table of the screen.
        Assert.True(C("TableToFolder", f))
        Assert.Equal("Delivery date too late", Slots(f, "ABGRU_TEXT")(4))
        Dim g = Direct()
        g.SetTableCell(5, "KWMENG", "9")
        ' Column names match regardless of case: the cell is written as KWMENG and read as kwmeng.
        Assert.Equal("9", g.GetTableCell(5, "kwmeng"))
        ' An empty table name in this overload still finds the screen's table, and row 2 yields
        ' its combo text.
        Assert.Equal("Poor quality", g.GetTableCell("", 2, "abgru_text"))
        ' Row 9 lies past the six items, so the cell does not exist.
        Assert.False(g.TableCellExists(9, "KWMENG"))
        g.SelectTableRow(1)
        Assert.True(g.GuiTableControl.GetAbsoluteRow(1).Selected)
    End Sub

    <Fact>
    Public Sub S10_tree_read_levels_double_click_and_folder()
        Attach()
        ' a table with only some of the columns gets every node into those
        Dim dt = Table("nodekey", "nodetext", "nodelevel")
        ' With no start node, every node is listed depth first. F00010 and F00011 are children of
        ' F00002, and F00020 and its two children sit under F00010.
        Assert.True(C("ReadTree", dt))
        Assert.Equal({"F00001", "F00002", "F00010", "F00020", "F00031", "F00032", "F00011"}, Column(dt, "nodekey"))
        Assert.Equal({"0", "0", "1", "2", "3", "3", "1"}, Column(dt, "nodelevel"))
        ' a sub-tree keeps the levels of the whole tree
        Assert.True(C("ReadTree", dt, "F00010"))
        ' The start node itself is left out, and its descendants keep their levels 2, 3 and 3
        ' rather than starting again at 0.
        Assert.Equal({"F00020=2", "F00031=3", "F00032=3"}, dt.Rows.Cast(Of Data.DataRow).Select(Function(r) r("nodekey") & "=" & r("nodelevel")).ToArray())
        Assert.True(C("ReadTree:-,depth", dt, 1))
        ' A depth of 1 keeps only nodes of levels 0 and 1.
        Assert.Equal({"F00001", "F00002", "F00010", "F00011"}, Column(dt, "nodekey"))
        Dim f As New S10Net.Folder("nodekey", "nodelevel")
        Assert.True(C("TreeToFolder", f, "F00002"))
        ' The sub-tree of F00002 starts with F00010 at level 1, so its row 1 is F00020 with level
        ' 2.
        Assert.Equal("2", Slots(f, "nodelevel")(1))
        C("DoubleClickTreeNode", "F00032")
        ' Double-clicking the node opens the order display screen.
        Assert.Equal("Display Sales Document", C("get_ScreenTitle"))
        ' the column tree of the order list gives one column per tree column
        C("Enter", "/nVA05")
        Dim ct = Table("nodekey", "nodepath", "nodetext", "nodelevel", "c2")
        Assert.True(C("ReadTree", ct))
        ' c2 takes the second tree column's value for each of the four nodes.
        Assert.Equal({"1288.00", "1200.00", "88.00", "950.50"}, Column(ct, "c2"))
    End Sub

    <Fact>
    Public Sub S11_combo_box_entries_and_folder()
        Attach("VA03")
        C("SetField", "VBAK-VBELN", "4711")
        C("Enter")
        Dim dt = Table("key", "text")
        Assert.True(C("ReadComboBox", dt, "VBAK-AUGRU"))
        ' The entries come in combo box order, starting with the empty entry.
        Assert.Equal({"", "Price too high", "Poor quality", "Late delivery"}, Column(dt, "text"))
        ' A field that is not a combo box makes ReadComboBox return False.
        Assert.False(C("ReadComboBox", dt, "KUAGV-KUNNR"))
        Dim f As New S10Net.Folder("key")
        Assert.True(C("ComboBoxToFolder", f, "VBAK-AUGRU"))
        ' The keys line up row by row with the texts read above.
        Assert.Equal({"", "001", "002", "003"}, Slots(f, "key"))
    End Sub

    <Fact>
    Public Sub S12_G8_hosted_session_logs_to_the_GuiXT_log()
        ' A host call into guixt comes first, so the guixt instance below belongs to this host
        ' session and its GuiSession starts on the start screen.
        s.Call("ixrefen.dll", "guixt", "Version")
        Dim g = New ixrefen.guixt().GuiSession()
        Assert.Equal("SAPLSMTR_NAVIGATION.0100", g.ScreenId)
        Assert.True(g.Enter("/nVA03"))
        ' Inside the host, each command and the screen it reaches are written to the host log.
        Assert.Contains("Enter /nVA03", s.LogLines)
        Assert.Contains("Screen SAPMV45A.0102", s.LogLines)
        ' outside the host the log goes to the console, and only with TraceActive
        Dim own = Direct()
        Dim out As New IO.StringWriter
        Dim saved = Console.Out
        Console.SetOut(out)
        Try
            own.GetField("VBAK-VBELN")
            own.TraceActive = True
            own.SetField("VBAK-VBELN", "4711")
        Finally
            Console.SetOut(saved)
        End Try
        ' Splitting on both line endings and dropping empty parts copes with either kind of
        ' newline in the console output.
        Assert.Equal("  SetField VBAK-VBELN '4711'", out.ToString().Split({vbLf, vbCrLf}, StringSplitOptions.RemoveEmptyEntries)(0))
        ' a password reaches neither line of the log
        Dim con = CType(GetObject("SAPGUI"), SAPFEWSELib.GuiApplication).GetScriptingEngine().OpenConnectionByConnectionString("/H/sapserver/S/3200")
        ' The fresh connection's session shows the logon screen, where RSYST-BCODE is the password
        ' field.
        Dim logon As New ixrefen.sapguisession(con, con.Sessions(0)) With {.TraceActive = True}
        out = New IO.StringWriter
        Console.SetOut(out)
        Try
            logon.SetField("RSYST-BCODE", "secret")
        Finally
            Console.SetOut(saved)
        End Try
        ' The logged value is masked as ***.
        Assert.Equal("  SetField RSYST-BCODE '***'", out.ToString().Split({vbLf, vbCrLf}, StringSplitOptions.RemoveEmptyEntries)(0))
        ' The password appears nowhere in the output, not only in the first line.
        Assert.DoesNotContain("secret", out.ToString())
    End Sub
End Class
