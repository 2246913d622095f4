' Stand-in for the SAP GUI Scripting session (SAPFEWSELib.GuiSession): its windows, the screen flow
' of the model (transactions, OK codes, element actions, popups) and the status bar messages.
Namespace SAPFEWSELib

    Public Class GuiSession
        Inherits GuiVContainer
        Public Property TestToolMode As Integer
        Public Property Busy As Boolean
        Friend Focused As GuiVComponent
        Friend Transaction As String = ""
        Private pendingWarning As Object
        Private ownWin As Boolean

        Public Sub New()
            Type = "GuiSession"
            TypeAsNumber = GuiComponentType.GuiSession
        End Sub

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
                    .Program = StandIn.ControlModel.Str(w.Screen, "program"),
                    .ScreenNumber = StandIn.ControlModel.Int(w.Screen, "number", 0),
                    .IsLowSpeedConnection = StandIn.ControlModel.Bool(sys, "lowSpeedConnection", False),
                    .SystemName = StandIn.ControlModel.Str(sys, "name"),
                    .Client = StandIn.ControlModel.Str(sys, "client"),
                    .User = StandIn.ControlModel.Str(sys, "user"),
                    .Language = StandIn.ControlModel.Str(sys, "language")}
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
            w.Text = StandIn.ControlModel.Str(screen, "title")
            w.Items.Clear()
            Focused = Nothing
            w.Add(New GuiStatusbar With {.IdPart = "sbar", .Type = "GuiStatusbar", .TypeAsNumber = GuiComponentType.GuiStatusbar})
            For Each e In StandIn.ControlModel.Items(screen("elements"))
                w.Add(StandIn.ScreenModel.Build(StandIn.ControlModel.Obj(e)))
            Next
            Dim t = StandIn.ControlModel.Str(screen, "transaction")
            If t <> "" Then Transaction = t
            ShowMessage(w, StandIn.ControlModel.Obj(If(screen.ContainsKey("message"), screen("message"), Nothing)))
        End Sub

        Private Sub ShowMessage(w As GuiFrameWindow, m As IDictionary(Of String, Object), Optional value As String = "")
            Dim sbar = DirectCast(w.Items(0), GuiStatusbar)
            If m Is Nothing Then
                sbar.SetMessage("", "", "", "", {})
                Return
            End If
            Dim params = StandIn.ControlModel.Items(If(m.ContainsKey("parameters"), m("parameters"), Nothing)).Select(Function(p) StandIn.ControlModel.Str(p).Replace("&value", value)).ToArray()
            sbar.SetMessage(StandIn.ControlModel.Str(m, "type"), StandIn.ControlModel.Str(m, "id"), StandIn.ControlModel.Str(m, "number"), StandIn.ControlModel.Str(m, "text").Replace("&value", value), params)
        End Sub

        Private Sub Message(type As String, id As String, number As String, text As String, ParamArray params As String())
            DirectCast(ActiveWindow.Items(0), GuiStatusbar).SetMessage(type, id, number, text, params)
        End Sub

        ''' <summary>Runs a model action (goto, popup, close, set, message); value is what was acted on.
        ''' An E, A or W message stops the action on the screen; the same W action again goes on.</summary>
        Friend Sub RunAction(a As IDictionary(Of String, Object), value As String)
            If a Is Nothing Then Return
            Dim m = StandIn.ControlModel.Obj(If(a.ContainsKey("message"), a("message"), Nothing))
            Dim mtype = If(m Is Nothing, "", StandIn.ControlModel.Str(m, "type"))
            If mtype = "W" AndAlso pendingWarning Is a Then
                m = Nothing
            ElseIf mtype = "E" OrElse mtype = "A" OrElse mtype = "W" Then
                ShowMessage(ActiveWindow, m, value)
                pendingWarning = If(mtype = "W", a, Nothing)
                Return
            End If
            pendingWarning = Nothing
            If StandIn.ControlModel.Bool(a, "close", False) AndAlso Items.Count > 1 Then CloseWindow()
            Dim key = StandIn.ControlModel.Str(a, "goto")
            If key <> "" Then
                Do While Items.Count > 1
                    CloseWindow()
                Loop
                ShowScreen(ActiveWindow, key)
            End If
            key = StandIn.ControlModel.Str(a, "popup")
            If key <> "" Then
                Dim w As New GuiFrameWindow With {.Win = StandIn.Windows.Create("#32770", "", ActiveWindow.Win), .IdPart = "wnd[" & Items.Count & "]", .Type = "GuiModalWindow", .TypeAsNumber = GuiComponentType.GuiModalWindow}
                Add(w)
                ShowScreen(w, key)
            End If
            Dim sets = StandIn.ControlModel.Obj(If(a.ContainsKey("set"), a("set"), Nothing))
            If sets IsNot Nothing Then
                For Each kv In sets
                    For Each c As GuiVComponent In ActiveWindow.FindAllByNameEx(kv.Key, GuiComponentType.GuiTextField).Cast(Of GuiVComponent).Concat(ActiveWindow.FindAllByNameEx(kv.Key, GuiComponentType.GuiCTextField).Cast(Of GuiVComponent))
                        c.InitText(StandIn.ControlModel.Str(kv.Value).Replace("&value", value))
                    Next
                Next
            End If
            If m IsNot Nothing Then ShowMessage(ActiveWindow, m, value)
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
            ElseIf u.StartsWith("/O") Then
                Dim s = DirectCast(Parent, GuiConnection).AddSession(Nothing, Model.StartScreen)
                If u.Length > 2 Then s.SendCommand("/N" & u.Substring(2))
            ElseIf u = "/I" Then
                Close()
            ElseIf u = "" Then
                If screen.ContainsKey("enter") Then
                    RunAction(StandIn.ControlModel.Obj(screen("enter")), "")
                ElseIf Items.Count > 1 Then
                    pendingWarning = Nothing
                    CloseWindow()
                Else
                    ShowMessage(w, Nothing)
                End If
            Else
                Dim okcodes = StandIn.ControlModel.Obj(If(screen.ContainsKey("okcodes"), screen("okcodes"), Nothing))
                Dim a = If(okcodes Is Nothing, Nothing, okcodes.Where(Function(kv) kv.Key.ToUpperInvariant() = u).Select(Function(kv) StandIn.ControlModel.Obj(kv.Value)).FirstOrDefault())
                If a Is Nothing AndAlso u = "/2" AndAlso Focused IsNot Nothing Then
                    a = Focused.Action
                    RunAction(a, Focused.Text)
                ElseIf a IsNot Nothing Then
                    RunAction(a, "")
                End If
                If a Is Nothing Then Message("E", "00", "002", "Function code &1 is not supported", command)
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
