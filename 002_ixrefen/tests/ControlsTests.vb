' Jobs C1-C9 and G5: the SAP GUI controls that GuiXT hosts, through guixt._InternalCBN with the
' GuiXT host stand-in and the control stand-ins built from the model below.

Public Class ControlsTests
    ''' <summary>
    ''' Single quotes are turned into double quotes when the model is loaded, so no value in it may
    ''' contain an apostrophe. Grid 1 shows 2 of its 5 rows at first, tree node N1 is lazy, and the
    ''' second toolbar is invisible.
    ''' </summary>
    Private Const Model As String = "{'grid':[{'visibleRows':2,
        'columns':[{'id':'VBELN','title':'Order'},{'id':'NAME1','title':'Name'},{'id':'NETWR','title':'Value','type':'CURR'}],
        'rows':[['4711','Becker Berlin','1200.00'],['4712','Lampen-Markt','310.50'],['4713','Becker Berlin','88.00'],['4714','Omega; Soft','9400.00'],['4715','Delta','15.75']],
        'toolbar':[{'id':'&DETAIL','tooltip':'Details'},{'id':'&MB_EXPORT','text':'Export','type':'Menu','menu':[{'id':'&XXL'},{'id':'&PC'},{'id':'&SEND'}]},
                   {'id':'&SUMS','text':'Totals','type':'Checkbox'}]},
       {'columns':[{'id':'POSNR','title':'Item'},{'id':'MATNR','title':'Material'}],'rows':[['10','M-01'],['20','M-02']],
        'toolbar':[{'id':'&MB_ITEMS','type':'Menu','menu':[{'id':'&INSERT'},{'id':'&DELETE'}]}]}],
      'tree':[{'headers':[{'name':'HIER','heading':'Structure','width':30},{'name':'DESCR','heading':'Description','width':40}],
        'nodes':[{'key':'R','texts':['Sales','Org 1000'],'expanded':true,'children':[
          {'key':'N1','texts':['Orders','Sales orders'],'lazy':true,'children':[{'key':'N11','texts':['Open','Open orders']},{'key':'N12','texts':['Closed','Closed orders']}]},
          {'key':'N2','texts':['Quotes','Quotations'],'children':[{'key':'N21','texts':['2024','Quotes 2024']}]}]},
          {'key':'E','texts':['','']}]}],
      'textedit':[{'text':'line 1\nline 2\n\n'},{'text':'fixed','readonly':true}],
      'toolbar':[{'buttons':[{'id':'SAVE','text':'Save','tooltip':'Save document'},
                             {'id':'PRINT','text':'Print','tooltip':'Print preview','type':'ButtonAndMenu','menu':[{'id':'PREVIEW'},{'id':'PDF'}]},
                             {'id':'MORE','text':'More','type':'Menu','menu':[{'id':'COPY'}]}]},
                 {'visible':false,'buttons':[{'id':'HIDDEN','text':'Hidden'}]}],
      'picture':[{'url':'http://sapserver.example/logo.gif'}],
      'htmlviewer':[{'url':'http://sapserver.example/help.html'}]}"

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test starts with a fresh session and
    ''' model.
    ''' </summary>
    Private ReadOnly s As Session = Session.Create()

    Public Sub New()
        ' Builds the controls of the model inside the session's window, where the library looks
        ' for them.
        StandIn.ControlModel.Load(New Web.Script.Serialization.JavaScriptSerializer().DeserializeObject(Model.Replace("'", """")), s.Window)
    End Sub

    ''' <summary>
    ''' Fails on any LastError; an empty result here therefore means the lookup failed without
    ''' raising an error.
    ''' </summary>
    Private Function C(cls As String, method As String, ParamArray args As Object()) As Object
        Dim r = s.Call("ixrefen.dll", cls, method, args)
        Assert.True(s.LastError = "", s.LastError)
        Return r
    End Function

    ''' <summary>
    ''' n counts the controls of one kind from 1.
    ''' </summary>
    Private Shared Function Ctl(id As String, Optional n As Integer = 1) As Object
        Return StandIn.ControlModel.GetControl(id, n)
    End Function

    Private Shared Function Grid(Optional n As Integer = 1) As StandIn.GridStandIn
        Return Ctl("grid", n)
    End Function

#Region " One test a job group "
    <Fact>
    Public Sub C1_grid_columns_and_layout()
        ' Grid number "0" counts over all grids: 3 columns in grid 1 and 2 in grid 2 make 5, and
        ' column 5 is grid 2's second column, MATNR.
        Assert.Equal(5, C("gridcontrol", "GetColumnCount", "0"))
        Assert.Equal("MATNR", C("gridcontrol", "GetColumnId", "5", "0"))
        ' The result is type, id and title separated by tabs; a column with no type reports CHAR,
        ' and the title gets the grid number added.
        Assert.Equal("CHAR" & vbTab & "MATNR" & vbTab & "Material (Grid 2)", C("gridcontrol", "GetColumnName", "2", "2"))
        ' The column id is matched without regard to case ("name1").
        Assert.Equal("X", C("gridcontrol", "SetColumnTitle", "name1", "Customer", "Customer name"))
        Assert.Equal("Customer", C("gridcontrol", "GetColumnTitle", "2"))
        Assert.Equal("X", C("gridcontrol", "SetColumnWidth", "3", "20"))
        ' Columns is zero-based, so Columns(2) is column 3 (NETWR), set above by its position "3".
        Assert.Equal(20, Grid.Columns(2).Width)
        ' "\n" in the title becomes CRLF and marks the title as multi-line; "large" sets size 3.
        C("gridcontrol", "SetTitle", "Open\norders", "large")
        Assert.Equal({"Open" & vbCrLf & "orders", "True", "3"}, {Grid.Title, Grid.TitleMultiLine.ToString, Grid.TitleSize.ToString})
        Assert.Equal("VBELN,NAME1,NETWR", C("gridcontrol", "GetColumnOrder"))
        Assert.Equal("X", C("gridcontrol", "SelectColumn", "NETWR"))
        Assert.Equal({"NETWR"}, Grid.SelectedColumns)
    End Sub

    <Fact>
    Public Sub C2_grid_read_and_export()
        Assert.Equal(5, C("gridcontrol", "GetRowCount"))
        Assert.Equal("Delta", C("gridcontrol", "GetCellValue", "5", "NAME1"))
        ' In the method name, the part after the colon names the arguments and "-" skips one.
        ' "NETWR:value" renames the column in the variables t.cell.<column>.<row>, and maxRowCount
        ' 2 stops after two rows.
        Assert.Equal(2, C("gridcontrol", "GridToTable:-,columns,maxRowCount", "V[t]", "VBELN,NETWR:value", "2"))
        Assert.Equal({"4711", "1200.00", "4712", "310.50"}, {s.Variables("t.cell.VBELN.1"), s.Variables("t.cell.value.1"), s.Variables("t.cell.VBELN.2"), s.Variables("t.cell.value.2")})
        Assert.False(s.Variables.ContainsKey("t.cell.VBELN.3"))
        C("gridcontrol", "SelectRow", "2")
        ' With a column list, the values of the selected row are joined by ";" into the text
        ' _grid_selected_values, while the return value is the row number.
        Assert.Equal("2", C("gridcontrol", "GetSelectedRows", "VBELN,NETWR", "1", Nothing, ";"))
        Assert.Equal("4712;310.50", s.Texts("_grid_selected_values"))
        ' Only the two visible rows were loaded before; LoadAllRows fetches the rest and returns
        ' the row count.
        Assert.Equal(5, C("gridcontrol", "LoadAllRows"))
        Assert.Equal({1, 2, 3, 4, 5}, Grid.LoadedRows.OrderBy(Function(r) r))
    End Sub

    <Fact>
    Public Sub C3_grid_find_and_select()
        ' The whole value is matched in column NETWR; the row found is returned and also written
        ' to the _grid_current_* variables.
        Assert.Equal(3, C("gridcontrol", "SelectCellByValue", "88.00", "NETWR"))
        Assert.Equal({"3", "NETWR", "88.00"}, {s.Variables("_grid_current_rowno"), s.Variables("_grid_current_colid"), s.Variables("_grid_current_value")})
        Assert.Equal({3, 3}, {Grid.CurrentCellRow, Grid.CurrentCellCol})
        Assert.Equal(2, C("gridcontrol", "SelectRowByValue", "4712"))
        ' SelectedRowsColl counts rows from 0, so row 2 appears as "1", while CurrentCellRow keeps
        ' the number the call gave.
        Assert.Equal("1", Grid.SelectedRowsColl)
        Assert.Equal("X", C("gridcontrol", "SelectCell", "4", "2"))
        Assert.Equal({"3", "4", "NAME1"}, {Grid.SelectedRowsColl, Grid.CurrentCellRow.ToString, Grid.CurrentCellColID})
        Assert.Equal("X", C("gridcontrol", "SelectAllRows"))
        Assert.Equal("1,2,3,4,5", C("gridcontrol", "GetSelectedRows"))
    End Sub

    <Fact>
    Public Sub C4_grid_cell_events_and_edit()
        ' row 3 is not fetched yet; the grid scrolls to the clicked cell
        Assert.Equal("X", C("gridcontrol", "ClickCell", "3", "NETWR"))
        ' Reads the current cell, which the click above set to row 3, NETWR.
        Assert.Equal("88.00", C("gridcontrol", "GetSelectedValue"))
        Assert.Equal("X", C("gridcontrol", "ClickCellByValue", "4712", "VBELN"))
        Assert.Equal("X", C("gridcontrol", "DoubleclickCell", "1", "NAME1"))
        ' "3" gives the column by position, so the event names NETWR.
        Assert.Equal("X", C("gridcontrol", "ClickCellButton", "2", "3"))
        ' Acts on the current cell that the button click left at row 2, NETWR.
        Assert.Equal("X", C("gridcontrol", "DoubleclickCurrentCell"))
        Assert.Equal({"ClickCell 3 NETWR", "ClickCell 2 VBELN", "DoubleClickCell 1 NAME1", "ButtonClickCell 2 NETWR", "DoubleClickCell 2 NETWR"}, Grid.Events)
        Assert.Equal("X", C("gridcontrol", "SetCellValue", "1", "NETWR", "1300.00"))
        Assert.Equal("1300.00", C("gridcontrol", "GetCellValue", "1", "NETWR"))
        Assert.Equal("X", C("gridcontrol", "SetCellValueViaMessage", "3", "2", "Becker Bonn"))
        Assert.Equal("Becker Bonn", C("gridcontrol", "GetCellValue", "3", "NAME1"))
        ' Row 9 is beyond the 5 rows, so the call returns "" and sets no LastError.
        Assert.Equal("", C("gridcontrol", "SetCellValue", "9", "NETWR", "1"))
    End Sub

    <Fact>
    Public Sub C5_grid_toolbar_and_keys()
        ' 4 is the three toolbar items of grid 1 plus the one item of grid 2.
        Assert.Equal(4, C("gridcontrol", "GetButtonCount", "-1"))
        Assert.Equal("Checkbox" & vbTab & "&SUMS" & vbTab & "Totals" & vbTab & "G1" & vbTab & vbTab & vbTab & "False", C("gridcontrol", "GetButtonName", "3"))
        ' Grid 3 does not exist, so the result is "".
        Assert.Equal("", C("gridcontrol", "GetButtonName", "1", "3"))
        ' "details" finds &DETAIL by its tooltip, ignoring case; "Totals" finds the checkbox by
        ' its text and flips Checked.
        Assert.Equal("X", C("gridcontrol", "ClickButton", "details"))
        Assert.Equal("X", C("gridcontrol", "ClickButton", "Totals"))
        Assert.True(Grid.Buttons(2).Checked)
        ' The menu item is given by position (2 is &PC) or by id (&SEND), and a delay of 0 selects
        ' it at once.
        Assert.Equal("X", C("gridcontrol", "SelectMenuItem:-,delayMs", "&MB_EXPORT.2", "0"))
        Assert.Equal("X", C("gridcontrol", "SelectMenuItem:-,delayMs", "&MB_EXPORT.&SEND", "0"))
        Assert.Equal("X", C("gridcontrol", "pressEnter"))
        Assert.Equal({"PressToolBarButton &DETAIL", "PressToolBarButton &SUMS", "MenuItem &MB_EXPORT.&PC", "MenuItem &MB_EXPORT.&SEND", "Enter"}, Grid.Events)
        ' No window of the system menu class #32768 is left open after the menu selections.
        Assert.Null(StandIn.Windows.Find(Nothing, "#32768", Nothing))
        Assert.Equal("X", C("gridcontrol", "SetFocus"))
        Assert.Contains("SETFOCUS", StandIn.ControlModel.GetControlWindow("grid", 1).Log)
        ' Grid 3 does not exist, so SetFocus returns "".
        Assert.Equal("", C("gridcontrol", "SetFocus", "3"))
    End Sub

    <Fact>
    Public Sub C6_tree()
        Assert.Equal("R", C("treecontrol", "TopNodeKey"))
        ' Each column is given as name|width|heading, joined by the delimiter passed in.
        Assert.Equal("HIER|30|Structure;DESCR|40|Description", C("treecontrol", "Header", ";"))
        ' N1 is lazy, so the first search loads it and returns -1; the second search finds the
        ' node and returns 1. The event list below shows a single Expand N1.
        Assert.Equal(-1, C("treecontrol", "SelectNodeByPath", "Sales\Orders\Open"))
        Assert.Equal(1, C("treecontrol", "SelectNodeByPath", "Sales\Orders\Open"))
        Assert.Equal("N11", C("treecontrol", "GetSelectedItem"))
        ' The full path ends with a backslash.
        Assert.Equal({"N11", "Sales\Orders\Open\", "Open orders"}, {s.Variables("_treenode.key"), s.Variables("_treenode.fullpath"), s.Variables("_treenode.label")})
        ' The keys are tried in order; the result 2 is the position of the first key found (N12).
        Assert.Equal(2, C("treecontrol", "DoubleClickNodeByKey", "N99,N12"))
        Assert.Equal({"Expand N1", "DoubleClick N12"}, Ctl("tree").Events)
        C("treecontrol", "copytext:textName,delimiter,path", "t", ";", "Sales\Quotes")
        ' Each node of the subtree becomes one line of key and texts joined by ";", and the lines
        ' are separated by CRLF.
        Assert.Equal("N2;Quotes;Quotations" & vbCrLf & "N21;2024;Quotes 2024", s.Texts("t"))
        Assert.Equal("X", C("treecontrol", "SetFocus"))
    End Sub

    <Fact>
    Public Sub C7_text_edit()
        Assert.Equal(2, C("textcontrol", "GetLineCount"))
        Assert.Equal("line 1" & vbCrLf & "line 2", C("textcontrol", "GetText", "t"))
        Assert.Equal("line 1" & vbCrLf & "line 2", s.Texts("t"))
        s.Texts("new") = "a" & vbCrLf & "b"
        Assert.Equal("a" & vbCrLf & "b", C("textcontrol", "SetText", "new"))
        ' The control keeps CR line breaks and is marked as modified.
        Assert.Equal({"a" & vbCr & "b", "True"}, {Ctl("textedit").Text, Ctl("textedit").TextModified.ToString})
        ' Text edit 2 is read-only, so SetText returns "".
        Assert.Equal("", C("textcontrol", "SetText", "new", "2"))
        Assert.Equal("X", C("textcontrol", "GetReadonly", "2"))
        Assert.Equal("X", C("textcontrol", "SetReadonly", "x", "2"))
        Assert.Equal("", C("textcontrol", "GetReadonly", "2"))
        Assert.Equal("X", C("textcontrol", "SetFocus", "2"))
        ' Text edit 3 does not exist, so the count is 0.
        Assert.Equal(0, C("textcontrol", "GetLineCount", "3"))
    End Sub

    <Fact>
    Public Sub C8_toolbar()
        Assert.Equal(7, C("toolbarcontrol", "GetButtonCount"))
        Assert.Equal("ButtonAndMenu" & vbTab & "PRINT" & vbTab & "Print" & vbTab & "1" & vbTab & "Print preview" & vbTab & vbTab & "False", C("toolbarcontrol", "GetButtonName", "6"))
        ' "print preview" is matched against PRINT's tooltip, ignoring case.
        Assert.Equal("X", C("toolbarcontrol", "ClickButton", "print preview"))
        ' "print.2" selects the second item of PRINT's menu, PDF.
        Assert.Equal("X", C("toolbarcontrol", "SelectMenuItem:-,-,delayMs", "print.2", "-1", "0"))
        ' An id that none of this toolbar's buttons has is found among grid 1's toolbar menus, so
        ' the event goes to the grid.
        Assert.Equal("X", C("toolbarcontrol", "SelectMenuItem:-,-,delayMs", "&MB_EXPORT.&XXL", "-1", "0"))
        Assert.Equal({"PressButton PRINT", "MenuItem PRINT.PDF"}, Ctl("toolbar").Events)
        Assert.Equal({"MenuItem &MB_EXPORT.&XXL"}, Grid.Events)
    End Sub

    <Fact>
    Public Sub C9_picture_and_html_viewer()
        Assert.Equal("http://sapserver.example/logo.gif", C("imagecontrol", "GetURL"))
        Assert.Equal("http://sapserver.example/help.html", C("htmlviewercontrol", "GetURL"))
        Assert.Equal("X", C("htmlviewercontrol", "SetFocus"))
        Assert.Equal("", C("htmlviewercontrol", "GetURL", "2"))
    End Sub

    <Fact>
    Public Sub G5_hosted_control_access()
        Dim text = Ctl("textedit")
        ' getcontrol returns the same object that the model holds.
        Assert.Same(text, C("guixt", "getcontrol", "textedit", "1"))
        Assert.Null(C("guixt", "getcontrol", "grid", "3"))
        ' The window handle is compared as an Int32.
        Assert.Equal(StandIn.ControlModel.GetControlWindow("grid", 2).Handle, CType(C("guixt", "getcontrolwindow", "grid", "2"), IntPtr).ToInt32)
        ' Toolbar 2 exists but is invisible and toolbar 3 does not exist; both give "".
        Assert.Equal({"X", "", ""}, {C("guixt", "controlIsVisible", "toolbar", "1"), C("guixt", "controlIsVisible", "toolbar", "2"), C("guixt", "controlIsVisible", "toolbar", "3")})
        ' Properties and methods are reached by name on the object returned by getcontrol.
        C("guixt", "SetProperty", text, "Text", "set late-bound")
        Assert.Equal("set late-bound", C("guixt", "GetProperty", text, "Text"))
        Assert.Equal(2, C("guixt", "InvokeMethod", Grid(2), "GetColPosFromID", "MATNR"))
    End Sub
#End Region

#Region " The rules the jobs rest on "
    <Fact>
    Public Sub Column_given_by_position_or_id()
        ' A column is given by its 1-based position or by its id in any case. "02" is neither, and
        ' a negative width is refused; each refusal returns "".
        Assert.Equal("X", C("gridcontrol", "SetColumnWidth", "2", "30"))
        Assert.Equal("X", C("gridcontrol", "SetColumnWidth", "netwr", "40"))
        Assert.Equal("", C("gridcontrol", "SetColumnWidth", "02", "50"))
        Assert.Equal("", C("gridcontrol", "SetColumnWidth", "NOSUCHCOL", "50"))
        Assert.Equal("", C("gridcontrol", "SetColumnWidth", "1", "-1"))
        ' Column 1 keeps its starting width of 10.
        Assert.Equal({10, 30, 40}, Grid.Columns.Select(Function(x) x.Width))
        Assert.Equal("Becker Berlin", C("gridcontrol", "GetCellValue", "1", "2"))
        ' Column 0 and row 6 are out of range and give "".
        Assert.Equal("", C("gridcontrol", "GetCellValue", "1", "0"))
        Assert.Equal("", C("gridcontrol", "GetCellValue", "6", "1"))
        Assert.Equal("", C("gridcontrol", "SelectCell", "1", "NOSUCHCOL"))
        Assert.Equal(0, C("gridcontrol", "GetColumnCount", "3"))
        ' An invisible grid ends GetColumnId's count over grids, not GetColumnTitle's.
        StandIn.ControlModel.GetControlWindow("grid", 2).Visible = False
        ' Grid 2 is invisible, so the count over all grids stops after grid 1's three columns and
        ' column 4 is not found; GetColumnTitle still counts grid 2 and returns "Item".
        Assert.Equal("", C("gridcontrol", "GetColumnId", "4", "0"))
        Assert.Equal("Item", C("gridcontrol", "GetColumnTitle", "4", "0"))
    End Sub

    <Fact>
    Public Sub Search_by_regex_or_ignoring_case()
        ' Without regex the whole cell must match, so "Becker" finds nothing; surrounding blanks
        ' are trimmed, and with no column given every column is searched.
        Assert.Equal(0, C("gridcontrol", "SelectCellByValue", "Becker", "NAME1"))
        Assert.Equal(3, C("gridcontrol", "SelectCellByValue", " 88.00 "))
        ' Flags are given by name after the colon; with ignoreCase the value written to
        ' _grid_current_value is in lower case.
        Assert.Equal(2, C("gridcontrol", "SelectCellByValue:-,-,isRegex,ignoreCase", "^lampen", "NAME1", "X", "X"))
        Assert.Equal("lampen-markt", s.Variables("_grid_current_value"))
        ' Without ignoreCase the regex is case-sensitive and finds no row.
        Assert.Equal(0, C("gridcontrol", "SelectCellByValue:-,-,isRegex", "^lampen", "NAME1", "X"))
        ' The regex is tried in each listed column; row 4 matches in NAME1.
        Assert.Equal(4, C("gridcontrol", "SelectRowByValue:-,-,isRegex", "Soft$", "VBELN,NAME1", "X"))
        Assert.Equal(0, C("gridcontrol", "SelectRowByValue", "4711", "NOSUCHCOL"))
        ' The lowercase flag "x" counts as set, and the column name is matched without regard to
        ' case.
        Assert.Equal(5, C("gridcontrol", "SelectRowByValue:-,-,ignoreCase", "DELTA", "name1", "x"))
    End Sub

    <Fact>
    Public Sub Selection_add_and_remove()
        C("gridcontrol", "SelectRow", "2")
        C("gridcontrol", "SelectRow:-,addSelection", "4", "X")
        Assert.Equal("2,4", C("gridcontrol", "GetSelectedRows"))
        ' removeSelection takes row 2 out and leaves row 4 selected.
        C("gridcontrol", "SelectRowByValue:-,-,removeSelection", "4712", "VBELN", "X")
        Assert.Equal("4", C("gridcontrol", "GetSelectedRows"))
        C("gridcontrol", "SelectRowByValue:-,-,addSelection", "4711", "VBELN", "X")
        Assert.Equal("1,4", C("gridcontrol", "GetSelectedRows"))
        ' Adding to an empty selection selects the row alone; a row inside a range is not removed.
        C("gridcontrol", "SelectAllRows")
        C("gridcontrol", "SelectRow:-,removeSelection", "3", "X")
        ' SelectAllRows stores the range "0-4"; row 3, which lies inside the range, stays
        ' selected.
        Assert.Equal("0-4", Grid.SelectedRowsColl)
        C("gridcontrol", "SelectColumn", "VBELN")
        ' Selecting a column clears the row selection.
        Assert.Equal("", Grid.SelectedRowsColl)
        C("gridcontrol", "SelectRow:-,addSelection", "5", "X")
        ' Row 5 is stored as "4" because SelectedRowsColl counts from 0.
        Assert.Equal("4", Grid.SelectedRowsColl)
        C("gridcontrol", "SelectColumn:-,addSelection", "NETWR", "X")
        Assert.Equal({"VBELN", "NETWR"}, Grid.SelectedColumns)
    End Sub

    <Fact>
    Public Sub Rows_load_while_scrolling()
        ' At first only rows 1 and 2 are loaded, matching visibleRows 2.
        Assert.Equal({1, 2}, Grid.LoadedRows.OrderBy(Function(r) r))
        ' Zero-based "1-2,4" means rows 2, 3 and 5, so 3 rows are copied and the missing ones are
        ' loaded by scrolling.
        Grid.SelectedRowsColl = "1-2,4"
        Assert.Equal(3, C("gridcontrol", "GridToTable:-,columns,selectedRows", "t", "*", "X"))
        Assert.Equal({"4712", "4713", "4715"}, {s.Variables("t.cell.vbeln.1"), s.Variables("t.cell.vbeln.2"), s.Variables("t.cell.vbeln.3")})
        ' After loading, the grid is scrolled back to its first row.
        Assert.Equal(0, Grid.FirstVisibleRow)
        Assert.Equal("Delta", C("gridcontrol", "GetCellValue:rowNo,colId", "5", "NAME1"))
        Grid.SelectedRowsColl = ""
        Assert.Equal(0, C("gridcontrol", "GridToTable:-,-,selectedRows", "u", "*", "X"))
        ' Grid 3 does not exist, so LoadAllRows returns -1.
        Assert.Equal(-1, C("gridcontrol", "LoadAllRows", "3"))
    End Sub

    <Fact>
    Public Sub CopyText_delimiters_and_header()
        ' The column list may hold blanks and lower case; the ";" inside "Omega; Soft" becomes "_"
        ' so the delimiter stays unique, and the header line gives the column ids.
        Assert.Equal("VBELN;NAME1" & vbCrLf & "4711;Becker Berlin" & vbCrLf & "4712;Lampen-Markt" & vbCrLf & "4713;Becker Berlin" & vbCrLf & "4714;Omega_ Soft" & vbCrLf & "4715;Delta",
                     C("gridcontrol", "CopyText:textName,columns,delimiter,replaceDelimiter,header", "t", "vbeln, name1", ";", "_", "X"))
        ' The header flag "x " also counts as set, so the text matches the first call.
        Assert.Equal(s.Texts("t"), C("gridcontrol", "CopyText:textName,columns,delimiter,replaceDelimiter,header", "t", "VBELN,NAME1", ";", "_", "x "))
        ' With no arguments the rows are copied with tabs, all columns and no header.
        Assert.StartsWith("4711" & vbTab & "Becker Berlin" & vbTab & "1200.00" & vbCrLf & "4712", C("gridcontrol", "CopyText"))
        ' Grid 3 does not exist, so CopyText returns "0".
        Assert.Equal("0", C("gridcontrol", "CopyText:-,gridNo", "t", "3"))
    End Sub

    <Fact>
    Public Sub Tree_path_matching()
        ' every search also meets node E, whose path is rebuilt from its empty columns
        Assert.Equal(2, C("treecontrol", "SelectNodeByPath", "Sales\Nothing,Sales\Quotes\2024"))
        Assert.Equal("N21", Ctl("tree").ABAPSelNodeKey)
        ' A trailing backslash still matches.
        Assert.Equal(1, C("treecontrol", "SelectNodeByPath", "Sales\Quotes\"))
        ' A path must name whole nodes starting at the top node, so neither a partial name nor a
        ' path without "Sales" matches.
        Assert.Equal(0, C("treecontrol", "SelectNodeByPath", "Sales\Quo"))
        Assert.Equal(0, C("treecontrol", "SelectNodeByPath", "Quotes"))
        ' The delimiter argument replaces the comma as the separator between paths.
        Assert.Equal(1, C("treecontrol", "SelectNodeByPath:-,delimiter", "Sales\Quotes\2024;Sales", ";"))
        ' The second path needs lazy N1 loaded first, so the result is negative; the repeated call
        ' finds the node and returns 2.
        Assert.Equal(-2, C("treecontrol", "DoubleClickNodeByPath", "Sales\X,Sales\Orders\Closed"))
        Assert.Equal(2, C("treecontrol", "DoubleClickNodeByPath", "Sales\X,Sales\Orders\Closed"))
        Assert.Equal({"Expand N1", "DoubleClick N12"}, Ctl("tree").Events)
        ' No key is found, and this method returns "0" as text.
        Assert.Equal("0", C("treecontrol", "SelectNodeByKey", "N98,N99"))
    End Sub

    <Fact>
    Public Sub Toolbar_button_by_id_text_or_tooltip()
        ' A button is found by id, ignoring case and surrounding blanks, or by tooltip.
        Assert.Equal("X", C("toolbarcontrol", "ClickButton", "save"))
        Assert.Equal("X", C("toolbarcontrol", "ClickButton", " PRINT "))
        Assert.Equal("X", C("toolbarcontrol", "ClickButton", "save DOCUMENT"))
        ' "more" is a menu-only button, which ClickButton does not press.
        Assert.Equal("", C("toolbarcontrol", "ClickButton", "more"))
        ' Toolbar 1 has no such button; without a toolbar number the invisible second toolbar is
        ' also searched.
        Assert.Equal("", C("toolbarcontrol", "ClickButton", "hidden", "1"))
        Assert.Equal("X", C("toolbarcontrol", "ClickButton", "hidden"))
        Assert.Equal({"PressButton HIDDEN"}, Ctl("toolbar", 2).Events)
        ' "export" finds the menu button by its text and presses it.
        Assert.Equal("X", C("gridcontrol", "ClickButton", "export"))
        Assert.Equal("", C("gridcontrol", "ClickButton", "nothing"))
        Assert.Equal({"PressToolBarButton &MB_EXPORT"}, Grid.Events)
        ' "print preview" finds the button by tooltip, then PREVIEW is chosen by id in toolbar 1.
        Assert.Equal("X", C("toolbarcontrol", "SelectMenuItem:-,-,delayMs", "print preview.PREVIEW", "1", "0"))
        Assert.Equal({"PressButton SAVE", "PressButton PRINT", "PressButton SAVE", "MenuItem PRINT.PREVIEW"}, Ctl("toolbar").Events)
    End Sub

    <Fact>
    Public Sub SetCellValueViaMessage_and_SelectMenuItem_use_the_grid_given()
        ' The extra argument names grid 2; the column is given by id there.
        Assert.Equal("X", C("gridcontrol", "SetCellValueViaMessage", "2", "MATNR", "M-77", "2"))
        Assert.Equal("M-77", C("gridcontrol", "GetCellValue", "2", "MATNR", "2"))
        Assert.Equal("X", C("gridcontrol", "SelectMenuItem:-,gridNo,delayMs", "&MB_ITEMS.&DELETE", "2", "0"))
        ' Position 1 is &INSERT in grid 2's menu, and grid 1 gets no events.
        Assert.Equal("X", C("gridcontrol", "SelectMenuItem:-,gridNo,delayMs", "&MB_ITEMS.1", "2", "0"))
        Assert.Equal({"MenuItem &MB_ITEMS.&DELETE", "MenuItem &MB_ITEMS.&INSERT"}, Grid(2).Events)
        Assert.Empty(Grid(1).Events)
    End Sub
#End Region
End Class
