' The runner: a console program doing GuiXT's part. It reads a host script, one statement a line,
' and runs it in one session window, calling ixrefen through _InternalCBN as GuiXT does.
Imports System.Text.RegularExpressions

Namespace GuiXTHost

    Public Class Runner

        Public Shared Function Main(args As String()) As Integer
            If args.Length < 1 Then
                Console.WriteLine("usage: guixthost.exe <host script>")
                Return 2
            End If
            Dim path = IO.Path.GetFullPath(args(0))
            Dim s = Session.Create(IO.Path.GetDirectoryName(path))
            s.RunScript(path)
            Return 0
        End Function

        ''' <summary>One run of a host script in a session; `return` ends it with a value.</summary>
        Public Class Script
            Private ReadOnly s As Session
            Private ReadOnly folder As String

            Public Sub New(s As Session, folder As String)
                Me.s = s
                Me.folder = folder
            End Sub

            Public Function Run(lines As IEnumerable(Of String)) As String
                For Each raw In lines
                    Dim line = raw.Trim()
                    If line = "" OrElse line.StartsWith("#") Then Continue For
                    Dim m = Regex.Match(line, "^([VT])\[([^\]]+)\]\s*=(.*)$")
                    If m.Success Then
                        ' \n is a line break: CR LF in a long text, as GuiXT keeps them
                        Dim value = s.Expand(m.Groups(3).Value)
                        If m.Groups(1).Value = "V" Then s.Variables(m.Groups(2).Value) = value.Replace("\n", vbLf) Else s.Texts(m.Groups(2).Value) = value.Replace("\n", vbCrLf)
                        Continue For
                    End If
                    Dim word = line.Split(" "c)(0).ToLowerInvariant()
                    Dim rest = line.Substring(word.Length).Trim()
                    Select Case word
                        Case "print"
                            s.Print(s.Expand(rest))
                        Case "return"
                            Return s.Expand(rest)
                        Case "call"
                            DoCall(rest)
                        Case "model"
                            Dim file = IO.Path.Combine(folder, rest)
                            StandIn.ScreenModel.Load(file, s.Window)
                        Case "service"
                            Service.Install(rest <> "not-activated", folder)
                        Case "searchhelp"
                            SearchHelp(Tokens(rest))
                        Case "windows"
                            ' windows: the session's window tree with what each window got
                            PrintWindows(s.Window, "")
                        Case "write"
                            ' write <file> <text>: as an outside program writes it (temp file, then rename)
                            Dim sp = s.Expand(rest).Split(New Char() {" "c}, 2)
                            Dim f = IO.Path.GetFullPath(sp(0))
                            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(f))
                            IO.File.WriteAllText(f & ".tmp", If(sp.Length > 1, sp(1), ""))
                            IO.File.Move(f & ".tmp", f)
                        Case "wait"
                            ' wait <file> [seconds]: until the file exists, then print it
                            Dim sp = s.Expand(rest).Split(" "c)
                            Dim f = sp(0)
                            Dim until = DateTime.Now.AddSeconds(If(sp.Length > 1, CDbl(sp(1)), 10))
                            Do Until IO.File.Exists(f) OrElse DateTime.Now > until
                                Threading.Thread.Sleep(50)
                            Loop
                            s.Print(If(IO.File.Exists(f), IO.File.ReadAllText(f), "?? no " & sp(0)))
                        Case "show"
                            Show(If(rest = "", 0, CDbl(rest)))
                        Case Else
                            s.Print("?? " & line)
                    End Select
                Next
                Return ""
            End Function

            ''' <summary>call dll class.method[:-,name] arg ...; prints "-> result" or "!! errormessage".</summary>
            Private Sub DoCall(rest As String)
                Dim parts = Tokens(rest)
                Dim dll = parts(0)
                Dim target = parts(1)
                Dim dot = target.IndexOf("."c)
                Dim args As New List(Of Object)
                For Each t In parts.Skip(2)
                    If t = "null" Then
                        args.Add(Nothing)
                    ElseIf t.StartsWith("[") AndAlso t.EndsWith("]") Then
                        args.Add(t.Substring(1, t.Length - 2).Split(","c).Select(Function(x) s.Expand(x.Trim().Trim(""""c))).ToArray())
                    ElseIf t = "@window" Then
                        args.Add(s.ControlWindowObject())
                    ElseIf t.StartsWith("table:") Then
                        Dim dt As New Data.DataTable
                        For Each c In t.Substring(6).Split(","c)
                            dt.Columns.Add(c)
                        Next
                        args.Add(dt)
                    Else
                        args.Add(s.Expand(If(t.StartsWith(""""), t.Substring(1, t.Length - 2).Replace("\n", vbLf).Replace("\""", """"), t)))
                    End If
                Next
                Dim r = s.Call(ResolveDll(dll), target.Substring(0, dot), target.Substring(dot + 1), args.ToArray())
                s.Variables("_result") = If(r Is Nothing, "", r.ToString())
                If s.LastError <> "" Then
                    s.Print("!! " & s.LastError)
                ElseIf r IsNot Nothing AndAlso Not TypeOf r Is String AndAlso TypeOf r Is IEnumerable Then
                    s.Print("-> " & String.Join(", ", CType(r, IEnumerable).Cast(Of Object)()))
                Else
                    s.Print("-> " & If(r Is Nothing, "", r.ToString()))
                End If
                For Each dt In args.OfType(Of Data.DataTable)()
                    For Each row As Data.DataRow In dt.Rows
                        s.Print("   " & String.Join(" | ", row.ItemArray))
                    Next
                Next
            End Sub

            ''' <summary>searchhelp NAME techname [selname=selvalue ...]: what a GuiXT script does with the
            ''' search help object: set its fields, handle ValueSelected, execute.</summary>
            Private Sub SearchHelp(parts As List(Of String))
                s.Call("ixrefen.dll", "guixt", "Version")
                Dim sh As New ixrefen.sapsearchhelp With {.searchhelp = parts(0), .techname = parts(1)}
                For i = 2 To parts.Count - 1
                    Dim kv = parts(i).Split("="c)
                    CallByName(sh, "selname" & (i - 1), CallType.Let, kv(0))
                    CallByName(sh, "selvalue" & (i - 1), CallType.Let, s.Expand(kv(1)))
                Next
                AddHandler sh.ValueSelected, Sub(x) s.Print("ValueSelected " & x.selectedvalue & ": " & x.name1 & "=" & x.value1 & ", " & x.name2 & "=" & x.value2)
                sh.execute()
                If sh.selectedvalue = "" Then s.Print("nothing selected")
            End Sub

            Private Sub PrintWindows(w As StandIn.Win, indent As String)
                s.Print(indent & w.Handle & " " & w.ClassName & " """ & w.Text & """ " & String.Join(", ", w.Log))
                For Each c In w.Children.ToList()
                    PrintWindows(c, indent & "  ")
                Next
            End Sub

            Private Function ResolveDll(dll As String) As String
                If dll.ToLowerInvariant() = "ixrefen.dll" Then Return dll
                For Each baseDir In {folder, AppDomain.CurrentDomain.BaseDirectory}
                    Dim p = IO.Path.GetFullPath(IO.Path.Combine(baseDir, dll))
                    If IO.File.Exists(p) Then Return p
                Next
                Return dll
            End Function

            Private Shared Function Tokens(text As String) As List(Of String)
                Return Regex.Matches(text, """(?:[^""\\]|\\.)*""|\S+").Cast(Of Match)().Select(Function(x) x.Value).ToList()
            End Function

            ''' <summary>Shows the session window with what is embedded in it, pumping events for the
            ''' given seconds (0: until it is closed).</summary>
            Private Sub Show(seconds As Double)
                Dim f = s.EnsureForm()
                f.Show()
                Dim until = DateTime.Now.AddSeconds(If(seconds > 0, seconds, 1.0E+7))
                Do While f.Visible AndAlso DateTime.Now < until
                    Windows.Forms.Application.DoEvents()
                    Threading.Thread.Sleep(20)
                Loop
            End Sub
        End Class
    End Class

End Namespace
