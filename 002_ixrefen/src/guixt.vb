' Lets script callers reach .NET class libraries and a GUI session. _InternalCBN records the
' caller's session window per managed thread, binds the native guixt.dll exports once through
' EnsureBound, then invokes a reflected public instance method on one cached object per library,
' class and session. Host wrappers pass that thread's session handle, with BSTR, VARIANT or
' IDispatch arguments, to the bound delegates. After Logon obtains a service window, the variable
' and text calls switch to NUL-separated WM_COPYDATA commands sent by S10Msg, with replies coming
' back as atoms or temp files. The remaining helpers send keys, mouse clicks and window messages
' directly.
Imports System.Runtime.InteropServices
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' ComClass exposes the class to COM under the three GUIDs below. Changing any of them makes
''' existing COM registrations and late-bound clients stop finding the class or its interfaces.
''' </summary>
<ComClass(guixt.ClassId, guixt.InterfaceId, guixt.EventsId)>
Public Class guixt
    Implements IDisposable

#Region "COM GUIDs"
    Public Const ClassId As String = "fcd9181a-8d70-4d82-8859-4596cb2d98fe"
    Public Const InterfaceId As String = "00e86753-a82d-4440-ace1-253481903139"
    Public Const EventsId As String = "c13ee71d-44f1-4229-89d0-66f5703aeea9"
#End Region

    ''' <summary>
    ''' Sequential layout, with UIntPtr for each size field, gives the structure the same shape as
    ''' the native memory counters in both 32- and 64-bit processes. cb must be set to
    ''' Marshal.SizeOf of the structure before the call, as PrivateBytes does.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure PROCESS_MEMORY_COUNTERS_EX
        Public cb As UInteger
        Public PageFaultCount As UInteger
        Public PeakWorkingSetSize As UIntPtr
        Public WorkingSetSize As UIntPtr
        Public QuotaPeakPagedPoolUsage As UIntPtr
        Public QuotaPagedPoolUsage As UIntPtr
        Public QuotaPeakNonPagedPoolUsage As UIntPtr
        Public QuotaNonPagedPoolUsage As UIntPtr
        Public PagefileUsage As UIntPtr
        Public PeakPagefileUsage As UIntPtr
        Public PrivateUsage As UIntPtr
    End Structure

    ''' <summary>
    ''' K32GetProcessMemoryInfo is the kernel32 export of the process memory query. cb tells it how
    ''' much of the passed structure it may fill.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="K32GetProcessMemoryInfo")>
    Private Shared Function GetProcessMemoryInfo(ByVal hProcess As IntPtr, ByRef counters As PROCESS_MEMORY_COUNTERS_EX, ByVal cb As UInteger) As Boolean

    End Function

    ''' <summary>
    ''' A single session wrapper is shared by the whole process. GuiSession creates it lazily, and
    ''' every successful _InternalCBN call releases it with PrivFree, so a wrapper obtained during
    ''' one call must not be kept for the next.
    ''' </summary>
    Private Shared privGuiSession As sapguisession

    ''' <summary>
    ''' FindWindowEx searches only the direct children of parentHandle, starting after childAfter.
    ''' WindowSendKeys uses it for the {CLASS=...} token.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="FindWindowEx", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function FindWindowEx(parentHandle As IntPtr, childAfter As IntPtr, lclassName As String, windowTitle As String) As IntPtr
    End Function

    ''' <summary>
    ''' With CharSet.Auto the class and title are marshaled as Unicode on current Windows. Passing
    ''' Nothing for either of them matches any value.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="FindWindow", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function FindWindow(<[In], MarshalAs(UnmanagedType.LPTStr)> lpclassName As String, <[In], MarshalAs(UnmanagedType.LPTStr)> lpWindowName As String) As IntPtr
    End Function

    ''' <summary>
    ''' wParam and lParam are UInt32, so a value above the Int32 range, such as state_up, passes
    ''' without sign conversion. PostMessage queues the message and returns at once.
    ''' </summary>
    Friend Declare Function PostMessage Lib "user32.dll" Alias "PostMessageA" (hwnd As IntPtr, wMsg As Integer, wParam As UInt32, lParam As UInt32) As Integer

    ''' <summary>
    ''' SendMessage waits until the target window has processed the message and returns that
    ''' window's result, which S10Msg and Logon use as the service reply.
    ''' </summary>
    Friend Declare Function SendMessage Lib "user32.dll" Alias "SendMessageA" (hwnd As IntPtr, wMsg As Integer, wParam As UInt32, lParam As UInt32) As Integer
    ''' <summary>
    ''' The ByRef RECT and COPYDATASTRUCT overloads pass the structure's address as lParam. For
    ''' WM_COPYDATA the receiver may read the data only while SendMessage is running, which is why
    ''' callers free lpData right after it returns.
    ''' </summary>
    Friend Declare Function SendMessage Lib "user32.dll" Alias "SendMessageA" (hwnd As IntPtr, wMsg As Integer, wParam As UInt32, ByRef r As RECT) As Integer
    Friend Declare Function SendMessage Lib "user32.dll" Alias "SendMessageA" (hwnd As IntPtr, wMsg As Integer, wParam As UInt32, ByRef r As COPYDATASTRUCT) As Integer

    ''' <summary>
    ''' GetWindow with GW_CHILD and GW_HWNDNEXT drives the depth-first walk in
    ''' SearchChildWindowByClassname.
    ''' </summary>
    Friend Declare Function GetWindow Lib "user32.dll" (hwnd As IntPtr, wCmd As Integer) As IntPtr
    Friend Declare Function GetParent Lib "user32.dll" (hwnd As IntPtr) As IntPtr
    ''' <summary>
    ''' The ANSI GetClassName and GetWindowText fill a caller-supplied buffer and return the number
    ''' of characters written, or 0 on failure.
    ''' </summary>
    Friend Declare Function GetClassName Lib "user32.dll" Alias "GetClassNameA" (hwnd As IntPtr, className As String, nMaxCount As Integer) As Integer
    Friend Declare Function IsWindow Lib "user32.dll" (hwnd As IntPtr) As Boolean
    Friend Declare Function IsWindowVisible Lib "user32.dll" (hwnd As IntPtr) As Boolean
    Friend Declare Function IsWindowEnabled Lib "user32.dll" (hwnd As IntPtr) As Boolean
    Friend Declare Function SetForegroundWindow Lib "user32.dll" (hWnd As IntPtr) As Integer
    Friend Declare Function BringWindowToTop Lib "user32.dll" Alias "BringWindowToTop" (hWnd As IntPtr) As Integer
    Friend Declare Function GetForegroundWindow Lib "user32.dll" Alias "GetForegroundWindow" () As IntPtr
    Friend Declare Function ShowWindow Lib "user32.dll" Alias "ShowWindow" (hWnd As IntPtr, nCmdShow As IntPtr) As Boolean
    Friend Declare Function GetWindowText Lib "user32.dll" Alias "GetWindowTextA" (hwnd As IntPtr, text As StringBuilder, count As Integer) As Integer
    Friend Declare Function GetWindowThreadProcessId Lib "user32.dll" (hwnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
    ''' <summary>
    ''' Called without a move flag, mouse_event leaves dx and dy unused, so the button events act at
    ''' wherever the cursor currently is.
    ''' </summary>
    Friend Declare Sub mouse_event Lib "user32.dll" (dwFlags As Integer, dx As Integer, dy As Integer, cButtons As Integer, dwExtraInfo As IntPtr)

    ''' <summary>
    ''' Reflection cache keyed by "dllPath.classname.methodname". An entry may hold Nothing when
    ''' GetMethodMetaInfo did not find the method. methoddict and typedict are filled together for
    ''' each key.
    ''' </summary>
    Private Shared methoddict As New Dictionary(Of String, System.Reflection.MethodInfo)
    ''' <summary>
    ''' Holds one created instance per "dllPath.classname.sessionhandle". Repeated calls from the
    ''' same session reuse the same object and keep its field values, while another session window
    ''' gets its own instance. No entry is removed anywhere in this class.
    ''' </summary>
    Private Shared objectdict As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Holds the type that owns the cached method under the same key as methoddict.
    ''' </summary>
    Private Shared typedict As New Dictionary(Of String, System.Type)
    ''' <summary>
    ''' Maps a managed thread id to the session window handle that calls on that thread act on. Each
    ''' thread keeps the handle from its most recent _InternalCBN or addThread call.
    ''' </summary>
    Private Shared threadwindowdict As New Dictionary(Of Integer, Integer)

    ''' <summary>
    ''' Returns the handle recorded for the current thread, or 0 when none was recorded, because
    ''' Nothing converts to 0 for Integer. The native host wrappers pass this value as their first
    ''' argument.
    ''' </summary>
    Friend Function privhwndsession() As Integer
        Dim threadnumber As Integer = Threading.Thread.CurrentThread.ManagedThreadId
        If threadwindowdict.ContainsKey(threadnumber) Then
            privhwndsession = threadwindowdict.Item(threadnumber)
        Else
            privhwndsession = Nothing
        End If
    End Function

    ''' <summary>
    ''' Records hwndsession for the current thread and replaces any earlier handle. Later calls on
    ''' this thread then target that session without going through _InternalCBN.
    ''' </summary>
    Friend Sub addThread(hwndsession As Integer)
        Dim threadnumber As Integer = Threading.Thread.CurrentThread.ManagedThreadId
        If threadwindowdict.ContainsKey(threadnumber) Then
            threadwindowdict(threadnumber) = hwndsession
        Else
            threadwindowdict.Add(threadnumber, hwndsession)
        End If
    End Sub

    ''' <summary>
    ''' On failure the result is "" and errormessage holds the reason. On success errormessage is
    ''' left untouched and the invoked method's own return value is passed back. An argument is used
    ''' only when the matching p0 to p11 is not Nothing.
    ''' </summary>
    Public Function _InternalCBN(ByVal methodnameplus As String, ByVal className As String, ByVal dllPath As String, parcount As Integer, ByRef errormessage As String, p_hwndsession As Integer, p0 As Object, p1 As Object, p2 As Object, p3 As Object, p4 As Object, p5 As Object, p6 As Object, p7 As Object, p8 As Object, p9 As Object, p10 As Object, p11 As Object) As Object
        Dim methodname As String = methodnameplus
        Dim namedparameters() As String = Nothing
        ' Parameter names may follow a colon. For example, "Compute:-,count" gives methodname
        ' "Compute" and the names {"-", "count"}. A "-" or empty name keeps the argument in its
        ' own position. Only parts(0) and parts(1) are read, so any text after a second colon is
        ' ignored.
        If methodnameplus.Contains(":") Then
            Dim parts() As String = methodnameplus.Split(New Char() {":"c})
            methodname = parts(0)
            namedparameters = parts(1).Split(New Char() {","c})
        End If

        ' Class and method names are lowercased for the cache key, but dllPath keeps its case. The
        ' same library reached through paths that differ in case therefore gets separate cache and
        ' object entries. GetMethodMetaInfo lowercases its whole key, so entries are shared with
        ' it only when dllPath is already lowercase.
        className = className.ToLower
        methodname = methodname.ToLower
        ' Example key: "C:\lib\tools.dll.myclass.compute".
        Dim key As String = dllPath & "." & className & "." & methodname

        ' The session handle is recorded before binding and lookup. The invoked method, and any
        ' host wrapper it calls on this thread, then see this call's session.
        Dim threadnumber As Integer = Threading.Thread.CurrentThread.ManagedThreadId
        If threadwindowdict.ContainsKey(threadnumber) Then
            threadwindowdict.Item(threadnumber) = p_hwndsession
        Else
            threadwindowdict.Add(threadnumber, p_hwndsession)
        End If

        ' The first call in the process binds the exports here. A missing guixt.dll or export
        ' raises an exception out of _InternalCBN, because this line is outside the Try block.
        EnsureBound()

        Dim o As Object = Nothing
        Dim method As System.Reflection.MethodInfo = Nothing
        Dim assembly As System.Reflection.Assembly = Nothing
        Dim t As System.Type = Nothing

        ' A call is served from the cache only when both dictionaries hold the key.
        ' GetMethodMetaInfo also caches a method it did not find as Nothing, which is why method is
        ' checked again here.
        If methoddict.ContainsKey(key) AndAlso typedict.ContainsKey(key) Then
            method = methoddict(key)
            t = typedict(key)
            If t Is Nothing Then
                errormessage = "Class '" & className & "'not found in dll " & dllPath
                Return ""
            End If
            If method Is Nothing Then
                errormessage = "Method '" & methodname & "'not found in class '" & className & "' of dll " & dllPath
                Return ""
            End If
        Else

            ' Any path ending in ixrefen.dll resolves to this assembly itself, so its own public
            ' types can be called without loading a file.
            If dllPath.ToLower.EndsWith("ixrefen.dll") Then
                assembly = System.Reflection.Assembly.GetExecutingAssembly()
                '  return self
            Else
                Try
                    ' UnsafeLoadFrom loads the library by path, and a later load of the same path
                    ' returns the assembly already loaded. Any load error is turned into
                    ' errormessage.
                    assembly = System.Reflection.Assembly.UnsafeLoadFrom(dllPath)
                Catch ex As Exception
                    errormessage = "Exception during loading " & dllPath & ": " & ex.Message
                    Return ""
                End Try
                If assembly Is Nothing Then
                    errormessage = "Class library '" & dllPath & "'not found"
                    Return ""
                End If
            End If

            ' The first exported type whose simple name matches, ignoring case, is used.
            ' Namespaces are not compared, so when two public classes share a name, whichever
            ' GetExportedTypes lists first is used.
            For Each pt As Type In assembly.GetExportedTypes()
                If pt.Name.ToLower = className.ToLower Then
                    t = pt
                    Exit For
                End If
            Next

            If t Is Nothing Then
                errormessage = "Class '" & className & "'not found in dll " & dllPath
                Return ""
            End If

            ' Only public instance methods are found, so Shared methods cannot be called this way.
            ' If the class has several overloads with this name, GetMethod throws
            ' AmbiguousMatchException, which propagates to the caller.
            method = t.GetMethod(methodname, System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.IgnoreCase)

            If method Is Nothing Then
                errormessage = "Method '" & methodname & "'not found in class '" & className & "' of dll " & dllPath
                Return ""
            End If

            ' The type and method are cached only after both were found. A missing class or method
            ' on this path is not cached, so it is looked up again on every call.
            typedict.Add(key, t)
            methoddict.Add(key, method)
        End If


        ' The instance key ends in the current thread's session handle, for example
        ' "C:\lib\tools.dll.myclass.132456". This gives each session window its own object of the
        ' class.
        Dim objectkey As String = dllPath & "." & className & "." & CStr(privhwndsession())
        If objectdict.ContainsKey(objectkey) Then
            o = objectdict.Item(objectkey)
        Else
            ' Activator.CreateInstance needs a public parameterless constructor. Any exception it
            ' raises leaves _InternalCBN, because this line is outside the Try block.
            o = Activator.CreateInstance(t)
            objectdict.Add(objectkey, o)
        End If

        If o Is Nothing Then
            errormessage = "Object not created:" & dllPath & "." & className
            Return ""
        End If

        Dim params() As System.Reflection.ParameterInfo = method.GetParameters()

        ' par has 21 slots, 0 to 20, so a named argument can land at a parameter position beyond
        ' the 12 given values. The array is cut to the real parameter count before Invoke.
        Dim par(20) As Object
        Dim pargiven() As Object = {p0, p1, p2, p3, p4, p5, p6, p7, p8, p9, p10, p11}
        For pn = 0 To 11
            ' An argument that is Nothing is skipped and its slot stays Nothing. This is how a
            ' caller leaves an optional parameter to the default that is filled in further down.
            If pargiven(pn) IsNot Nothing Then
                ' Named mapping applies only to an argument whose index has a non-empty entry
                ' other than "-". With names {"-", "count"}, p0 fills par(0) and p1 fills the slot
                ' of the parameter named count, whatever its position. Parameter names are matched
                ' ignoring case.
                If namedparameters IsNot Nothing AndAlso pn < System.Linq.Enumerable.Count(namedparameters) AndAlso namedparameters(pn) <> "-" AndAlso namedparameters(pn) <> "" Then
                    Dim found As Boolean = False
                    For Each p As System.Reflection.ParameterInfo In method.GetParameters()
                        If p.Name.ToLower = namedparameters(pn).ToLower Then
                            par(p.Position) = pargiven(pn)
                            found = True
                            Exit For
                        End If
                    Next
                    ' An unknown parameter name fails the whole call before any conversion or
                    ' invocation.
                    If Not found Then
                        errormessage = "Named parameter '" & namedparameters(pn) & "' does not exist in method '" & methodname & "'"
                        Return ""
                    End If
                Else
                    par(pn) = pargiven(pn)
                End If

            End If
        Next
        Try
            ' Each of the first 20 declared parameter slots that is still Nothing and optional
            ' receives its declared default. A string bound to a non-string parameter is converted
            ' with CTypeDynamic; for example, "42" for an Integer parameter becomes 42. A failed
            ' conversion returns "" with the parameter name in errormessage.
            For pn = 0 To System.Math.Min(params.Length, 20) - 1

                If params(pn).IsOptional AndAlso par(pn) Is Nothing Then
                    par(pn) = params(pn).DefaultValue
                End If

                ' Only strings are converted. Other argument types reach Invoke as given, and a
                ' type that does not fit makes Invoke throw an ArgumentException, which the outer
                ' Catch reports.
                If TypeOf par(pn) Is String AndAlso params(pn).ParameterType IsNot GetType(String) Then
                    Try
                        par(pn) = CTypeDynamic(par(pn), params(pn).ParameterType)
                    Catch ex As Exception
                        Dim detail As String = ""
                        If ex.InnerException IsNot Nothing Then detail = ex.InnerException.Message
                        errormessage = "VB.NET Exception for parameter '" & params(pn).Name & "': " & detail & " " & ex.Message
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                        Return ""
                    End Try
                End If
            Next
            ' Invoke needs exactly one argument per parameter. The 21-slot array is therefore cut
            ' to params.Length, or replaced by Nothing for a method without parameters.
            If params.Length = 0 Then
                par = Nothing
            Else
                ReDim Preserve par(params.Length - 1)
            End If

            Dim pb As Long = PrivateBytes()
            ' The user method runs on the cached instance. Any exception it throws arrives wrapped
            ' in TargetInvocationException and is unwrapped in the Catch below.
            Dim y As Object = method.Invoke(o, par)

            ' A session wrapper handed out by GuiSession during the call is released through
            ' PrivFree and cleared here, so the next call builds a fresh one.
            If privGuiSession IsNot Nothing Then
                privGuiSession.PrivFree()
                privGuiSession = Nothing
            End If
            ' Forcing a collection and waiting for finalizers after each call releases COM
            ' wrappers and other finalizable objects left by the invoked method before control
            ' returns.
            GC.Collect()
            GC.WaitForPendingFinalizers()
            Return y

        Catch ex1 As Exception
            Dim ex As Exception = ex1

            ' Only one level of TargetInvocationException is unwrapped, which exposes the
            ' exception the invoked method threw.
            If TypeOf ex Is System.Reflection.TargetInvocationException Then ex = ex.InnerException

            ' ODataException messages pass unchanged. Every other message gets the "VB.NET
            ' Exception. \n" prefix, where \n stays as a backslash and an n, because VB string
            ' literals have no escape sequences.
            If TypeOf ex Is ODataException Then
                errormessage = ex.Message
            Else
                errormessage = "VB.NET Exception. \n" & ex.Message
            End If
            GC.Collect()
            GC.WaitForPendingFinalizers()
            Return ""
        End Try

    End Function

#Region "C constructor class"
    ''' <summary>
    ''' These delegates describe the native exports. Each uses stdcall, passes the session window
    ''' handle as its first Integer, takes strings as BSTR pointers and returns a BSTR or VARIANT
    ''' pointer that the managed wrapper reads and frees. A signature that differs from its export
    ''' corrupts the arguments or the stack on every call.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Function GetVariableDelegate(hwnd As Integer, varname As IntPtr) As IntPtr
    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Function SetVariableDelegate(hwnd As Integer, varname As IntPtr, varvalue As IntPtr) As Boolean
    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Function GetTextDelegate(hwnd As Integer, varname As IntPtr) As IntPtr
    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Function SetTextDelegate(hwnd As Integer, varname As IntPtr, varvalue As IntPtr) As Boolean
    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Function ValueDelegate(hwnd As Integer, content As IntPtr) As IntPtr
    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Function FilePathDelegate(hwnd As Integer, path As IntPtr, cache As Boolean) As IntPtr
    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Function InputDelegate(hwnd As Integer, inputstring As IntPtr) As Boolean
    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Function ProcessDelegate(hwnd As Integer, funcname As IntPtr, parcount As Integer, parameters As IntPtr) As IntPtr

    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Function SetEventHandlerDelegate(hwnd As Integer, target As IntPtr, handler As IntPtr) As Boolean

    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Function WriteLogDelegate(hwnd As Integer, msg As IntPtr) As Boolean
    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Function EmbedFormDelegate(hwndchild As Integer, hwndparent As Integer) As Boolean

    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Function RetryDelegate(hwnd As Integer, retry_status As Boolean) As Boolean

#Region "Bind Class"
    ''' <summary>
    ''' LoadLibraryA finds guixt.dll through the normal DLL search order. If the library is already
    ''' loaded in the process, that copy is returned.
    ''' </summary>
    Private Declare Ansi Function LoadLibrary Lib "kernel32.dll" Alias "LoadLibraryA" (ByVal lpLibFileName As String) As IntPtr
    Private Declare Ansi Function GetProcAddress Lib "kernel32.dll" (ByVal hModule As IntPtr, ByVal procName As String) As IntPtr

    ''' <summary>
    ''' Module handle of guixt.dll. It stays IntPtr.Zero until the last delegate has been bound, so
    ''' a non-zero value means binding finished.
    ''' </summary>
    Private Shared hGuixt As IntPtr = IntPtr.Zero
    Private Shared ReadOnly bindLock As New Object()

    ''' <summary>
    ''' Looks up one export by its exact name and wraps it as a delegate of type T. A missing export
    ''' throws EntryPointNotFoundException, which aborts EnsureBound before hGuixt is set.
    ''' </summary>
    Private Shared Function Bind(Of T)(hModule As IntPtr, procName As String) As T
        Dim addr As IntPtr = GetProcAddress(hModule, procName)
        If addr = IntPtr.Zero Then
            Throw New EntryPointNotFoundException(procName & " not found in guixt.dll. Please check the GuiXT version, 2026 Q4 1 is required.")
        End If
        Return Marshal.GetDelegateForFunctionPointer(Of T)(addr)
    End Function

    ''' <summary>
    ''' Uses double-checked locking. The unlocked test keeps later calls cheap, and the second test
    ''' inside the lock stops two threads that both saw zero from binding twice. hGuixt is assigned
    ''' only after the last Bind.
    ''' </summary>
    Public Shared Sub EnsureBound()
        If hGuixt <> IntPtr.Zero Then Return

        SyncLock bindLock
            If hGuixt <> IntPtr.Zero Then Return

            Dim path As String = "guixt.dll"
            Dim h As IntPtr = LoadLibrary(path)
            ' If binding fails part way, the delegates already assigned stay set but hGuixt
            ' remains zero. The next call then repeats LoadLibrary and every Bind call.
            If h = IntPtr.Zero Then Throw New DllNotFoundException("guixt.dll not found")

            guixtinter_getvariable = Bind(Of GetVariableDelegate)(h, "guixtinter_getvariable")
            guixtinter_setvariable = Bind(Of SetVariableDelegate)(h, "guixtinter_setvariable")
            guixtinter_gettext = Bind(Of GetTextDelegate)(h, "guixtinter_gettext")
            guixtinter_settext = Bind(Of SetTextDelegate)(h, "guixtinter_settext")
            guixtinter_value = Bind(Of ValueDelegate)(h, "guixtinter_value")
            guixtinter_filepath = Bind(Of FilePathDelegate)(h, "guixtinter_filepath")
            guixtinter_input = Bind(Of InputDelegate)(h, "guixtinter_input")
            guixtinter_process = Bind(Of ProcessDelegate)(h, "guixtinter_process")
            guixtinter_seteventhandler = Bind(Of SetEventHandlerDelegate)(h, "guixtinter_seteventhandler")
            guixtinter_writelog = Bind(Of WriteLogDelegate)(h, "guixtinter_writelog")
            guixtinter_embedform = Bind(Of EmbedFormDelegate)(h, "guixtinter_embedform")
            guixtinter_getcontrol = Bind(Of GetControlDelegate)(h, "guixtinter_getcontrol")
            guixtinter_getcontrolwindow = Bind(Of GetControlWindowDelegate)(h, "guixtinter_getcontrolwindow")
            guixtinter_invokecontrolmethod = Bind(Of InvokeControlMethodDelegate)(h, "guixtinter_invokecontrolmethod")
            guixtinter_retry = Bind(Of RetryDelegate)(h, "guixtinter_retry")
            guixtinter_no_inputscript_processing = Bind(Of NoInputscriptProcessingDelegate)(h, "guixtinter_no_inputscript_processing")
            guixtinter_doevents = Bind(Of DoEventsDelegate)(h, "guixtinter_doevents")
            guixtinter_dec = Bind(Of DecDelegate)(h, "guixtinter_dec")
            guixtinter_enc = Bind(Of EncDelegate)(h, "guixtinter_enc")
            guixtinter_info = Bind(Of InfoDelegate)(h, "guixtinter_info")
            guixtinter_logfile_ai_tools = Bind(Of LogfileAIToolsDelegate)(h, "guixtinter_logfile_ai_tools")
            hGuixt = h
        End SyncLock
    End Sub
#End Region

#Region "Direct control of SAP GUI"
    ''' <summary>
    ''' These shared delegate fields are filled once by EnsureBound and used by every instance.
    ''' Until then they are Nothing, and a wrapper that calls one raises NullReferenceException.
    ''' </summary>
    Private Shared guixtinter_getvariable As GetVariableDelegate
    Private Shared guixtinter_setvariable As SetVariableDelegate
    Private Shared guixtinter_gettext As GetTextDelegate
    Private Shared guixtinter_settext As SetTextDelegate
    Private Shared guixtinter_value As ValueDelegate
    Private Shared guixtinter_filepath As FilePathDelegate
    Private Shared guixtinter_input As InputDelegate
    Private Shared guixtinter_process As ProcessDelegate
    Private Shared guixtinter_seteventhandler As SetEventHandlerDelegate
    Private Shared guixtinter_writelog As WriteLogDelegate
    Private Shared guixtinter_embedform As EmbedFormDelegate
    Private Shared guixtinter_retry As RetryDelegate
#End Region

#End Region

#Region "COPYDATA communication"

    ''' <summary>
    ''' Sequential layout mirrors the native COPYDATASTRUCT: dwData is a pointer-sized tag, cbData
    ''' is the byte count and lpData is the buffer address.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure COPYDATASTRUCT
        Public dwData As IntPtr
        Public cbData As Integer
        Public lpData As IntPtr
    End Structure

    ''' <summary>
    ''' WM_USER is the base for private message numbers, and the TB_ toolbar messages below are
    ''' offsets from it. For example, TB_BUTTONCOUNT is &amp;H400 + 24 = &amp;H418.
    ''' </summary>
    Friend Const WM_USER As Integer = &H400&
    Friend Const WM_COPYDATA As Integer = &H4A&

#End Region

    ''' <summary>
    ''' The field order matches the native RECT expected by the SendMessage overload that takes it
    ''' by reference.
    ''' </summary>
    Friend Structure RECT
        Public Left As UInteger
        Public Top As UInteger
        Public Right As UInteger
        Public Bottom As UInteger
    End Structure

    ''' <summary>
    ''' Number of bytes allocated for each VARIANT argument passed to the host.
    ''' </summary>
    Private Const SIZEOFVARIANT As Integer = &H10
    Friend Const WM_SETFOCUS As UInt32 = &H7
    Friend Const WM_SETCURSOR As UInt32 = &H20
    Friend Const WM_KEYDOWN As UInt32 = &H100
    Friend Const WM_KEYUP As Integer = &H101
    Friend Const WM_CHAR As Integer = &H102
    Friend Const WM_CLOSE As Integer = &H10
    Friend Const WM_MOUSEMOVE = &H200
    Friend Const WM_LBUTTONDOWN = &H201
    Friend Const WM_LBUTTONUP = &H202

    Friend Const SW_HIDE = 0
    Friend Const SW_MAXIMIZE = 3
    Friend Const SW_MINIMIZE = 6
    Friend Const SW_NORMAL = 1
    Friend Const SW_SHOW = 5
    Friend Const SW_RESTORE = 9
    Friend Const SW_SHOWMAXIMIZED = 3
    Friend Const SW_SHOWMINIMIZED = 2
    Friend Const SW_SHOWMINNOACTIVE = 7
    Friend Const SW_SHOWNA = 8
    Friend Const SW_SHOWNOACTIVATE = 4
    Friend Const SW_SHOWNORMAL = 1

    Public Const MOUSEEVENTF_LEFTDOWN = &H2
    Public Const MOUSEEVENTF_LEFTUP = &H4
    ''' <summary>
    ''' Combined with a repeat count of 1, this gives the WM_KEYUP lParam &amp;HC0000001: bit 31
    ''' marks a key release, and bit 30 says the key was down before.
    ''' </summary>
    Friend Const state_up As UInt32 = &HC0000000UI

    ''' <summary>
    ''' Commands for GetWindow. This class uses only GW_CHILD and GW_HWNDNEXT.
    ''' </summary>
    Friend Const GW_HWNDFIRST = 0
    Friend Const GW_HWNDLAST = 1
    Friend Const GW_HWNDNEXT = 2
    Friend Const GW_HWNDPREV = 3
    Friend Const GW_OWNER = 4
    Friend Const GW_CHILD = 5

    ''' <summary>
    ''' The A and W suffixes pick the ANSI or Unicode variant of a message. Names without a suffix
    ''' equal the ANSI numbers; for example, TB_ADDBUTTONS and TB_ADDBUTTONSA are both WM_USER + 20.
    ''' </summary>
    Friend Const TB_CHECKBUTTON = (WM_USER + 2)
    Friend Const TB_PRESSBUTTON = (WM_USER + 3)
    Friend Const TB_HIDEBUTTON = (WM_USER + 4)
    Friend Const TB_INDETERMINATE = (WM_USER + 5)
    Friend Const TB_MARKBUTTON = (WM_USER + 6)
    Friend Const TB_ISBUTTONENABLED = (WM_USER + 9)
    Friend Const TB_ISBUTTONCHECKED = (WM_USER + 10)
    Friend Const TB_ISBUTTONPRESSED = (WM_USER + 11)
    Friend Const TB_ISBUTTONHIDDEN = (WM_USER + 12)
    Friend Const TB_ISBUTTONINDETERMINATE = (WM_USER + 13)
    Friend Const TB_ISBUTTONHIGHLIGHTED = (WM_USER + 14)
    Friend Const TB_SETSTATE = (WM_USER + 17)
    Friend Const TB_GETSTATE = (WM_USER + 18)
    Friend Const TB_ADDBITMAP = (WM_USER + 19)
    Friend Const TB_ADDBUTTONSA = (WM_USER + 20)
    Friend Const TB_INSERTBUTTONA = (WM_USER + 21)
    Friend Const TB_ADDBUTTONS = (WM_USER + 20)
    Friend Const TB_INSERTBUTTON = (WM_USER + 21)
    Friend Const TB_DELETEBUTTON = (WM_USER + 22)
    Friend Const TB_GETBUTTON = (WM_USER + 23)
    Friend Const TB_BUTTONCOUNT = (WM_USER + 24)
    Friend Const TB_COMMANDTOINDEX = (WM_USER + 25)
    Friend Const TB_SAVERESTOREA = (WM_USER + 26)
    Friend Const TB_SAVERESTOREW = (WM_USER + 76)
    Friend Const TB_CUSTOMIZE = (WM_USER + 27)
    Friend Const TB_ADDSTRINGA = (WM_USER + 28)
    Friend Const TB_ADDSTRINGW = (WM_USER + 77)
    Friend Const TB_GETITEMRECT = (WM_USER + 29)
    Friend Const TB_BUTTONSTRUCTSIZE = (WM_USER + 30)
    Friend Const TB_SETBUTTONSIZE = (WM_USER + 31)
    Friend Const TB_SETBITMAPSIZE = (WM_USER + 32)
    Friend Const TB_AUTOSIZE = (WM_USER + 33)
    Friend Const TB_GETTOOLTIPS = (WM_USER + 35)
    Friend Const TB_SETTOOLTIPS = (WM_USER + 36)
    Friend Const TB_SETPARENT = (WM_USER + 37)
    Friend Const TB_SETROWS = (WM_USER + 39)
    Friend Const TB_GETROWS = (WM_USER + 40)
    Friend Const TB_SETCMDID = (WM_USER + 42)
    Friend Const TB_CHANGEBITMAP = (WM_USER + 43)
    Friend Const TB_GETBITMAP = (WM_USER + 44)
    Friend Const TB_GETBUTTONTEXTA = (WM_USER + 45)
    Friend Const TB_GETBUTTONTEXTW = (WM_USER + 75)
    Friend Const TB_REPLACEBITMAP = (WM_USER + 46)
    Friend Const TB_SETINDENT = (WM_USER + 47)
    Friend Const TB_SETIMAGELIST = (WM_USER + 48)
    Friend Const TB_GETIMAGELIST = (WM_USER + 49)
    Friend Const TB_LOADIMAGES = (WM_USER + 50)
    Friend Const TB_GETRECT = (WM_USER + 51)
    Friend Const TB_SETHOTIMAGELIST = (WM_USER + 52)
    Friend Const TB_GETHOTIMAGELIST = (WM_USER + 53)
    Friend Const TB_SETDISABLEDIMAGELIST = (WM_USER + 54)
    Friend Const TB_GETDISABLEDIMAGELIST = (WM_USER + 55)
    Friend Const TB_SETSTYLE = (WM_USER + 56)
    Friend Const TB_GETSTYLE = (WM_USER + 57)
    Friend Const TB_GETBUTTONSIZE = (WM_USER + 58)
    Friend Const TB_SETBUTTONWIDTH = (WM_USER + 59)
    Friend Const TB_SETMAXTEXTROWS = (WM_USER + 60)
    Friend Const TB_GETTEXTROWS = (WM_USER + 61)
    Friend Const TB_GETOBJECT = (WM_USER + 62)
    Friend Const TB_GETHOTITEM = (WM_USER + 71)
    Friend Const TB_SETHOTITEM = (WM_USER + 72)
    Friend Const TB_SETANCHORHIGHLIGHT = (WM_USER + 73)
    Friend Const TB_GETANCHORHIGHLIGHT = (WM_USER + 74)
    Friend Const TB_MAPACCELERATORA = (WM_USER + 78)
    Friend Const TB_GETINSERTMARK = (WM_USER + 79)
    Friend Const TB_SETINSERTMARK = (WM_USER + 80)
    Friend Const TB_INSERTMARKHITTEST = (WM_USER + 81)
    Friend Const TB_MOVEBUTTON = (WM_USER + 82)
    Friend Const TB_GETMAXSIZE = (WM_USER + 83)
    Friend Const TB_SETEXTENDEDSTYLE = (WM_USER + 84)
    Friend Const TB_GETEXTENDEDSTYLE = (WM_USER + 85)
    Friend Const TB_GETPADDING = (WM_USER + 86)
    Friend Const TB_SETPADDING = (WM_USER + 87)
    Friend Const TB_SETINSERTMARKCOLOR = (WM_USER + 88)
    Friend Const TB_GETINSERTMARKCOLOR = (WM_USER + 89)
    Friend Const TB_MAPACCELERATORW = (WM_USER + 90)
    Friend Const TB_GETBITMAPFLAGS = (WM_USER + 41)
    Friend Const TB_GETBUTTONINFOW = (WM_USER + 63)
    Friend Const TB_SETBUTTONINFOW = (WM_USER + 64)
    Friend Const TB_GETBUTTONINFOA = (WM_USER + 65)
    Friend Const TB_SETBUTTONINFOA = (WM_USER + 66)
    Friend Const TB_INSERTBUTTONW = (WM_USER + 67)
    Friend Const TB_ADDBUTTONSW = (WM_USER + 68)
    Friend Const TB_HITTEST = (WM_USER + 69)
    Friend Const TB_SETDRAWTEXTFLAGS = (WM_USER + 70)
    Friend Const TB_GETSTRINGW = (WM_USER + 91)
    Friend Const TB_GETSTRINGA = (WM_USER + 92)
    Friend Const TB_GETMETRICS = (WM_USER + 101)
    Friend Const TB_SETMETRICS = (WM_USER + 102)


#Region "SAP Logon GuiXT handling"

    ''' <summary>
    ''' Handle of the per-session service window obtained by Logon. While it is set, GetVariable,
    ''' SetVariable, GetText, SetText, Value and FilePath use WM_COPYDATA commands instead of the
    ''' native exports, and Input and SetEventHandler return False.
    ''' </summary>
    Public guixtservicehwnd As IntPtr
    ''' <summary>
    ''' Folder that receives the reply files of the message commands. When it is empty, the user
    ''' temp folder is filled in on first use.
    ''' </summary>
    Public guixtservicepath As String
    ''' <summary>
    ''' Number of seconds InputScriptMsg and ProcessScriptMsg wait for the service prompt before
    ''' returning a timeout text.
    ''' </summary>
    Public guixtservicetimeout As Integer = 60
    Private disposed As Boolean = False

    ''' <summary>
    ''' Reads a variable through the message service when logged on, and through the native export
    ''' otherwise. The native path passes the name as a BSTR owned by this code and receives a new
    ''' BSTR, which is freed after being copied into a managed string.
    ''' </summary>
    Public Function GetVariable(varName As String) As String
        If guixtservicehwnd <> Nothing Then
            GetVariable = GetVariableMsg(varName)
        Else
            Dim varNamePtr As IntPtr = Marshal.StringToBSTR(varName)
            Dim varvaluePtr As IntPtr = guixtinter_getvariable(privhwndsession, varNamePtr)
            Marshal.FreeBSTR(varNamePtr)
            GetVariable = Marshal.PtrToStringBSTR(varvaluePtr)
            Marshal.FreeBSTR(varvaluePtr)
        End If
    End Function

    ''' <summary>
    ''' In service mode the result is True only when the service replies 0. Otherwise it is the
    ''' Boolean returned by the native export.
    ''' </summary>
    Public Function SetVariable(varName As String, varValue As String) As Boolean
        If guixtservicehwnd <> Nothing Then
            SetVariable = SetVariableMsg(varName, varValue)
        Else
            Dim varNamePtr As IntPtr = Marshal.StringToBSTR(varName)
            Dim varValuePtr As IntPtr = Marshal.StringToBSTR(varValue)
            SetVariable = guixtinter_setvariable(privhwndsession, varNamePtr, varValuePtr)
            Marshal.FreeBSTR(varNamePtr)
            Marshal.FreeBSTR(varValuePtr)
        End If
    End Function

    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Function NoInputscriptProcessingDelegate(hwnd As Integer, retry_status As Boolean) As Boolean
    Private Shared guixtinter_no_inputscript_processing As NoInputscriptProcessingDelegate

    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Function DoEventsDelegate(hwnd As Integer) As Boolean
    Private Shared guixtinter_doevents As DoEventsDelegate

    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Function DecDelegate(hwnd As Integer, str As IntPtr, key As IntPtr) As IntPtr
    Private Shared guixtinter_dec As DecDelegate

    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Function EncDelegate(hwnd As Integer, str As IntPtr, key As IntPtr) As IntPtr
    Private Shared guixtinter_enc As EncDelegate

    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Function InfoDelegate(hwnd As Integer, infotype As Integer) As IntPtr
    Private Shared guixtinter_info As InfoDelegate

    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Function LogfileAIToolsDelegate(hwnd As Integer, logfile As IntPtr) As Boolean
    Private Shared guixtinter_logfile_ai_tools As LogfileAIToolsDelegate

    ''' <summary>
    ''' Passes str and key as BSTRs to the host export and returns the BSTR it produces, freeing all
    ''' three. This method has no service-mode path, so it always uses the current thread's session
    ''' handle.
    ''' </summary>
    Public Function Dec(str As String, key As String) As String
        Dim strPtr As IntPtr = Marshal.StringToBSTR(str)
        Dim keyPtr As IntPtr = Marshal.StringToBSTR(key)
        Dim resultPtr As IntPtr = guixtinter_dec(privhwndsession, strPtr, keyPtr)
        Marshal.FreeBSTR(strPtr)
        Marshal.FreeBSTR(keyPtr)
        Dec = Marshal.PtrToStringBSTR(resultPtr)
        Marshal.FreeBSTR(resultPtr)
    End Function

    ''' <summary>
    ''' Works like Dec but calls the enc export, with the same ownership of the three BSTRs.
    ''' </summary>
    Public Function Enc(str As String, key As String) As String
        Dim strPtr As IntPtr = Marshal.StringToBSTR(str)
        Dim keyPtr As IntPtr = Marshal.StringToBSTR(key)
        Dim resultPtr As IntPtr = guixtinter_enc(privhwndsession, strPtr, keyPtr)
        Marshal.FreeBSTR(strPtr)
        Marshal.FreeBSTR(keyPtr)
        Enc = Marshal.PtrToStringBSTR(resultPtr)
        Marshal.FreeBSTR(resultPtr)
    End Function

    ''' <summary>
    ''' Takes the same two paths, with the same BSTR ownership, as GetVariable, using the text
    ''' export or command 3.
    ''' </summary>
    Public Function GetText(varName As String) As String
        If guixtservicehwnd <> Nothing Then
            GetText = GetTextMsg(varName)
        Else
            Dim varNamePtr As IntPtr = Marshal.StringToBSTR(varName)
            Dim varvaluePtr As IntPtr = guixtinter_gettext(privhwndsession, varNamePtr)
            Marshal.FreeBSTR(varNamePtr)
            GetText = Marshal.PtrToStringBSTR(varvaluePtr)
            Marshal.FreeBSTR(varvaluePtr)
        End If
    End Function

    ''' <summary>
    ''' In service mode only a reply of 0 from command 4 gives True.
    ''' </summary>
    Public Function SetText(varName As String, varValue As String) As Boolean
        If guixtservicehwnd <> Nothing Then
            SetText = SetTextMsg(varName, varValue)
        Else
            Dim varNamePtr As IntPtr = Marshal.StringToBSTR(varName)
            Dim varValuePtr As IntPtr = Marshal.StringToBSTR(varValue)
            SetText = guixtinter_settext(privhwndsession, varNamePtr, varValuePtr)
            Marshal.FreeBSTR(varNamePtr)
            Marshal.FreeBSTR(varValuePtr)
        End If
    End Function

    ''' <summary>
    ''' Evaluates content through the value export, or through command 5 when a service session is
    ''' open. A -1 reply on the service path returns "".
    ''' </summary>
    Public Function Value(content As String) As String
        If guixtservicehwnd <> Nothing Then
            Value = ValueMsg(content)
        Else
            Dim contentPtr As IntPtr = Marshal.StringToBSTR(content)
            Dim resultPtr As IntPtr = guixtinter_value(privhwndsession, contentPtr)
            Marshal.FreeBSTR(contentPtr)
            Value = Marshal.PtrToStringBSTR(resultPtr)
            Marshal.FreeBSTR(resultPtr)
        End If
    End Function

    ''' <summary>
    ''' cache goes to the native export as a Boolean, or as the text "True" or "False" in service
    ''' mode.
    ''' </summary>
    Public Function FilePath(path As String, Optional cache As Boolean = True) As String
        If guixtservicehwnd <> Nothing Then
            FilePath = FilePathMsg(path, cache)
        Else
            Dim pathPtr As IntPtr = Marshal.StringToBSTR(path)
            Dim resultPtr As IntPtr = guixtinter_filepath(privhwndsession, pathPtr, cache)
            Marshal.FreeBSTR(pathPtr)
            FilePath = Marshal.PtrToStringBSTR(resultPtr)
            Marshal.FreeBSTR(resultPtr)
        End If
    End Function

    ''' <summary>
    ''' In service mode no handler is set and the result is False. Otherwise the host receives
    ''' IDispatch pointers for target and handler.
    ''' </summary>
    Public Function SetEventHandler(target As Object, handler As Object) As Boolean
        If guixtservicehwnd <> Nothing Then
            Return False
        Else
            Return guixtinter_seteventhandler(privhwndsession, Marshal.GetIDispatchForObject(target), Marshal.GetIDispatchForObject(handler))
        End If
    End Function

#Region "IOlewindow"

    ''' <summary>
    ''' IOleWindow is declared here so EmbedForm can ask a COM control for its window handle through
    ''' the standard interface id.
    ''' </summary>
    <ComImport()>
    <Guid("00000114-0000-0000-C000-000000000046")>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    <ComVisible(True)>
    Public Interface IOleWindow
        Sub GetWindow(ByRef phwnd As IntPtr)
    End Interface

#End Region

    Public Function Input(inputString As String) As Boolean
        ' The Input() function is not supported when GuiXT service is used
        If guixtservicehwnd <> Nothing Then
            Return False
        Else
            ' The BSTR is freed right after the call returns, so the host must copy the input
            ' string if it keeps it.
            Dim inputStringPtr As IntPtr = Marshal.StringToBSTR(inputString)
            Input = guixtinter_input(privhwndsession, inputStringPtr)
            Marshal.FreeBSTR(inputStringPtr)
        End If
    End Function

    ''' <summary>
    ''' Needs an earlier successful Logon; without one, the message text is returned and no script
    ''' runs. parameters are name/value pairs, as described at InputScriptMsg, and "" means success.
    ''' </summary>
    Public Function InputScript(ByVal inputScriptName As String, ParamArray parameters() As String) As String
        If guixtservicehwnd = Nothing Then Return "SAP GUI logon missing or failed. Call guixt.Logon() prior to InputScript() and check logon error message."
        Return InputScriptMsg(inputScriptName, parameters)
    End Function

    ''' <summary>
    ''' Also needs an earlier Logon. The result is the script's _vbreturn variable, or an error text
    ''' returned in the same way.
    ''' </summary>
    Public Function ProcessScript(ByVal ScriptName As String, ParamArray parameters() As String) As String
        If guixtservicehwnd = Nothing Then Return "SAP GUI logon missing or failed. Call guixt.Logon() prior to ProcessScript() and check logon error message."
        Return ProcessScriptMsg(ScriptName, parameters)
    End Function

    ''' <summary>
    ''' Starts a front-end process for connection and waits for its central service window. It then
    ''' obtains a session service window in exchange for the user name, sends the logon data and
    ''' waits until the service reports a prompt. Any service session already open is logged off
    ''' first, and the result is "" on success or an error text.
    ''' </summary>
    Public Function Logon(connection As String, client As String, user As String, password As String, language As String, Optional projectFolder As String = "") As String

        If guixtservicehwnd <> Nothing Then Logoff()
        guixtservicehwnd = Nothing

        Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\SAP\SAPGUI Front\SAP Frontend Server\Customize")
        If key Is Nothing Then
            Return "Registry key not found: HKCU\Software\SAP\SAPGUI Front\SAP Frontend Server\Customize"
        End If
        ' Only the exact string "1" counts as activated. A missing value becomes Nothing, which
        ' compares as "" and fails the check.
        Dim activated As Boolean = key.GetValue("GuiXT") = "1"
        key.Close()
        If Not activated Then
            Return "GuiXT not activated in SAP GUI options"
        End If

        Dim sSAPfile As String = "sapgui.exe"
        ' The executable named in sSAPfile is looked for first under the 64-bit Program Files
        ' folder, then under Program Files (x86).
        Dim sGUIpath As String = IO.Path.Combine(Environment.GetEnvironmentVariable("ProgramW6432"), "sap\FrontEnd\SAPGUI")
        If Not My.Computer.FileSystem.FileExists(IO.Path.Combine(sGUIpath, sSAPfile)) Then
            sGUIpath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), "SAP\FrontEnd\SAPgui")
            If Not My.Computer.FileSystem.FileExists(IO.Path.Combine(sGUIpath, sSAPfile)) Then
                Return "SAP GUI not installed"
            End If
        End If
        ' Because UseShellExecute ends up False, the process is created directly from FileName,
        ' with connection as its command line.
        Dim proc As New ProcessStartInfo
        proc.UseShellExecute = True
        proc.WorkingDirectory = sGUIpath
        proc.FileName = IO.Path.Combine(sGUIpath, sSAPfile)
        proc.Verb = "runas"
        proc.Arguments = connection
        proc.ErrorDialog = True
        proc.LoadUserProfile = True
        proc.UseShellExecute = False
        Diagnostics.Process.Start(proc)

        Dim guixtcentralServiceHwnd As IntPtr = Nothing

        Dim loopCount As Integer = 0
        ' The first lookup treats the text as a window class name. The polling loop instead looks
        ' for a BUTTON-class window with that title every 10 ms, for at most 6000 rounds, which is
        ' about 60 seconds plus lookup time.
        guixtcentralServiceHwnd = FindWindow("GuiXT Central Service", Nothing)
        Do While (guixtcentralServiceHwnd = Nothing) And (loopCount < 6000)
            System.Threading.Thread.Sleep(10)
            loopCount += 1
            guixtcentralServiceHwnd = FindWindow("BUTTON", "GuiXT Central Service")
        Loop

        If guixtcentralServiceHwnd = Nothing Then Return "SAP Logon Not started Or GuiXT Not active"

        ' The user name goes as UTF-16, with cbData at 2 bytes per character and no terminator;
        ' for example, "ABCD" gives 8 bytes. dwData is the same value S10Msg uses.
        Dim GuiXTCds As New COPYDATASTRUCT
        GuiXTCds.dwData = New IntPtr(20230627)
        GuiXTCds.cbData = user.Length * 2
        GuiXTCds.lpData = Marshal.StringToHGlobalUni(user)

        loopCount = 0
        ' The return value of SendMessage is taken as the session service window handle. 0 means
        ' the service is not ready yet, so the loop retries for up to about 60 seconds.
        Do While (guixtservicehwnd = Nothing) And (loopCount < 6000)
            System.Threading.Thread.Sleep(10)
            loopCount += 1
            guixtservicehwnd = SendMessage(guixtcentralServiceHwnd, WM_COPYDATA, 0, GuiXTCds)
        Loop

        ' The buffer is freed only after the loop, because every retry sends the same lpData.
        Marshal.FreeHGlobal(GuiXTCds.lpData)

        If guixtservicehwnd = Nothing Then Return "Please try again. No service available"

        If guixtservicepath = "" Then guixtservicepath = IO.Path.GetTempPath()

        If projectFolder = "" Then
            ' Derives the project folder from the location of this dll, e.g.
            ' "C:\proj\programs\ixrefen.dll" gives "C:\proj". If the dll lies elsewhere the path is
            ' left unchanged.
            projectFolder = System.Reflection.Assembly.GetExecutingAssembly().Location.Replace("\programs\ixrefen.dll", "")
        End If
        ' msg = Command number & chr(0) & (keyword & chr(0) & value & chr(0))... & chr(0)
        Dim logoncontent As String = "10" & Chr(0)
        ' With client "800" and user "U1", the message so far reads "10", NUL, "CLIENT", NUL,
        ' "800", NUL, "USER", NUL, "U1", NUL. The final extra NUL below ends the keyword list.
        logoncontent &= "CLIENT" & Chr(0) & client & Chr(0)
        logoncontent &= "USER" & Chr(0) & user & Chr(0)
        logoncontent &= "PASSWORD" & Chr(0) & password & Chr(0)
        logoncontent &= "LANGUAGE" & Chr(0) & language & Chr(0)
        logoncontent &= "FOLDER" & Chr(0) & projectFolder & Chr(0)
        logoncontent &= Chr(0)

        ' Logon
        If S10Msg(logoncontent) = -1 Then Return "S10 System logon problem"

        ' Wait for prompt
        logoncontent = "8" & Chr(0)
        ' Command 8 is polled every 100 ms until the service answers something other than -1. This
        ' wait has no timeout, unlike the loops in InputScriptMsg and ProcessScriptMsg.
        Do While S10Msg(logoncontent) = -1
            System.Threading.Thread.Sleep(100)
        Loop

        ' Get InputScript Error message

        Dim errmsg As String = GetVariableMsg("_s10inputscripterrormessage")
        ' Logon errors come back through _s10inputscripterrormessage. A leading "E: " is cut off,
        ' so "E: Password wrong" becomes "Password wrong".
        If errmsg <> "" Then
            If errmsg.StartsWith("E: ") Then
                errmsg = errmsg.Substring(3, errmsg.Length - 3)
            End If
            Return (errmsg)
        End If

        Return ""

    End Function

    ''' <summary>
    ''' Returns the host text for infotype, "" when the host returns no string, or an "E: ..." text
    ''' when the export cannot be called. If EnsureBound has not run, guixtinter_info is Nothing,
    ''' and the resulting NullReferenceException lands in the last Catch.
    ''' </summary>
    Public Function Info(infotype As Integer) As String
        Dim resultPtr As IntPtr = IntPtr.Zero
        Try
            resultPtr = guixtinter_info(privhwndsession, infotype)
        Catch ex As EntryPointNotFoundException
            Return "E: Please update GuiXT to version 2026 Q4 1 or later."
        Catch ex As DllNotFoundException
            Return "E: guixt.dll not found"
        Catch ex As Exception
            Return "E: guixt.dll not loadable or older than 2026 Q4 1"
        End Try
        If resultPtr = Nothing Then Return ""
        Dim s As String = Marshal.PtrToStringBSTR(resultPtr)
        Marshal.FreeBSTR(resultPtr)
        Return (s)
    End Function

    ''' <summary>
    ''' This method has no service-mode path; it calls the native export with the current thread's
    ''' session handle.
    ''' </summary>
    Public Function LogFileTools(logfile As String) As Boolean
        Dim logfilePtr As IntPtr = Marshal.StringToBSTR(logfile)
        LogFileTools = guixtinter_logfile_ai_tools(privhwndsession, logfilePtr)
        Marshal.FreeBSTR(logfilePtr)
    End Function

    ''' <summary>
    ''' Returns False without sending anything when no service session exists. It can therefore be
    ''' called repeatedly, as Logon and Dispose do.
    ''' </summary>
    Public Function Logoff() As Boolean
        If guixtservicehwnd = Nothing Then Return False
        Logoff = LogoffMsg()
    End Function

    ''' <summary>
    ''' Sends command 1 with the variable name and a reply file path. A -1 reply returns "". A
    ''' positive reply is a global atom number whose name holds the value, and 0 means the value was
    ''' written to the file as UTF-16. The atom or file is deleted after reading, so each reply can
    ''' be read only once.
    ''' </summary>
    Public Function GetVariableMsg(varName As String) As String

        If guixtservicepath = "" Then guixtservicepath = IO.Path.GetTempPath()

        ' The file name includes the service window handle, so handle 132456 gives
        ' guixt_s10_msg.132456.txt. This way parallel sessions write separate files.
        Dim guixttempfilepath As String = guixtservicepath & "\guixt_s10_msg." & guixtservicehwnd.ToString & ".txt"

        ' msg = Command number & chr(0) & varName & chr(0) & filename & chr(0)
        Dim cmdcontent As String = ""
        cmdcontent &= "1" & Chr(0)
        cmdcontent &= varName & Chr(0)
        cmdcontent &= guixttempfilepath & Chr(0)
        Dim result As Integer = S10Msg(cmdcontent)
        If result = -1 Then Return ""
        ' A positive result is an atom number holding the value, otherwise the value is in the file
        If result > 0 Then
            cmdcontent = AtomManagement.GetAtomName(result)
            AtomManagement.DeleteAtom(result)
        Else
            cmdcontent = IO.File.ReadAllText(guixttempfilepath, Encoding.Unicode)
            IO.File.Delete(guixttempfilepath)
        End If

        Return (cmdcontent)

    End Function

    ''' <summary>
    ''' Command 2 carries the name and value inside the message itself. Only a reply of 0 counts as
    ''' success.
    ''' </summary>
    Public Function SetVariableMsg(varName As String, varValue As String) As Boolean
        ' msg = Command number & chr(0) & varName & chr(0) & varValue & chr(0)
        Dim cmdcontent As String = ""
        cmdcontent &= "2" & Chr(0)
        cmdcontent &= varName & Chr(0)
        cmdcontent &= varValue & Chr(0)
        Dim result As Integer = S10Msg(cmdcontent)
        Return result = 0
    End Function

    ''' <summary>
    ''' Uses the same message layout, reply file and reply handling as GetVariableMsg, under command
    ''' 3.
    ''' </summary>
    Public Function GetTextMsg(varName As String) As String

        If guixtservicepath = "" Then guixtservicepath = IO.Path.GetTempPath()

        Dim guixttempfilepath As String = guixtservicepath & "\guixt_s10_msg." & guixtservicehwnd.ToString & ".txt"

        ' msg = Command number & chr(0) & varName & chr(0) & filename & chr(0)
        Dim cmdcontent As String = ""
        cmdcontent &= "3" & Chr(0)
        cmdcontent &= varName & Chr(0)
        cmdcontent &= guixttempfilepath & Chr(0)
        Dim result As Integer = S10Msg(cmdcontent)
        If result = -1 Then Return ""
        ' A positive result is an atom number holding the text, otherwise the text is in the file
        If result > 0 Then
            cmdcontent = AtomManagement.GetAtomName(result)
            AtomManagement.DeleteAtom(result)
        Else
            cmdcontent = IO.File.ReadAllText(guixttempfilepath, Encoding.Unicode)
            IO.File.Delete(guixttempfilepath)
        End If

        Return (cmdcontent)

    End Function

    ''' <summary>
    ''' Command 4 mirrors command 2 for texts, and again only a reply of 0 counts as success.
    ''' </summary>
    Public Function SetTextMsg(varName As String, varValue As String) As Boolean
        ' msg = Command number & chr(0) & varName & chr(0) & varValue & chr(0)
        Dim cmdcontent As String = ""
        cmdcontent &= "4" & Chr(0)
        cmdcontent &= varName & Chr(0)
        cmdcontent &= varValue & Chr(0)
        Dim result As Integer = S10Msg(cmdcontent)

        Return result = 0
    End Function

    ''' <summary>
    ''' These delegate fields are bound in EnsureBound, like the ones declared earlier.
    ''' </summary>
    Private Shared guixtinter_getcontrol As GetControlDelegate
    Private Shared guixtinter_getcontrolwindow As GetControlWindowDelegate
    Private Shared guixtinter_invokecontrolmethod As InvokeControlMethodDelegate

    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Function GetControlDelegate(hwnd As Integer, id As IntPtr, controlno As Integer) As IntPtr

    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Function GetControlWindowDelegate(hwnd As Integer, id As IntPtr, controlno As Integer) As IntPtr
    ''' <summary>
    ''' ptr1 to ptr8 are VARIANT pointers, or zero for absent arguments. mode selects the kind of
    ''' access: 1 comes from GetProperty, 2 from SetProperty and 3 from InvokeMethod.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Function InvokeControlMethodDelegate(hwnd As Integer, ptrcontrol As IntPtr, ptrmethod As IntPtr, mode As Integer, ptr1 As IntPtr, ptr2 As IntPtr, ptr3 As IntPtr, ptr4 As IntPtr, ptr5 As IntPtr, ptr6 As IntPtr, ptr7 As IntPtr, ptr8 As IntPtr) As IntPtr

    ''' <summary>
    ''' Command 5 carries the value string and the reply file path. Replies are read as in
    ''' GetVariableMsg.
    ''' </summary>
    Public Function ValueMsg(valueString As String) As String
        If guixtservicepath = "" Then guixtservicepath = IO.Path.GetTempPath()

        Dim guixttempfilepath As String = guixtservicepath & "\guixt_s10_msg." & guixtservicehwnd.ToString & ".txt"

        ' msg = Command number & chr(0) & valueString & chr(0) & filename & chr(0)
        Dim cmdcontent As String = ""
        cmdcontent &= "5" & Chr(0)
        cmdcontent &= valueString & Chr(0)
        cmdcontent &= guixttempfilepath & Chr(0)
        Dim result As Integer = S10Msg(cmdcontent)
        If result = -1 Then Return ""
        ' A positive result is an atom number holding the value, otherwise the value is in the file
        If result > 0 Then
            cmdcontent = AtomManagement.GetAtomName(result)
            AtomManagement.DeleteAtom(result)
        Else
            cmdcontent = IO.File.ReadAllText(guixttempfilepath, Encoding.Unicode)
            IO.File.Delete(guixttempfilepath)
        End If

        Return (cmdcontent)
    End Function

    ''' <summary>
    ''' Command 6 sends the path and cache as "True" or "False". Replies are read as in
    ''' GetVariableMsg.
    ''' </summary>
    Public Function FilePathMsg(path As String, Optional cache As Boolean = True) As String
        If guixtservicepath = "" Then guixtservicepath = IO.Path.GetTempPath()

        Dim guixttempfilepath As String = guixtservicepath & "\guixt_s10_msg." & guixtservicehwnd.ToString & ".txt"

        ' msg = Command number & chr(0) & filepath & chr(0) & cache & chr(0)
        Dim cmdcontent As String = ""
        cmdcontent &= "6" & Chr(0)
        cmdcontent &= path & Chr(0)
        cmdcontent &= cache.ToString & Chr(0)
        Dim result As Integer = S10Msg(cmdcontent)
        If result = -1 Then Return ""
        ' A positive result is an atom number holding the value, otherwise the value is in the file
        If result > 0 Then
            cmdcontent = AtomManagement.GetAtomName(result)
            AtomManagement.DeleteAtom(result)
        Else
            cmdcontent = IO.File.ReadAllText(guixttempfilepath, Encoding.Unicode)
            IO.File.Delete(guixttempfilepath)
        End If

        Return (cmdcontent)
    End Function

    ''' <summary>
    ''' Builds command 7 from the script name, then name/value pairs, then an extra NUL. Pairs are
    ''' taken as indexes (0,1), (2,3) and so on, so an odd trailing parameter is not sent; for
    ''' example, ("A","1","B") sends only A and 1.
    ''' </summary>
    Public Function InputScriptMsg(ByVal inputScriptName As String, ParamArray parameters() As String) As String
        Dim cmdcontent As String = ""
        cmdcontent &= "7" & Chr(0)
        cmdcontent &= inputScriptName & Chr(0)
        For i = 1 To parameters.Length - 1 Step 2
            cmdcontent &= parameters(i - 1) & Chr(0) & parameters(i) & Chr(0)
        Next
        cmdcontent &= Chr(0)
        ' The reply to command 7 is not checked. Completion is detected by polling command 8
        ' below.
        S10Msg(cmdcontent)

        cmdcontent = "8" & Chr(0)
        ' The sleep grows by 10 ms each round: 20, 30, 40 ms and so on, so 650 ms have passed
        ' after 10 rounds. With the default 60 seconds, the limit of 60000 ms is first exceeded
        ' after 109 rounds, at 61040 ms of summed sleep. Time spent inside SendMessage is not
        ' counted.
        Dim elapsedMs As Integer = 0
        Dim waitTimeMs As Integer = 20
        Do While S10Msg(cmdcontent) = -1
            System.Threading.Thread.Sleep(waitTimeMs)
            elapsedMs += waitTimeMs
            waitTimeMs += 10
            ' IsWindow is checked every round, so a closed front end ends the wait at once instead
            ' of after the timeout.
            If Not IsWindow(guixtservicehwnd) Then Return "SAP GUI terminated, please logon again"
            If elapsedMs > guixtservicetimeout * 1000 Then Return "Timeout after " & guixtservicetimeout.ToString & " seconds. InputScript: " & inputScriptName
        Loop

        ' This catches a window that closed after the last poll, before the error variable is
        ' read.
        If Not IsWindow(guixtservicehwnd) Then Return "SAP GUI terminated, please logon again"

        ' Script errors come back in _s10inputscripterrormessage, with the "E: " prefix stripped
        ' as in Logon. An empty value means success.
        Dim errmsg As String = GetVariableMsg("_s10inputscripterrormessage")
        If errmsg <> "" Then
            If errmsg.StartsWith("E: ") Then
                errmsg = errmsg.Substring(3, errmsg.Length - 3)
            End If
            Return (errmsg)
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Command 11 lowercases the script name with the invariant culture and sends the parameters in
    ''' order, each NUL-terminated, followed by an extra NUL. There is no pairing as in
    ''' InputScriptMsg. The wait loop is the same, and the result is read from the variable
    ''' _vbreturn.
    ''' </summary>
    Public Function ProcessScriptMsg(ByVal ScriptName As String, ParamArray parameters() As String) As String
        Dim cmdcontent As String = ""
        cmdcontent &= "11" & Chr(0)
        cmdcontent &= ScriptName.ToLowerInvariant & Chr(0)
        For i = 0 To parameters.Length - 1
            cmdcontent &= parameters(i) & Chr(0)
        Next
        cmdcontent &= Chr(0)
        S10Msg(cmdcontent)

        cmdcontent = "8" & Chr(0)
        Dim elapsedMs As Integer = 0
        Dim waitTimeMs As Integer = 20
        Do While S10Msg(cmdcontent) = -1
            System.Threading.Thread.Sleep(waitTimeMs)
            elapsedMs += waitTimeMs
            waitTimeMs += 10
            If Not IsWindow(guixtservicehwnd) Then Return "SAP GUI terminated, please logon again"
            If elapsedMs > guixtservicetimeout * 1000 Then Return "Timeout after " & guixtservicetimeout.ToString & " seconds. Script: " & ScriptName
        Loop

        If Not IsWindow(guixtservicehwnd) Then Return "SAP GUI terminated, please logon again"

        Return GetVariableMsg("_vbreturn")

    End Function

    ''' <summary>
    ''' Sends command 9, waits 10 ms and clears the service handle whatever the reply, so later
    ''' calls use the native exports again. The result is True only when the service replied 0.
    ''' </summary>
    Public Function LogoffMsg() As Boolean
        Dim cmdcontent As String = ""
        cmdcontent &= "9" & Chr(0)
        Dim result As Integer = S10Msg(cmdcontent)
        Threading.Thread.Sleep(10)
        guixtservicehwnd = Nothing
        Return result = 0
    End Function

    ''' <summary>
    ''' Sends content as UTF-16 through WM_COPYDATA and returns the receiving window's answer.
    ''' cbData counts 2 bytes per character, including the NULs already in content, so "9" &amp;
    ''' Chr(0) gives 4 bytes. SendMessage is synchronous, so the global buffer can be freed as soon
    ''' as it returns.
    ''' </summary>
    Public Function S10Msg(content As String) As Integer

        Dim cds As New COPYDATASTRUCT
        cds.dwData = New IntPtr(20230627)
        cds.cbData = content.Length * 2
        cds.lpData = Marshal.StringToHGlobalUni(content)

        S10Msg = SendMessage(guixtservicehwnd, WM_COPYDATA, 0, cds)

        Marshal.FreeHGlobal(cds.lpData)

    End Function

#End Region

    ''' <summary>
    ''' Collects up to 50 optional ByRef strings into an array, calls Process_array and copies the
    ''' values back. Trailing Nothing arguments are cut off, while gaps between given ones stay;
    ''' par1 = "a" and par3 = "c" give the array {"a", Nothing, "c"} with parcount 3.
    ''' </summary>
    Public Function Process(funcName As String, Optional ByRef par1 As String = Nothing, Optional ByRef par2 As String = Nothing, Optional ByRef par3 As String = Nothing, Optional ByRef par4 As String = Nothing, Optional ByRef par5 As String = Nothing, Optional ByRef par6 As String = Nothing, Optional ByRef par7 As String = Nothing, Optional ByRef par8 As String = Nothing, Optional ByRef par9 As String = Nothing, Optional ByRef par10 As String = Nothing, Optional ByRef par11 As String = Nothing, Optional ByRef par12 As String = Nothing, Optional ByRef par13 As String = Nothing, Optional ByRef par14 As String = Nothing, Optional ByRef par15 As String = Nothing, Optional ByRef par16 As String = Nothing, Optional ByRef par17 As String = Nothing, Optional ByRef par18 As String = Nothing, Optional ByRef par19 As String = Nothing, Optional ByRef par20 As String = Nothing, Optional ByRef par21 As String = Nothing, Optional ByRef par22 As String = Nothing, Optional ByRef par23 As String = Nothing, Optional ByRef par24 As String = Nothing, Optional ByRef par25 As String = Nothing, Optional ByRef par26 As String = Nothing, Optional ByRef par27 As String = Nothing, Optional ByRef par28 As String = Nothing, Optional ByRef par29 As String = Nothing, Optional ByRef par30 As String = Nothing, Optional ByRef par31 As String = Nothing, Optional ByRef par32 As String = Nothing, Optional ByRef par33 As String = Nothing, Optional ByRef par34 As String = Nothing, Optional ByRef par35 As String = Nothing, Optional ByRef par36 As String = Nothing, Optional ByRef par37 As String = Nothing, Optional ByRef par38 As String = Nothing, Optional ByRef par39 As String = Nothing, Optional ByRef par40 As String = Nothing, Optional ByRef par41 As String = Nothing, Optional ByRef par42 As String = Nothing, Optional ByRef par43 As String = Nothing, Optional ByRef par44 As String = Nothing, Optional ByRef par45 As String = Nothing, Optional ByRef par46 As String = Nothing, Optional ByRef par47 As String = Nothing, Optional ByRef par48 As String = Nothing, Optional ByRef par49 As String = Nothing, Optional ByRef par50 As String = Nothing) As String
        Dim parameters(49) As String
        parameters(0) = par1
        parameters(1) = par2
        parameters(2) = par3
        parameters(3) = par4
        parameters(4) = par5
        parameters(5) = par6
        parameters(6) = par7
        parameters(7) = par8
        parameters(8) = par9
        parameters(9) = par10
        parameters(10) = par11
        parameters(11) = par12
        parameters(12) = par13
        parameters(13) = par14
        parameters(14) = par15
        parameters(15) = par16
        parameters(16) = par17
        parameters(17) = par18
        parameters(18) = par19
        parameters(19) = par20
        parameters(20) = par21
        parameters(21) = par22
        parameters(22) = par23
        parameters(23) = par24
        parameters(24) = par25
        parameters(25) = par26
        parameters(26) = par27
        parameters(27) = par28
        parameters(28) = par29
        parameters(29) = par30
        parameters(30) = par31
        parameters(31) = par32
        parameters(32) = par33
        parameters(33) = par34
        parameters(34) = par35
        parameters(35) = par36
        parameters(36) = par37
        parameters(37) = par38
        parameters(38) = par39
        parameters(39) = par40
        parameters(40) = par41
        parameters(41) = par42
        parameters(42) = par43
        parameters(43) = par44
        parameters(44) = par45
        parameters(45) = par46
        parameters(46) = par47
        parameters(47) = par48
        parameters(48) = par49
        parameters(49) = par50

        Dim n As Integer = parameters.Length
        Do While n > 0
            If parameters(n - 1) IsNot Nothing Then Exit Do
            n -= 1
        Loop

        ' When no argument is given, n is 0 and ReDim to -1 leaves an empty array, so the host
        ' receives parcount 0.
        ReDim Preserve parameters(n - 1)
        Dim s As String = Process_array(funcName, parameters)

        ' Also set the references in the parameters that are given.
        For i = 1 To n
            ' Only arguments that were passed as non-Nothing get written back. A Nothing gap, such
            ' as par2 above, stays Nothing even if the host filled its slot.
            Select Case i
            Case 1
                If par1 IsNot Nothing Then par1 = parameters(i - 1)
            Case 2
                If par2 IsNot Nothing Then par2 = parameters(i - 1)
            Case 3
                If par3 IsNot Nothing Then par3 = parameters(i - 1)
            Case 4
                If par4 IsNot Nothing Then par4 = parameters(i - 1)
            Case 5
                If par5 IsNot Nothing Then par5 = parameters(i - 1)
            Case 6
                If par6 IsNot Nothing Then par6 = parameters(i - 1)
            Case 7
                If par7 IsNot Nothing Then par7 = parameters(i - 1)
            Case 8
                If par8 IsNot Nothing Then par8 = parameters(i - 1)
            Case 9
                If par9 IsNot Nothing Then par9 = parameters(i - 1)
            Case 10
                If par10 IsNot Nothing Then par10 = parameters(i - 1)
            Case 11
                If par11 IsNot Nothing Then par11 = parameters(i - 1)
            Case 12
                If par12 IsNot Nothing Then par12 = parameters(i - 1)
            Case 13
                If par13 IsNot Nothing Then par13 = parameters(i - 1)
            Case 14
                If par14 IsNot Nothing Then par14 = parameters(i - 1)
            Case 15
                If par15 IsNot Nothing Then par15 = parameters(i - 1)
            Case 16
                If par16 IsNot Nothing Then par16 = parameters(i - 1)
            Case 17
                If par17 IsNot Nothing Then par17 = parameters(i - 1)
            Case 18
                If par18 IsNot Nothing Then par18 = parameters(i - 1)
            Case 19
                If par19 IsNot Nothing Then par19 = parameters(i - 1)
            Case 20
                If par20 IsNot Nothing Then par20 = parameters(i - 1)
            Case 21
                If par21 IsNot Nothing Then par21 = parameters(i - 1)
            Case 22
                If par22 IsNot Nothing Then par22 = parameters(i - 1)
            Case 23
                If par23 IsNot Nothing Then par23 = parameters(i - 1)
            Case 24
                If par24 IsNot Nothing Then par24 = parameters(i - 1)
            Case 25
                If par25 IsNot Nothing Then par25 = parameters(i - 1)
            Case 26
                If par26 IsNot Nothing Then par26 = parameters(i - 1)
            Case 27
                If par27 IsNot Nothing Then par27 = parameters(i - 1)
            Case 28
                If par28 IsNot Nothing Then par28 = parameters(i - 1)
            Case 29
                If par29 IsNot Nothing Then par29 = parameters(i - 1)
            Case 30
                If par30 IsNot Nothing Then par30 = parameters(i - 1)
            Case 31
                If par31 IsNot Nothing Then par31 = parameters(i - 1)
            Case 32
                If par32 IsNot Nothing Then par32 = parameters(i - 1)
            Case 33
                If par33 IsNot Nothing Then par33 = parameters(i - 1)
            Case 34
                If par34 IsNot Nothing Then par34 = parameters(i - 1)
            Case 35
                If par35 IsNot Nothing Then par35 = parameters(i - 1)
            Case 36
                If par36 IsNot Nothing Then par36 = parameters(i - 1)
            Case 37
                If par37 IsNot Nothing Then par37 = parameters(i - 1)
            Case 38
                If par38 IsNot Nothing Then par38 = parameters(i - 1)
            Case 39
                If par39 IsNot Nothing Then par39 = parameters(i - 1)
            Case 40
                If par40 IsNot Nothing Then par40 = parameters(i - 1)
            Case 41
                If par41 IsNot Nothing Then par41 = parameters(i - 1)
            Case 42
                If par42 IsNot Nothing Then par42 = parameters(i - 1)
            Case 43
                If par43 IsNot Nothing Then par43 = parameters(i - 1)
            Case 44
                If par44 IsNot Nothing Then par44 = parameters(i - 1)
            Case 45
                If par45 IsNot Nothing Then par45 = parameters(i - 1)
            Case 46
                If par46 IsNot Nothing Then par46 = parameters(i - 1)
            Case 47
                If par47 IsNot Nothing Then par47 = parameters(i - 1)
            Case 48
                If par48 IsNot Nothing Then par48 = parameters(i - 1)
            Case 49
                If par49 IsNot Nothing Then par49 = parameters(i - 1)
            Case 50
                If par50 IsNot Nothing Then par50 = parameters(i - 1)
            End Select
        Next

        Return s
    End Function

    ''' <summary>
    ''' Wraps the string array in one VARIANT holding a SAFEARRAY of BSTRs, so the host can read and
    ''' overwrite elements. After the call, the array is rebuilt from that VARIANT, and because
    ''' parameters is ByRef the caller sees the new array. The returned BSTR is copied and freed,
    ''' and a zero result gives "".
    ''' </summary>
    Public Function Process_array(funcName As String, ByRef parameters As String()) As String

        Dim funcNamePtr As IntPtr = Marshal.StringToBSTR(funcName)
        Dim parcount As Integer = parameters.Length

        ' 4 × SIZEOFVARIANT = 64 bytes of task memory are allocated here. They are freed after the
        ' array has been read back.
        Dim CppParameters_v As IntPtr = Marshal.AllocCoTaskMem(SIZEOFVARIANT * 4)
        Marshal.GetNativeVariantForObject(parameters, CppParameters_v)

        Dim resultPtr As IntPtr = guixtinter_process(privhwndsession, funcNamePtr, parcount, CppParameters_v)

        parameters = CType(Marshal.GetObjectForNativeVariant(CppParameters_v), String())

        Marshal.FreeBSTR(funcNamePtr)
        Marshal.FreeCoTaskMem(CppParameters_v)

        If resultPtr = Nothing Then Return ""

        Dim resultString As String = Marshal.PtrToStringBSTR(resultPtr)

        Marshal.FreeBSTR(resultPtr)

        Return resultString

    End Function

    Public Function GuiWindow() As System.Windows.Forms.NativeWindow
        ' Returns the VB.NET NativeWindow from the SAP session hwnd.
        ' Calling the GuiWindow.ReleaseHandle() is recommended when it will not be used further.
        Dim nw As System.Windows.Forms.NativeWindow

        ' FromHandle returns the NativeWindow already attached to this handle, if there is one, so
        ' repeated calls share one wrapper instead of assigning the handle twice.
        nw = System.Windows.Forms.NativeWindow.FromHandle(privhwndsession)
        If nw IsNot Nothing Then Return nw

        nw = New System.Windows.Forms.NativeWindow()
        ' AssignHandle subclasses the session window, which stays subclassed until ReleaseHandle
        ' is called.
        nw.AssignHandle(privhwndsession)

        Return nw

    End Function

    ''' <summary>
    ''' Shared, so it can be called without an instance, but EnsureBound must already have run. If c
    ''' does not implement IOleWindow, the method returns False without touching the form.
    ''' </summary>
    Public Shared Function EmbedForm(f As System.Windows.Forms.Form, c As Object, Optional x As Integer = 0, Optional y As Integer = 0) As Boolean
        Dim ole As IOleWindow = TryCast(c, IOleWindow)
        If ole Is Nothing Then Return False

        Dim hwnd As IntPtr = Nothing
        ole.GetWindow(hwnd)

        f.WindowState = System.Windows.Forms.FormWindowState.Normal
        f.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        f.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        f.Location = New System.Drawing.Point(x, y)
        ' Reading f.Handle creates the form's window if needed. The host can then reparent it
        ' before Show makes it visible.
        Dim formHwnd As Integer = f.Handle.ToInt32

        guixtinter_embedform(formHwnd, hwnd)
        f.Show()
        Return True
    End Function

    ''' <summary>
    ''' Runs the SAP search help through the host function "searchhelp". The parameters are the
    ''' search help name, technical name, field name, modal ("X" or ""), then selname1, selvalue1 up to
    ''' selname12, selvalue12. The host returns the selected value ("" when nothing was chosen) and
    ''' writes name1, value1 up to name12, value12 of the chosen row in place of the selection pairs.
    ''' </summary>
    Friend Sub executeSearchhelp(sh As sapsearchhelp)
        Dim t As Type = GetType(sapsearchhelp)
        Dim parameters As New List(Of String) From {sh.searchhelp, sh.techname, sh.fieldname, If(sh.modal, "X", "")}
        ' The fields selname1 to selname12 and selvalue1 to selvalue12 are read by reflection, so
        ' they must keep exactly these names in sapsearchhelp. The array ends up with 4 + 24 = 28
        ' entries.
        For i = 1 To 12
            parameters.Add(t.GetField("selname" & i).GetValue(sh))
            parameters.Add(t.GetField("selvalue" & i).GetValue(sh))
        Next
        Dim values As String() = parameters.ToArray()
        sh.selectedvalue = Process_array("searchhelp", values)
        If sh.selectedvalue = "" Then Return
        ' Each result pair is read from the slots that held a selection pair: i = 1 uses values(4)
        ' and values(5), and i = 12 uses values(26) and values(27).
        For i = 1 To 12
            t.GetField("name" & i).SetValue(sh, values(2 + 2 * i))
            t.GetField("value" & i).SetValue(sh, values(3 + 2 * i))
        Next
        ' This line is reached only when the host returned a non-empty selection.
        sh.raiseValueSelected()
    End Sub

    ''' <summary>
    ''' Returns the shared session wrapper bound to the current thread's session handle, creating it
    ''' on first use. The result is Nothing when FromHwnd fails or throws, and an exception also
    ''' shows a message box. _InternalCBN frees the wrapper at the end of each call.
    ''' </summary>
    Public Function GuiSession() As sapguisession

        Try
            If privGuiSession Is Nothing Then
                privGuiSession = New sapguisession
                privGuiSession.myGuiXT = Me
            End If
            If Not privGuiSession.FromHwnd(privhwndsession) Then privGuiSession = Nothing
        Catch ex As Exception
            MsgBox("GuiSession not found: " & ex.Message)
            privGuiSession = Nothing
        End Try

        Return privGuiSession

    End Function

    ''' <summary>
    ''' Sends msg to the host log of the current thread's session and returns the export's Boolean.
    ''' </summary>
    Friend Function writelog(msg As String)
        Dim msgPtr As IntPtr = Marshal.StringToBSTR(msg)
        writelog = guixtinter_writelog(privhwndsession, msgPtr)
        Marshal.FreeBSTR(msgPtr)
    End Function

    ''' <summary>
    ''' The host returns an IUnknown pointer for the control with this id and number. It becomes a
    ''' runtime-callable wrapper that can be used late-bound, and a zero pointer gives Nothing.
    ''' </summary>
    Public Function getcontrol(id As String, Optional controlNo As Integer = 1) As Object

        Dim idPtr As IntPtr = Marshal.StringToBSTR(id)
        Dim resultPtr As IntPtr = guixtinter_getcontrol(privhwndsession, idPtr, controlNo)
        Marshal.FreeBSTR(idPtr)
        If resultPtr = Nothing Then Return Nothing
        getcontrol = Marshal.GetObjectForIUnknown(resultPtr)

    End Function

    ''' <summary>
    ''' Returns the control's window handle, or zero when the host finds none.
    ''' </summary>
    Public Function getcontrolwindow(id As String, Optional controlNo As Integer = 1) As IntPtr

        Dim idPtr As IntPtr = Marshal.StringToBSTR(id)
        getcontrolwindow = guixtinter_getcontrolwindow(privhwndsession, idPtr, controlNo)
        Marshal.FreeBSTR(idPtr)

    End Function

    ''' <summary>
    ''' Returns "X" only when the control has a window that is both visible and enabled. A missing,
    ''' hidden or disabled control gives "".
    ''' </summary>
    Public Function controlIsVisible(id As String, Optional controlNo As Integer = 1) As String

        Dim idPtr As IntPtr = Marshal.StringToBSTR(id)
        Dim hwnd As IntPtr = guixtinter_getcontrolwindow(privhwndsession, idPtr, controlNo)
        Marshal.FreeBSTR(idPtr)
        If hwnd = Nothing OrElse Not IsWindowVisible(hwnd) OrElse Not IsWindowEnabled(hwnd) Then Return ""

        Return "X"

    End Function

    ''' <summary>
    ''' Mode 1 reads a property. Only p1 is passed, and p2 to p8 go as zero pointers. The IDispatch
    ''' reference from GetIDispatchForObject is released after the call, and the result VARIANT is
    ''' converted with CType, so a non-string value becomes its string form.
    ''' </summary>
    Public Function GetProperty(control As Object, propertyName As String, Optional p1 As Object = Nothing) As String
        Dim mode As Integer = 1
        Dim controlPtr As IntPtr = Nothing
        controlPtr = Marshal.GetIDispatchForObject(control)

        Dim propertyNamePtr As IntPtr = Marshal.StringToBSTR(propertyName)

        Dim p1Ptr As IntPtr = Nothing
        Dim p2Ptr As IntPtr = Nothing
        Dim p3Ptr As IntPtr = Nothing
        Dim p4Ptr As IntPtr = Nothing
        Dim p5Ptr As IntPtr = Nothing
        Dim p6Ptr As IntPtr = Nothing
        Dim p7Ptr As IntPtr = Nothing
        Dim p8Ptr As IntPtr = Nothing

        If p1 IsNot Nothing Then
            p1Ptr = Marshal.AllocCoTaskMem(SIZEOFVARIANT)
            Marshal.GetNativeVariantForObject(p1, p1Ptr)
        End If

        Dim resultPtr As IntPtr = guixtinter_invokecontrolmethod(privhwndsession, controlPtr, propertyNamePtr, mode, p1Ptr, p2Ptr, p3Ptr, p4Ptr, p5Ptr, p6Ptr, p7Ptr, p8Ptr)

        Marshal.Release(controlPtr)
        Marshal.FreeBSTR(propertyNamePtr)
        ' FreeCoTaskMem does nothing for a zero pointer, so this line also works when no argument
        ' was given.
        Marshal.FreeCoTaskMem(p1Ptr)

        If resultPtr = Nothing Then Return Nothing
        GetProperty = CType(Marshal.GetObjectForNativeVariant(resultPtr), String)

    End Function

    ''' <summary>
    ''' Mode 2 uses the same marshaling as GetProperty. The result VARIANT is returned as Object,
    ''' and a zero result gives "" rather than Nothing.
    ''' </summary>
    Public Function SetProperty(control As Object, propertyName As String, Optional p1 As Object = Nothing) As Object
        Dim mode As Integer = 2
        Dim controlPtr As IntPtr = Nothing
        controlPtr = Marshal.GetIDispatchForObject(control)

        Dim propertyNamePtr As IntPtr = Marshal.StringToBSTR(propertyName)

        Dim p1Ptr As IntPtr = Nothing
        Dim p2Ptr As IntPtr = Nothing
        Dim p3Ptr As IntPtr = Nothing
        Dim p4Ptr As IntPtr = Nothing
        Dim p5Ptr As IntPtr = Nothing
        Dim p6Ptr As IntPtr = Nothing
        Dim p7Ptr As IntPtr = Nothing
        Dim p8Ptr As IntPtr = Nothing

        If p1 IsNot Nothing Then
            p1Ptr = Marshal.AllocCoTaskMem(SIZEOFVARIANT)
            Marshal.GetNativeVariantForObject(p1, p1Ptr)
        End If

        Dim resultPtr As IntPtr = guixtinter_invokecontrolmethod(privhwndsession, controlPtr, propertyNamePtr, mode, p1Ptr, p2Ptr, p3Ptr, p4Ptr, p5Ptr, p6Ptr, p7Ptr, p8Ptr)

        Marshal.Release(controlPtr)
        Marshal.FreeBSTR(propertyNamePtr)
        Marshal.FreeCoTaskMem(p1Ptr)

        If resultPtr = Nothing Then Return ""
        Return Marshal.GetObjectForNativeVariant(resultPtr)

    End Function

    ' Function for "Runtime"-type Properties
    Public Function InvokeMethod(control As Object, method As String, Optional p1 As Object = Nothing, Optional p2 As Object = Nothing, Optional p3 As Object = Nothing, Optional p4 As Object = Nothing, Optional p5 As Object = Nothing, Optional p6 As Object = Nothing, Optional p7 As Object = Nothing, Optional p8 As Object = Nothing) As Object

        ' Mode 3 calls a method with up to eight arguments. Each non-Nothing argument gets its own
        ' VARIANT, and a Nothing argument is passed as a zero pointer, so a Nothing in the middle
        ' does not shift the arguments after it.
        Dim mode As Integer = 3
        Dim controlPtr As IntPtr = Nothing
        controlPtr = Marshal.GetIDispatchForObject(control)

        Dim methodPtr As IntPtr = Marshal.StringToBSTR(method)

        Dim p1Ptr As IntPtr = Nothing
        Dim p2Ptr As IntPtr = Nothing
        Dim p3Ptr As IntPtr = Nothing
        Dim p4Ptr As IntPtr = Nothing
        Dim p5Ptr As IntPtr = Nothing
        Dim p6Ptr As IntPtr = Nothing
        Dim p7Ptr As IntPtr = Nothing
        Dim p8Ptr As IntPtr = Nothing

        If p1 IsNot Nothing Then
            p1Ptr = Marshal.AllocCoTaskMem(SIZEOFVARIANT)
            Marshal.GetNativeVariantForObject(p1, p1Ptr)
        End If
        If p2 IsNot Nothing Then
            p2Ptr = Marshal.AllocCoTaskMem(SIZEOFVARIANT)
            Marshal.GetNativeVariantForObject(p2, p2Ptr)
        End If
        If p3 IsNot Nothing Then
            p3Ptr = Marshal.AllocCoTaskMem(SIZEOFVARIANT)
            Marshal.GetNativeVariantForObject(p3, p3Ptr)
        End If
        If p4 IsNot Nothing Then
            p4Ptr = Marshal.AllocCoTaskMem(SIZEOFVARIANT)
            Marshal.GetNativeVariantForObject(p4, p4Ptr)
        End If
        If p5 IsNot Nothing Then
            p5Ptr = Marshal.AllocCoTaskMem(SIZEOFVARIANT)
            Marshal.GetNativeVariantForObject(p5, p5Ptr)
        End If
        If p6 IsNot Nothing Then
            p6Ptr = Marshal.AllocCoTaskMem(SIZEOFVARIANT)
            Marshal.GetNativeVariantForObject(p6, p6Ptr)
        End If
        If p7 IsNot Nothing Then
            p7Ptr = Marshal.AllocCoTaskMem(SIZEOFVARIANT)
            Marshal.GetNativeVariantForObject(p7, p7Ptr)
        End If
        If p8 IsNot Nothing Then
            p8Ptr = Marshal.AllocCoTaskMem(SIZEOFVARIANT)
            Marshal.GetNativeVariantForObject(p8, p8Ptr)
        End If

        Dim resultPtr As IntPtr = guixtinter_invokecontrolmethod(privhwndsession, controlPtr, methodPtr, mode, p1Ptr, p2Ptr, p3Ptr, p4Ptr, p5Ptr, p6Ptr, p7Ptr, p8Ptr)

        Marshal.Release(controlPtr)
        Marshal.FreeBSTR(methodPtr)
        Marshal.FreeCoTaskMem(p1Ptr)
        Marshal.FreeCoTaskMem(p2Ptr)
        Marshal.FreeCoTaskMem(p3Ptr)
        Marshal.FreeCoTaskMem(p4Ptr)
        Marshal.FreeCoTaskMem(p5Ptr)
        Marshal.FreeCoTaskMem(p6Ptr)
        Marshal.FreeCoTaskMem(p7Ptr)
        Marshal.FreeCoTaskMem(p8Ptr)

        If resultPtr = Nothing Then Return Nothing

        InvokeMethod = Marshal.GetObjectForNativeVariant(resultPtr)

    End Function

    ''' <summary>
    ''' Passes retry_status to the retry export for the current thread's session and returns its
    ''' result.
    ''' </summary>
    Public Function Retry(Optional retry_status As Boolean = True) As Boolean
        Retry = guixtinter_retry(privhwndsession, retry_status)
    End Function

    ''' <summary>
    ''' Passes the flag to its own export for the current session, in the same way as Retry.
    ''' </summary>
    Public Function NoInputscriptProcessing(Optional retry_status As Boolean = True) As Boolean
        NoInputscriptProcessing = guixtinter_no_inputscript_processing(privhwndsession, retry_status)
    End Function

    ''' <summary>
    ''' Runs the host's event processing for the current thread's session.
    ''' </summary>
    Public Function DoEvents() As Boolean
        DoEvents = guixtinter_doevents(privhwndsession)
    End Function

    ''' <summary>
    ''' New IntPtr(-1) is the pseudo-handle for the current process, the same value
    ''' GetCurrentProcess returns. PrivateUsage is the process's private committed bytes, and 0 is
    ''' returned when the query fails.
    ''' </summary>
    Private Shared Function PrivateBytes() As Long
        Dim pmc As New PROCESS_MEMORY_COUNTERS_EX()
        pmc.cb = CType(Marshal.SizeOf(GetType(PROCESS_MEMORY_COUNTERS_EX)), UInteger)
        If GetProcessMemoryInfo(New IntPtr(-1), pmc, pmc.cb) Then
            Return CType(pmc.PrivateUsage.ToUInt64(), Long)
        Else
            Return 0
        End If

    End Function

#Region "Get Methodinfo"

    ''' <summary>
    ''' Describes a public instance method as text: "S" plus the parameter count, then one
    ''' CRLF-separated, tab-separated line per parameter with position, name, type, Optional or
    ''' Required, and default. Errors come back as E11 to E14 followed by a tab. For example, Foo(a
    ''' As Integer, Optional b As String = "x") gives "S2", then "1 a Int32 Required" with an empty
    ''' default, then "2 b String Optional x".
    ''' </summary>
    Public Function GetMethodMetaInfo(methodName As String, className As String, dllPath As String) As String
        Dim key As String = (dllPath & "." & className & "." & methodName).ToLower

        ' Checking if the method already exists within the class
        Dim m As System.Reflection.MethodInfo = Nothing
        Dim assembly As System.Reflection.Assembly = Nothing
        Dim t As System.Type = Nothing

        ' A cached entry is reused even when its method is Nothing. It then produces E14 without
        ' loading the library again.
        If methoddict.ContainsKey(key) Then
            m = methoddict(key)
            t = typedict(key)
        Else
            ' Unlike _InternalCBN, there is no shortcut for ixrefen.dll here; the path is always
            ' loaded as a file.
            Try
                assembly = System.Reflection.Assembly.UnsafeLoadFrom(dllPath)
            Catch ex As Exception
                Return "E11" & ChrW(9) & ex.Message
            End Try
            If assembly Is Nothing Then
                Return "E12" & ChrW(9) & "Class library '" & dllPath & "'not found"
            End If

            ' Uses the same first-match, case-insensitive class lookup as _InternalCBN.
            For Each pt As Type In assembly.GetExportedTypes()
                If pt.Name.ToLower = className.ToLower Then
                    t = pt
                    Exit For
                End If
            Next

            If t Is Nothing Then
                Return "E13" & ChrW(9) & "Class '" & className & "'not found"
            End If

            m = t.GetMethod(methodName, System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.IgnoreCase)

            methoddict.Add(key, m)
            typedict.Add(key, t)
        End If

        If m Is Nothing Then
            Return "E14" & ChrW(9) & "Method '" & methodName & "'not found"
        End If

        Dim par() As System.Reflection.ParameterInfo = m.GetParameters()

        Dim result As String = "S" & par.Count.ToString

        For Each p As System.Reflection.ParameterInfo In m.GetParameters
            Dim typeName As String = p.ParameterType.ToString
            ' Only the "System." prefix is removed, so System.Int32 becomes Int32 and
            ' System.String[] becomes String[]. Other namespaces stay in full.
            If typeName.StartsWith("System.") Then typeName = typeName.Substring(7)

            Dim optional_required As String
            If p.IsOptional Then optional_required = "Optional" Else optional_required = "Required"

            Dim def As String = ""
            ' DefaultValue is DBNull for a parameter without a default, and DBNull's ToString is
            ' "". Required parameters therefore end with an empty default column.
            If p.DefaultValue IsNot Nothing Then def = p.DefaultValue.ToString()
            result &= vbCrLf & (p.Position + 1).ToString & ChrW(9) & p.Name & ChrW(9) & typeName & ChrW(9) & optional_required & ChrW(9) & def
        Next

        Return result

    End Function
#End Region

    Public Shared Function OCXUTF8(str As String) As String
        ' The source in files is converted to ANSI since Latin1 is not supported in OLE
        ' Hence we have to convert the VBscript to UTF8.
        ' This function should be called once per application and script.
        If str Is Nothing Then Return ""
        ' The string is turned back into bytes with the default ANSI code page, and those bytes
        ' are read as UTF-8. For example, the two characters Ã¤, stored as bytes C3 A4, become ä.
        Dim b As Byte() = System.Text.Encoding.Default.GetBytes(str)
        Return System.Text.Encoding.UTF8.GetChars(b)
    End Function

    Public Shared Function MyTrim(str As String) As String
        ' Nothing becomes "", so callers can trim a missing value without checking for it first.
        If str Is Nothing Then Return ""
        Return str.Trim()
    End Function
    Public Function Version() As String

        Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString
    End Function
    ''' <summary>
    ''' Sends WM_KEYDOWN with lParam 1, a repeat count of one, and then WM_KEYUP with
    ''' &amp;HC0000001. With modeSend, each message is handled before the call continues; otherwise
    ''' both are queued and the method returns at once. The result is always "X".
    ''' </summary>
    Public Function [Enter](ByVal hwnd As IntPtr, Optional keyCode As UInteger = VirtualKey.VK_ENTER, Optional modeSend As Boolean = False) As String

        If modeSend Then
            SendMessage(hwnd, WM_KEYDOWN, keyCode, &H1)
            SendMessage(hwnd, WM_KEYUP, keyCode, state_up Or 1UI)
        Else
            PostMessage(hwnd, WM_KEYDOWN, keyCode, &H1)
            PostMessage(hwnd, WM_KEYUP, keyCode, state_up Or 1UI)
        End If

        [Enter] = "X"
    End Function

    ''' <summary>
    ''' Posts one WM_CHAR per UTF-16 code unit. The messages are queued and may be processed after
    ''' this method returns.
    ''' </summary>
    Function PostString(ByVal hwnd As IntPtr, str As String) As String
        For Each c As Char In str
            PostMessage(hwnd, WM_CHAR, AscW(c), 0)
        Next
        PostString = "X"

    End Function

    ''' <summary>
    ''' Only posts WM_SETFOCUS to the window; the keyboard focus that Windows tracks is not changed.
    ''' </summary>
    Function SetFocus(ByVal hwnd As IntPtr) As String
        PostMessage(hwnd, WM_SETFOCUS, 0, 0)
        SetFocus = "X"
    End Function

    Public Sub ApplicationDoEvents()
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Tokens are looked for in this order: ASYNC, POPUP, CLICK, DOUBLECLICK, WAIT, CLASS. For the
    ''' first one found, the text before it is sent by a recursive call, the token is acted on, and
    ''' the text after it is handled recursively. Text without tokens goes to SendKeys. For example,
    ''' "abc{WAIT=500}~" sends "abc", sleeps 500 ms, then sends "~".
    ''' </summary>
    Public Function WindowSendKeys(mykeys As String, Optional hwnd As Integer = Nothing) As String
        ' Send keys to window. Syntax: {CLASS=<window class>}{CLICK}{POPUP}{ALT-X}<any string>{DOUBLECLICK}{WAIT=<ms>}{ASYNC}

        If mykeys = "" Then Return ""

        ' Without hwnd, the current thread's session handle is used. If none is recorded, nothing
        ' is sent and "" is returned.
        If hwnd = Nothing Then
            Dim threadnumber As Integer = Threading.Thread.CurrentThread.ManagedThreadId
            If threadwindowdict.ContainsKey(threadnumber) Then
                hwnd = threadwindowdict.Item(threadnumber)
            Else
                Return ""
            End If
        End If

        Try
            Dim indexasync As Integer = mykeys.IndexOf("{ASYNC}")
            ' Everything after {ASYNC} is sent from a new thread 100 ms later, while the text
            ' before it is sent now on this thread. The method does not wait for the asynchronous
            ' part.
            If indexasync >= 0 Then
                Dim p As New popupsendkeys
                p.parent = hwnd
                p.popupkeys = mykeys.Substring(indexasync + "{ASYNC}".Length)
                Dim t As New Threading.Thread(AddressOf sendkeysasync)
                t.Start(p)
                If indexasync > 0 Then Return WindowSendKeys(mykeys.Substring(0, indexasync), hwnd)
                Return ""
            End If

            Dim indexpopup As Integer = mykeys.IndexOf("{POPUP}")
            ' The text after {POPUP} goes to the next foreground window other than hwnd, which a
            ' background thread looks for. This call returns after 20 ms without waiting for it.
            If indexpopup >= 0 Then
                If indexpopup > 0 Then WindowSendKeys(mykeys.Substring(0, indexpopup), hwnd)
                Return WindowSendKeysPopup(mykeys.Substring(indexpopup + "{POPUP}".Length), hwnd)
            End If

            Dim indexclick As Integer = mykeys.IndexOf("{CLICK}")
            ' The click happens at the current cursor position, because mouse_event is called
            ' without a move flag.
            If indexclick >= 0 Then
                If indexclick > 0 Then WindowSendKeys(mykeys.Substring(0, indexclick), hwnd)
                mouse_event(MOUSEEVENTF_LEFTDOWN, 0, 0, 0, 0)    'LeftDown
                mouse_event(MOUSEEVENTF_LEFTUP, 0, 0, 0, 0)    'LeftUp
                Return WindowSendKeys(mykeys.Substring(indexclick + "{CLICK}".Length), hwnd)
            End If

            Dim indexdoubleclick As Integer = mykeys.IndexOf("{DOUBLECLICK}")
            If indexdoubleclick >= 0 Then
                If indexdoubleclick > 0 Then WindowSendKeys(mykeys.Substring(0, indexdoubleclick), hwnd)
                mouse_event(MOUSEEVENTF_LEFTDOWN, 0, 0, 0, 0)    'LeftDown
                mouse_event(MOUSEEVENTF_LEFTUP, 0, 0, 0, 0)    'LeftUp
                ' The second click follows DoubleClickTime - 20 ms after the first, so a 500 ms
                ' setting gives 480 ms.
                System.Threading.Thread.Sleep(System.Windows.Forms.SystemInformation.DoubleClickTime - 20)
                mouse_event(MOUSEEVENTF_LEFTDOWN, 0, 0, 0, 0)    'LeftDown
                mouse_event(MOUSEEVENTF_LEFTUP, 0, 0, 0, 0)    'LeftUp
                Return WindowSendKeys(mykeys.Substring(indexdoubleclick + "{DOUBLECLICK}".Length), hwnd)
            End If

            Dim indexwait As Integer = mykeys.IndexOf("{WAIT=")
            If indexwait >= 0 Then
                If indexwait > 0 Then WindowSendKeys(mykeys.Substring(0, indexwait), hwnd)
                mykeys = mykeys.Substring(indexwait + "{WAIT=".Length)
                Dim indexclosewait As Integer = mykeys.IndexOf("}")
                ' The wait time is parsed from the text before "}", and text that is not a number
                ' waits 0 ms. If there is no "}", or it directly follows "=", the token is dropped
                ' and the text after "{WAIT=" falls through to the later checks.
                If indexclosewait > 0 Then
                    Dim iwait As Integer = 0
                    Integer.TryParse(mykeys.Substring(0, indexclosewait), iwait)
                    Threading.Thread.Sleep(iwait)
                    Return WindowSendKeys(mykeys.Substring(indexclosewait + 1), hwnd)
                End If
            End If

            Dim indexclass As Integer = mykeys.IndexOf("{CLASS=")
            If indexclass >= 0 Then
                If indexclass > 0 Then WindowSendKeys(mykeys.Substring(0, indexclass), hwnd)
                mykeys = mykeys.Substring(indexclass + "{CLASS=".Length)
                Dim indexendclass As Integer = mykeys.IndexOf("}")
                ' FindWindowEx looks only among the direct children of hwnd. When no child of that
                ' class exists, the keys go to hwnd itself.
                If indexendclass > 0 Then
                    Dim classname As String = mykeys.Substring(0, indexendclass)
                    Dim newhwnd As IntPtr = FindWindowEx(hwnd, Nothing, classname, Nothing)
                    If newhwnd <> Nothing Then hwnd = newhwnd
                    Return WindowSendKeys(mykeys.Substring(indexendclass + 1), hwnd)
                End If
            End If

            ' SendKeys types into whichever window is active, so hwnd is brought to the foreground
            ' first. Windows can refuse SetForegroundWindow, in which case the keys reach the
            ' window that stays active.
            SetForegroundWindow(hwnd)

            System.Windows.Forms.SendKeys.SendWait(mykeys)
            System.Windows.Forms.SendKeys.Flush()

        Catch ex As Exception
            ' Errors such as a malformed SendKeys string are returned as text rather than thrown.
            Return ex.Message
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Starts the background search for the popup and returns "" after 20 ms, so the keys reach the
    ''' popup later.
    ''' </summary>
    Friend Function WindowSendKeysPopup(mykeys As String, hwnd As Integer) As String
        Dim p As New popupsendkeys
        p.parent = hwnd
        p.popupkeys = mykeys
        Dim t As New Threading.Thread(AddressOf sendtopopup)
        t.Start(p)
        System.Threading.Thread.Sleep(20)

        Return ""
    End Function

    ''' <summary>
    ''' Thread entry for {ASYNC}. It waits 100 ms, which gives the text before the token a head
    ''' start, then sends to the saved window.
    ''' </summary>
    Public Sub sendkeysasync(p As popupsendkeys)
        Threading.Thread.Sleep(100)

        WindowSendKeys(p.popupkeys, p.parent)

    End Sub

    ''' <summary>
    ''' Polls the foreground window up to 500 times, with 20 ms sleeps, about 10 seconds in all,
    ''' until it is a visible, enabled window other than the parent. If none appears, fgh keeps the
    ''' last foreground handle, which can be the parent itself, and the keys still go there when it
    ''' is non-zero.
    ''' </summary>
    Public Sub sendtopopup(p As popupsendkeys)
        Dim count As Integer = 0
        Dim fgh As Integer = 0
        Do While count < 500
            fgh = GetForegroundWindow
            System.Threading.Thread.Sleep(20)
            If fgh <> p.parent AndAlso IsWindowVisible(fgh) AndAlso IsWindowEnabled(fgh) Then
                Exit Do
            End If
            count += 1
        Loop
        If fgh Then
            System.Threading.Thread.Sleep(100)
            WindowSendKeys(p.popupkeys, fgh)
        End If

    End Sub

    ''' <summary>
    ''' Returns up to 255 ANSI characters of the foreground window's title, or Nothing when it has
    ''' no title or the call fails.
    ''' </summary>
    Friend Function GetActiveWindowTitle() As String
        Const nChars As Integer = 256
        Dim Buff As New StringBuilder(nChars)

        If GetWindowText(GetForegroundWindow, Buff, Buff.Capacity) > 0 Then
            Return Buff.ToString
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Characters below space, such as tab 9 or CR 13, are sent as key presses, since those codes
    ''' match VK_TAB and VK_ENTER. Every other character goes as a WM_CHAR. All are sent
    ''' synchronously, so they arrive in order.
    ''' </summary>
    Public Function SendString(hwnd As IntPtr, str As String) As String
        For Each c As Char In str
            If c < " "c Then
                [Enter](hwnd, AscW(c), True)
            Else
                SendMessage(hwnd, WM_CHAR, AscW(c), 0)
            End If
        Next
        SendString = "X"

    End Function

    Public Function GetWindowClass(hwnd As IntPtr) As String
        ' The buffer holds 512 characters, while at most 256 are
        ' requested.
        Dim buf As String = Space(512)
        ' GetClassName writes at most 255 characters plus a terminator and returns the count, so
        ' Substring keeps only the class name.
        Dim r As Integer = GetClassName(hwnd, buf, 256)
        If r <= 0 Then Return ""
        Return buf.Substring(0, r)
    End Function

    ''' <summary>
    ''' Depth-first, pre-order search: it tests hwnd itself before its children, and each child's
    ''' whole subtree before the next sibling. Class names are compared exactly, including case. The
    ''' first match is returned, or zero if there is none.
    ''' </summary>
    Public Function SearchChildWindowByClassname(hwnd As IntPtr, className As String) As IntPtr

        ' search for the child window within the given window handle which has the given class name

        If hwnd = Nothing Then Return Nothing
        If GetWindowClass(hwnd) = className Then Return hwnd
        hwnd = GetWindow(hwnd, GW_CHILD)
        Do While hwnd <> Nothing
            Dim hwnd1 As IntPtr = SearchChildWindowByClassname(hwnd, className)
            If hwnd1 <> Nothing Then Return hwnd1
            hwnd = GetWindow(hwnd, GW_HWNDNEXT)
        Loop
        Return Nothing

    End Function

    Friend Function popupmenu() As IntPtr
        ' This external procedure returns the
        ' window handle of a window having a specified
        ' class and title. In this case the class
        ' must be "#32768" and the title must be Nothing
        ' since this is a popup menu Window. 
        ' It is not necessary to provide the title since
        ' the class name #32768 is used exclusively for
        ' popup window classes.
        popupmenu = FindWindow("#32768", Nothing)

    End Function

    ''' <summary>
    ''' wLo is masked to its low 16 bits, and wHi is placed above it. For example, MakeDWord(5, 2) =
    ''' 2 × 65536 + 5 = 131077, which is &amp;H20005.
    ''' </summary>
    Friend Function MakeDWord(wLo As Integer, wHi As Integer) As UInt32
        Return CType(wHi * &H10000 + (wLo And &HFFFFL), UInt32)
    End Function

    ' <summary>Performs application-defined tasks associated with
    ' freeing, releasing, or resetting unmanaged resources.</summary>
    Public Sub ClaudeDispose() Implements IDisposable.Dispose
        ' Dispose(True) logs off any open service session, and SuppressFinalize then skips
        ' finalization for this object.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


    ' <summary>
    ' Dispose(bool disposing) executes in two distinct scenarios.
    ' If disposing equals true, the method has been called directly
    ' or indirectly by a user's code. Managed and unmanaged resources
    ' can be disposed.
    ' If disposing equals false, the method has been called by the 
    ' runtime from inside the finalizer and you should not reference 
    ' other objects. Only unmanaged resources can be disposed.
    ' </summary>
    ' <param name="disposing"></param>
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Check to see if Dispose has already been called.
        If Not Me.disposed Then
            ' If disposing equals true, dispose all managed
            ' and unmanaged resources.
            If disposing Then
                ' Note disposing has been done.
                disposed = True

            End If
        End If
        ' Logoff runs on every Dispose call, whether or not disposed was already set. It does
        ' nothing when no service session is open.
        Logoff()
    End Sub

    ''' <summary>
    ''' Windows virtual-key codes. Some names are aliases that share a code; for example, VK_PLUS,
    ''' VK_ADD and VK_EQUAL are all 187. VK_ENTER is the default key of Enter.
    ''' </summary>
    Friend Enum VirtualKey As Integer
        VK_LBUTTON = 1
        VK_RBUTTON = 2
        VK_CTRLBREAK = 3
        VK_MBUTTON = 4
        VK_BACKSPACE = 8
        VK_TAB = 9
        VK_ENTER = 13
        VK_SHIFT = 16
        VK_CONTROL = 17
        VK_ALT = 18
        VK_PAUSE = 19
        VK_CAPSLOCK = 20
        VK_ESCAPE = 27
        VK_SPACE = 32
        VK_PAGEUP = 33
        VK_PAGEDOWN = 34
        VK_END = 35
        VK_HOME = 36
        VK_LEFT = 37
        VK_UP = 38
        VK_RIGHT = 39
        VK_DOWN = 40
        VK_PRINTSCREEN = 44
        VK_INSERT = 45
        VK_DELETE = 46
        VK_0 = 48
        VK_1 = 49
        VK_2 = 50
        VK_3 = 51
        VK_4 = 52
        VK_5 = 53
        VK_6 = 54
        VK_7 = 55
        VK_8 = 56
        VK_9 = 57
        VK_A = 65
        VK_B = 66
        VK_C = 67
        VK_D = 68
        VK_E = 69
        VK_F = 70
        VK_G = 71
        VK_H = 72
        VK_I = 73
        VK_J = 74
        VK_K = 75
        VK_L = 76
        VK_M = 77
        VK_N = 78
        VK_O = 79
        VK_P = 80
        VK_Q = 81
        VK_R = 82
        VK_S = 83
        VK_T = 84
        VK_U = 85
        VK_V = 86
        VK_W = 87
        VK_X = 88
        VK_Y = 89
        VK_Z = 90
        VK_LWINDOWS = 91
        VK_RWINDOWS = 92
        VK_APPSPOPUP = 93
        VK_NUMPAD_0 = 96
        VK_NUMPAD_1 = 97
        VK_NUMPAD_2 = 98
        VK_NUMPAD_3 = 99
        VK_NUMPAD_4 = 100
        VK_NUMPAD_5 = 101
        VK_NUMPAD_6 = 102
        VK_NUMPAD_7 = 103
        VK_NUMPAD_8 = 104
        VK_NUMPAD_9 = 105
        VK_NUMPAD_MULTIPLY = 106
        VK_NUMPAD_ADD = 107
        VK_NUMPAD_PLUS = 107
        VK_NUMPAD_SUBTRACT = 109
        VK_NUMPAD_MINUS = 109
        VK_NUMPAD_MOINS = 109
        VK_NUMPAD_DECIMAL = 110
        VK_NUMPAD_POINT = 110
        VK_NUMPAD_DIVIDE = 111
        VK_F1 = 112
        VK_F2 = 113
        VK_F3 = 114
        VK_F4 = 115
        VK_F5 = 116
        VK_F6 = 117
        VK_F7 = 118
        VK_F8 = 119
        VK_F9 = 120
        VK_F10 = 121
        VK_F11 = 122
        VK_F12 = 123
        VK_NUMLOCK = 144
        VK_SCROLL = 145
        VK_LSHIFT = 160
        VK_RSHIFT = 161
        VK_LCONTROL = 162
        VK_RCONTROL = 163
        VK_LALT = 164
        VK_RALT = 165
        VK_POINTVIRGULE = 186
        VK_ADD = 187
        VK_PLUS = 187
        VK_EQUAL = 187
        VK_VIRGULE = 188
        VK_SUBTRACT = 189
        VK_MINUS = 189
        VK_MOINS = 189
        VK_UNDERLINE = 189
        VK_POINT = 190
        VK_SLASH = 191
        VK_TILDE = 192
        VK_LEFTBRACKET = 219
        VK_BACKSLASH = 220
        VK_RIGHTBRACKET = 221
        VK_QUOTE = 222
        VK_APOSTROPHE = 222
    End Enum

End Class
