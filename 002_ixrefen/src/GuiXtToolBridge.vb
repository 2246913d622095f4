Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Runtime.ExceptionServices
Imports System.Text.RegularExpressions
Imports System.Threading
Imports SAPFEWSELib

''' <summary>
''' Bridges the GuiXT transaction catalogue into the AI Assist tool chain.
''' *
''' *  Every transaction is its own tool: <see cref="Sync"/> registers one
''' *  <see cref="ToolChain"/> entry per transaction (<c>ZREP</c>, <c>ZCRYSTAL</c>, ...).
''' *  The LLM picks the transaction by picking the tool, fills the transaction's
''' *  own parameters, and gets the outcome back as the tool result.
''' *
''' *  The parameter schema of every tool is lifted straight out of the GuiXT
''' *  catalogue (_aitools.GetCatalog).
''' *  For the many transactions the catalogue describes only by name, a single
''' *  dummy parameter is declared instead (see <see cref="DummyParam"/>): Amazon
''' *  Bedrock requires every tool to take an object schema, so a catalogue
''' *  transaction with no real parameters is exposed with one inert parameter that
''' *  is ignored when the tool runs.
''' *
''' *  IMPORTANT - execution is funnelled through ONE dedicated worker thread
''' *  (_worker).  The tools drive a live SAP GUI COM session, and a COM
''' *  session is bound to a thread apartment.  The AI loop can run on any thread,
''' *  so it must not touch _aitools directly; it instead enqueues calls which the
''' *  _worker thread executes serially.  The worker thread calls AttachThread()
''' *  once so that COM objects it creates live in its own apartment.
''' </summary>
Public Class GuiXtToolBridge
    Implements IDisposable

    '*  Hard cap on the returned text so one huge screen read cannot blow the
    '*  context (NOTE: this applies to every tool that returns data).
    Private Const MaxResultChars As Integer = 12000

    '*  Placeholder parameter injected for a GuiXT transaction declared with no
    '*  usable catalogue schema - Amazon Bedrock requires every tool to carry an
    '*  object schema, so a bare transaction is exposed with this one inert
    '*  parameter, which is ignored when the tool executes.
    Private Const DummyParam As String = "note"

    '// NOTE: safety timeout - bound how long a worker call waits for the SAP GUI
    '// session; a stuck worker thread must never hang the AI loop indefinitely.
    Private Shared ReadOnly ToolTimeout As TimeSpan = TimeSpan.FromMinutes(5)

    '*  A unit of work handed from the caller's thread to the _worker thread.
    '*  The caller blocks on <c>Done</c> (up to <see cref="ToolTimeout"/>) and then
    '*  reads either <c>Result</c> or rethrows <c>Failure</c>.
    Private Class Work
        Public Cmd As String
        Public Args As Dictionary(Of String, Object)
        Public ReadOnly Done As New ManualResetEventSlim(False)
        Public Result As String
        Public Failure As Exception
    End Class

    Private _aitools As AITools

    '*  Catalogue text of the last sync; a changed catalogue triggers a rebuild.
    Private _lastCatalog As String = Nothing

    ''' <summary>
    ''' Needed as well as _lastCatalog, because a first catalogue of Nothing would otherwise match
    ''' the initial value and skip the first build.
    ''' </summary>
    Private _synced As Boolean

    '*  Model names of the transaction tools currently registered.
    Private ReadOnly _registered As New List(Of String)()

    '*  Transactions exposed with the dummy note parameter.
    Private ReadOnly _dummyTools As New HashSet(Of String)(StringComparer.Ordinal)

    '*  All SAP GUI work is executed on a single dedicated thread. Work is
    '*  queued here in FIFO order and the worker services it one item at a time.
    Private ReadOnly _queue As New BlockingCollection(Of Work)

    '*  The dedicated worker thread. Null until the first tool call ever made.
    '*  Lazy creation means a caller that never runs a tool never pays the cost.
    Private _worker As Thread

    Private _disposed As Boolean

    ''' <summary>
    ''' Thread-safe snapshot of the names of the transaction tools currently
    ''' registered with the tool chain. Empty until the first successful
    ''' <see cref="Sync"/>.
    ''' </summary>
    Public ReadOnly Property RegisteredNames As IReadOnlyList(Of String)
        Get
            ' The same lock also guards _dummyTools; callers get a copy, so later syncs never
            ' change a list already returned.
            SyncLock _registered
                Return _registered.ToArray()
            End SyncLock
        End Get
    End Property


    ''' <summary>
    ''' Rebuild the transaction tools from the GuiXT catalogue inside
    ''' <paramref name="chain"/>.  Safe to call repeatedly; it
    ''' returns the number of transaction tools currently registered.
    ''' </summary>
    Public Function Sync(chain As ToolChain) As Integer
        If _disposed Then Throw New ObjectDisposedException("GuiXtToolBridge")
        '*  Create _aitools on first use and reload its catalogue.
        If _aitools Is Nothing Then _aitools = New AITools()
        _aitools.LoadTools()
        '*  Unchanged catalogue: keep the tools already registered.
        Dim catalog As String = _aitools.GetCatalog()
        ' The shortcut applies only after a completed build, so the first call always registers
        ' tools, even for an empty catalogue.
        If _synced AndAlso String.Equals(catalog, _lastCatalog, StringComparison.Ordinal) Then
            SyncLock _registered
                Return _registered.Count
            End SyncLock
        End If
        ' Parsing happens before anything is removed: if it throws, the old tools stay registered
        ' and _lastCatalog is unchanged, so the next call parses again.
        Dim tools As List(Of CatalogTool) = ParseCatalog(catalog)
        SyncLock _registered
            '*  Remove old transaction tools only after parsing succeeded.
            For Each name As String In _registered
                chain.Remove(name)
            Next
            _registered.Clear()
            _dummyTools.Clear()
            '*  Register one ToolChain entry per catalogue transaction.
            For Each t As CatalogTool In tools
                '*  Copy to the (closure) variable
                Dim original As String = t.OriginalName
                Dim bound As Func(Of Dictionary(Of String, Object), String) _
                    = Function(args) Invoke(original, args)
                '*  Register the tool with the chain.
                chain.Register(t.ModelName, t.Description, t.Parameters, bound)
                ' Recorded by model name because the next sync removes tools from the chain by
                ' that name.
                _registered.Add(t.ModelName)
                If t.HasDummy Then
                    ' Keyed by original name because Invoke only receives the original name.
                    _dummyTools.Add(original)
                End If
            Next
        End SyncLock
        _lastCatalog = catalog
        _synced = True
        Return tools.Count
    End Function

    ''' <summary>
    ''' Build the tool list from the GuiXT catalogue: each well-formed entry of
    ''' the catalogue's <c>tools</c> array.
    ''' </summary>
    Private Shared Function ParseCatalog(catalog As String) As List(Of CatalogTool)
        Dim tools As New List(Of CatalogTool)()
        ' An empty catalogue yields no tools, so the sync unregisters every earlier transaction
        ' tool.
        If String.IsNullOrWhiteSpace(catalog) Then Return tools
        Dim root As Dictionary(Of String, Object) = Json.AsObject(Json.Parse(catalog))
        If root Is Nothing Then Throw New GatewayException("The GuiXT tool catalog (_aitools) is not a JSON object.")
        Dim catalogTools As IList = Json.List(root, "tools")
        If catalogTools Is Nothing Then Return tools
        Dim names As New HashSet(Of String)(StringComparer.Ordinal)
        For Each item As Object In catalogTools
            ' A non-object entry becomes Nothing, Str returns Nothing for it, and the entry is
            ' skipped below.
            Dim entry As Dictionary(Of String, Object) = Json.AsObject(item)
            Dim original As String = Json.Str(entry, "name")
            If String.IsNullOrEmpty(original) Then Continue For
            '*  Sanitise to API charset to [a-zA-Z0-9_-], max 64 chars, unique.
            Dim modelName As String = Regex.Replace(original, "[^a-zA-Z0-9_-]", "_")
            If modelName.Length > 64 Then modelName = modelName.Substring(0, 64)
            Dim candidate As String = modelName
            Dim suffix As Integer = 2
            ' Names are compared case-sensitively. "Z.REP" and "Z REP" both map to "Z_REP", so the
            ' second becomes "Z_REP_2", then "_3". Cutting to 60 keeps the name within 64
            ' characters while the suffix has at most three digits.
            While Not names.Add(candidate)
                candidate = modelName.Substring(0, Math.Min(modelName.Length, 60)) _
                            & "_" & suffix
                suffix += 1
            End While
            Dim schema As Dictionary(Of String, Object) = Nothing
            If entry.ContainsKey("input_schema") Then _
                schema = Json.AsObject(entry("input_schema"))
            Dim properties As Dictionary(Of String, Object) = Nothing
            If schema IsNot Nothing AndAlso schema.ContainsKey("properties") Then _
                properties = Json.AsObject(schema("properties"))
            If properties Is Nothing Then properties = New Dictionary(Of String, Object)()
            Dim hasDummy As Boolean = False
            ' An explicit but empty properties object also gets the dummy.
            If properties.Count = 0 Then
                '*  No real catalogue parameters: the tool takes a single dummy
                '*  parameter to satisfy the Bedrock requirement.
                properties = New Dictionary(Of String, Object) From {
                    {DummyParam, New Dictionary(Of String, Object) From {
                        {"type", "string"},
                        {"description", "Optional, leave empty."}}}}
                hasDummy = True
            End If
            '*  The ToolChain parameter schema: a plain type-with-properties object.
            Dim parameters As New Dictionary(Of String, Object) From {
                {"type", "object"},
                {"properties", properties}}
            Dim required As IList = If(schema IsNot Nothing, Json.List(schema, "required"), Nothing)
            If required IsNot Nothing AndAlso required.Count > 0 Then _
                parameters("required") = required
            Dim description As String = Json.Str(entry, "description")
            tools.Add(New CatalogTool() With {
                .OriginalName = original,
                .ModelName = candidate,
                .Description = If(String.IsNullOrWhiteSpace(description), _
                    "SAP process " & original, description),
                .Parameters = parameters,
                .HasDummy = hasDummy})
        Next
        Return tools
    End Function

    ''' <summary>
    ''' Executes SAP process <paramref name="originalName"/> with <paramref name="args"/> and returns its result as text.
    ''' </summary>
    Private Function Invoke(originalName As String, args As Dictionary(Of String, Object)) As String
        If _disposed Then Throw New ObjectDisposedException("GuiXtToolBridge")
        '*  Was this transaction exposed with the dummy parameter?
        Dim hasDummy As Boolean
        SyncLock _registered
            hasDummy = _dummyTools.Contains(originalName)
        End SyncLock
        '*  Drop the place-holder param so only the SAP process parameters go through
        Dim realArgs As New Dictionary(Of String, Object)()
        If args IsNot Nothing Then
            For Each kv As KeyValuePair(Of String, Object) In args
                ' Stripped only for dummy tools, so a real catalogue parameter named "note" still
                ' passes through.
                If hasDummy AndAlso kv.Key = DummyParam Then Continue For
                realArgs(kv.Key) = kv.Value
            Next
        End If
        EnsureWorker()
        Dim w As New Work() With {.Cmd = originalName, .Args = realArgs}
        _queue.Add(w)
        ' The wait includes time spent queued behind earlier calls. On timeout the work is not
        ' withdrawn: the worker still runs it later and its result is discarded.
        If Not w.Done.Wait(ToolTimeout) Then
            Throw New TimeoutException("The SAP process '" & originalName & "' did not finish within " & CInt(ToolTimeout.TotalMinutes) & " minutes.")
        End If
        ' ExceptionDispatchInfo keeps the worker's stack trace when the exception is rethrown on
        ' the caller's thread.
        If w.Failure IsNot Nothing Then ExceptionDispatchInfo.Capture(w.Failure).Throw()
        Return w.Result
    End Function

    Private Sub EnsureWorker()
        ' Locking makes concurrent first calls start only one worker.
        SyncLock _queue
            If _worker IsNot Nothing Then Return
            ' A background thread does not keep the process alive on exit.
            _worker = New Thread(AddressOf WorkerLoop) With {
                .IsBackground = True,
                .Name = "GuiXtToolBridge"
            }
            _worker.Start()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Worker thread body: runs the queued tool calls one at a time, in order.
    ''' </summary>
    Private Sub WorkerLoop()
        '*   Attach the worker thread before the first call; a failure is only traced.
        Try
            ' _aitools is already set here, because Invoke is reachable only through tools that
            ' Sync registered after creating it.
            _aitools.AttachThread()
        Catch ex As Exception
            Trace.WriteLine("[GuiXtToolBridge] AttachThread: " & ex.ToString())
        End Try

        ' Blocks until work arrives, and ends once CompleteAdding was called and the queue is
        ' empty.
        For Each w As Work In _queue.GetConsumingEnumerable()
            Try
                w.Result = ToText(_aitools.Execute(w.Cmd, w.Args))
            Catch ex As Exception
                ' Storing the failure keeps the loop alive, so one failing transaction does not
                ' stop later calls.
                w.Failure = ex
            End Try
            ' Set only after Result or Failure is written, so the woken caller reads a finished
            ' value.
            w.Done.Set()
        Next
    End Sub

    ''' <summary>
    ''' Render a json result as text for the model, and cap its length.
    ''' </summary>
    Private Shared Function ToText(result As Object) As String
        Dim text As String
        If result Is Nothing Then
            text = ""
        ElseIf TypeOf result Is String Then
            text = CStr(result)
        Else
            text = Json.Serialize(result)
        End If
        ' The model always receives non-empty text.
        If String.IsNullOrWhiteSpace(text) Then text = "(the process returned no data)"
        ' A 20,000-character result keeps its first 12,000 characters plus a newline and the
        ' marker, so the final text is slightly longer than the cap.
        If text.Length > MaxResultChars Then _
            text = text.Substring(0, MaxResultChars) & vbLf & _
                   "[result cut off after " & MaxResultChars & " characters]"
        Return text
    End Function

    ''' <summary>
    ''' Stops the worker thread and releases the queue.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        ' Set first so that later Sync and Invoke calls throw immediately.
        _disposed = True
        '*  Let queued work drain, then stop the worker. Do NOT block a long time.
        _queue.CompleteAdding()
        ' Waits at most 2 seconds; a worker still busy after that does not block process exit,
        ' since it is a background thread, and keeps the queue it still reads.
        If _worker Is Nothing OrElse _worker.Join(2000) Then _queue.Dispose()
    End Sub

    '*  One discovered GuiXT transaction ready to be registered as an LLM tool.
    Private Class CatalogTool
        Public OriginalName As String
        Public ModelName As String
        Public Description As String
        Public Parameters As Dictionary(Of String, Object)
        Public HasDummy As Boolean
    End Class

End Class
