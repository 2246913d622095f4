' ClaudeBridge.vb
'
' Lock-free file based bridge allowing Claude Code (an external LLM agent
' running in WSL) to invoke ixrefen AITools library functions inside the same
' process as the user-facing chat. Lock-free - plain file IO.
'
' The bridge is independent of the regular ia.command / ia.started llm tool stream because
' they have different purposes. For example terminals can only be opened by the operator in the
' chat dialogue. 
'
' ----------------------------------------------------------------------------
' Usage
' ----------------------------------------------------------------------------
'
'   Dim Bridge As New ClaudeBridge
'   Bridge.Create(S10Config.IxreFenDir)
'   Bridge.Start()                             ' Bridge.Ready() returns "X" if it runs
'                                              
'   MsgBox(Bridge.SessionDir)                  ' e.g. \sessions\TAB_1234
'
'   Bridge.Stop()
'   Bridge.Dispose()
'
' ----------------------------------------------------------------------------
' File protocol
' ----------------------------------------------------------------------------
'
'   {Root}\sessions\{Session}\
'       bridge.ready              written when the bridge becomes available
'       commands.json             catalog for discovery
'       requests\*.json           inbound commands
'       responses\*.json          outbound replies (same base name as the request)
'       prompts\*.json            prompts from server to Claude WSL
'       requests\*.work           in-flight (do not read)
'
' ----------------------------------------------------------------------------
' Notes
' ----------------------------------------------------------------------------
'
' - The request {"Cmd": "ping"} replies with "pong", no thread switch and is used for health check.
' - FileSystemWatcher speeds up processing. Without it polling takes 1000 ms.
' - Commands are processed one at a time on the bridge worker thread. AITools is not re-entrant,
'   OpenAI and Anthropic roundtrips and S10System file access could be slow.
'
Imports System.IO
Imports System.Text
Imports System.Threading

Public Class ClaudeBridge
    Implements IDisposable

    ' ------------------------------------------------------------------------
    ' State
    ' ------------------------------------------------------------------------

    Private Const PollIntervalMs As Integer = 1000             ' poll interval ms

    ''' <summary>
    ''' Several watcher events before the worker wakes collapse into one wake-up. Each wake-up scans
    ''' the whole folder, so no request is missed.
    ''' </summary>
    Private ReadOnly _signal As New AutoResetEvent(False)     ' FileSystemWatcher wakes the worker
    Private ReadOnly _stopEvent As New ManualResetEvent(False)
    ''' <summary>
    ''' Lifts the serializer's default length limit so large results still serialize.
    ''' </summary>
    Private ReadOnly _json As New Web.Script.Serialization.JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}
    Private ReadOnly _utf8NoBom As New UTF8Encoding(False)

    Private _tools As AITools                              ' the hosted AITools instance
    Private _sessionName As String
    Private _rootDir, _sessionDir As String
    Private _requestDir, _responseDir As String
    Private _watcher As FileSystemWatcher
    Private _thread As Thread
    Private _disposed As Boolean
    Private _promptCounter As Integer = 0

    ' ------------------------------------------------------------------------
    ' Instance properties wrappers
    ' ------------------------------------------------------------------------

    ReadOnly Property SessionDir() As String
        Get
            Return _sessionDir
        End Get
    End Property

    ReadOnly Property SessionName() As String
        Get
            Return _sessionName
        End Get
    End Property

    ReadOnly Property Tools() As AITools
        Get
            Return _tools
        End Get
    End Property

    ReadOnly Property IsRunning() As Boolean
        Get
            Return _thread IsNot Nothing
        End Get
    End Property

    ' ------------------------------------------------------------------------
    ' Lifecycle
    ' ------------------------------------------------------------------------

    Sub Create(rootDir As String)
        ' Calling Create again while the worker runs has no effect. A null or empty root throws.
        If _thread IsNot Nothing Then Return
        If String.IsNullOrEmpty(rootDir) Then Throw New ArgumentNullException(NameOf(rootDir))
        _tools = New AITools()
        _rootDir = rootDir
        _sessionName = _tools.SessionName
        ' The session folder is {root}\sessions\{SessionName}.
        _sessionDir = Path.Combine(rootDir, "sessions", _sessionName)
        _requestDir = Path.Combine(_sessionDir, "requests")
        _responseDir = Path.Combine(_sessionDir, "responses")
    End Sub

    ' ------------------------------------------------------------------------
    ' DispatchCommand runs on the bridge worker thread.
    ' ------------------------------------------------------------------------
    Private Function DispatchCommand(req As ClaudeBridgeRequest) As Object
        If String.IsNullOrEmpty(req.Cmd) Then Throw New ArgumentException("Missing Cmd")
        If req.Cmd = "ping" Then Return "pong"
        Return _tools.Execute(req.Cmd, req.Args)
    End Function

    Sub WriteCommandCatalog(catalogJson As String)
        EnsureCreated()
        Directory.CreateDirectory(_sessionDir)
        WriteAtomic(Path.Combine(_sessionDir, "commands.json"), catalogJson)
    End Sub

    Sub Start()
        EnsureCreated()
        If _thread IsNot Nothing Then Return
        ' Cleared so that calling Start again after Stop does not end the worker at once.
        _stopEvent.Reset()
        Directory.CreateDirectory(_requestDir)
        Directory.CreateDirectory(_responseDir)

        Dim catalog As String = _tools.GetCatalog() ' get the commands available
        If Not String.IsNullOrEmpty(catalog) Then WriteCommandCatalog(catalog)

        Try
            _watcher = New FileSystemWatcher(_requestDir, "*.json") With {
                .NotifyFilter = NotifyFilters.FileName Or NotifyFilters.LastWrite}
            AddHandler _watcher.Created, Sub(s As Object, e As FileSystemEventArgs) _signal.Set()
            AddHandler _watcher.Renamed, Sub(s As Object, e As RenamedEventArgs) _signal.Set()
            ' Created and Renamed both wake the worker, covering clients that write a temp file
            ' and rename it to .json. Error also wakes it, so a full scan runs anyway.
            AddHandler _watcher.[Error], Sub(s As Object, e As ErrorEventArgs) _signal.Set()
            _watcher.EnableRaisingEvents = True
        Catch ex As Exception
            ' Without a watcher, requests are still found by the 1000 ms poll.
            Log("FileSystemWatcher unavailable, polling only: " & ex.Message)
            _watcher = Nothing
        End Try

        ' A background thread does not keep the process alive on exit.
        _thread = New Thread(AddressOf Run) With {.IsBackground = True, .Name = "ClaudeBridge " & _sessionName}
        _thread.Start()

        ' Write bridge.ready last so a bridge.ready watchdog observing the
        ' session dir sees a fully started bridge.
        WriteAtomic(Path.Combine(_sessionDir, "bridge.ready"),
          _json.Serialize(New Dictionary(Of String, Object) From {
            {"Session", _sessionName}, {"Pid", Process.GetCurrentProcess().Id}, {"Started", DateTime.Now.ToString("s")}}))
    End Sub

    Function Ready() As String
        If _thread Is Nothing Then Return "" Else Return "X"
    End Function

    Private Sub EnsureCreated()
        If String.IsNullOrEmpty(_sessionDir) Then Throw New InvalidOperationException("ClaudeBridge: Create must be called first")
    End Sub

    ' ------------------------------------------------------------------------
    ' Background worker and response processing.
    ' ------------------------------------------------------------------------
    Private Sub Run()
        ' The stop event must stay at index 0. WaitAny reports the lowest signaled index, so stop
        ' wins over a pending signal.
        Dim [handles]() As WaitHandle = {_stopEvent, _signal}
        Try
            ' Must run on the worker thread before any command. A failure is only logged and the
            ' loop still starts.
            _tools.AttachThread() ' the GuiXT session must be attached before any cmd.
        Catch ex As Exception
            Log("AttachThread: " & ex.ToString())
        End Try
        Do
            Try
                ' Runs before the first wait, so requests already queued at start are handled at
                ' once.
                ProcessPending() ' a request written during the scan sets the signal, so the next scan follows at once
            Catch ex As Exception
                Log("ProcessPending: " & ex.ToString())
            End Try
        Loop Until WaitHandle.WaitAny([handles], PollIntervalMs) = 0
    End Sub

    ' Claim every request.json, oldest first
    Private Sub ProcessPending()
        If Not Directory.Exists(_requestDir) Then Return
        Dim files As String() = Directory.GetFiles(_requestDir, "*.json")
        ' Ordinal order stands in for arrival order, so clients need sortable names such as
        ' zero-padded counters.
        Array.Sort(files, StringComparer.OrdinalIgnoreCase) ' sort alphabetic as time
        For Each f In files
            ' Stop is checked between files only. A command already running is not interrupted.
            If _stopEvent.WaitOne(0) Then Exit For ' exits on stop event 
            ProcessFile(f)
        Next
    End Sub

    ' ------------------------------------------------------------------------
    ' rename .json to .work .. write responses\{id}.json .. delete .work ..
    ' processing requested json to results responses .json.
    ' ------------------------------------------------------------------------
    Private Sub ProcessFile(requestPath As String)
        ' The response filename predictable in WSL
        Dim id As String = Path.GetFileNameWithoutExtension(requestPath)
        Dim workPath As String = Path.ChangeExtension(requestPath, ".work")
        Try
            ' Removes a leftover .work from an interrupted run, because Move fails when the target
            ' exists.
            If File.Exists(workPath) Then File.Delete(workPath)
            ' The rename claims the request, and .work no longer matches *.json. If the file is
            ' locked or still being written, it is skipped and retried on the next scan.
            File.Move(requestPath, workPath)
        Catch ex As IOException
            Return
        Catch ex As UnauthorizedAccessException
            Return
        End Try

        Dim XT As guixt = Nothing
        Dim resp As New ClaudeBridgeResponse With {.Id = id}
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Try
            Dim Content As String = File.ReadAllText(workPath, Encoding.UTF8)
            Dim req As ClaudeBridgeRequest = _json.Deserialize(Of ClaudeBridgeRequest)(Content)
            If req Is Nothing Then Throw New InvalidDataException("Empty request")
            If String.IsNullOrEmpty(req.Id) Then req.Id = id
            ' The response file is still named after the request file name. Only the Id field
            ' carries req.Id.
            resp.Id = req.Id

            If req.Trace OrElse IO.File.Exists(SessionDir & "\trace.on") Then
                ' Characters not allowed in file names become "_", e.g. "a:b" gives "a_b". A
                ' missing Cmd gives "".
                Dim cmdName As String = String.Join("_", If(req.Cmd, "").Split(Path.GetInvalidFileNameChars()))
                resp.TraceFile = _rootDir & "\traces\" & SessionName & "." & DateTime.Now.ToString("yyyyMMdd_HHmmss_fff", Globalization.CultureInfo.InvariantCulture) & "." & cmdName & ".log"
                IO.Directory.CreateDirectory(_rootDir & "\traces\")
                IO.File.WriteAllText(resp.TraceFile, " Tool Request: " & Content & vbCrLf)
                XT = New guixt
                XT.LogFileTools(resp.TraceFile)
            End If

            resp.Result = DispatchCommand(req)
            resp.Ok = True
        Catch ex As Exception
            resp.Ok = False
            resp.Error = ex.GetType().Name & ": " & ex.Message
        End Try

        ' Covers reading, parsing, trace setup and the command, but not writing the trace result
        ' or the response.
        resp.DurationMs = sw.ElapsedMilliseconds

        ' In VB, Nothing equals String.Empty, so untraced requests skip this block.
        If resp.TraceFile <> String.Empty Then
            Try
                If XT IsNot Nothing Then XT.LogFileTools("")
                Dim ResultMsg As String
                If resp.Ok Then
                    Dim li = TryCast(resp.Result, System.Collections.IList)
                    ' Example: a 3-element IList gives " Tool Result: Ok, 3 rows".
                    ResultMsg = " Tool Result: Ok" & If(li IsNot Nothing, ", " & li.Count & " rows", "")
                Else
                    ResultMsg = " Tool Error: " & resp.Error
                End If
                IO.File.AppendAllText(resp.TraceFile, vbCrLf & ResultMsg & ", " & resp.DurationMs & " ms" & vbCrLf)
            Catch ex As Exception
                Log("Trace " & id & ": " & ex.ToString())
            End Try
        End If

        Try
            WriteAtomic(Path.Combine(_responseDir, id & ".json"), _json.Serialize(resp))
        Catch ex As Exception
            Log("Write response " & id & ": " & ex.ToString())
        End Try

        ' The .work file is deleted only after the response attempt, so it marks a request in
        ' flight.
        TryDelete(workPath)
    End Sub

    ' Submit a prompt to the local LLM agent running in WSL. 
    Public Function SubmitPrompt(text As String, Optional context As Dictionary(Of String, Object) = Nothing) As String
        EnsureCreated()
        ' Interlocked because any thread may submit. Ids run T0001, T0002 and so on for this
        ' instance.
        Dim counter = Interlocked.Increment(_promptCounter)
        Dim id As String = "T" & counter.ToString("0000")
        Dim promptsDir As String = Path.Combine(_sessionDir, "prompts")
        Directory.CreateDirectory(promptsDir)
        Dim prompt As New Dictionary(Of String, Object) From {
        {"Id", id},
        {"Created", DateTime.Now.ToString("s")},
        {"Text", text},
        {"Context", If(context, New Dictionary(Of String, Object))}}
        WriteAtomic(Path.Combine(promptsDir, id & ".json"), _json.Serialize(prompt))
        Return id
    End Function

    ' ------------------------------------------------------------------------
    ' File helpers
    ' ------------------------------------------------------------------------
    Private Sub WriteAtomic(target As String, content As String)
        ' Readers never see a half-written file, because the target appears only through the final
        ' move.
        Dim tmp As String = target & ".tmp"
        File.WriteAllText(tmp, content, _utf8NoBom)
        ' On .NET Framework, File.Move fails if the target exists, so it is deleted first. For a
        ' moment the target is missing.
        If File.Exists(target) Then File.Delete(target)
        File.Move(tmp, target)
    End Sub

    Private Shared Sub TryDelete(p As String)
        Try
            If File.Exists(p) Then File.Delete(p)
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Sub Log(msg As String)
        Trace.WriteLine("[ClaudeBridge] " & msg)
    End Sub

    ' ------------------------------------------------------------------------
    ' Shutdown
    ' ------------------------------------------------------------------------

    Sub [Stop]()
        If _thread Is Nothing Then Return
        _stopEvent.Set()
        If _watcher IsNot Nothing Then
            _watcher.EnableRaisingEvents = False
            _watcher.Dispose()
            _watcher = Nothing
        End If
        ' After a timeout the reference is dropped anyway, while the command may still be running.
        If Not _thread.Join(5000) Then Log("Worker did not stop within 5 s (command still running)")
        _thread = Nothing
        ' Remove the session dir so the WSL side immediately notices this external tool is gone.
        ' The GC, close handles and running code in the thread might slows down delete
        For i = 1 To 5
            Try
                If Directory.Exists(_sessionDir) Then Directory.Delete(_sessionDir, True)
                Exit For
            Catch ex As Exception
                If i = 5 Then Log("Could not delete " & _sessionDir & ": " & ex.Message)
                Thread.Sleep(200)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
        ' The worker must be stopped before the wait handles it uses are disposed. A worker still
        ' running its command after Stop's timeout keeps them.
        Dim worker As Thread = _thread
        [Stop]()
        If worker IsNot Nothing AndAlso worker.IsAlive Then Return
        _signal.Dispose()
        _stopEvent.Dispose()
    End Sub

End Class
