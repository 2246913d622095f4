' Stand-in for the SAP GUI controls that GuiXT hosts (grid, tree, text edit, toolbar, picture, HTML
' viewer): builds them from the "controls" part of the screen model and hands them out by id and
' number, as GuiXT's getcontrol / getcontrolwindow do.

Namespace StandIn
    Partial Public Class ControlModel
        Private Shared ReadOnly loaded As New Dictionary(Of String, List(Of HostedControl))(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Replaces the controls of the screen: controls is the parsed "controls" object
        ''' (id → list of controls), their windows become children of sessionWindow.</summary>
        Public Shared Sub Load(controls As Object, sessionWindow As Win)
            SyncLock loaded
                For Each l In loaded.Values
                    For Each c In l
                        If c.Menu IsNot Nothing Then c.Menu.Close()
                        Windows.Destroy(c.Window)
                    Next
                Next
                loaded.Clear()
                Dim d = TryCast(controls, IDictionary(Of String, Object))
                If d Is Nothing Then Return
                For Each kv In d
                    Dim l As New List(Of HostedControl)
                    For Each item In Items(kv.Value)
                        Dim j = TryCast(item, IDictionary(Of String, Object))
                        If j Is Nothing Then Continue For
                        Dim c As HostedControl
                        Select Case kv.Key.ToLowerInvariant
                            Case "grid" : c = New GridStandIn(j)
                            Case "tree" : c = New TreeStandIn(j)
                            Case "textedit" : c = New TextEditStandIn(j)
                            Case "toolbar" : c = New ToolbarStandIn(j)
                            Case "picture" : c = New ImageStandIn(j)
                            Case "htmlviewer" : c = New HtmlViewerStandIn(j)
                            Case Else : Throw New ArgumentException("unknown control id " & kv.Key)
                        End Select
                        c.CreateWindow(sessionWindow, Bool(j, "visible", True))
                        l.Add(c)
                    Next
                    loaded(kv.Key) = l
                Next
            End SyncLock
        End Sub

        ''' <summary>Control number controlNo (from 1) of kind id ("grid", "tree", "textedit", "toolbar",
        ''' "picture", "htmlviewer"), or Nothing.</summary>
        Public Shared Function GetControl(id As String, controlNo As Integer) As Object
            SyncLock loaded
                Dim l As List(Of HostedControl) = Nothing
                If id Is Nothing OrElse Not loaded.TryGetValue(id, l) OrElse controlNo < 1 OrElse controlNo > l.Count Then Return Nothing
                Return l(controlNo - 1)
            End SyncLock
        End Function

        Public Shared Function GetControlWindow(id As String, controlNo As Integer) As Win
            Dim c = TryCast(GetControl(id, controlNo), HostedControl)
            Return If(c Is Nothing, Nothing, c.Window)
        End Function

        ' JSON helpers: the serializer gives Dictionary(Of String, Object) and Object() or ArrayList.
        Friend Shared Function Items(v As Object) As IEnumerable(Of Object)
            If v Is Nothing OrElse TypeOf v Is String OrElse Not TypeOf v Is Collections.IEnumerable Then Return New Object() {}
            Return DirectCast(v, Collections.IEnumerable).Cast(Of Object)()
        End Function

        Friend Shared Function Str(v As Object) As String
            Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
        End Function

        Friend Shared Function Str(d As IDictionary(Of String, Object), key As String, Optional def As String = "") As String
            Dim v As Object = Nothing
            Return If(d.TryGetValue(key, v) AndAlso v IsNot Nothing, Str(v), def)
        End Function

        Friend Shared Function Int(d As IDictionary(Of String, Object), key As String, def As Integer) As Integer
            Dim v As Object = Nothing
            Return If(d.TryGetValue(key, v) AndAlso v IsNot Nothing, Convert.ToInt32(v, Globalization.CultureInfo.InvariantCulture), def)
        End Function

        Friend Shared Function Bool(d As IDictionary(Of String, Object), key As String, def As Boolean) As Boolean
            Dim v As Object = Nothing
            Return If(d.TryGetValue(key, v) AndAlso v IsNot Nothing, CBool(v), def)
        End Function

        Friend Shared Function Obj(v As Object) As IDictionary(Of String, Object)
            Return If(TryCast(v, IDictionary(Of String, Object)), New Dictionary(Of String, Object))
        End Function
    End Class

    ''' <summary>What every hosted control has: its window, the events it raised, an open popup menu.</summary>
    Public MustInherit Class HostedControl
        Public Const WM_KEYDOWN As Integer = &H100, WM_CHAR As Integer = &H102, WM_LBUTTONDOWN As Integer = &H201
        ''' <summary>The window getcontrolwindow hands out.</summary>
        Public Window As Win
        ''' <summary>What the user did to the control, e.g. "PressButton SAVE", "MenuItem EXPORT.XLS".</summary>
        Public ReadOnly Events As New List(Of String)
        Public Menu As PopupMenu

        Protected MustOverride ReadOnly Property WindowClass As String

        Friend Overridable Sub CreateWindow(parent As Win, visible As Boolean)
            Window = Windows.Create(WindowClass, "", parent, Me)
            Window.Visible = visible
            Window.Handler = AddressOf Handle
        End Sub

        Protected Sub Raise(e As String)
            SyncLock Events : Events.Add(e) : End SyncLock
        End Sub

        ''' <summary>Messages to the control's windows; keys and clicks go to an open popup menu first.</summary>
        Protected Function Handle(msg As Integer, wParam As UInteger, lParam As IntPtr) As IntPtr
            If Menu IsNot Nothing AndAlso (msg = WM_KEYDOWN OrElse msg = WM_LBUTTONDOWN) Then Return Windows.Deliver(Menu.Window, msg, wParam, lParam)
            Select Case msg
                Case WM_KEYDOWN : OnKey(CInt(wParam))
                Case WM_CHAR : OnChar(ChrW(CInt(wParam)))
            End Select
            Return IntPtr.Zero
        End Function

        Protected Overridable Sub OnKey(key As Integer)
        End Sub

        Protected Overridable Sub OnChar(c As Char)
        End Sub

        ''' <summary>Opens a popup menu (a top-level window of class "#32768"); chosen gets the item id.</summary>
        Protected Sub OpenMenu(items As List(Of MenuItem), chosen As Action(Of String))
            If Menu IsNot Nothing Then Menu.Close()
            Menu = New PopupMenu(Me, items, chosen)
        End Sub
    End Class

    Public Class MenuItem
        Public Id As String
        Public Text As String
        Friend Shared Function List(v As Object) As List(Of MenuItem)
            Return ControlModel.Items(v).Select(Function(o) New MenuItem With {.Id = ControlModel.Str(ControlModel.Obj(o), "id"), .Text = ControlModel.Str(ControlModel.Obj(o), "text")}).ToList()
        End Function
    End Class

    ''' <summary>An open popup menu: arrow keys move the highlight, Enter or a click chooses it, Esc closes.</summary>
    Public Class PopupMenu
        Public ReadOnly Window As Win
        Public ReadOnly Items As List(Of MenuItem)
        ''' <summary>Index of the highlighted item, -1 for none.</summary>
        Public Current As Integer = -1
        Private ReadOnly owner As HostedControl
        Private ReadOnly chosen As Action(Of String)
        Private ReadOnly previous As Win

        Friend Sub New(owner As HostedControl, items As List(Of MenuItem), chosen As Action(Of String))
            Me.owner = owner : Me.Items = items : Me.chosen = chosen
            Window = Windows.Create("#32768", "", Nothing, Me)
            Window.Handler = AddressOf Handle
            previous = Windows.Foreground
            Windows.Foreground = Window
        End Sub

        ''' <summary>Highlights the item with this id (case-insensitive).</summary>
        Public Sub Highlight(id As String)
            Dim i = Items.FindIndex(Function(m) String.Equals(m.Id, id, StringComparison.OrdinalIgnoreCase))
            If i < 0 Then Throw New ArgumentException("no menu item " & id)
            Current = i
        End Sub

        Private Function Handle(msg As Integer, wParam As UInteger, lParam As IntPtr) As IntPtr
            If msg = HostedControl.WM_LBUTTONDOWN Then
                Choose()
            ElseIf msg = HostedControl.WM_KEYDOWN AndAlso Items.Count > 0 Then
                Select Case wParam
                    Case System.Windows.Forms.Keys.Down : Current = (Current + 1) Mod Items.Count
                    Case System.Windows.Forms.Keys.Up : Current = If(Current <= 0, Items.Count - 1, Current - 1)
                    Case System.Windows.Forms.Keys.Enter : Choose()
                    Case System.Windows.Forms.Keys.Escape : Close()
                End Select
            End If
            Return IntPtr.Zero
        End Function

        Private Sub Choose()
            Dim id = If(Current >= 0 AndAlso Current < Items.Count, Items(Current).Id, Nothing)
            Close()
            If id IsNot Nothing Then chosen(id)
        End Sub

        Friend Sub Close()
            If owner.Menu Is Me Then owner.Menu = Nothing
            If Windows.Foreground Is Window Then Windows.Foreground = previous
            Windows.Destroy(Window)
        End Sub
    End Class
End Namespace
