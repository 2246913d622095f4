' Stand-in for the guixt.dll exports and the user32 functions ixrefen calls: managed functions that
' the native shim (shim/guixtshim.c) forwards to. Windows come from the window model StandIn.Windows.
Imports System.Text
Imports StandIn

Namespace GuiXTHost

    Public Module Exports
        <DllImport("libguixtshim.so")>
        Private Sub guixtshim_register(name As String, fn As IntPtr)
        End Sub

        <DllImport("libdl.so.2")>
        Private Function dlopen(file As String, mode As Integer) As IntPtr
        End Function

        Private ReadOnly kept As New List(Of [Delegate])
        Private bound As Boolean

        Private Delegate Function D_Str(hwnd As Integer, a As IntPtr) As IntPtr
        Private Delegate Function D_StrStr(hwnd As Integer, a As IntPtr, b As IntPtr) As IntPtr
        Private Delegate Function D_SetStr(hwnd As Integer, a As IntPtr, b As IntPtr) As Boolean
        Private Delegate Function D_Bool(hwnd As Integer, a As IntPtr) As Boolean
        Private Delegate Function D_FilePath(hwnd As Integer, a As IntPtr, cache As Boolean) As IntPtr
        Private Delegate Function D_Process(hwnd As Integer, f As IntPtr, parcount As Integer, pars As IntPtr) As IntPtr
        Private Delegate Function D_Flag(hwnd As Integer, flag As Boolean) As Boolean
        Private Delegate Function D_Hwnd(hwnd As Integer) As Boolean
        Private Delegate Function D_Info(hwnd As Integer, infotype As Integer) As IntPtr
        Private Delegate Function D_Embed(child As Integer, parent As Integer) As Boolean
        Private Delegate Function D_Control(hwnd As Integer, id As IntPtr, n As Integer) As IntPtr
        Private Delegate Function D_Invoke(hwnd As Integer, ctl As IntPtr, m As IntPtr, mode As Integer, p1 As IntPtr, p2 As IntPtr, p3 As IntPtr, p4 As IntPtr, p5 As IntPtr, p6 As IntPtr, p7 As IntPtr, p8 As IntPtr) As IntPtr
        Private Delegate Function D_FindEx(parent As IntPtr, after As IntPtr, cls As IntPtr, title As IntPtr) As IntPtr
        Private Delegate Function D_Find(cls As IntPtr, title As IntPtr) As IntPtr
        Private Delegate Function D_Msg(hwnd As IntPtr, msg As Integer, wParam As UInteger, lParam As IntPtr) As IntPtr
        Private Delegate Function D_PostMsg(hwnd As IntPtr, msg As Integer, wParam As UInteger, lParam As IntPtr) As Integer
        Private Delegate Function D_GetWindow(hwnd As IntPtr, cmd As Integer) As IntPtr
        Private Delegate Function D_W(hwnd As IntPtr) As IntPtr
        Private Delegate Function D_WInt(hwnd As IntPtr) As Integer
        Private Delegate Function D_Text(hwnd As IntPtr, buf As IntPtr, max As Integer) As Integer
        Private Delegate Function D_None() As IntPtr
        Private Delegate Function D_Show(hwnd As IntPtr, cmd As IntPtr) As Integer
        Private Delegate Function D_Pos(hwnd As IntPtr, after As IntPtr, x As Integer, y As Integer, cx As Integer, cy As Integer, flags As Integer) As Integer
        Private Delegate Function D_GetLong(hwnd As IntPtr, index As Integer) As Integer
        Private Delegate Function D_SetLong(hwnd As IntPtr, index As Integer, value As Integer) As Integer
        Private Delegate Sub D_Mouse(flags As Integer, dx As Integer, dy As Integer, buttons As Integer, extra As IntPtr)

        Private Sub Register(name As String, d As [Delegate])
            kept.Add(d)
            guixtshim_register(name, Marshal.GetFunctionPointerForDelegate(d))
        End Sub

        Private Function S(hwnd As Integer) As Session
            Return Session.FromHwnd(hwnd)
        End Function

        Private Function Bstr(p As IntPtr) As String
            Return If(p = IntPtr.Zero, "", Marshal.PtrToStringBSTR(p))
        End Function

        Private Function ToBstr(v As String) As IntPtr
            Return Marshal.StringToBSTR(If(v, ""))
        End Function

        Private Function Ansi(p As IntPtr) As String
            Return If(p = IntPtr.Zero, Nothing, Marshal.PtrToStringAnsi(p))
        End Function

        Private Function W(h As IntPtr) As Win
            Return Windows.FromHandle(h.ToInt64())
        End Function

        Private Function H(w As Win) As IntPtr
            Return If(w Is Nothing, IntPtr.Zero, New IntPtr(w.Handle))
        End Function

        ''' <summary>A plain reversible stand-in for GuiXT's Dec/Enc: hex of the UTF-8 bytes XOR the key.</summary>
        Public Function Crypt(str As String, key As String, encrypt As Boolean) As String
            Dim k = Encoding.UTF8.GetBytes(If(key = "", " ", key))
            Dim b As Byte()
            Try
                b = If(encrypt, Encoding.UTF8.GetBytes(str), Enumerable.Range(0, str.Length \ 2).Select(Function(i) Convert.ToByte(str.Substring(i * 2, 2), 16)).ToArray())
            Catch ex As FormatException
                Return ""
            End Try
            For i = 0 To b.Length - 1
                b(i) = b(i) Xor k(i Mod k.Length)
            Next
            Return If(encrypt, String.Concat(b.Select(Function(x) x.ToString("x2"))), Encoding.UTF8.GetString(b))
        End Function

        Private Function ToVariant(o As Object) As IntPtr
            If o Is Nothing Then Return IntPtr.Zero
            Dim p = Marshal.AllocCoTaskMem(16)
            Marshal.GetNativeVariantForObject(o, p)
            Return p
        End Function

        Private Function Invoke(hwnd As Integer, ctl As IntPtr, m As IntPtr, mode As Integer, ps As IntPtr()) As IntPtr
            Dim obj = Marshal.GetObjectForIUnknown(ctl)
            Dim args = ps.TakeWhile(Function(p) p <> IntPtr.Zero).Select(Function(p) Marshal.GetObjectForNativeVariant(p)).ToArray()
            Dim ct = If(mode = 1, CallType.Get, If(mode = 2, CallType.Let, CallType.Method))
            Try
                Return ToVariant(CallByName(obj, Bstr(m), ct, args))
            Catch ex As Exception
                S(hwnd)?.WriteLog("invokecontrolmethod " & Bstr(m) & ": " & ex.Message)
                Return IntPtr.Zero
            End Try
        End Function

        Private Function Embed(child As Integer, parent As Integer) As Boolean
            Dim f = TryCast(System.Windows.Forms.Control.FromHandle(New IntPtr(child)), System.Windows.Forms.Form)
            Dim p = System.Windows.Forms.Control.FromHandle(New IntPtr(parent))
            If f Is Nothing OrElse p Is Nothing Then Return False
            f.TopLevel = False
            p.Controls.Add(f)
            ' Mono loses the stacking order of the form's controls when it goes into a window that
            ' is already showing; they are stacked again as the designer added them.
            f.Show()
            For Each c In f.Controls.Cast(Of System.Windows.Forms.Control)().Reverse().ToList()
                c.BringToFront()
            Next
            Return True
        End Function

        ''' <summary>
        ''' This writes UTF-8 bytes, not text in the ANSI code page as user32's A functions do, so
        ''' non-ASCII text takes more bytes and a cut at max - 1 can split a character; the result
        ''' counts the bytes written before the terminating zero.
        ''' </summary>
        Private Function WriteText(text As String, buf As IntPtr, max As Integer) As Integer
            If text Is Nothing OrElse max <= 0 Then Return 0
            Dim b = Encoding.UTF8.GetBytes(text)
            Dim n = Math.Min(b.Length, max - 1)
            Marshal.Copy(b, 0, buf, n)
            Marshal.WriteByte(buf, n, 0)
            Return n
        End Function

        ''' <summary>
        ''' Commands follow user32's GW_ codes by number, but sibling order comes from the parent's
        ''' Children list rather than Z order. A window with no parent has no siblings here, so 0 to
        ''' 3 give nothing for top-level windows. 4 gives the parent, where GW_OWNER gives the owner
        ''' window, which is null for a child window. 6 and any other command give nothing.
        ''' </summary>
        Private Function Relative(w As Win, cmd As Integer) As Win
            If w Is Nothing Then Return Nothing
            Dim siblings = If(w.Parent?.Children, New List(Of Win))
            Dim i = siblings.IndexOf(w)
            Select Case cmd
                Case 0 : Return siblings.FirstOrDefault()
                Case 1 : Return siblings.LastOrDefault()
                Case 2 : Return If(i >= 0 AndAlso i + 1 < siblings.Count, siblings(i + 1), Nothing)
                Case 3 : Return If(i > 0, siblings(i - 1), Nothing)
                Case 4 : Return w.Parent
                Case 5 : Return w.Children.FirstOrDefault()
            End Select
            Return Nothing
        End Function

        Private ReadOnly windowLongs As New Dictionary(Of String, Integer)

        Public Sub Bind()
            If bound Then Return
            bound = True
            ' Loaded once by its full path; the dllmap's bare name then finds it by its soname.
            Dim shim = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "libguixtshim.so")
            If Not IO.File.Exists(shim) Then shim = IO.Path.Combine(IO.Path.GetDirectoryName(New Uri(GetType(Session).Assembly.CodeBase).LocalPath), "libguixtshim.so")
            dlopen(shim, &H102)
            Register("guixtinter_getvariable", New D_Str(Function(hw, a)
                                                               Dim v As String = Nothing
                                                               S(hw).Variables.TryGetValue(Bstr(a), v)
                                                               Return ToBstr(v)
                                                           End Function))
            Register("guixtinter_setvariable", New D_SetStr(Function(hw, a, b)
                                                                S(hw).SetVariable(Bstr(a), Bstr(b))
                                                                Return True
                                                            End Function))
            Register("guixtinter_gettext", New D_Str(Function(hw, a)
                                                           Dim v As String = Nothing
                                                           S(hw).Texts.TryGetValue(Bstr(a), v)
                                                           Return ToBstr(v)
                                                       End Function))
            Register("guixtinter_settext", New D_SetStr(Function(hw, a, b)
                                                            S(hw).Texts(Bstr(a)) = Bstr(b)
                                                            Return True
                                                        End Function))
            Register("guixtinter_value", New D_Str(Function(hw, a) ToBstr(S(hw).Expand(Bstr(a)))))
            Register("guixtinter_filepath", New D_FilePath(Function(hw, a, cache) ToBstr(S(hw).FilePath(Bstr(a)))))
            Register("guixtinter_input", New D_Bool(Function(hw, a) S(hw).Input(Bstr(a))))
            Register("guixtinter_process", New D_Process(Function(hw, f, n, pars)
                                                             Dim arr = CType(Marshal.GetObjectForNativeVariant(pars), String())
                                                             Dim r = S(hw).Process(Bstr(f), arr)
                                                             Marshal.GetNativeVariantForObject(arr, pars)
                                                             Return ToBstr(r)
                                                         End Function))
            Register("guixtinter_seteventhandler", New D_StrStr(Function(hw, t, hd)
                                                                    S(hw).EventHandlers.Add({Marshal.GetObjectForIUnknown(t), Marshal.GetObjectForIUnknown(hd)})
                                                                    Return New IntPtr(1)
                                                                End Function))
            Register("guixtinter_writelog", New D_Bool(Function(hw, a)
                                                           S(hw).WriteLog(Bstr(a))
                                                           Return True
                                                       End Function))
            Register("guixtinter_logfile_ai_tools", New D_Bool(Function(hw, a)
                                                                   S(hw).LogFile = Bstr(a)
                                                                   Return True
                                                               End Function))
            Register("guixtinter_embedform", New D_Embed(AddressOf Embed))
            Register("guixtinter_retry", New D_Flag(Function(hw, f)
                                                        S(hw).RetryStatus = f
                                                        Return True
                                                    End Function))
            Register("guixtinter_no_inputscript_processing", New D_Flag(Function(hw, f)
                                                                            S(hw).NoInputscriptProcessing = f
                                                                            Return True
                                                                        End Function))
            Register("guixtinter_doevents", New D_Hwnd(Function(hw)
                                                           S(hw).DoEventsCount += 1
                                                           System.Windows.Forms.Application.DoEvents()
                                                           Return True
                                                       End Function))
            Register("guixtinter_dec", New D_StrStr(Function(hw, a, k) ToBstr(Crypt(Bstr(a), Bstr(k), False))))
            Register("guixtinter_enc", New D_StrStr(Function(hw, a, k) ToBstr(Crypt(Bstr(a), Bstr(k), True))))
            Register("guixtinter_info", New D_Info(Function(hw, n) ToBstr(S(hw).Info(n))))
            Register("guixtinter_getcontrol", New D_Control(Function(hw, id, n)
                                                                Dim o = ControlModel.GetControl(Bstr(id), n)
                                                                Return If(o Is Nothing, IntPtr.Zero, Marshal.GetIUnknownForObject(o))
                                                            End Function))
            Register("guixtinter_getcontrolwindow", New D_Control(Function(hw, id, n) H(ControlModel.GetControlWindow(Bstr(id), n))))
            Register("guixtinter_invokecontrolmethod", New D_Invoke(Function(hw, c, m, mode, p1, p2, p3, p4, p5, p6, p7, p8) Invoke(hw, c, m, mode, {p1, p2, p3, p4, p5, p6, p7, p8})))

            ' The hwndChildAfter argument is dropped, so every call finds the first match under
            ' the parent; user32's FindWindowEx starts after that child, which lets a caller walk
            ' through all the matches.
            Register("FindWindowEx", New D_FindEx(Function(p, a, c, t) H(Windows.Find(W(p), Ansi(c), Ansi(t)))))
            Register("FindWindow", New D_Find(Function(c, t) H(Windows.Find(Nothing, Ansi(c), Ansi(t)))))
            Register("SendMessageA", New D_Msg(Function(hw, m, wp, lp) Windows.Deliver(W(hw), m, wp, lp)))
            ' Unlike user32's PostMessage, which queues the message and returns at once, this
            ' hands the message to the same Windows.Deliver that SendMessageA uses and keeps only
            ' the low 32 bits of lParam.
            Register("PostMessageA", New D_PostMsg(Function(hw, m, wp, lp)
                                                       If W(hw) Is Nothing Then Return 0
                                                       Windows.Deliver(W(hw), m, wp, New IntPtr(lp.ToInt64() And &HFFFFFFFFL))
                                                       Return 1
                                                   End Function))
            Register("GetWindow", New D_GetWindow(Function(hw, c) H(Relative(W(hw), c))))
            Register("GetParent", New D_W(Function(hw) H(W(hw)?.Parent)))
            Register("GetClassNameA", New D_Text(Function(hw, b, m) WriteText(W(hw)?.ClassName, b, m)))
            Register("GetWindowTextA", New D_Text(Function(hw, b, m) WriteText(W(hw)?.Text, b, m)))
            Register("IsWindow", New D_WInt(Function(hw) If(W(hw) Is Nothing, 0, 1)))
            Register("IsWindowVisible", New D_WInt(Function(hw) If(W(hw)?.Visible, 1, 0)))
            Register("IsWindowEnabled", New D_WInt(Function(hw) If(W(hw)?.Enabled, 1, 0)))
            Register("SetForegroundWindow", New D_WInt(AddressOf ToForeground))
            Register("BringWindowToTop", New D_WInt(AddressOf ToForeground))
            Register("GetForegroundWindow", New D_None(Function() H(Windows.Foreground)))
            Register("ShowWindow", New D_Show(Function(hw, c)
                                                  Dim w0 = W(hw)
                                                  If w0 Is Nothing Then Return 0
                                                  Dim was = w0.Visible
                                                  w0.Visible = (c <> IntPtr.Zero)
                                                  Return If(was, 1, 0)
                                              End Function))
            ' This only logs the request: the window is not moved or resized, and the insert-after
            ' handle and the flags are ignored, where user32's SetWindowPos would apply them.
            Register("SetWindowPos", New D_Pos(Function(hw, a, x, y, cx, cy, f)
                                                   Dim w0 = W(hw)
                                                   If w0 Is Nothing Then Return 0
                                                   w0.Log.Add("POS " & x & " " & y & " " & cx & " " & cy)
                                                   Return 1
                                               End Function))
            ' Values live in a table of their own, keyed by handle and index, so an index never
            ' set reads 0. GWL_STYLE and similar indexes do not reflect the window's visible or
            ' enabled state as they do in user32.
            Register("GetWindowLong", New D_GetLong(Function(hw, i)
                                                        Dim v As Integer
                                                        windowLongs.TryGetValue(hw.ToString() & "/" & i, v)
                                                        Return v
                                                    End Function))
            Register("SetWindowLong", New D_SetLong(Function(hw, i, v)
                                                        Dim old As Integer
                                                        windowLongs.TryGetValue(hw.ToString() & "/" & i, old)
                                                        windowLongs(hw.ToString() & "/" & i) = v
                                                        Return old
                                                    End Function))
            ' Movement, wheel data and the extra info are ignored. Only the left-button down and
            ' up flags act, each sent straight to the current foreground window as WM_LBUTTONDOWN
            ' or WM_LBUTTONUP with no cursor position, where user32 injects the input at the
            ' cursor.
            Register("mouse_event", New D_Mouse(Sub(f, x, y, b, e)
                                                    If (f And ixrefen.guixt.MOUSEEVENTF_LEFTDOWN) <> 0 Then Windows.Deliver(Windows.Foreground, &H201, 1, IntPtr.Zero)
                                                    If (f And ixrefen.guixt.MOUSEEVENTF_LEFTUP) <> 0 Then Windows.Deliver(Windows.Foreground, &H202, 0, IntPtr.Zero)
                                                End Sub))
            ixrefen.guixt.EnsureBound()
        End Sub

        Private Function ToForeground(hw As IntPtr) As Integer
            Dim w0 = W(hw)
            If w0 Is Nothing Then Return 0
            w0.Log.Add("FOREGROUND")
            Windows.Foreground = w0
            Return 1
        End Function

    End Module

End Namespace
