' Stand-in for the SAP GUI Scripting session (SAPFEWSELib.GuiSession): its windows, the screen flow
' of the model (transactions, OK codes, element actions, popups) and the status bar messages.
Imports StandIn
Namespace SAPFEWSELib

    Public Class GuiSession
        Inherits GuiVContainer
        Public Property TestToolMode As Integer
        ''' <summary>
        ''' Busy is a settable flag here, and nothing in this class sets it, so it stays False
        ''' unless a caller sets it; in SAP GUI Scripting it is read-only and is True while the
        ''' session waits for the server.
        ''' </summary>
        Public Property Busy As Boolean
        Friend Focused As GuiVComponent
        Friend Transaction As String = ""
        Private pendingWarning As Object
        Private ownWin As Boolean

        Public Sub New()
            Type = "GuiSession"
            TypeAsNumber = GuiComponentType.GuiSession
        End Sub

        ''' <summary>A running session by its id ("/app/con[0]/ses[0]"), as a host script names it.</summary>
        Public Shared Narrowing Operator CType(id As String) As GuiSession
            ' A string converts straight to a session here, looked up in the model's application;
            ' the real library has no such conversion, and a script gets its session from the
            ' application object's FindById.
            If id.StartsWith("/app/", StringComparison.OrdinalIgnoreCase) Then id = id.Substring(5)
            Return DirectCast(ScreenModel.App.FindById(id), GuiSession)
        End Operator

        Private ReadOnly Property Model As StandIn.ScreenModel
            Get
                Return DirectCast(Parent, GuiConnection).Model
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As GuiFrameWindow
            Get
                Return If(Items.Count = 0, Nothing, DirectCast(Items(Items.Count - 1), GuiFrameWindow))
            End Get
        End Property

        Public ReadOnly Property Info As GuiSessionInfo
            Get
                Dim w = ActiveWindow
                Dim sys = Model.System
                Return New GuiSessionInfo With {
                    .Transaction = Transaction,
                    .Program = ControlModel.Str(w.Screen, "program"),
                    .ScreenNumber = ControlModel.Int(w.Screen, "number", 0),
                    .IsLowSpeedConnection = ControlModel.Bool(sys, "lowSpeedConnection", False)}
            End Get
        End Property

        ''' <summary>Absolute ids ("/app/con[0]/ses[0]/wnd[0]/usr/...") or ids below the session.</summary>
        Public Shadows Function FindById(id As String, Optional raise As Boolean = True) As Object
            If id.StartsWith(Me.Id & "/", StringComparison.OrdinalIgnoreCase) Then id = id.Substring(Me.Id.Length)
            Return MyBase.FindById(id, raise)
        End Function

        Friend Sub Start(win As StandIn.Win, screenKey As String)
            ownWin = win.ClassName = "SAP_FRONTEND_SESSION" AndAlso win.Control Is Nothing
            Dim w As New GuiFrameWindow With {.Win = win, .IdPart = "wnd[0]", .Type = "GuiMainWindow", .TypeAsNumber = GuiComponentType.GuiMainWindow}
            win.Control = If(win.Control, Me)
            Add(w)
            ShowScreen(w, screenKey)
        End Sub

        Private Sub ShowScreen(w As GuiFrameWindow, key As String)
            Dim screen = Model.Screen(key)
            w.Screen = screen
            w.Text = ControlModel.Str(screen, "title")
            w.Items.Clear()
            Focused = Nothing
            w.Add(New GuiStatusbar With {.IdPart = "sbar", .Type = "GuiStatusbar", .TypeAsNumber = GuiComponentType.GuiStatusbar})
            For Each e In ControlModel.Items(screen("elements"))
                w.Add(StandIn.ScreenModel.Build(ControlModel.Obj(e)))
            Next
            Dim t = ControlModel.Str(screen, "transaction")
            If t <> "" Then Transaction = t
            ShowMessage(w, ScreenModel.Part(screen, "message"))
        End Sub

        Private Sub ShowMessage(w As GuiFrameWindow, m As IDictionary(Of String, Object), Optional value As String = "")
            Dim sbar = DirectCast(w.Items(0), GuiStatusbar)
            If m Is Nothing Then
                sbar.SetMessage("", "", "", "", {})
                Return
            End If
            Dim params = ScreenModel.Many(m, "parameters").Select(Function(p) ControlModel.Str(p).Replace("&value", value)).ToArray()
            sbar.SetMessage(ControlModel.Str(m, "type"), ControlModel.Str(m, "id"), ControlModel.Str(m, "number"), ControlModel.Str(m, "text").Replace("&value", value), params)
        End Sub

        Private Sub Message(type As String, id As String, number As String, text As String, ParamArray params As String())
            DirectCast(ActiveWindow.Items(0), GuiStatusbar).SetMessage(type, id, number, text, params)
        End Sub

        ''' <summary>Runs a model action (goto, popup, close, set, message); value is what was acted on.
        ''' An E, A or W message stops the action on the screen; the same W action again goes on.</summary>
        Friend Sub RunAction(a As IDictionary(Of String, Object), value As String)
            If a Is Nothing Then Return
            If ScreenModel.Many(a, "require").Any(Function(n) InputFields(ControlModel.Str(n)).Any(Function(f) f.Text.Trim() = "")) Then
                Message("E", "00", "055", "Fill in all required entry fields")
                Return
            End If
            Dim m = ScreenModel.Part(a, "message")
            Dim mtype = If(m Is Nothing, "", ControlModel.Str(m, "type"))
            If mtype = "W" AndAlso pendingWarning Is a Then
                m = Nothing
            ElseIf mtype = "E" OrElse mtype = "A" OrElse mtype = "W" Then
                ShowMessage(ActiveWindow, m, value)
                pendingWarning = If(mtype = "W", a, Nothing)
                Return
            End If
            pendingWarning = Nothing
            If ControlModel.Bool(a, "close", False) AndAlso Items.Count > 1 Then CloseWindow()
            Dim kept As New Dictionary(Of String, Object)
            For Each n In ScreenModel.Many(a, "keep")
                Dim f = InputFields(ControlModel.Str(n)).FirstOrDefault()
                If f IsNot Nothing Then kept(f.Name) = f.Text
            Next
            Dim key = ControlModel.Str(a, "goto")
            If key <> "" Then
                Do While Items.Count > 1
                    CloseWindow()
                Loop
                ShowScreen(ActiveWindow, key)
            End If
            key = ControlModel.Str(a, "popup")
            If key <> "" Then
                Dim w As New GuiFrameWindow With {.Win = StandIn.Windows.Create("#32770", "", ActiveWindow.Win), .IdPart = "wnd[" & Items.Count & "]", .Type = "GuiModalWindow", .TypeAsNumber = GuiComponentType.GuiModalWindow}
                Add(w)
                ShowScreen(w, key)
            End If
            SetFields(kept, "")
            SetFields(ScreenModel.Part(a, "set"), value)
            If m IsNot Nothing Then ShowMessage(ActiveWindow, m, value)
        End Sub

        Private Function InputFields(name As String) As IEnumerable(Of GuiVComponent)
            Return ActiveWindow.FindAllByNameEx(name, GuiComponentType.GuiCTextField).Cast(Of GuiVComponent).Concat(ActiveWindow.FindAllByNameEx(name, GuiComponentType.GuiTextField).Cast(Of GuiVComponent))
        End Function

        Private Sub SetFields(values As IDictionary(Of String, Object), value As String)
            If values Is Nothing Then Return
            For Each kv In values
                For Each f In InputFields(kv.Key)
                    f.InitText(ControlModel.Str(kv.Value).Replace("&value", value))
                Next
            Next
        End Sub

        Private Sub CloseWindow()
            Dim w = ActiveWindow
            Items.Remove(w)
            StandIn.Windows.Destroy(w.Win)
        End Sub

        ''' <summary>OK codes: /nTCODE, /n, /nex, /oTCODE, /i, "" (Enter), the screen's okcodes, /2 on the
        ''' focused element.</summary>
        Public Sub SendCommand(command As String)
            Dim w = ActiveWindow
            Dim screen = w.Screen
            Dim u = command.Trim().ToUpperInvariant()
            If u <> "" Then ShowMessage(w, Nothing)
            If u = "/NEX" Then
                DirectCast(Parent, GuiConnection).CloseConnection()
            ElseIf u = "/N" Then
                EndTransaction()
            ElseIf u.StartsWith("/N") Then
                Dim tcode = u.Substring(2)
                Dim start = Model.TransactionScreen(tcode)
                If start Is Nothing Then
                    Message("E", "00", "343", "Transaction &1 does not exist", tcode)
                Else
                    RunAction(New Dictionary(Of String, Object) From {{"goto", start}}, tcode)
                    Transaction = tcode
                End If
            ElseIf u.StartsWith("/O") AndAlso DirectCast(Parent, GuiConnection).Sessions.Count >= 6 Then
                Message("E", "00", "140", "Maximum number of sessions reached")   ' six per connection
            ElseIf u.StartsWith("/O") Then
                Dim s = DirectCast(Parent, GuiConnection).AddSession(Nothing, Model.StartScreen)
                If u.Length > 2 Then s.SendCommand("/N" & u.Substring(2))
            ElseIf u = "/I" Then
                Close()
            ElseIf u = "" Then
                If screen.ContainsKey("enter") Then
                    RunAction(ScreenModel.Part(screen, "enter"), "")
                ElseIf Items.Count > 1 Then
                    pendingWarning = Nothing
                    CloseWindow()
                Else
                    ShowMessage(w, Nothing)
                End If
            Else
                Dim okcodes = ScreenModel.Part(screen, "okcodes")
                Dim a = If(okcodes Is Nothing, Nothing, okcodes.Where(Function(kv) kv.Key.ToUpperInvariant() = u).Select(Function(kv) ControlModel.Obj(kv.Value)).FirstOrDefault())
                If a Is Nothing AndAlso u = "/2" AndAlso Focused IsNot Nothing Then
                    a = Focused.Action
                    RunAction(a, Focused.Text)
                ElseIf a IsNot Nothing Then
                    RunAction(a, "")
                End If
                If a Is Nothing AndAlso Items.Count = 1 AndAlso screen Is Model.Screen(Model.StartScreen) AndAlso Not u.StartsWith("/") Then
                    ' on the start screen a bare transaction code starts the transaction
                    SendCommand("/N" & u)
                ElseIf a Is Nothing Then
                    Message("E", "00", "002", "Function code &1 is not supported", command)
                End If
            End If
        End Sub

        ''' <summary>Leaves the transaction: back to the model's start screen.</summary>
        Public Sub EndTransaction()
            RunAction(New Dictionary(Of String, Object) From {{"goto", Model.StartScreen}}, "")
        End Sub

        Friend Sub Close()
            For Each w In Items.Cast(Of GuiFrameWindow).Reverse().ToList()
                If ownWin OrElse w.IdPart <> "wnd[0]" Then StandIn.Windows.Destroy(w.Win)
            Next
            Items.Clear()
            DirectCast(Parent, GuiConnection).Items.Remove(Me)
        End Sub
    End Class

End Namespace
