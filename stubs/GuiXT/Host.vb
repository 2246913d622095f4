' Stand-in for GuiXT, the host program that loads ixrefen.dll into SAP GUI. It answers the 21
' guixtinter_* exports of guixt.dll per session window (variables, long texts, host scripts, log,
' controls, embedded forms) and calls ixrefen through guixt._InternalCBN exactly as GuiXT does.
Imports System.Text

Namespace GuiXTHost

    Public Class Session
        Private Shared ReadOnly sessions As New Dictionary(Of Integer, Session)
        Private Shared ReadOnly cbn As New ixrefen.guixt()

        Public ReadOnly Window As StandIn.Win
        Public ReadOnly Variables As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Texts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Inputs As New List(Of String)
        Public ReadOnly LogLines As New List(Of String)
        Public ReadOnly EventHandlers As New List(Of Object())
        Public ScriptFolder As String
        Public Password As String = ""
        Public LogFile As String = ""
        Public RetryStatus As Boolean
        Public NoInputscriptProcessing As Boolean
        Public DoEventsCount As Integer
        ''' <summary>In service mode: a script is still running (command 8 answers -1).</summary>
        Public Busy As Boolean
        Public LastError As String = ""
        Public Form As Windows.Forms.Form


        Public ReadOnly Property Hwnd As Integer
            Get
                Return Window.Handle
            End Get
        End Property

        Private Sub New(scriptFolder As String)
            Me.ScriptFolder = If(scriptFolder, Environment.CurrentDirectory)
            Window = StandIn.Windows.Create("SAP_FRONTEND_SESSION", "SAP Easy Access", control:=Me)
        End Sub

        Public Shared Function Create(Optional scriptFolder As String = Nothing) As Session
            Exports.Bind()
            Dim s As New Session(scriptFolder)
            SyncLock sessions
                sessions(s.Hwnd) = s
            End SyncLock
            Return s
        End Function

        Public Shared Function FromHwnd(hwnd As Integer) As Session
            SyncLock sessions
                Dim s As Session = Nothing
                sessions.TryGetValue(hwnd, s)
                Return s
            End SyncLock
        End Function

        ''' <summary>Calls dllPath.className.method through _InternalCBN, as a GuiXT script does.</summary>
        Public Function [Call](dllPath As String, className As String, methodPlus As String, ParamArray args() As Object) As Object
            Dim p(11) As Object
            For i = 0 To Math.Min(args.Length, 12) - 1
                p(i) = args(i)
            Next
            Dim err As String = ""
            Dim r As Object = cbn._InternalCBN(methodPlus, className, dllPath, args.Length, err, Hwnd, p(0), p(1), p(2), p(3), p(4), p(5), p(6), p(7), p(8), p(9), p(10), p(11))
            LastError = If(err, "")
            Return r
        End Function

        ''' <summary>Sets V[name]; "prefix*" with an empty value clears every variable of that prefix.</summary>
        Public Sub SetVariable(name As String, value As String)
            If name.EndsWith("*") AndAlso value = "" Then
                For Each k In Variables.Keys.Where(Function(x) x.StartsWith(name.TrimEnd("*"c), StringComparison.OrdinalIgnoreCase)).ToList()
                    Variables.Remove(k)
                Next
            Else
                Variables(name) = value
            End If
        End Sub

        Public Function Info(infotype As Integer) As String
            Select Case infotype
                Case 0 : Return "X"
                Case 1 : Return If(Environment.GetEnvironmentVariable("ODATA_SERVER"), "http://127.0.0.1:4004")
                Case 2 : Return If(Password = "", "", Exports.Crypt(Password, "guixtinter_info", True))
                Case 3
                    Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "guixtcache")
                    IO.Directory.CreateDirectory(folder)
                    Return folder
            End Select
            Return ""
        End Function

        ''' <summary>Expands &amp;V[name] and &amp;T[name] as GuiXT does in a value.</summary>
        Public Function Expand(content As String) As String
            If content Is Nothing Then Return ""
            Return RegularExpressions.Regex.Replace(content, "&([VT])\[([^\]]*)\]",
                Function(m)
                    Dim d = If(m.Groups(1).Value = "V", Variables, Texts)
                    Dim v As String = Nothing
                    Return If(d.TryGetValue(m.Groups(2).Value, v), v, "")
                End Function)
        End Function

        Public Function FilePath(path As String) As String
            If String.IsNullOrEmpty(path) Then Return ScriptFolder
            path = path.Replace("\"c, "/"c)
            Return If(IO.Path.IsPathRooted(path), path, IO.Path.Combine(ScriptFolder, path))
        End Function

        ''' <summary>Records the input string and runs the host script that process=NAME names.</summary>
        Public Function Input(inputString As String) As Boolean
            Inputs.Add(inputString)
            Dim m = RegularExpressions.Regex.Match(inputString, "process=([^,]+)", RegularExpressions.RegexOptions.IgnoreCase)
            If m.Success Then RunScript(FilePath(m.Groups(1).Value.Trim()))
            Return True
        End Function

        ''' <summary>Runs the host script function funcName (file funcName.txt) with V[_par1..n] set;
        ''' returns its return value and hands back the parameters it changed.</summary>
        Public Function Process(funcName As String, parameters As String()) As String
            For i = 0 To parameters.Length - 1
                Variables("_par" & (i + 1)) = parameters(i)
            Next
            Dim file = FilePath(If(funcName.EndsWith(".txt"), funcName, funcName & ".txt"))
            If Not IO.File.Exists(file) Then Return If(funcName.ToLowerInvariant() = "searchhelp", SearchHelp(parameters), "")
            Dim result = RunScript(file)
            For i = 0 To parameters.Length - 1
                parameters(i) = Variables("_par" & (i + 1))
            Next
            Return result
        End Function

        ''' <summary>The SAP search help: rows from the long text "searchhelp.NAME" (first line the
        ''' column names, then one row a line, ";" between values), filtered by the selection pairs
        ''' (* as wildcard). The person's pick is row V[_searchhelp_pick] (default 1) of what is left.
        ''' Returns the techname (else fieldname, else first) column and writes the row's pairs back.</summary>
        Public Function SearchHelp(p As String()) As String
            Dim text As String = Nothing
            If Not Texts.TryGetValue("searchhelp." & p(0), text) Then Return ""
            Dim lines = text.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.TrimEnd(vbCr(0)).Split(";"c)).ToList()
            Dim cols = lines(0).Select(Function(c) c.Trim()).ToList()
            Dim rows = lines.Skip(1).Where(Function(r)
                                               For i = 4 To p.Length - 2 Step 2
                                                   Dim c = cols.IndexOf(If(p(i), ""))
                                                   If c >= 0 AndAlso p(i + 1) <> "" AndAlso Not (r(c).Trim() Like p(i + 1).Replace("?", "[?]").Replace("#", "[#]")) Then Return False
                                               Next
                                               Return True
                                           End Function).ToList()
            Dim pick As String = Nothing
            Variables.TryGetValue("_searchhelp_pick", pick)
            Dim n = If(String.IsNullOrEmpty(pick), 1, CInt(pick))
            If n < 1 OrElse n > rows.Count Then Return ""
            Dim row = rows(n - 1)
            For i = 0 To 11
                p(4 + 2 * i) = If(i < cols.Count, cols(i), "")
                p(5 + 2 * i) = If(i < cols.Count, row(i).Trim(), "")
            Next
            Dim key = {p(1), p(2), cols(0)}.FirstOrDefault(Function(k) Not String.IsNullOrEmpty(k) AndAlso cols.Contains(k))
            Return row(cols.IndexOf(key)).Trim()
        End Function

        Public Sub WriteLog(msg As String)
            LogLines.Add(msg)
            If LogFile <> "" Then IO.File.AppendAllText(LogFile, msg & vbLf)
        End Sub

        Public Sub Print(line As String)
            Console.WriteLine(line)
        End Sub

        ''' <summary>The window of a GuiXT control area, as GuiXT hands it to a script (embed(w)).</summary>
        Public Function ControlWindowObject() As Object
            Return New OleWindow(Me)
        End Function

        Public Function EnsureForm() As Windows.Forms.Form
            If Form Is Nothing Then
                Form = New Windows.Forms.Form With {.Text = Window.Text, .Width = 1200, .Height = 800}
                Dim h = Form.Handle
            End If
            Return Form
        End Function

        Public Function RunScript(path As String) As String
            Return New Runner.Script(Me, IO.Path.GetDirectoryName(IO.Path.GetFullPath(path))).Run(IO.File.ReadAllLines(path))
        End Function
    End Class

    ''' <summary>The GuiXT control object that exposes its window through IOleWindow.</summary>
    Public Class OleWindow
        Implements ixrefen.guixt.IOleWindow
        Private ReadOnly s As Session
        Public Sub New(s As Session)
            Me.s = s
        End Sub
        Public Sub GetWindow(ByRef phwnd As IntPtr) Implements ixrefen.guixt.IOleWindow.GetWindow
            phwnd = s.EnsureForm().Handle
        End Sub
    End Class

End Namespace
