' Stand-in for the SAP system behind SAP GUI: the screen model (a JSON file) with its transactions and
' screens, from which the SAP GUI Scripting stand-in builds the windows and elements of a session.
Imports SAPFEWSELib
Namespace StandIn

    Public Class ScreenModel
        ''' <summary>The model loaded last; new connections open on it.</summary>
        Public Shared Current As ScreenModel
        Friend ReadOnly System As IDictionary(Of String, Object)
        Private ReadOnly screens As IDictionary(Of String, Object)
        Private ReadOnly transactions As IDictionary(Of String, Object)
        Friend ReadOnly StartScreen As String
        Friend ReadOnly LogonScreen As String
        Friend Shared ReadOnly App As New GuiApplication()

        Private Sub New(d As IDictionary(Of String, Object))
            System = If(ScreenModel.Part(d, "system"), New Dictionary(Of String, Object))
            screens = ControlModel.Obj(d("screens"))
            transactions = If(ScreenModel.Part(d, "transactions"), New Dictionary(Of String, Object))
            StartScreen = ControlModel.Str(d, "start")
            LogonScreen = ControlModel.Str(d, "logon", StartScreen)
        End Sub

        ''' <summary>Loads a screen model: its "screens" part becomes the running SAP GUI with one
        ''' connection whose session shows its main window in sessionWindow; its "controls" part goes
        ''' to the hosted control stand-in.</summary>
        Public Shared Sub Load(jsonPath As String, sessionWindow As Win)
            Dim d = ControlModel.Obj(New Web.Script.Serialization.JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}.DeserializeObject(IO.File.ReadAllText(jsonPath)))
            If d.ContainsKey("controls") Then ControlModel.Load(d("controls"), sessionWindow)
            If Not d.ContainsKey("screens") Then Return
            For Each c As GuiConnection In App.Connections
                c.CloseConnection()
            Next
            ' SAP GUI keeps its scripting options in the user's registry
            Dim security = Part(d, "security")
            If security IsNot Nothing Then
                Using k = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\SAP\SAPGUI Front\SAP Frontend Server\Security")
                    For Each kv In security
                        k.SetValue(kv.Key, kv.Value)
                    Next
                End Using
            End If
            Current = New ScreenModel(d)
            Current.AddConnection().AddSession(sessionWindow, Current.StartScreen)
        End Sub

        Friend Function AddConnection() As GuiConnection
            Dim con As New GuiConnection With {.Model = Me, .DisabledByServer = ControlModel.Bool(System, "scriptingDisabled", False)}
            SyncLock GuiApplication.Running
                Dim n = 0
                Do While GuiApplication.Running.Any(Function(c) c.IdPart = "con[" & n & "]")
                    n += 1
                Loop
                con.IdPart = "con[" & n & "]"
                con.Parent = App
                GuiApplication.Running.Add(con)
            End SyncLock
            Return con
        End Function

        Friend Function Screen(key As String) As IDictionary(Of String, Object)
            If Not screens.ContainsKey(key) Then Throw New ArgumentException("screen " & key & " is not in the model")
            Return ControlModel.Obj(screens(key))
        End Function

        ''' <summary>The object under key, Nothing when there is none.</summary>
        Friend Shared Function Part(d As IDictionary(Of String, Object), key As String) As IDictionary(Of String, Object)
            Dim v As Object = Nothing
            Return If(d.TryGetValue(key, v), TryCast(v, IDictionary(Of String, Object)), Nothing)
        End Function

        Friend Shared Function Many(d As IDictionary(Of String, Object), key As String) As IEnumerable(Of Object)
            Dim v As Object = Nothing
            Return ControlModel.Items(If(d.TryGetValue(key, v), v, Nothing))
        End Function

        ''' <summary>The first screen of a transaction, Nothing for one the system does not have.</summary>
        Friend Function TransactionScreen(tcode As String) As String
            Dim kv = transactions.FirstOrDefault(Function(x) x.Key.ToUpperInvariant() = tcode)
            Return If(kv.Key Is Nothing, Nothing, ControlModel.Str(kv.Value))
        End Function

        Private Shared ReadOnly prefixes As New Dictionary(Of String, String) From {
            {"GuiCTextField", "ctxt"}, {"GuiTextField", "txt"}, {"GuiPasswordField", "pwd"}, {"GuiComboBox", "cmb"},
            {"GuiRadioButton", "rad"}, {"GuiCheckBox", "chk"}, {"GuiButton", "btn"}, {"GuiLabel", "lbl"},
            {"GuiTabStrip", "tabs"}, {"GuiTab", "tabp"}, {"GuiTableControl", "tbl"}, {"GuiShell", "shell"},
            {"GuiCustomControl", "cntl"}, {"GuiContainerShell", "shellcont"}, {"GuiDialogShell", "shellcont"},
            {"GuiUserArea", "usr"}, {"GuiMenubar", "mbar"}, {"GuiMenu", "menu"}, {"GuiToolbar", "tbar"},
            {"GuiTitlebar", "titl"}, {"GuiSimpleContainer", "sub"}, {"GuiBox", "box"}}

        ''' <summary>The id prefix of a type, e.g. "ctxt" for GuiCTextField.</summary>
        Friend Shared Function IdPrefix(type As String) As String
            Dim p As String = Nothing
            Return If(prefixes.TryGetValue(type, p), p, "")
        End Function

        ''' <summary>Builds a screen element: type, name, id (default prefix + name), text, changeable,
        ''' top, left, height, icon, action, children and the type's own parts.</summary>
        Friend Shared Function Build(j As IDictionary(Of String, Object)) As GuiComponent
            Dim type = ControlModel.Str(j, "type", "GuiTextField")
            Dim g As GuiVComponent
            Select Case type
                Case "GuiCTextField" : g = New GuiCTextField
                Case "GuiTextField" : g = New GuiTextField
                Case "GuiPasswordField" : g = New GuiPasswordField
                Case "GuiButton" : g = New GuiButton
                Case "GuiTabStrip" : g = New GuiTabStrip
                Case "GuiTab" : g = New GuiTab
                Case "GuiMenu" : g = New GuiMenu
                Case "GuiComboBox"
                    Dim cb As New GuiComboBox
                    For Each e In Many(j, "entries")
                        Dim ej = ControlModel.Obj(e)
                        cb.EntryList.Add(New GuiComboBoxEntry With {.Key = ControlModel.Str(ej, "key"), .Value = ControlModel.Str(ej, "value")})
                    Next
                    cb.InitKey(ControlModel.Str(j, "key"))
                    g = cb
                Case "GuiRadioButton"
                    Dim r As New GuiRadioButton With {.Group = ControlModel.Str(j, "group")}
                    r.InitSelected(ControlModel.Bool(j, "selected", False))
                    g = r
                Case "GuiCheckBox"
                    Dim c As New GuiCheckBox
                    c.InitSelected(ControlModel.Bool(j, "selected", False))
                    g = c
                Case "GuiTableControl"
                    g = BuildTable(j)
                Case "GuiShell"
                    g = BuildShell(j)
                Case Else
                    g = If(j.ContainsKey("children"), New GuiVContainer, New GuiVComponent)
            End Select
            g.Name = ControlModel.Str(j, "name")
            g.Type = type
            Dim n As GuiComponentType
            g.TypeAsNumber = If([Enum].TryParse(type, n), n, GuiComponentType.GuiUnknown)
            g.IdPart = ControlModel.Str(j, "id", IdPrefix(type) & g.Name)
            g.InitText(ControlModel.Str(j, "text"))
            g.Changeable = ControlModel.Bool(j, "changeable", True)
            g.ScreenTop = ControlModel.Int(j, "top", 0)
            g.ScreenLeft = ControlModel.Int(j, "left", 0)
            g.Height = ControlModel.Int(j, "height", 1)
            g.IconName = ControlModel.Str(j, "icon")
            g.Action = ScreenModel.Part(j, "action")
            Dim v = TryCast(g, GuiVContainer)
            If v IsNot Nothing AndAlso Not TypeOf g Is GuiTableControl Then
                For Each c In Many(j, "children")
                    Dim cj = ControlModel.Obj(c)
                    Dim child = Build(cj)
                    v.Add(child)
                    If TypeOf g Is GuiTabStrip AndAlso (DirectCast(g, GuiTabStrip).SelectedTab Is Nothing OrElse ControlModel.Bool(cj, "selected", False)) Then DirectCast(g, GuiTabStrip).SelectedTab = child
                Next
            End If
            Return g
        End Function

        Private Shared Function BuildShell(j As IDictionary(Of String, Object)) As GuiShell
            Dim subtype = ControlModel.Str(j, "subtype")
            Dim columns = Many(j, "columns")
            Dim sh As GuiShell
            Select Case subtype
                Case "GridView"
                    Dim gv As New GuiGridView With {.VisibleRowCount = ControlModel.Int(j, "visibleRows", 10)}
                    For Each c In columns
                        gv.ColumnJson.Add(ControlModel.Obj(c))
                        gv.ColumnIds.Add(ControlModel.Str(ControlModel.Obj(c), "name"))
                    Next
                    For Each r In Many(j, "rows")
                        gv.Rows.Add(ControlModel.Items(r).Select(Function(x) ControlModel.Str(x)).ToArray())
                    Next
                    gv.Init()
                    sh = gv
                Case "Tree"
                    Dim t As New GuiTree With {.TreeType = ControlModel.Int(j, "treeType", 0)}
                    t.ColumnNameList.AddRange(columns.Select(Function(x) ControlModel.Str(x)))
                    t.AddNodes(t.Roots, Many(j, "nodes"), "")
                    sh = t
                Case "TextEdit"
                    sh = New GuiTextedit
                Case "Toolbar"
                    Dim tb As New GuiToolbarControl
                    tb.Buttons.AddRange(Many(j, "buttons").Select(Function(x) ControlModel.Obj(x)))
                    sh = tb
                Case Else
                    sh = New GuiShell
            End Select
            sh.SubType = subtype
            Return sh
        End Function

        ''' <summary>columns: name, type (default GuiTextField), changeable, entries; rows: the cell
        ''' values (a check box cell is selected by "X", a combo box cell holds its key).</summary>
        Private Shared Function BuildTable(j As IDictionary(Of String, Object)) As GuiTableControl
            Dim t As New GuiTableControl With {.VisibleRowCount = ControlModel.Int(j, "visibleRows", 10)}
            Dim columns = Many(j, "columns").Select(Function(x) ControlModel.Obj(x)).ToList()
            For Each c In columns
                t.ColumnList.Add(New GuiComponent With {.Name = ControlModel.Str(c, "name"), .Type = "GuiTableColumn", .TypeAsNumber = GuiComponentType.GuiTableColumn, .Parent = t})
            Next
            For Each r In Many(j, "rows")
                Dim values = ControlModel.Items(r).Select(Function(x) ControlModel.Str(x)).ToList()
                Dim cells As New List(Of GuiVComponent)
                For i = 0 To columns.Count - 1
                    Dim cj As New Dictionary(Of String, Object)(columns(i))
                    Dim value = If(i < values.Count, values(i), "")
                    cj("text") = value
                    cj("key") = value
                    cj("selected") = (value = "X")
                    Dim cell = DirectCast(Build(cj), GuiVComponent)
                    cell.Parent = t
                    cells.Add(cell)
                Next
                t.CellRows.Add(cells)
            Next
            Return t
        End Function
    End Class

End Namespace
