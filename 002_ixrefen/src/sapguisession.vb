' Automates a SAP GUI Scripting session: an instance either logs on with a connection string and
' credentials, or attaches to an already open session by window handle. It then sets and reads
' screen fields, presses buttons and sends commands, and copies grids, trees, table controls and
' combo box entries into a DataTable or an S10Net.Folder. Every element lookup runs against the
' cached active window. Each action that may change the screen re-reads that window, and each
' reassignment of it clears the cached grid, tree and table lookups. One scripting engine is
' shared by all instances, while the connection, session and window belong to each instance.
' Messages and log lines go to the S10Net user session when S10Active is true; otherwise they go
' to message boxes, exceptions, a guixt object or the console.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public Class sapguisession
    ''' <summary>
    ''' Logon data from the five-argument constructor. Logon reads it for the first connection and
    ''' for relogon. NewSession copies it into the new instance so that instance can log on again on
    ''' its own.
    ''' </summary>
    Dim privConnectionString As String
    Dim privLogonClient As String
    Dim privLogonUser As String
    Dim privLogonPassword As String
    Dim privLogonLanguage As String
    ''' <summary>
    ''' Three-state cache for S10Active. -1 means the process name has not been checked yet; 1 and 0
    ''' hold the result of that single check.
    ''' </summary>
    Dim privS10Active As Integer = -1

    ''' <summary>
    ''' When set, WriteLog forwards to it and Logon no longer requires SetLicense.
    ''' </summary>
    Friend myGuiXT As guixt

    ''' <summary>
    ''' True only when the current process has one specific name. InfoMessage, ErrorMessage and
    ''' WriteLog branch on it. The process name is read once per instance, on first access.
    ''' </summary>
    Public ReadOnly Property S10Active As Boolean
        Get
            If privS10Active = -1 Then
                If Process.GetCurrentProcess().ProcessName = "smaragdwork" Then
                    privS10Active = 1
                Else
                    privS10Active = 0
                End If
            End If
            Return (privS10Active = 1)
        End Get
    End Property

    ''' <summary>
    ''' Shows a non-fatal notice. With S10Active it goes through the user session. Otherwise a modal
    ''' message box blocks until the user closes it.
    ''' </summary>
    Private Sub InfoMessage(ByVal msg As String)
        If S10Active Then
            Call UserSession.ic.InfoMessage("", msg)
        Else
            MessageBox.Show(msg, "Information")
        End If
    End Sub
    ''' <summary>
    ''' Logs first, then reports. With S10Active the call returns to the caller, so code after
    ''' ErrorMessage keeps running. Otherwise it throws, so callers outside that process never reach
    ''' the lines after the call.
    ''' </summary>
    Private Sub ErrorMessage(ByVal msg As String)
        Call WriteLog("ErrorMessage: " + msg)
        If S10Active Then
            Call UserSession.ic.ErrorMessage("", msg)
        Else
            Throw New Exception("Errormessage in ixrefen.dll: " + msg)
        End If
    End Sub
    ''' <summary>
    ''' The engine is a shared field, so once any instance has created or attached it, every
    ''' instance returns the same object.
    ''' </summary>
    Public ReadOnly Property GuiApplication() As SAPFEWSELib.GuiApplication
        Get
            Return sharedGuiApplication
        End Get
    End Property
    Public ReadOnly Property GuiConnection() As SAPFEWSELib.GuiConnection
        Get
            Return privGuiConnection
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing after Logoff even if a session reference were left over, because the
    ''' connection check comes first.
    ''' </summary>
    Public ReadOnly Property GuiSession() As SAPFEWSELib.GuiSession
        Get
            If privGuiConnection Is Nothing Then Return Nothing
            Return privGuiSession
        End Get
    End Property
    ''' <summary>
    ''' Used for messages, event logging, the logon language and the trace file name. Code paths
    ''' that reach it outside S10Active depend on S10Net.Any.UserSession being available.
    ''' </summary>
    Public Shared ReadOnly Property UserSession As S10Net.session
        Get
            Return S10Net.Any.UserSession
        End Get
    End Property
    ''' <summary>
    ''' Opens another SAP GUI session on the same connection with the "/O" command plus tcode, and
    ''' returns a new instance bound to it. Returns Nothing when this instance has no connection or
    ''' session, or when the status bar shows type "E" while waiting for the new session.
    ''' </summary>
    Public Function NewSession(ByVal tcode As String) As sapguisession
        If privGuiConnection Is Nothing Then Return Nothing
        If privGuiSession Is Nothing Then Return Nothing

        Dim regMessage As String = ""
        ' The registry is written once and checked again. If the settings are still wrong, the
        ' user only gets an information message and the new session is still opened.
        If Not checkRegistry(regMessage) Then
            Call adjustRegistry()
            If Not checkRegistry(regMessage) Then
                Call InfoMessage(regMessage)
            End If
        End If
        Call WriteLog("New Session")
        ' The count is taken before "/O" is sent; the wait loop below compares against it. With 9
        ' or more sessions already open, ErrorMessage throws outside S10Active, and under
        ' S10Active processing continues.
        Dim cnt As Integer = privGuiConnection.Sessions.Length
        If cnt > 8 Then
            Call ErrorMessage("NewSession(): Maximum session count 8 exceeded")
        End If
        Call Enter("/O" + tcode)
        ' Polls every 100 ms until the session count differs from the value read before the
        ' command was sent, or until the status bar reports that no session could be opened.
        Do While cnt = privGuiConnection.Sessions.Length
            If MessageType = "E" Then Return Nothing
            Threading.Thread.Sleep(100)
        Loop
        ' The new instance shares the connection and copies the logon data, so its Enter can
        ' relogon with the same credentials.
        Dim myNewSession As New sapguisession
        With myNewSession
            .privGuiConnection = privGuiConnection
            .privConnectionString = privConnectionString
            .privLogonClient = privLogonClient
            .privLogonUser = privLogonUser
            .privLogonPassword = privLogonPassword
            .privLogonLanguage = privLogonLanguage

            ' The newest session is taken as the last entry of Sessions. For example, with 3
            ' sessions before and 4 after "/O", index 3 is used.
            .privGuiSession = privGuiConnection.Sessions(privGuiConnection.Sessions.Length - 1)
            .privActiveWindow = .privGuiSession.ActiveWindow
            .privGuiSession.TestToolMode = 1 ' für die Auswertbarkeit
            ' privActiveWindow is set before Maximize, and its setter leaves the new instance with
            ' empty control caches.
            .privActiveWindow.Maximize()
        End With
        Return myNewSession
    End Function
    ''' <summary>
    ''' Program name plus the screen number padded to four digits: program SAPMSDYP and number 10
    ''' give "SAPMSDYP.0010". Enter compares this value before and after a command to detect a
    ''' screen change.
    ''' </summary>
    Public ReadOnly Property ScreenId() As String
        Get
            If privGuiConnection Is Nothing Then Return ""
            If privGuiSession Is Nothing Then Return ""
            Return privGuiSession.Info.Program + "." + privGuiSession.Info.ScreenNumber.ToString("D4")
        End Get
    End Property
    ''' <summary>
    ''' The active window caption; Enter writes it to the log after each command.
    ''' </summary>
    Public ReadOnly Property ScreenTitle() As String
        Get
            If privGuiConnection Is Nothing Then Return ""
            If privActiveWindow Is Nothing Then Return ""
            Return privActiveWindow.Text
        End Get
    End Property
    ''' <summary>
    ''' Every assignment goes through this setter, and it clears the grid, tree and table caches.
    ''' The next GuiGridViews, GuiTrees or GuiTableControl access therefore searches the current
    ''' window again. Reading returns Nothing while no connection exists.
    ''' </summary>
    Private Property privActiveWindow() As SAPFEWSELib.GuiFrameWindow
        Get
            If privGuiConnection Is Nothing Then Return Nothing
            Return myActiveWindow
        End Get
        Set(value As SAPFEWSELib.GuiFrameWindow)
            myActiveWindow = value
            myActiveGridViews = Nothing
            myActiveTrees = Nothing

            myActiveTable = Nothing
            myActiveTableName = ""
        End Set
    End Property
    ''' <summary>
    ''' Shortcut to the first grid found on the screen, or Nothing when there is none.
    ''' </summary>
    Public ReadOnly Property GuiGridView As SAPFEWSELib.GuiGridView
        Get
            If privGuiSession Is Nothing Then Return Nothing
            If GuiGridViews.Count = 0 Then
                Return Nothing
            Else
                Return GuiGridViews(0)
            End If
        End Get
    End Property
    ''' <summary>
    ''' The grid list is filled on first access by walking the active window, and reused until the
    ''' window is reassigned. An empty list is a valid cached result.
    ''' </summary>
    Public ReadOnly Property GuiGridViews As List(Of SAPFEWSELib.GuiGridView)
        Get
            If privGuiSession Is Nothing Then Return Nothing
            If myActiveGridViews IsNot Nothing Then Return myActiveGridViews
            myActiveGridViews = FindGridViews()
            Return myActiveGridViews
        End Get
    End Property
    ''' <summary>
    ''' Shortcut to the first tree control found on the screen, or Nothing.
    ''' </summary>
    Public ReadOnly Property GuiTree As SAPFEWSELib.GuiTree
        Get
            If privGuiSession Is Nothing Then Return Nothing
            If GuiTrees.Count = 0 Then
                Return Nothing
            Else
                Return GuiTrees(0)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Cached like GuiGridViews. FindTrees swallows errors, so a failed walk yields an empty list
    ''' rather than an exception.
    ''' </summary>
    Public ReadOnly Property GuiTrees As List(Of SAPFEWSELib.GuiTree)
        Get
            If privGuiSession Is Nothing Then Return Nothing
            If myActiveTrees IsNot Nothing Then Return myActiveTrees
            myActiveTrees = FindTrees()
            Return myActiveTrees
        End Get
    End Property
    ''' <summary>
    ''' A single cache slot keyed by tabname. Asking for another name, or asking after the window
    ''' changed, runs find_table again. find_table also writes the slot when it finds a table, so
    ''' both places keep myActiveTable and myActiveTableName together.
    ''' </summary>
    Public ReadOnly Property GuiTableControl(Optional ByVal tabname As String = "") As SAPFEWSELib.GuiTableControl
        Get
            If privGuiSession Is Nothing Then Return Nothing
            If myActiveTable IsNot Nothing AndAlso myActiveTableName = tabname Then Return myActiveTable
            Dim g As SAPFEWSELib.GuiComponent = find_table(GuiActiveWindow, tabname)
            If g IsNot Nothing Then
                myActiveTable = g
                myActiveTableName = tabname
                Return myActiveTable
            End If

            ' A failed search empties the slot, so a later call with the same name searches again
            ' instead of returning an outdated table.
            myActiveTable = Nothing
            myActiveTableName = ""
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property GuiActiveWindow() As SAPFEWSELib.GuiFrameWindow
        Get
            If privGuiConnection Is Nothing Then Return Nothing
            Return privActiveWindow
        End Get
    End Property
    ''' <summary>
    ''' The status bar's one-letter message type, such as "E", "W", "S", "I" or "A". It is "" when
    ''' there is no status bar or the lookup throws, and Nothing when there is no connection or
    ''' session. Enter, NewSession and the table scrolling code branch on it.
    ''' </summary>
    Public ReadOnly Property MessageType() As String
        Get
            If privGuiConnection Is Nothing Then Return Nothing
            If privGuiSession Is Nothing Then Return Nothing
            Try
                ' Late-bound Object, so reading MessageType needs no cast and any failure falls
                ' into the Catch.
                Dim sbar As Object = privActiveWindow.FindById("sbar")
                If sbar Is Nothing Then Return ""
                Return sbar.MessageType
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Status bar text with a two-character type prefix removed when the second character is a
    ''' colon. For example, "E: Entry missing" becomes "Entry missing". Texts of two characters or
    ''' fewer are returned as they are.
    ''' </summary>
    Public ReadOnly Property MessageText() As String
        Get
            If privGuiConnection Is Nothing Then Return Nothing
            If privGuiSession Is Nothing Then Return Nothing
            Dim sbar As SAPFEWSELib.GuiStatusbar
            Try
                sbar = privActiveWindow.FindById("sbar")
            Catch ex As Exception
                Return ""
            End Try

            Dim txt As String = sbar.Text
            If txt.Length > 2 AndAlso txt.Substring(1, 1) = ":" Then
                txt = txt.Substring(2).Trim
            End If
            Return txt
        End Get
    End Property
    ''' <summary>
    ''' Finds the tab by name, then compares its Id with the Id of the selected tab of its parent
    ''' strip. Any failure while looking up the tab or its parent returns False.
    ''' </summary>
    Public ReadOnly Property IsTabActive(ByVal tabid As String) As Boolean
        Get
            If privGuiConnection Is Nothing Then Return False
            If privGuiSession Is Nothing Then Return False
            Try
                Dim g As SAPFEWSELib.GuiTab = findByName(tabid, SAPFEWSELib.GuiComponentType.GuiTab)
                If g Is Nothing Then Return False

                Dim ts As SAPFEWSELib.GuiTabStrip = g.Parent
                If ts Is Nothing Then Return False

                Return ts.SelectedTab.Id = g.Id

            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
    ''' <summary>
    ''' The raw message number from the status bar; Enter logs it together with type, id and text.
    ''' </summary>
    Public ReadOnly Property MessageNumber() As String
        Get
            If privGuiConnection Is Nothing Then Return Nothing
            If privGuiSession Is Nothing Then Return Nothing
            Dim sbar As SAPFEWSELib.GuiStatusbar
            Try
                sbar = privActiveWindow.FindById("sbar")
            Catch ex As Exception
                Return ""
            End Try

            Return sbar.MessageNumber
        End Get
    End Property

    ''' <summary>
    ''' The raw message class id from the status bar.
    ''' </summary>
    Public ReadOnly Property MessageId() As String
        Get
            If privGuiConnection Is Nothing Then Return Nothing
            If privGuiSession Is Nothing Then Return Nothing
            Dim sbar As SAPFEWSELib.GuiStatusbar
            Try
                sbar = privActiveWindow.FindById("sbar")
            Catch ex As Exception
                Return ""
            End Try

            Return sbar.MessageId
        End Get
    End Property

    ''' <summary>
    ''' The four MessageParameter properties return the status bar items at positions 0 to 3. Each
    ''' returns "" if the status bar lookup throws.
    ''' </summary>
    Public ReadOnly Property MessageParameter1() As String
        Get
            If privGuiConnection Is Nothing Then Return Nothing
            If privGuiSession Is Nothing Then Return Nothing
            Dim sbar As SAPFEWSELib.GuiStatusbar
            Try
                sbar = privActiveWindow.FindById("sbar")
            Catch ex As Exception
                Return ""
            End Try

            Return sbar.Item(0)
        End Get
    End Property
    Public ReadOnly Property MessageParameter2() As String
        Get
            If privGuiConnection Is Nothing Then Return Nothing
            If privGuiSession Is Nothing Then Return Nothing
            Try
                Return DirectCast(privActiveWindow.FindById("sbar"), SAPFEWSELib.GuiStatusbar).Item(1)
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property
    Public ReadOnly Property MessageParameter3() As String
        Get
            If privGuiConnection Is Nothing Then Return Nothing
            If privGuiSession Is Nothing Then Return Nothing
            Try
                Return DirectCast(privActiveWindow.FindById("sbar"), SAPFEWSELib.GuiStatusbar).Item(2)
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property
    Public ReadOnly Property MessageParameter4() As String
        Get
            If privGuiConnection Is Nothing Then Return Nothing
            If privGuiSession Is Nothing Then Return Nothing
            Try
                Return DirectCast(privActiveWindow.FindById("sbar"), SAPFEWSELib.GuiStatusbar).Item(3)
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Reads through fget and logs name and value. With text True, a combo box gives its displayed
    ''' text instead of its key.
    ''' </summary>
    Public Function GetField(ByVal name As String, Optional ByVal text As Boolean = False) As String
        Dim result As String = fget(name, text)
        Call WriteLog("  GetField " & name & ": '" & result & "'")
        Return result
    End Function
    ''' <summary>
    ''' The component is looked up here only to decide how to log the value. fset then does its own
    ''' lookup.
    ''' </summary>
    Public Sub SetField(ByVal name As String, ByVal value As String)
        ' As in fset_component, a password value never reaches the log.
        Dim g As SAPFEWSELib.GuiComponent = FindField(name)
        Call WriteLog("  SetField " & name & " '" & If(g IsNot Nothing AndAlso g.TypeAsNumber = SAPFEWSELib.GuiComponentType.GuiPasswordField, "***", value) & "'")
        Call fset(name, value)
    End Sub
    ''' <summary>
    ''' Follows the same rule as the other name-based calls. Names that start with "/" or contain
    ''' lowercase letters are ids ("wnd[0]/usr/txtX"); all-uppercase names are screen field names
    ''' ("RSYST-BNAME"). Returns Nothing when no element matches.
    ''' </summary>
    Public Function FindField(ByVal name As String) As SAPFEWSELib.GuiComponent
        Dim g As SAPFEWSELib.GuiComponent = Nothing
        Call exists(name, g)
        Return g
    End Function
    ''' <summary>
    ''' g is untyped, so iconname is accessed late-bound. Elements without an icon, and any access
    ''' error, give "". Enter uses this to spot the error icon on a popup.
    ''' </summary>
    Public Function GetFieldIcon(ByVal name As String) As String
        Try
            Dim g = Nothing
            Call exists(name, g)
            If g IsNot Nothing AndAlso g.iconname IsNot Nothing Then
                Return g.iconname
            End If
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' See privClick for how the name is resolved and which element types react.
    ''' </summary>
    Public Sub Click(ByVal name As String)
        Call WriteLog("Click " & name)
        Call privClick(name)
    End Sub
    ''' <summary>
    ''' For input fields and shells, the double click becomes focus plus the command "/2" sent
    ''' through Enter, so that command also goes through Enter's status bar handling.
    ''' </summary>
    Public Sub DoubleClick(ByVal name As String)
        Call WriteLog("DoubleClick " & name)
        Dim g As SAPFEWSELib.GuiComponent = Nothing
        Call exists(name, g)
        If g Is Nothing Then Return
        Call privDoubleClick_component(g)
    End Sub
    ''' <summary>
    ''' Attaches to an existing connection and session. The running SAP GUI object is fetched with
    ''' GetObject only while no engine is shared yet. If that gives Nothing, a message box appears
    ''' and the instance stays without a session.
    ''' </summary>
    Public Sub New(ByVal MyGuiConnection As SAPFEWSELib.GuiConnection, ByVal MyGuiSession As SAPFEWSELib.GuiSession)
        If sharedGuiApplication Is Nothing Then
            Dim gui As Object = GetObject("SAPGUI")
            If gui Is Nothing Then
                MsgBox("GuiSession not found: GetObject(""SAPGUI"") failed")
                Return
            End If
            sharedGuiApplication = gui.GetScriptingEngine
        End If
        privGuiSession = MyGuiSession
        privGuiConnection = MyGuiConnection
        ' Writes the backing field directly, bypassing the cache-clearing setter; the caches are
        ' still Nothing in a new instance.
        myActiveWindow = privGuiSession.ActiveWindow
    End Sub
    ''' <summary>
    ''' Only stores the data; no connection is made until Logon, or until Enter calls Logon.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String, ByVal LogonClient As String, ByVal LogonUser As String, ByVal LogonPassword As String, ByVal LogonLanguage As String)
        privConnectionString = ConnectionString
        privLogonClient = LogonClient
        privLogonUser = LogonUser
        privLogonPassword = LogonPassword
        privLogonLanguage = LogonLanguage
    End Sub
    ''' <summary>
    ''' Used by NewSession, which fills all fields itself.
    ''' </summary>
    Public Sub New()
    End Sub
    Private Function isValidWindowHandle(ByVal hwnd As IntPtr) As Boolean
        Return IsWindow(hwnd)
    End Function
    ''' <summary>
    ''' Moves the window to position 4000,4000 and keeps its size (SWP_NOSIZE), so it lies outside
    ''' typical screen areas while still existing.
    ''' </summary>
    Private Sub hide_window(ByVal hwnd As IntPtr)
        SetWindowPos(hwnd, IntPtr.Zero, 4000, 4000, 0, 0, SWP_NOSIZE)
    End Sub
    ' s: the string to compute
    ' returns: a checksum derived from the MD5 hash of s

    Private Function MyHash(ByVal s As String) As String
        Dim result As String

        ' step 1, calculate md5 hash from input
        Dim x As New System.Security.Cryptography.MD5CryptoServiceProvider()
        ' Uppercasing the input makes the checksum independent of the case of the company part.
        ' The UTF-16 bytes of the uppercased text are hashed.
        Dim input As Byte() = New System.Text.UnicodeEncoding().GetBytes(s.ToUpper)
        Dim hash As Byte() = x.ComputeHash(input)
        ' step 2, convert byte array to base64 string
        result = System.Convert.ToBase64String(hash).Substring(0, 8).ToUpper().Replace("0", "A").Replace("O", "E")
        Return result
    End Function
    Private privLicenseOK As Boolean = False
    Public Function SetLicense(license As String) As Boolean
        Dim parts() As String = license.Split(".")
        If parts.Count <> 3 Then Return False
        Dim company As String = parts(0)
        Dim expiration As DateTime = Date.ParseExact(parts(1), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
        Dim checksum As String = parts(2)
        Dim checkvalue As String = MyHash(company & "." & expiration.ToString("yyyyMMdd") & ".Copyright (c) Qualeto GmbH")
        If DateTime.Today <= expiration AndAlso checksum.ToUpper = checkvalue Then
            privLicenseOK = True
        Else
            Threading.Thread.Sleep(1000)
        End If
        ' privLicenseOK is never reset here, so after one success every later call returns True.
        Return privLicenseOK
    End Function
    ''' <summary>
    ''' Returns True at once when a connection exists, which makes repeated calls from Enter cheap.
    ''' ParErrorMessage also selects the error mode. A passed string receives the message and the
    ''' call returns False; an omitted one sends the message to ErrorMessage, which throws outside
    ''' S10Active. Order: license, registry, engine and PATH, connection, server checks,
    ''' credentials, Enter with tcode, multi-logon popup, password change, window size.
    ''' </summary>
    Public Function Logon(Optional ByRef ParErrorMessage As String = Nothing, Optional HideWindow As Boolean = False, Optional ByVal tcode As String = "") As Boolean
        Dim LogonError As String = ""
        ' A passed string is reset to "", which keeps it non-Nothing so every later error branch
        ' still uses string mode.
        If ParErrorMessage IsNot Nothing Then
            ParErrorMessage = LogonError
        End If

        If privGuiConnection IsNot Nothing Then Return True

        ' The license is demanded only outside S10Active, without a guixt object, and only when
        ' the caller passed a message string. A caller that omits ParErrorMessage is not stopped
        ' here.
        If Not S10Active AndAlso myGuiXT Is Nothing AndAlso Not privLicenseOK AndAlso ParErrorMessage IsNot Nothing Then
            ParErrorMessage = "SetLicense() with Qualeto license key missing"
            Return False
        End If

        Call WriteLog("Logon user=" & privLogonUser & " client=" & privLogonClient & " language=" & privLogonLanguage)
        Call WriteLog("Logon connection=" & privConnectionString)
        ' A registry failure is corrected once and checked again. If it still fails, the message
        ' is handed over but logon continues.
        If Not checkRegistry(LogonError) Then
            Call WriteLog("Adjusting registry")
            Call adjustRegistry()
            If Not checkRegistry(LogonError) Then
                If ParErrorMessage IsNot Nothing Then
                    ParErrorMessage = LogonError
                Else
                    Call InfoMessage(LogonError)
                End If
            End If
        End If

        ' Only the first logon in the process creates the scripting control and extends PATH.
        ' Later instances reuse the shared engine and skip this block.
        If sharedGuiApplication Is Nothing Then
            Call WriteLog("Creating Object SapGui.ScriptingCtrl.1")
            sharedGuiApplication = CreateObject("SapGui.ScriptingCtrl.1")

            sharedGuiApplication.HistoryEnabled = False
            Dim regKey As Microsoft.Win32.RegistryKey
            ' Search order for the SAP GUI folder: the default value of the saplogon.exe App Paths
            ' key, then that of sapgui.exe, then a fixed folder below Program Files. MyOpenSubKey
            ' looks in the current user hive before the local machine hive.
            regKey = MyOpenSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\App Paths\\saplogon.exe", False)
            If regKey Is Nothing Then
                Call WriteLog("regKey could not be read for saplogonpath")
            End If
            Dim saplogonPath As String = regKey?.GetValue(Nothing)
            If saplogonPath Is Nothing Then
                regKey?.Close()
                regKey = MyOpenSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\App Paths\\sapgui.exe", False)
                If regKey Is Nothing Then
                    Call WriteLog("regKey could not be read for sapguipath")
                End If
                Dim sapguiPath As String = regKey?.GetValue(Nothing)
                If sapguiPath Is Nothing Then
                    Call WriteLog("saplogonpath not yet set in registry")
                    saplogonPath = System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + "\SAP\FrontEnd\SAPgui"
                Else
                    saplogonPath = sapguiPath
                End If
            End If
            Call WriteLog("Saplogonpath set to " + saplogonPath)
            regKey?.Close()

            Dim originalPath As String
            ' Takes everything before the last backslash and appends ";". For example,
            ' "C:\X\SAPgui\saplogon.exe" gives "C:\X\SAPgui;".
            Dim patchedPath As String = saplogonPath.Substring(0, saplogonPath.LastIndexOf("\")) + ";"
            Call WriteLog("Adjusting path for saplogon")
            originalPath = Environment.GetEnvironmentVariable("Path", EnvironmentVariableTarget.Process)
            ' The Contains test stops repeated logons from appending the same folder again. Only
            ' the process environment is changed.
            If Not originalPath.Contains(patchedPath) Then
                Environment.SetEnvironmentVariable("Path", originalPath & ";" & patchedPath, EnvironmentVariableTarget.Process)
            End If
        End If
        Try
            Call WriteLog("Connection string: " + privConnectionString)
            ' The connection is opened from the stored connection string. Any exception from here
            ' to the end of the Try is turned into a logon error after Logoff.
            privGuiConnection = sharedGuiApplication.OpenConnectionByConnectionString(privConnectionString, True, True)
            Call WriteLog("OpenConnectionByConnectionString done")
            If privGuiConnection Is Nothing Then
                Call WriteLog("Error: privGuiConnection is nothing")
                LogonError = "No SAP connection"
                If ParErrorMessage IsNot Nothing Then
                    ParErrorMessage = LogonError
                Else
                    Call ErrorMessage(LogonError)
                End If
                Return False
            End If

            If privGuiConnection.DisabledByServer Then
                Call WriteLog("Logon Scripting disabled on SAP server")
                LogonError = "Scripting disabled on SAP server"
                If ParErrorMessage IsNot Nothing Then
                    ParErrorMessage = LogonError
                Else
                    ErrorMessage(LogonError)
                End If
                Return False
            End If

            ' The first session of a fresh connection shows the logon screen, which receives the
            ' credentials below.
            privGuiSession = privGuiConnection.Sessions.Item(0)
            If privGuiSession Is Nothing Then
                Call WriteLog("Error: privGuiSession is nothing")
            End If

            privActiveWindow = privGuiSession.ActiveWindow
            If privActiveWindow Is Nothing Then
                Call WriteLog("Error: privActiveWindow is nothing")
            End If

            ' The window is moved away before the credentials are filled, so the logon screen
            ' never appears on screen.
            If HideWindow Then
                hide_window(privActiveWindow.Handle)
            End If
        Catch ex As Exception
            Call WriteLog("Logon error=" & ex.Message)
            LogonError = "SAP Connection Error for " & privConnectionString & ControlChars.NewLine & ex.Message
            ' Logoff closes whatever part of the connection was already opened, so a later Logon
            ' starts again from scratch.
            Call Logoff()
            If ParErrorMessage IsNot Nothing Then
                ParErrorMessage = LogonError
            Else
                Call ErrorMessage(LogonError)
            End If
            Return False
        End Try

        ' A low-speed connection is detected only after the session exists. Such a connection
        ' prevents looking up elements by name, so it is closed and logon fails.
        If privGuiSession.Info.IsLowSpeedConnection Then
            Call Logoff()

            Call WriteLog("Logon Low speed connection activated - scripting cannot find element names")
            LogonError = "Low speed connection activated - scripting cannot find element names"
            If ParErrorMessage IsNot Nothing Then
                ParErrorMessage = LogonError
            Else
                Call ErrorMessage(LogonError)
            End If
            Return False
        End If

        ' The same session setting NewSession applies, made before the first field is written.
        privGuiSession.TestToolMode = 1
        ' The four names are all uppercase, so fset looks them up as screen field names.
        ' fset_component keeps the password out of the log.
        Call fset("RSYST-MANDT", privLogonClient)
        Call fset("RSYST-BNAME", privLogonUser)
        Call fset("RSYST-BCODE", privLogonPassword)
        Call fset("RSYST-LANGU", privLogonLanguage)
        Try
            ' Enter calls Logon again internally; that call returns True at once because
            ' privGuiConnection is already set, so there is no loop. An empty tcode just submits
            ' the logon screen. ReturnError True turns status bar errors into a False result, and
            ' the status bar text becomes LogonError.
            If Not Enter(tcode, True, True) Then
                LogonError = MessageText
                Logoff()
                If ParErrorMessage IsNot Nothing Then
                    ParErrorMessage = LogonError
                Else
                    Call ErrorMessage(LogonError)
                End If
                Return False
            End If
            ' Checked a second time after the credentials are accepted, because this state can
            ' appear only for the logged-on user.
            If privGuiConnection.DisabledByServer Then
                Call Logoff()
                Call WriteLog("Scripting disabled for this user, probably authorization S_SCR missing")
                LogonError = "Scripting disabled for this user, probably authorization S_SCR missing"
                If ParErrorMessage IsNot Nothing Then
                    ParErrorMessage = LogonError
                Else
                    ErrorMessage(LogonError)
                End If
                Return False
            End If
            ' Option 2 of the multiple-logon popup is chosen whenever it exists. Only when it is
            ' missing is option 1 selected, which the log line describes as cancelling the
            ' existing logons. Either way the popup is confirmed with an empty Enter.
            If exists("MULTI_LOGON_OPT2") Then
                Call WriteLog("Skip 'multiple logon' screen")
                Call fset("MULTI_LOGON_OPT2", "X")
                If Not Enter("", True, True) Then
                    Call WriteLog(MessageText)
                    LogonError = MessageText
                    Call Logoff()
                    If ParErrorMessage IsNot Nothing Then
                        ParErrorMessage = LogonError
                    Else
                        Call ErrorMessage(LogonError)
                    End If
                    Return False
                End If
            ElseIf exists("MULTI_LOGON_OPT1") Then
                Call WriteLog("Skip 'multiple logon' screen, cancel existing logons")
                Call fset("MULTI_LOGON_OPT1", "X")
                If Not Enter("", True, True) Then
                    Call WriteLog(MessageText)
                    LogonError = MessageText
                    Call Logoff()
                    If ParErrorMessage IsNot Nothing Then
                        ParErrorMessage = LogonError
                    Else
                        Call ErrorMessage(LogonError)
                    End If
                    Return False
                End If
            End If

            ' The screen asking for a new password ends the logon with a message in the session
            ' language: "de", "fr" and "it" get their own text, and everything else gets English.
            If exists("RSYST-NCODE") Then
                Call WriteLog("New password required")
                LogonError = "SAP Logon: New password required. Please logon to SAP and choose a new password."
                Select Case UserSession.Language.ToLower
                    Case "de"
                        LogonError = "Änderung Ihres SAP Kennworts erforderlich. Bitte melden Sie sich direkt im SAP System an und wählen ein neues Kennwort."
                    Case "fr"
                        LogonError = "Modifiez votre mot de passe SAP requis. Veuillez vous connecter directement au système SAP et choisir un nouveau mot de passe."
                    Case "it"
                        LogonError = "Modificare la password SAP richiesta. Accedi direttamente al sistema SAP e scegli una nuova password."
                End Select
                If ParErrorMessage IsNot Nothing Then
                    ParErrorMessage = LogonError
                Else
                    ErrorMessage(LogonError)
                End If
                Return False
            End If

            ' SWP_NOMOVE keeps the position, so the 0,0 coordinates are ignored and only the size
            ' changes, to 400 by 2000 pixels. SWP_NOZORDER keeps the stacking order.
            If Not HideWindow Then
                Call SetWindowPos(privActiveWindow.Handle, IntPtr.Zero, 0, 0, 400, 2000, SWP_NOSENDCHANGING Or SWP_NOCOPYBITS Or SWP_NOZORDER Or SWP_NOMOVE)
            End If

            Return True
        Catch ex As Exception
            Call WriteLog("Logon error=" & ex.Message)
            LogonError = "SAP Connection Error for " & privConnectionString & ControlChars.NewLine & ex.Message & ControlChars.NewLine & LogonError
            Call Logoff()
            If ParErrorMessage IsNot Nothing Then
                ParErrorMessage = LogonError
            Else
                Call ErrorMessage(LogonError)
            End If
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Closes the session, then the connection, and clears both references. Clearing
    ''' privActiveWindow also clears the control caches. The shared engine stays. The result is
    ''' always True.
    ''' </summary>
    Public Function Logoff() As Boolean
        If privGuiConnection Is Nothing Then Return True
        Call WriteLog("Logoff")
        If privGuiConnection IsNot Nothing Then
            If privGuiSession IsNot Nothing Then
                Call privGuiConnection.CloseSession(privGuiSession.Id)
                privGuiSession = Nothing
            End If
            Call privGuiConnection.CloseConnection()
            privGuiConnection = Nothing
        End If
        privActiveWindow = Nothing
        Return True
    End Function
    Public Function Quit() As Boolean
        Return Logoff()
    End Function
    ''' <summary>
    ''' Attaches by the handle of the given session's active window; see FromHwnd.
    ''' </summary>
    Public Function connectGuiSession(MyGuiSession As SAPFEWSELib.GuiSession) As Boolean
        Return FromHwnd(MyGuiSession.ActiveWindow.Handle)
    End Function
    ''' <summary>
    ''' Returns True at once when the cached window already has this handle. Otherwise every session
    ''' of every connection on the shared engine is checked. If several sessions match, the last one
    ''' checked wins. Afterwards the server and speed checks run, each giving False with a message
    ''' box.
    ''' </summary>
    Friend Function FromHwnd(ByVal hwndsession As Integer) As Boolean
        If privActiveWindow IsNot Nothing AndAlso privActiveWindow.Handle = hwndsession Then
            Return True
        Else
            Try
                If sharedGuiApplication Is Nothing Then
                    Dim gui As Object = GetObject("SAPGUI")
                    If gui Is Nothing Then
                        MsgBox("GuiSession not found: GetObject(""SAPGUI"") failed")
                        Return False
                    End If
                    sharedGuiApplication = gui.GetScriptingEngine
                End If

                ' The scan starts detached, so a handle that matches no session does not keep the
                ' session attached before.
                privGuiConnection = Nothing
                privActiveWindow = Nothing
                For i As Integer = 0 To sharedGuiApplication.Connections.Count - 1
                    For j As Integer = 0 To (sharedGuiApplication.Connections(i).children.count - 1)
                        Dim w As Integer = 0
                        ' Busy sessions leave w at 0, so they never match a real window handle and
                        ' their ActiveWindow is not read.
                        If Not sharedGuiApplication.Connections(i).children(j).Busy Then w = sharedGuiApplication.Connections(i).children(j).ActiveWindow.Handle
                        If w = hwndsession Then
                            privGuiConnection = sharedGuiApplication.Connections(i)
                            privGuiSession = privGuiConnection.Children(j)
                            privActiveWindow = privGuiSession.ActiveWindow
                        End If
                    Next
                Next
                ' When nothing matched, this access throws, and the Catch shows "GuiSession not
                ' found".
                If privGuiConnection.DisabledByServer Then
                    MessageBox.Show("SAP GUI Scripting disabled on server", "GuiXT GUI Scripting interface", MessageBoxButtons.OK)
                    Return False
                End If
                If privGuiSession.Info.IsLowSpeedConnection Then
                    MessageBox.Show("Low speed connection activated - GUI Scripting cannot find element names", "GuiXT GUI Scripting interface", MessageBoxButtons.OK)
                    Return False
                End If
            Catch ex As Exception
                MsgBox("GuiSession not found: " & ex.Message)
                Return False
            End Try
            Return True
        End If
    End Function
    ''' <summary>
    ''' Also clears the shared engine, which affects every instance. The constructor and FromHwnd
    ''' fetch it again with GetObject, and Logon creates it again with CreateObject. A full garbage
    ''' collection runs afterwards.
    ''' </summary>
    Friend Function PrivFree() As Boolean
        sharedGuiApplication = Nothing
        privGuiSession = Nothing
        privActiveWindow = Nothing
        privGuiConnection = Nothing

        GC.Collect()
    End Function
    ''' <summary>
    ''' Does nothing without an active window. Names are tried as types in a fixed order:
    ''' CTextField, TextField, ComboBox, PasswordField, RadioButton, CheckBox, Shell. The first
    ''' match receives the value. An exception from one lookup only moves on to the next type, so an
    ''' unknown name is silently ignored.
    ''' </summary>
    Private Sub fset(name As String, value As String)
        If privActiveWindow Is Nothing Then Return
        If name.StartsWith("/") OrElse name <> name.ToUpper Then
            fset_id(name, value)
        End If
        Dim g As SAPFEWSELib.GuiComponent

        Try
            g = findByName(name, SAPFEWSELib.GuiComponentType.GuiCTextField)
            If g IsNot Nothing Then
                fset_component(g, value)
                Return
            End If
        Catch ex As Exception
        End Try

        Try
            g = findByName(name, SAPFEWSELib.GuiComponentType.GuiTextField)
            If g IsNot Nothing Then
                fset_component(g, value)
                Return
            End If
        Catch ex As Exception
        End Try

        Try
            g = findByName(name, SAPFEWSELib.GuiComponentType.GuiComboBox)
            If g IsNot Nothing Then
                fset_component(g, value)
                Return
            End If
        Catch ex As Exception
        End Try

        Try
            g = findByName(name, SAPFEWSELib.GuiComponentType.GuiPasswordField)
            If g IsNot Nothing Then
                fset_component(g, value)
                Return
            End If
        Catch ex As Exception
        End Try

        Try
            g = findByName(name, SAPFEWSELib.GuiComponentType.GuiRadioButton)
            If g IsNot Nothing Then
                fset_component(g, value)
                Return
            End If
        Catch ex As Exception
        End Try

        Try
            g = findByName(name, SAPFEWSELib.GuiComponentType.GuiCheckBox)
            If g IsNot Nothing Then
                fset_component(g, value)
                Return
            End If
        Catch ex As Exception
        End Try

        Try
            g = findByName(name, SAPFEWSELib.GuiComponentType.GuiShell)
            If g IsNot Nothing Then
                fset_component(g, value)
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' The id is resolved against the whole session, not just the active window. fset_component
    ''' ignores a Nothing result.
    ''' </summary>
    Private Sub fset_id(ByVal id As String, ByVal value As String)
        Dim g As SAPFEWSELib.GuiComponent = privGuiSession.FindById(id, False)
        fset_component(g, value)
    End Sub
    ''' <summary>
    ''' Does nothing when the current value, read and trimmed by fget_component, already equals the
    ''' new one; no write and no log line. For example, a field showing "100 " reads as "100", so
    ''' setting "100" is skipped while setting "100 " writes.
    ''' </summary>
    Private Sub fset_component(ByVal g As SAPFEWSELib.GuiComponent, ByVal value As String)
        If g Is Nothing Then Return
        Dim oldValue As String = fget_component(g)
        If oldValue = value Then Return
        If g.TypeAsNumber = SAPFEWSELib.GuiComponentType.GuiPasswordField Then
            Call WriteLog("    Value changed from '" & oldValue & "' to '***'")
        Else
            Call WriteLog("    Value changed from '" & oldValue & "' to '" & value & "'")
        End If
        ' Read-only elements (Changeable False) are skipped without notice, except plain text
        ' fields, which are written without that check.
        Select Case g.TypeAsNumber
            Case SAPFEWSELib.GuiComponentType.GuiCTextField ' 32
                Dim t As SAPFEWSELib.GuiCTextField = g
                If Not t.Changeable Then Exit Sub
                t.Text = value
            Case SAPFEWSELib.GuiComponentType.GuiTextField ' 31
                Dim t As SAPFEWSELib.GuiTextField = g
                t.Text = value
            Case SAPFEWSELib.GuiComponentType.GuiComboBox ' 34 Drop-down list box
                Dim t As SAPFEWSELib.GuiComboBox = g
                If t.Changeable Then
                    ' A blank value clears the combo box: key " " is tried first, and "" is used
                    ' only if " " is rejected.
                    If value.Trim = "" Then
                        Try
                            t.Key = " "
                        Catch ex As Exception
                            t.Key = ""
                        End Try

                    Else
                        t.Key = value
                    End If
                End If
                ' A changed selection can change the screen, so the window is re-read, which also
                ' empties the control caches.
                privActiveWindow = privGuiSession.ActiveWindow
            Case SAPFEWSELib.GuiComponentType.GuiPasswordField ' 33
                Dim t As SAPFEWSELib.GuiPasswordField = g
                If Not t.Changeable Then Exit Sub
                t.Text = value
            Case SAPFEWSELib.GuiComponentType.GuiRadioButton ' 41 
                Dim t As SAPFEWSELib.GuiRadioButton = g
                If Not t.Changeable Then Exit Sub
                ' Any non-blank value selects the button and a blank one clears it. "X" and "1"
                ' both select; "" and "  " both clear.
                t.Selected = Not (value.Trim = "")
                privActiveWindow = privGuiSession.ActiveWindow
            Case SAPFEWSELib.GuiComponentType.GuiCheckBox ' 42
                Dim t As SAPFEWSELib.GuiCheckBox = g
                If Not t.Changeable Then Exit Sub
                t.Selected = Not (value.Trim = "")
                privActiveWindow = privGuiSession.ActiveWindow
            Case SAPFEWSELib.GuiComponentType.GuiShell 'Shell
                Dim t As SAPFEWSELib.GuiShell = g
                If Not t.Changeable Then Exit Sub
                t.Text = value
                privActiveWindow = privGuiSession.ActiveWindow
        End Select
    End Sub
    ''' <summary>
    ''' Uses the same id/name rule and type order as fset, except that password fields are not
    ''' tried, so a password cannot be read by name. Text read by name is returned untrimmed, while
    ''' reading by id goes through fget_component and is trimmed. Returns "" when nothing matches.
    ''' </summary>
    Private Function fget(ByVal name As String, Optional ByVal text As Boolean = False) As String
        If privActiveWindow Is Nothing Then Return ""
        If name.StartsWith("/") OrElse name <> name.ToUpper Then
            Return fget_id(name, text)
        End If

        Dim g As SAPFEWSELib.GuiComponent
        Try
            g = findByName(name, SAPFEWSELib.GuiComponentType.GuiCTextField)
            If g IsNot Nothing Then
                Return DirectCast(g, SAPFEWSELib.GuiCTextField).Text
            End If
        Catch ex As Exception
        End Try

        Try
            g = findByName(name, SAPFEWSELib.GuiComponentType.GuiTextField)
            If g IsNot Nothing Then
                Return DirectCast(g, SAPFEWSELib.GuiTextField).Text
            End If
        Catch ex As Exception
        End Try

        Try
            g = findByName(name, SAPFEWSELib.GuiComponentType.GuiComboBox)
            If g IsNot Nothing Then
                If text Then
                    Return DirectCast(g, SAPFEWSELib.GuiComboBox).Text
                Else
                    Return DirectCast(g, SAPFEWSELib.GuiComboBox).Key
                End If
            End If
        Catch ex As Exception
        End Try

        Try
            g = findByName(name, SAPFEWSELib.GuiComponentType.GuiRadioButton)
            If g IsNot Nothing Then
                If DirectCast(g, SAPFEWSELib.GuiRadioButton).Selected Then
                    Return "X"
                Else
                    Return ""
                End If
            End If
        Catch ex As Exception
        End Try

        Try
            g = findByName(name, SAPFEWSELib.GuiComponentType.GuiCheckBox)
            If g IsNot Nothing Then
                If DirectCast(g, SAPFEWSELib.GuiCheckBox).Selected Then
                    Return "X"
                Else
                    Return ""
                End If
            End If
        Catch ex As Exception
        End Try

        Try
            g = findByName(name, SAPFEWSELib.GuiComponentType.GuiShell)
            If g IsNot Nothing Then
                Return DirectCast(g, SAPFEWSELib.GuiShell).Text
            End If
        Catch ex As Exception
        End Try

        Return ""
    End Function
    Private Function fget_id(ByVal id As String, Optional ByVal text As Boolean = False) As String
        Dim g As SAPFEWSELib.GuiComponent = privGuiSession.FindById(id, False)
        Return fget_component(g, text)
    End Function
    ''' <summary>
    ''' Converts a component into the string form used throughout this class: trimmed text, the
    ''' combo key (or its text when text is True), and "X" or "" for radio buttons and checkboxes.
    ''' Any other type gives "". fset_component compares with this value, and the table readers fill
    ''' rows with it.
    ''' </summary>
    Private Function fget_component(ByVal g As SAPFEWSELib.GuiComponent, Optional ByVal text As Boolean = False) As String
        If g Is Nothing Then Return ""
        Select Case g.TypeAsNumber
            Case SAPFEWSELib.GuiComponentType.GuiCTextField ' 32
                Return DirectCast(g, SAPFEWSELib.GuiCTextField).Text.Trim
            Case SAPFEWSELib.GuiComponentType.GuiTextField ' 31
                Return DirectCast(g, SAPFEWSELib.GuiTextField).Text.Trim
            Case SAPFEWSELib.GuiComponentType.GuiComboBox
                If text Then
                    Return DirectCast(g, SAPFEWSELib.GuiComboBox).Text.Trim
                Else
                    Return DirectCast(g, SAPFEWSELib.GuiComboBox).Key.Trim
                End If
            Case SAPFEWSELib.GuiComponentType.GuiRadioButton ' 41 
                If DirectCast(g, SAPFEWSELib.GuiRadioButton).Selected Then
                    Return "X"
                Else
                    Return ""
                End If
            Case SAPFEWSELib.GuiComponentType.GuiCheckBox ' 42
                If DirectCast(g, SAPFEWSELib.GuiCheckBox).Selected Then
                    Return "X"
                Else
                    Return ""
                End If
            Case SAPFEWSELib.GuiComponentType.GuiShell 'Shell
                Return DirectCast(g, SAPFEWSELib.GuiShell).Text.Trim
        End Select
        Return ""
    End Function
    ''' <summary>
    ''' Ids go straight to privClick_id. Names are first offered to the toolbar control, then looked
    ''' up as Button (press), Tab (select), the four input types (focus only), RadioButton or
    ''' CheckBox (select), and Shell (focus). Only actions that can change the screen re-read the
    ''' window.
    ''' </summary>
    Private Sub privClick(ByVal name As String)
        If privActiveWindow Is Nothing Then Return
        If name.StartsWith("/") OrElse name <> name.ToUpper Then
            privClick_id(name)
            Return
        End If

        ' The toolbar control is tried first, so a toolbar button id that matches a field name
        ' takes priority over the field.
        If ClickToolbarControl(name) Then Return

        Dim g As SAPFEWSELib.GuiComponent
        Try
            g = findByName(name, SAPFEWSELib.GuiComponentType.GuiButton)
            If g IsNot Nothing Then
                DirectCast(g, SAPFEWSELib.GuiButton).Press()
                privActiveWindow = privGuiSession.ActiveWindow
                Return
            End If
        Catch ex As Exception
        End Try

        Try
            g = findByName(name, SAPFEWSELib.GuiComponentType.GuiTab)
            If g IsNot Nothing Then
                DirectCast(g, SAPFEWSELib.GuiTab).Select()
                privActiveWindow = privGuiSession.ActiveWindow
                Return
            End If
        Catch ex As Exception
        End Try

        Try
            g = findByName(name, SAPFEWSELib.GuiComponentType.GuiCTextField)
            If g IsNot Nothing Then
                DirectCast(g, SAPFEWSELib.GuiCTextField).SetFocus()
                Return
            End If
        Catch ex As Exception
        End Try

        Try
            g = findByName(name, SAPFEWSELib.GuiComponentType.GuiTextField)
            If g IsNot Nothing Then
                DirectCast(g, SAPFEWSELib.GuiTextField).SetFocus()
                Return
            End If
        Catch ex As Exception
        End Try

        Try
            g = findByName(name, SAPFEWSELib.GuiComponentType.GuiComboBox)
            If g IsNot Nothing Then
                DirectCast(g, SAPFEWSELib.GuiComboBox).SetFocus()
                Return
            End If
        Catch ex As Exception
        End Try

        Try
            g = findByName(name, SAPFEWSELib.GuiComponentType.GuiPasswordField)
            If g IsNot Nothing Then
                DirectCast(g, SAPFEWSELib.GuiPasswordField).SetFocus()
                Return
            End If
        Catch ex As Exception
        End Try

        Try
            g = findByName(name, SAPFEWSELib.GuiComponentType.GuiRadioButton)
            If g IsNot Nothing Then
                DirectCast(g, SAPFEWSELib.GuiRadioButton).Selected = True
                privActiveWindow = privGuiSession.ActiveWindow
                Return
            End If
        Catch ex As Exception
        End Try

        Try
            g = findByName(name, SAPFEWSELib.GuiComponentType.GuiCheckBox)
            If g IsNot Nothing Then
                DirectCast(g, SAPFEWSELib.GuiCheckBox).Selected = True
                privActiveWindow = privGuiSession.ActiveWindow
                Return
            End If
        Catch ex As Exception
        End Try

        Try
            g = findByName(name, SAPFEWSELib.GuiComponentType.GuiShell)
            If g IsNot Nothing Then
                DirectCast(g, SAPFEWSELib.GuiShell).SetFocus()
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Same reactions as privClick for a component that is already resolved, plus menu selection.
    ''' Components with type numbers 35 to 39 are left untouched.
    ''' </summary>
    Private Sub privClick_component(ByVal g As SAPFEWSELib.GuiComponent)
        If g Is Nothing Then Exit Sub
        Select Case g.TypeAsNumber
            Case 35, 36, 37, 38, 39
                Exit Sub
            Case SAPFEWSELib.GuiComponentType.GuiButton
                DirectCast(g, SAPFEWSELib.GuiButton).Press()
                privActiveWindow = privGuiSession.ActiveWindow
            Case SAPFEWSELib.GuiComponentType.GuiTab
                DirectCast(g, SAPFEWSELib.GuiTab).Select()
                privActiveWindow = privGuiSession.ActiveWindow
            Case SAPFEWSELib.GuiComponentType.GuiCTextField
                DirectCast(g, SAPFEWSELib.GuiCTextField).SetFocus()
            Case SAPFEWSELib.GuiComponentType.GuiTextField
                DirectCast(g, SAPFEWSELib.GuiTextField).SetFocus()
            Case SAPFEWSELib.GuiComponentType.GuiComboBox
                DirectCast(g, SAPFEWSELib.GuiComboBox).SetFocus()
            Case SAPFEWSELib.GuiComponentType.GuiPasswordField
                DirectCast(g, SAPFEWSELib.GuiPasswordField).SetFocus()
            Case SAPFEWSELib.GuiComponentType.GuiRadioButton
                DirectCast(g, SAPFEWSELib.GuiRadioButton).Selected = True
                privActiveWindow = privGuiSession.ActiveWindow
            Case SAPFEWSELib.GuiComponentType.GuiCheckBox
                DirectCast(g, SAPFEWSELib.GuiCheckBox).Selected = True
                privActiveWindow = privGuiSession.ActiveWindow
            Case SAPFEWSELib.GuiComponentType.GuiShell
                DirectCast(g, SAPFEWSELib.GuiShell).SetFocus()
            Case SAPFEWSELib.GuiComponentType.GuiMenu
                DirectCast(g, SAPFEWSELib.GuiMenu).Select()
        End Select
    End Sub
    ''' <summary>
    ''' Like privClick_component, except that focusing an input field or shell is followed by
    ''' Enter("/2"). With Enter's defaults, status bar errors go to ErrorMessage.
    ''' </summary>
    Private Sub privDoubleClick_component(ByVal g As SAPFEWSELib.GuiComponent)
        If g Is Nothing Then Exit Sub
        Select Case g.TypeAsNumber
            Case 35, 36, 37, 38, 39
                Exit Sub
            Case SAPFEWSELib.GuiComponentType.GuiButton
                DirectCast(g, SAPFEWSELib.GuiButton).Press()
                privActiveWindow = privGuiSession.ActiveWindow
            Case SAPFEWSELib.GuiComponentType.GuiTab
                DirectCast(g, SAPFEWSELib.GuiTab).Select()
                privActiveWindow = privGuiSession.ActiveWindow
            Case SAPFEWSELib.GuiComponentType.GuiCTextField
                DirectCast(g, SAPFEWSELib.GuiCTextField).SetFocus()
                Call Enter("/2")
            Case SAPFEWSELib.GuiComponentType.GuiTextField
                DirectCast(g, SAPFEWSELib.GuiTextField).SetFocus()
                Call Enter("/2")
            Case SAPFEWSELib.GuiComponentType.GuiComboBox
                DirectCast(g, SAPFEWSELib.GuiComboBox).SetFocus()
                Call Enter("/2")
            Case SAPFEWSELib.GuiComponentType.GuiPasswordField
                DirectCast(g, SAPFEWSELib.GuiPasswordField).SetFocus()
                Call Enter("/2")
            Case SAPFEWSELib.GuiComponentType.GuiRadioButton
                DirectCast(g, SAPFEWSELib.GuiRadioButton).Selected = True
                privActiveWindow = privGuiSession.ActiveWindow
            Case SAPFEWSELib.GuiComponentType.GuiCheckBox
                DirectCast(g, SAPFEWSELib.GuiCheckBox).Selected = True
                privActiveWindow = privGuiSession.ActiveWindow
            Case SAPFEWSELib.GuiComponentType.GuiShell
                DirectCast(g, SAPFEWSELib.GuiShell).SetFocus()
                Call Enter("/2")
            Case SAPFEWSELib.GuiComponentType.GuiMenu
                DirectCast(g, SAPFEWSELib.GuiMenu).Select()
        End Select
    End Sub
    Private Sub privClick_id(ByVal id As String)
        Dim g As SAPFEWSELib.GuiComponent = privGuiSession.FindById(id, False)
        If g IsNot Nothing Then
            privClick_component(g)
        End If
    End Sub
    ''' <summary>
    ''' Applies the id/name rule, then tries CTextField, TextField, ComboBox, RadioButton, CheckBox,
    ''' PasswordField and Shell, and returns True with g set to the first match. FindField,
    ''' GetFieldIcon, DoubleClick and Logon's popup checks all rely on it.
    ''' </summary>
    Private Function exists(ByVal name As String, Optional ByRef g As SAPFEWSELib.GuiComponent = Nothing) As Boolean
        If privActiveWindow Is Nothing Then Return False
        If name.StartsWith("/") OrElse name <> name.ToUpper Then
            Return exists_id(name, g)
        End If

        Try
            g = findByName(name, SAPFEWSELib.GuiComponentType.GuiCTextField)
            If g IsNot Nothing Then Return True
        Catch ex As Exception
        End Try

        Try
            g = findByName(name, SAPFEWSELib.GuiComponentType.GuiTextField)
            If g IsNot Nothing Then Return True
        Catch ex As Exception
        End Try

        Try
            g = findByName(name, SAPFEWSELib.GuiComponentType.GuiComboBox)
            If g IsNot Nothing Then Return True
        Catch ex As Exception
        End Try

        Try
            g = findByName(name, SAPFEWSELib.GuiComponentType.GuiRadioButton)
            If g IsNot Nothing Then Return True
        Catch ex As Exception
        End Try

        Try
            g = findByName(name, SAPFEWSELib.GuiComponentType.GuiCheckBox)
            If g IsNot Nothing Then Return True
        Catch ex As Exception
        End Try

        Try
            g = findByName(name, SAPFEWSELib.GuiComponentType.GuiComboBox)
            If g IsNot Nothing Then Return True
        Catch ex As Exception
        End Try

        Try
            g = findByName(name, SAPFEWSELib.GuiComponentType.GuiPasswordField)
            If g IsNot Nothing Then Return True
        Catch ex As Exception
        End Try

        Try
            g = findByName(name, SAPFEWSELib.GuiComponentType.GuiShell)
            If g IsNot Nothing Then Return True
        Catch ex As Exception
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Public id lookup against the whole session; g receives the component or Nothing.
    ''' </summary>
    Public Function exists_id(ByVal id As String, Optional ByRef g As SAPFEWSELib.GuiComponent = Nothing) As Boolean
        g = privGuiSession.FindById(id, False)
        Return g IsNot Nothing
    End Function
    ''' <summary>
    ''' The central command call. It makes sure a logon exists, sends cmd, re-reads the window, logs
    ''' the new screen, then judges the status bar. The result is True for success, info or handled
    ''' popups. Errors give False when ReturnError is set and go to ErrorMessage otherwise. Warnings
    ''' are confirmed by a recursive Enter with an empty command when IgnoreWarning is set;
    ''' otherwise the result is False. msg returns the message text involved.
    ''' </summary>
    Public Function Enter(Optional ByVal cmd As String = "", Optional ByVal IgnoreWarning As Boolean = True, Optional ByVal ReturnError As Boolean = False, Optional ByVal IgnoreInfoPopup As Boolean = False, Optional ByRef msg As String = "") As Boolean
        msg = ""
        ' Read before the command is sent, so a later error can be tied to a screen change.
        Dim oldScreenId As String = ScreenId


        Dim LogonErrorMessage As String = ""
        Try
            ' For an instance already connected this is only the early return in Logon. For one
            ' built from logon data alone, the first Enter performs the logon. The string argument
            ' keeps Logon in string mode.
            If Not Logon(LogonErrorMessage) Then
                If ReturnError Then
                    msg = LogonErrorMessage
                    Return False
                Else
                    Call ErrorMessage(LogonErrorMessage)
                End If
            End If
            Call WriteLog("Enter " & cmd)
            ' Applies only to "/N" followed by a transaction code; a bare "/n" is sent as it is.
            ' Afterwards sendCommand means "the requested transaction is now active". False leads
            ' to relogon and the same command sent once more.
            If cmd.ToUpperInvariant.StartsWith("/N") AndAlso cmd.Substring(2) <> "" Then
                Dim sendCommand As Boolean = True
                If isValidWindowHandle(privActiveWindow.Handle) Then
                    Dim requestedTransaction As String = cmd.Substring(2).ToUpperInvariant
                    Dim myTransaction As String = privGuiSession.Info.Transaction.ToUpperInvariant
                    ' If the requested transaction is already running, it is ended first. Example:
                    ' cmd "/nVA03" while in VA03 ends VA03. If the session still reports VA03
                    ' afterwards, the command is not sent and relogon follows.
                    If requestedTransaction = myTransaction Then
                        privGuiSession.EndTransaction()
                        myTransaction = privGuiSession.Info.Transaction.ToUpperInvariant
                        sendCommand = (requestedTransaction <> myTransaction)
                    End If
                    If sendCommand Then
                        privGuiSession.SendCommand(cmd)
                        ' After sending, success means the session now reports the requested code.
                        ' If it still reports another code, the relogon path runs.
                        myTransaction = privGuiSession.Info.Transaction.ToUpperInvariant
                        sendCommand = (requestedTransaction = myTransaction)
                    End If
                Else
                    ' A window handle that is no longer valid means the SAP GUI window is gone, so
                    ' nothing is sent and relogon runs instead.
                    sendCommand = False
                End If
                If Not sendCommand Then
                    If Not relogon(LogonErrorMessage) Then
                        If ReturnError Then
                            msg = LogonErrorMessage
                            Return False
                        Else
                            Call ErrorMessage(LogonErrorMessage)
                        End If
                    Else
                        Call WriteLog("SAP GUI reconnect successful")
                        privGuiSession.SendCommand(cmd)
                    End If
                End If
            Else
                privGuiSession.SendCommand(cmd)
            End If
        Catch ex As Exception
            Call WriteLog("Exception during saplogon: " & ex.Message)
            ' An exception while sending a "/N" command gets one relogon and resend. Any other
            ' command reports the exception text through ErrorMessage.
            If cmd.ToUpperInvariant.StartsWith("/N") Then
                If Not relogon(LogonErrorMessage) Then
                    If ReturnError Then
                        msg = LogonErrorMessage
                        Return False
                    Else
                        Call ErrorMessage(LogonErrorMessage)
                    End If
                Else
                    Call WriteLog("SAP GUI reconnect successful")
                    privGuiSession.SendCommand(cmd)
                End If
            Else
                Call ErrorMessage(ex.Message)
            End If
        End Try

        ' Every command can change the screen, so the window is re-read and the control caches are
        ' cleared before the status bar is judged.
        privActiveWindow = privGuiSession.ActiveWindow

        Call WriteLog(" ")
        Call WriteLog("Screen " & ScreenId)
        Call WriteLog("  Title '" + ScreenTitle + "'")
        If MessageType.Trim <> "" Then
            Call WriteLog("  Message " + MessageType.Trim + " " + MessageId.Trim + " " + MessageNumber.Trim + " " + MessageText.Trim)
        End If

        ' These two commands return True without looking at the status bar.
        If cmd.ToLower = "/i" Or cmd.ToLower = "/nex" Then Return True

        Dim msgtype As String = MessageType
        ' An "E" message on a screen other than the one before the command is handled as a
        ' warning. For example, moving from screen "X.0100" to "X.0200" with type E gives "W",
        ' which IgnoreWarning confirms with another Enter instead of failing.
        If msgtype = "E" AndAlso ScreenId <> oldScreenId Then
            msgtype = "W"
        End If
        Select Case msgtype
            Case " ", ""
                ' This popup screen carries its text in MESSTXT1 and MESSTXT2, and its icon IK1
                ' reads "M_ERRO" for an error. An error gives False with ReturnError, or goes to
                ' ErrorMessage otherwise. With IgnoreInfoPopup the popup text is logged and the
                ' popup is dismissed by a recursive empty Enter, repeated as long as such popups
                ' keep appearing.
                If ScreenId = "SAPMSDYP.0010" Then ' special handling für T:SP02
                    Call GetFieldIcon("IK1")
                    If GetFieldIcon("IK1") = "M_ERRO" Then
                        msg = GetField("MESSTXT1") & " " & GetField("MESSTXT2")
                        Call WriteLog("Error """ & msg & """")
                        If ReturnError Then
                            Return False
                        Else
                            Call ErrorMessage(msg)
                        End If
                    End If
                    If IgnoreInfoPopup Then
                        Call WriteLog("   IgnoreInfoPopup " & ScreenTitle)
                        msg = GetField("MESSTXT1") & " " & GetField("MESSTXT2")
                        Call WriteLog("Infotext """ & msg & """")
                        Return Enter(, IgnoreWarning, ReturnError, IgnoreInfoPopup, msg)
                    End If
                End If
                Return True
            ' Success and information messages get the same popup handling as an empty message
            ' type, then return True.
            Case "I", "S"
                If ScreenId = "SAPMSDYP.0010" Then ' special handling für T:SP02
                    Call GetFieldIcon("IK1")
                    If GetFieldIcon("IK1") = "M_ERRO" Then
                        msg = GetField("MESSTXT1") & " " & GetField("MESSTXT2")
                        Call WriteLog("Error """ & msg & """")
                        If ReturnError Then
                            Return False
                        Else
                            Call ErrorMessage(msg)
                        End If
                    End If
                    If IgnoreInfoPopup Then
                        Call WriteLog("   IgnoreInfoPopup " & ScreenTitle)
                        msg = GetField("MESSTXT1") & " " & GetField("MESSTXT2")
                        Call WriteLog("Infotext """ & msg & """")
                        Return Enter(, IgnoreWarning, ReturnError, IgnoreInfoPopup, msg)
                    End If
                End If
                Return True
            ' msg receives the status bar text. When ErrorMessage returns instead of throwing
            ' (under S10Active), the function ends without an explicit Return and yields False.
            Case "E", "A"
                Call WriteLog("Error """ & MessageText & """")
                msg = MessageText
                If ReturnError Then
                    Return False
                Else
                    Call ErrorMessage(MessageText)
                End If
            ' With IgnoreWarning, an empty Enter confirms the warning and its result becomes the
            ' result of this call. That inner call starts by resetting msg.
            Case "W"
                Call WriteLog("Warning """ & MessageText & """")
                msg = MessageText
                If IgnoreWarning Then
                    Return Enter(, IgnoreWarning, ReturnError, IgnoreInfoPopup, msg)
                Else
                    Return False
                End If
        End Select

    End Function

    ''' <summary>
    ''' The references are dropped without closing anything, so Logon does not take its early return
    ''' and opens a fresh connection with the stored logon data. Logon runs in string mode, so
    ''' failures come back as text.
    ''' </summary>
    Private Function relogon(ByRef LogonErrorMessage As String) As Boolean
        privActiveWindow = Nothing
        privGuiSession = Nothing
        privGuiConnection = Nothing
        If Not Logon(LogonErrorMessage) Then Return False
        Call WriteLog("SAP GUI reconnect successful")
        Return True
    End Function
    ''' <summary>
    ''' DataTable column names select grid columns and are uppercased before lookup. On the first
    ''' row each column is tested with GetCellValue on row 0; columns that throw are skipped for
    ''' every row. maxc is the last found index. Example: columns "matnr", "qty", "xyz", where only
    ''' xyz throws, give found T,T,F and maxc 1, so only columns 0 and 1 are filled.
    ''' </summary>
    Public Function ReadGrid(ByVal dt As DataTable, Optional ByVal index As Integer = 0) As Boolean
        Call WriteLog("ReadGrid")
        ' The table is emptied first, so a False result still leaves dt empty.
        dt.Clear()

        If GuiGridViews.Count <= index Then Return False
        Dim gr As SAPFEWSELib.GuiGridView = GuiGridViews(index)
        Dim found As New List(Of Boolean)

        Dim c As Integer = 0
        Dim maxc As Integer = -1
        For l = 0 To gr.RowCount - 1
            Dim myrow As DataRow = dt.NewRow
            dt.Rows.Add(myrow)
            ' The grid loads cells only for visible rows. With FirstVisibleRow 0 and
            ' VisibleRowCount 20, row 20 is the first past the window (20 > 19), so the grid
            ' scrolls to start at 20.
            If l > gr.FirstVisibleRow + gr.VisibleRowCount - 1 Then
                gr.FirstVisibleRow = l
            End If
            If l = 0 Then
                For Each dc As DataColumn In dt.Columns
                    Dim n As String = dc.ColumnName
                    ' A column with an empty name ends the test; that column and all later ones
                    ' are never read.
                    If n = "" Then Exit For
                    Try
                        Call gr.GetCellValue(0, n.ToUpper)
                        found.Add(True)
                        maxc = c
                    Catch ex As Exception
                        found.Add(False)
                    End Try
                    c += 1
                Next
            End If
            For i = 0 To maxc
                If found(i) Then
                    myrow(i) = gr.GetCellValue(l, dt.Columns(i).ColumnName.ToUpper)
                End If
            Next
        Next

        ' The scroll position is reset at the end so the grid is left at its top.
        If gr.RowCount > 0 Then
            gr.FirstVisibleRow = 0
        End If
        Return True
    End Function
    ''' <summary>
    ''' The entries' keys go into column 0 and their values into column 1. dt must have at least two
    ''' columns, because Columns(1) is indexed for every entry. Returns False when the element is
    ''' missing or is not a combo box.
    ''' </summary>
    Public Function ReadComboBox(ByVal dt As DataTable, ByVal name As String) As Boolean
        Call WriteLog("ReadComboBox")
        dt.Clear()

        Dim g As SAPFEWSELib.GuiComponent = Nothing
        If name.StartsWith("/") OrElse name <> name.ToUpper Then
            g = privGuiSession.FindById(name, False)
        Else
            Try
                g = findByName(name, SAPFEWSELib.GuiComponentType.GuiComboBox)
            Catch ex As Exception
            End Try
        End If
        If g Is Nothing Then Return False
        If g.TypeAsNumber <> SAPFEWSELib.GuiComponentType.GuiComboBox Then Return False

        ' Entries is read late-bound through Object, so Count, Key and Value are resolved at run
        ' time.
        Dim entries As Object = CObj(g).Entries
        For l As Integer = 0 To entries.Count - 1
            Dim myrow As DataRow = dt.NewRow
            dt.Rows.Add(myrow)

            If dt.Columns(0).ColumnName = "" Then
            Else
                myrow(0) = entries(l).Key
            End If


            If dt.Columns(1).ColumnName = "" Then
            Else
                myrow(1) = entries(l).Value
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' An empty nodeKey reads from the root nodes at level 0. Otherwise the children of nodeKey are
    ''' read, at one level more than the number of separators in its path; path "2\1\3" gives level 3.
    ''' depth limits how far the recursion goes.
    ''' </summary>
    Public Function ReadTree(ByVal dt As DataTable, Optional ByVal nodeKey As String = "", Optional ByVal index As Integer = 0, Optional ByVal depth As Integer = 100000) As Boolean
        Call WriteLog("ReadTree")
        dt.Clear()
        ' False only when fewer trees than index + 1 exist. An unknown nodeKey without subnodes
        ' leaves dt empty and still returns True.
        If GuiTrees.Count <= index Then Return False
        Dim gt As SAPFEWSELib.GuiTree = GuiTrees(index)
        If nodeKey = "" Then
            AddSubTreeToDataTable(gt, gt.GetTreeType, dt, gt.GetNodesCol, 0, depth)
        Else
            Dim col As SAPFEWSELib.GuiCollection = gt.GetSubNodesCol(nodeKey)
            If col IsNot Nothing Then
                Dim npath = gt.GetNodePathByKey(nodeKey)
                Dim level As Integer = CountCharacter(npath, "\"c)
                AddSubTreeToDataTable(gt, gt.GetTreeType, dt, col, level + 1, depth)
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Adds rows in pre-order: each node's row comes before the rows of its children. Columns are
    ''' filled only if present: nodekey, nodepath, nodetext, nodelevel; tree type 1 adds nodelabel
    ''' from item "1"; tree type 2 fills every lowercase column named like a tree column. An
    ''' exception ends only the loop level where it occurs; rows added so far stay.
    ''' </summary>
    Private Sub AddSubTreeToDataTable(ByVal gt As SAPFEWSELib.GuiTree, ByVal treetype As Integer, ByVal dt As DataTable, ByVal keys As SAPFEWSELib.GuiCollection, ByVal level As Integer, ByVal depth As Integer)
        Try
            For Each nodeKey As String In keys
                Dim nodepath As String = gt.GetNodePathByKey(nodeKey)
                Dim myrow As DataRow = dt.NewRow
                dt.Rows.Add(myrow)
                Dim c As Integer
                c = dt.Columns.IndexOf("nodekey")
                If c > -1 Then myrow.Item(c) = nodeKey
                c = dt.Columns.IndexOf("nodepath")
                If c > -1 Then myrow.Item(c) = gt.GetNodePathByKey(nodeKey)
                c = dt.Columns.IndexOf("nodetext")
                If c > -1 Then myrow.Item(c) = gt.GetNodeTextByKey(nodeKey)
                c = dt.Columns.IndexOf("nodelevel")
                If c > -1 Then myrow.Item(c) = level

                If treetype = 1 Then
                    c = dt.Columns.IndexOf("nodelabel")
                    If c > -1 Then myrow.Item(c) = gt.GetItemText(nodeKey, "1")
                End If
                If treetype = 2 Then
                    For Each s As String In gt.GetColumnNames
                        If dt.Columns.Contains(s.ToLower) Then
                            c = dt.Columns(s.ToLower).Ordinal
                            myrow.Item(c) = gt.GetItemText(nodeKey, s)
                        End If
                    Next
                End If
                ' depth counts the remaining levels. depth 0 lists the given nodes without
                ' children; depth 1 from the root gives level 0 and level 1 rows. Collapsed
                ' folders are expanded on screen so their children can be read, and they stay
                ' expanded.
                If depth > 0 AndAlso gt.IsFolder(nodeKey) Then
                    If Not gt.IsFolderExpanded(nodeKey) Then
                        gt.ExpandNode(nodeKey)
                    End If
                    Dim children As SAPFEWSELib.GuiCollection = gt.GetSubNodesCol(nodeKey)
                    If children IsNot Nothing Then
                        AddSubTreeToDataTable(gt, treetype, dt, children, level + 1, depth - 1)
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' The node is selected before the double click. A missing tree or a failing call is ignored
    ''' without any message.
    ''' </summary>
    Public Sub DoubleClickTreeNode(ByVal nodeKey As String, Optional ByVal index As Integer = 0)
        Call WriteLog("DoubleClickTreeNode """ & nodeKey & """")
        Try
            If GuiTrees.Count <= index Then Exit Sub
            Dim gt As SAPFEWSELib.GuiTree = GuiTrees(index)
            gt.SelectNode(nodeKey)
            gt.DoubleClickNode(nodeKey)
        Catch ex As Exception
        End Try
    End Sub
    Public Sub DoubleClickTreeItem(ByVal nodeKey As String, ByVal item As String, Optional ByVal index As Integer = 0)
        Call WriteLog("DoubleClickTreeItem """ & nodeKey & """")
        Try
            If GuiTrees.Count <= index Then Exit Sub
            Dim gt As SAPFEWSELib.GuiTree = GuiTrees(index)
            gt.SelectNode(nodeKey)
            gt.DoubleClickItem(nodeKey, item)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' DataTable column names are matched, uppercased, against cell names, either exactly or as
    ''' "-NAME" at the end. For example, "qty" matches "ITAB-QTY". A "_TEXT" suffix reads a combo
    ''' box's displayed text instead of its key. Rows 0 to sb.Maximum are read page by page through
    ''' the vertical scrollbar, and the scrollbar is set back to 0 at the end.
    ''' </summary>
    Public Function ReadTable(ByVal dt As DataTable, Optional ByVal tabname As String = "") As Boolean
        Call WriteLog("ReadTable """ & tabname & """")
        dt.Clear()
        Dim t As SAPFEWSELib.GuiTableControl = GuiTableControl(tabname)
        If t Is Nothing Then Return False

        Dim sb As SAPFEWSELib.GuiScrollbar = t.VerticalScrollbar
        ' Starts from the top. After every scroll the window and the table object are fetched
        ' again. A warning or the popup screen that appears then is confirmed with Enter before
        ' reading continues.
        If sb.Position > 0 Then
            sb.Position = 0
            privActiveWindow = privGuiSession.ActiveWindow
            If MessageType = "W" OrElse ScreenId = "SAPMSDYP.0010" Then
                Enter()
            End If
            privActiveWindow = privGuiSession.ActiveWindow
            t = GuiTableControl(tabname)
            sb = t.VerticalScrollbar
        End If

        Dim cols As SAPFEWSELib.GuiComponentCollection = t.Columns

        Dim a As New List(Of String)

        For l = 0 To sb.Maximum
            ' Once row l lies past the visible page, the table scrolls so that l becomes the first
            ' visible row. With PageSize 10, row 10 moves Position to 10 and is read as visible
            ' row 0 (l - sb.Position).
            If l > sb.Position + sb.PageSize - 1 Then
                sb.Position = l
                privActiveWindow = privGuiSession.ActiveWindow
                If MessageType = "W" OrElse ScreenId = "SAPMSDYP.0010" Then
                    Enter()
                End If
                privActiveWindow = privGuiSession.ActiveWindow
                t = GuiTableControl(tabname)
                cols = t.Columns
                sb = t.VerticalScrollbar
            End If
            ' Cell names come from the first row. Columns whose cell cannot be read there are
            ' stored as "???" and filled in from the first later row that has them.
            If l = 0 Then
                For colindex As Integer = 0 To cols.Count - 1
                    Try
                        a.Add(t.GetCell(l, colindex).Name)
                    Catch ex As Exception
                        a.Add("???")
                    End Try
                Next
            Else
                For colindex As Integer = 0 To cols.Count - 1
                    If a(colindex) = "???" Then
                        Try
                            a(colindex) = t.GetCell(l, colindex).Name
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If
            ' Values go by DataTable column position, i. Columns that match no cell stay DBNull.
            Dim myrow As DataRow = dt.NewRow
            dt.Rows.Add(myrow)

            Dim i As Integer = 0
            For Each dc As DataColumn In dt.Columns
                Dim n As String = dc.ColumnName.ToUpper
                Dim text As Boolean = False
                If n.EndsWith("_TEXT") Then
                    text = True
                    n = n.Substring(0, n.Length - 5)
                End If
                For colindex As Integer = 0 To cols.Count - 1
                    If a(colindex) = n OrElse a(colindex).EndsWith("-" & n) Then
                        Try
                            myrow(i) = fget_component(t.GetCell(l - sb.Position, colindex), text)
                        Catch ex As Exception
                        End Try
                        Exit For
                    End If
                Next
                i += 1
            Next
        Next

        If t.RowCount > 0 Then
            t.VerticalScrollbar.Position = 0
            privActiveWindow = privGuiSession.ActiveWindow
            If MessageType = "W" OrElse ScreenId = "SAPMSDYP.0010" Then
                Enter()
            End If
        End If

        Return True
    End Function
    ''' <summary>
    ''' found tells an existing cell with an empty value apart from a failure. A missing grid or a
    ''' throwing GetCellValue gives "" and found False.
    ''' </summary>
    Public Function GetGridCell(ByVal row As Integer, ByVal colname As String, Optional ByVal index As Integer = 0, Optional ByRef found As Boolean = Nothing) As String
        Call WriteLog(" GetGridCell row=" & row.ToString & " colname=""" & colname & """")
        Try
            If GuiGridViews.Count <= index Then
                found = False
                Return ""
            End If
            Dim g As SAPFEWSELib.GuiGridView = GuiGridViews(index)
            found = True
            Return g.GetCellValue(row, colname)
        Catch ex As Exception
            found = False
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Writes through ModifyCell. A missing grid or a failing call is ignored without any message.
    ''' </summary>
    Public Sub SetGridCell(ByVal row As Integer, ByVal colname As String, ByVal value As String, Optional ByVal index As Integer = 0)
        Call WriteLog(" SetGridCell row=" & row.ToString & " colname=""" & colname & """ value=""" & value & """")
        Try
            If GuiGridViews.Count <= index Then Exit Sub
            GuiGridViews(index).ModifyCell(row, colname, value)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' The cell is made current before the click, because ClickCurrentCell acts on that cell.
    ''' Errors are ignored.
    ''' </summary>
    Public Sub ClickGridCell(ByVal row As Integer, ByVal colname As String, Optional ByVal index As Integer = 0)
        Call WriteLog(" ClickGridCell row=" & row.ToString & " colname=""" & colname & """")
        Try
            If GuiGridViews.Count <= index Then Exit Sub
            Dim g As SAPFEWSELib.GuiGridView = GuiGridViews(index)
            g.CurrentCellRow = row
            g.CurrentCellColumn = colname
            Call g.ClickCurrentCell()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Same as ClickGridCell, but with a double click on the current cell.
    ''' </summary>
    Public Sub DoubleClickGridCell(ByVal row As Integer, ByVal colname As String, Optional ByVal index As Integer = 0)
        Call WriteLog(" DoubleClickGridCell row=" & row.ToString & " colname=""" & colname & """")
        Try
            If GuiGridViews.Count <= index Then Exit Sub
            Dim g As SAPFEWSELib.GuiGridView = GuiGridViews(index)
            g.CurrentCellRow = row
            g.CurrentCellColumn = colname
            Call g.DoubleClickCurrentCell()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Uses the first table control found on the screen.
    ''' </summary>
    Public Function GetTableCell(ByVal row As Integer, ByVal colname As String) As String
        Return GetTableCell("", row, colname)
    End Function
    ''' <summary>
    ''' A "_text" suffix, in any case, selects a combo box's displayed text and is removed before
    ''' the column lookup. find_table_cell may scroll the table to reach the row. Any failure is
    ''' logged and gives "".
    ''' </summary>
    Public Function GetTableCell(ByVal tabname As String, ByVal row As Integer, ByVal colname As String) As String
        Try
            Dim text As Boolean = False
            If colname.ToLower.EndsWith("_text") Then
                text = True
                colname = colname.Substring(0, colname.Length - 5)
            End If
            Dim g As SAPFEWSELib.GuiComponent = find_table_cell(tabname, row, colname)
            Dim v As String = fget_component(g, text)
            Call WriteLog("  GetTableCell " & tabname & " " & colname & "(" & row.ToString & "): """ & v & """")
            Return v
        Catch ex As Exception
            Call WriteLog("  GetTableCell " & tabname & " " & colname & "(" & row.ToString & "): not found")
            Return ""
        End Try
    End Function
    Public Sub SetTableCell(ByVal row As Integer, ByVal colname As String, ByVal value As String)
        Call SetTableCell("", row, colname, value)
    End Sub
    ''' <summary>
    ''' allowEnter lets find_table_cell send one empty Enter when the row is past the current row
    ''' count, then look at the table again before giving up. The value is written through
    ''' fset_component, so it is skipped when unchanged or read-only.
    ''' </summary>
    Public Sub SetTableCell(ByVal tabname As String, ByVal row As Integer, ByVal colname As String, ByVal value As String, Optional ByVal allowEnter As Boolean = True)
        Call WriteLog("  SetTableCell " & tabname & " " & colname & "(" & row.ToString & ") """ & value & """")
        Try
            Dim g As SAPFEWSELib.GuiComponent = find_table_cell(tabname, row, colname, allowEnter)
            Call fset_component(g, value)
        Catch ex As Exception
        End Try
    End Sub
    Public Sub ClickTableCell(ByVal row As Integer, ByVal colname As String)
        Call ClickTableCell("", row, colname)
    End Sub
    ''' <summary>
    ''' find_table_cell scrolls as needed; the click follows privClick_component rules, and failures
    ''' are ignored.
    ''' </summary>
    Public Sub ClickTableCell(ByVal tabname As String, ByVal row As Integer, ByVal colname As String)
        Call WriteLog("  ClickTableCell " & tabname & " " & colname & "(" & row.ToString & ")")
        Try
            Dim g As SAPFEWSELib.GuiComponent = find_table_cell(tabname, row, colname)
            Call privClick_component(g)
        Catch ex As Exception
        End Try
    End Sub
    Public Sub DoubleClickTableCell(ByVal row As Integer, ByVal colname As String)
        Call DoubleClickTableCell("", row, colname)
    End Sub
    ''' <summary>
    ''' The double click follows privDoubleClick_component rules, so input cells receive focus plus
    ''' "/2".
    ''' </summary>
    Public Sub DoubleClickTableCell(ByVal tabname As String, ByVal row As Integer, ByVal colname As String)
        Call WriteLog("  DoubleClickTableCell tabname=" & tabname & " row=" & row.ToString & " colname=" & colname)
        Try
            Dim g As SAPFEWSELib.GuiComponent = find_table_cell(tabname, row, colname)
            Call privDoubleClick_component(g)
        Catch ex As Exception
        End Try
    End Sub
    Public Sub SelectTableRow(ByVal row As Integer)
        Call SelectTableRow("", row)
    End Sub
    ''' <summary>
    ''' Rows outside 0 to RowCount - 1 are ignored. If the row is outside the visible page, the
    ''' table scrolls so the row comes first, confirming any warning or popup, and the table is
    ''' fetched again. Then the row is marked selected.
    ''' </summary>
    Public Sub SelectTableRow(ByVal tabname As String, ByVal row As Integer)
        Call WriteLog("  SelectTableRow tabname=" & tabname & " row=" & row.ToString)
        Try
            Dim t As SAPFEWSELib.GuiTableControl = GuiTableControl(tabname)
            If t Is Nothing Then Exit Sub
            If row < 0 OrElse row > t.RowCount - 1 Then Exit Sub

            Dim sb As SAPFEWSELib.GuiScrollbar = t.VerticalScrollbar
            If row < sb.Position OrElse row > sb.Position + sb.PageSize - 1 Then
                sb.Position = row
                privActiveWindow = privGuiSession.ActiveWindow
                If MessageType = "W" OrElse ScreenId = "SAPMSDYP.0010" Then
                    Enter()
                End If
                privActiveWindow = privGuiSession.ActiveWindow
                t = GuiTableControl(tabname)
                sb = t.VerticalScrollbar
            End If

            t.GetAbsoluteRow(row).Selected = True
        Catch ex As Exception
        End Try
    End Sub
    Public Function TableCellExists(ByVal row As Integer, ByVal colname As String, Optional ByRef g As SAPFEWSELib.GuiComponent = Nothing) As Boolean
        Return TableCellExists("", row, colname, g)
    End Function
    ''' <summary>
    ''' True when find_table_cell resolves the cell, including after any scrolling it needed; g
    ''' receives the cell.
    ''' </summary>
    Public Function TableCellExists(ByVal tabname As String, ByVal row As Integer, ByVal colname As String, Optional ByRef g As SAPFEWSELib.GuiComponent = Nothing) As Boolean
        Call WriteLog("  TableCellExists " & tabname & " " & colname & "(" & row.ToString & ")")
        Try
            g = find_table_cell(tabname, row, colname)
            Return Not (g Is Nothing)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks in the current user hive first and falls back to the local machine hive only when the
    ''' key is missing there. The caller closes the returned key.
    ''' </summary>
    Private Function MyOpenSubKey(ByVal subkey As String, ByVal writable As Boolean) As Microsoft.Win32.RegistryKey
        Dim myRegkey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(subkey, writable)
        If myRegkey Is Nothing Then myRegkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(subkey, writable)
        Return myRegkey
    End Function
    ''' <summary>
    ''' Requires four values under one key: UserScripting 1, WarnOnAttach 0, WarnOnConnection 0 and
    ''' SecurityLevel 0. The first mismatch sets the message and returns False. GetValue is compared
    ''' late-bound, so a missing value counts as 0: it fails the UserScripting test but passes the
    ''' three tests against 0.
    ''' </summary>
    Private Function checkRegistry(ByRef ErrorMessage As String) As Boolean
        ErrorMessage = ""
        Dim regKey As Microsoft.Win32.RegistryKey = Nothing
        Try
            regKey = MyOpenSubKey("Software\SAP\SAPGUI Front\SAP Frontend Server\Security", False)
            If regKey Is Nothing Then
                Call WriteLog("Could not read registry Software\SAP\SAPGUI Front\SAP Frontend Server\Security")
                ErrorMessage = "Could not read registry Software\SAP\SAPGUI Front\SAP Frontend Server\Security"
                Return False
            End If

            If regKey.GetValue("UserScripting") <> 1 Then
                Call WriteLog("Please change SAP GUI Options: Enable Scripting")
                ErrorMessage = "Please change SAP GUI Options: Enable Scripting"
                Return False
            End If

            If regKey.GetValue("WarnOnAttach") <> 0 Then
                Call WriteLog("Please change SAP GUI Options: Do not notify when a script attaches to SAP GUI")
                ErrorMessage = "Please change SAP GUI Options: Do not notify when a script attaches to SAP GUI"
                Return False
            End If

            If regKey.GetValue("WarnOnConnection") <> 0 Then
                Call WriteLog("Please change SAP GUI Options: Do not notify when a script opens a connection")
                ErrorMessage = "Please change SAP GUI Options: Do not notify when a script opens a connection"
                Return False
            End If

            If regKey.GetValue("SecurityLevel") <> 0 Then
                Call WriteLog("Please change SAP GUI Options: Disable security rules")
                ErrorMessage = "Please change SAP GUI Options: Disable security rules"
                Return False
            End If
        Catch ex As Exception
            Call WriteLog("Could not read registry ...SAP Frontend Server\Security ")
            Call WriteLog(ex.Message)
            ErrorMessage = "Could not read registry ...SAP Frontend Server\Security " & ex.Message
            Return False
        Finally
            ' Closed on every path, the early returns included.
            If regKey IsNot Nothing Then regKey.Close()
        End Try
        Return True

    End Function
    ''' <summary>
    ''' Writes the four values checked by checkRegistry, opening the key for writing with the same
    ''' hive order. A missing key writes nothing, and any exception is swallowed. Callers therefore
    ''' run checkRegistry again to learn the outcome.
    ''' </summary>
    Private Function adjustRegistry() As Boolean
        Call WriteLog("adjustRegistry: SAP GUI scripting settings")
        Try
            Dim regKey As Microsoft.Win32.RegistryKey
            regKey = MyOpenSubKey("Software\SAP\SAPGUI Front\SAP Frontend Server\Security", True)
            If regKey IsNot Nothing Then
                regKey.SetValue("UserScripting", 1)
                regKey.SetValue("WarnOnAttach", 0)
                regKey.SetValue("WarnOnConnection", 0)
                regKey.SetValue("SecurityLevel", 0)
                regKey.Close()
            End If
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Names starting with "LONGTEXT" in a Shell lookup go to the text edit search. "NAME.n"
    ''' returns the n-th match (counting from 1) among all element types, ordered by screen
    ''' position, whatever type was asked for. For example, "QTY.2" gives the second QTY field. A
    ''' plain name returns the first match of the requested type. A non-numeric suffix makes CInt
    ''' throw, which callers catch.
    ''' </summary>
    Private Function findByName(ByVal name As String, ByVal type As Long) As SAPFEWSELib.GuiComponent
        If type = SAPFEWSELib.GuiComponentType.GuiShell And name.StartsWith("LONGTEXT") Then
            Return FindTextedit(name)
        End If
        Dim pos As Integer = name.IndexOf(".")
        ' pos < 1 also treats a name with a leading dot as a plain name.
        If pos < 1 Then
            Dim col As SAPFEWSELib.GuiComponentCollection = privActiveWindow.FindAllByNameEx(name, CInt(type))
            If col.Length > 0 Then
                Return col(0)
            Else
                Return Nothing
            End If
        Else
            Dim n As Integer = CInt(name.Substring(pos + 1))
            If n <= 0 Then Return Nothing
            name = name.Substring(0, pos)
            Dim all As SAPFEWSELib.GuiComponent() = myfindAllByName(name)
            If n <= all.Length Then
                Return all(n - 1)
            Else
                Return Nothing
            End If
        End If
    End Function
    ''' <summary>
    ''' Collects matches of seven element types, then sorts them by ScreenTop * 1000 + ScreenLeft,
    ''' which orders them row by row. Example: top 20 left 150 gives 20150, top 20 left 300 gives
    ''' 20300, and top 40 left 10 gives 40010. Elements without a position get Integer.MaxValue and
    ''' go last.
    ''' </summary>
    Private Function myfindAllByName(ByVal name As String) As SAPFEWSELib.GuiComponent()
        Dim result As SAPFEWSELib.GuiComponent() = New SAPFEWSELib.GuiComponent() {}
        Dim col As SAPFEWSELib.GuiComponentCollection = privActiveWindow.FindAllByNameEx(name, SAPFEWSELib.GuiComponentType.GuiCTextField)
        myAppendCollection(result, col)
        col = privActiveWindow.FindAllByNameEx(name, SAPFEWSELib.GuiComponentType.GuiTextField)
        myAppendCollection(result, col)
        col = privActiveWindow.FindAllByNameEx(name, SAPFEWSELib.GuiComponentType.GuiComboBox)
        myAppendCollection(result, col)
        col = privActiveWindow.FindAllByNameEx(name, SAPFEWSELib.GuiComponentType.GuiPasswordField)
        myAppendCollection(result, col)
        col = privActiveWindow.FindAllByNameEx(name, SAPFEWSELib.GuiComponentType.GuiRadioButton)
        myAppendCollection(result, col)
        col = privActiveWindow.FindAllByNameEx(name, SAPFEWSELib.GuiComponentType.GuiCheckBox)
        myAppendCollection(result, col)
        col = privActiveWindow.FindAllByNameEx(name, SAPFEWSELib.GuiComponentType.GuiShell)
        myAppendCollection(result, col)
        If result.Length = 0 Then Return result

        Dim positions(result.Length - 1) As Integer
        For i As Integer = 0 To result.Length - 1
            positions(i) = Integer.MaxValue
            Try
                Dim v As SAPFEWSELib.GuiVComponent = result(i)
                positions(i) = v.ScreenTop * 1000 + v.ScreenLeft
            Catch ex As Exception
            End Try
        Next
        Array.Sort(positions, result)
        Return result
    End Function
    ''' <summary>
    ''' Grows c1 by the length of c2 and copies c2 by index after the old end, keeping the earlier
    ''' entries.
    ''' </summary>
    Private Sub myAppendCollection(ByRef c1 As SAPFEWSELib.GuiComponent(), ByRef c2 As SAPFEWSELib.GuiComponentCollection)
        If c2.Length = 0 Then Return
        Dim i As Integer = 0
        Dim offset As Integer = c1.Length
        ReDim Preserve c1(offset + c2.Length - 1)
        For Each comp As SAPFEWSELib.GuiComponent In c2
            c1(offset + i) = c2(i)
            i += 1
        Next
    End Sub
    Private Function FindGridViews() As List(Of SAPFEWSELib.GuiGridView)
        Dim gridviews As New List(Of SAPFEWSELib.GuiGridView)
        If privActiveWindow IsNot Nothing Then
            gridEvalContainer(privActiveWindow, gridviews)
        End If
        Return gridviews
    End Function
    ''' <summary>
    ''' Walks depth-first. Shells of subtype GridView with a height above zero are collected and not
    ''' searched further. Containers of zero height are not entered, so grids inside hidden areas
    ''' are left out.
    ''' </summary>
    Private Sub gridEvalContainer(ByVal cont As SAPFEWSELib.GuiComponent, ByVal gridviews As List(Of SAPFEWSELib.GuiGridView))
        If cont.TypeAsNumber = SAPFEWSELib.GuiComponentType.GuiShell AndAlso CObj(cont).Subtype = "GridView" AndAlso CObj(cont).Height > 0 Then
            gridviews.Add(cont)
            Return
        End If
        If cont.ContainerType AndAlso CObj(cont).children IsNot Nothing AndAlso CObj(cont).Height > 0 Then
            For Each child As SAPFEWSELib.GuiComponent In CObj(cont).Children
                gridEvalContainer(child, gridviews)
            Next
        End If
    End Sub
    Private Function FindTrees() As List(Of SAPFEWSELib.GuiTree)
        Dim trees As New List(Of SAPFEWSELib.GuiTree)
        Try
            If privActiveWindow IsNot Nothing Then
                treeEvalContainer(privActiveWindow, trees)
            End If
        Catch ex As Exception
        End Try
        Return trees
    End Function
    ''' <summary>
    ''' Like gridEvalContainer but for trees. Menubar and toolbar subtrees are skipped, container
    ''' height is not checked, and an error ends only the branch where it occurs.
    ''' </summary>
    Private Sub treeEvalContainer(ByVal cont As SAPFEWSELib.GuiComponent, ByVal trees As List(Of SAPFEWSELib.GuiTree))
        Try
            If cont.TypeAsNumber = SAPFEWSELib.GuiComponentType.GuiShell AndAlso CObj(cont).Subtype = "Tree" AndAlso CObj(cont).Height > 0 Then
                trees.Add(cont)
                Return
            End If
            If cont.ContainerType AndAlso CObj(cont).children IsNot Nothing AndAlso cont.TypeAsNumber <> SAPFEWSELib.GuiComponentType.GuiMenubar AndAlso cont.TypeAsNumber <> SAPFEWSELib.GuiComponentType.GuiToolbar Then
                For Each child As SAPFEWSELib.GuiComponent In CObj(cont).Children
                    treeEvalContainer(child, trees)
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' "LONGTEXT" or any name without the dot form means the first text edit. "LONGTEXT.3" means
    ''' the third one in depth-first order (index 2).
    ''' </summary>
    Private Function FindTextedit(ByVal name As String) As SAPFEWSELib.GuiTextedit
        Try
            Dim index As Integer = 0
            If name.StartsWith("LONGTEXT.") Then
                index = CInt(name.Substring(9)) - 1
            End If
            If privActiveWindow Is Nothing Then Return Nothing
            Dim te As SAPFEWSELib.GuiTextedit = texteditEvalContainer(privActiveWindow, index)
            If te IsNot Nothing Then Return te
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' index is passed by reference and counted down over the whole walk, so each text edit found
    ''' before the target uses up one step; the one reached at 0 is returned.
    ''' </summary>
    Private Function texteditEvalContainer(ByVal cont As SAPFEWSELib.GuiComponent, ByRef index As Integer) As SAPFEWSELib.GuiTextedit
        Try
            If cont.TypeAsNumber = SAPFEWSELib.GuiComponentType.GuiShell AndAlso CObj(cont).Subtype = "TextEdit" Then
                If index = 0 Then
                    Return cont
                End If
                index -= 1
            End If
            If cont.ContainerType AndAlso CObj(cont).children IsNot Nothing AndAlso cont.TypeAsNumber <> SAPFEWSELib.GuiComponentType.GuiMenubar AndAlso cont.TypeAsNumber <> SAPFEWSELib.GuiComponentType.GuiToolbar Then
                For Each child As SAPFEWSELib.GuiComponent In CObj(cont).Children
                    Dim te As SAPFEWSELib.GuiTextedit = texteditEvalContainer(child, index)
                    If te IsNot Nothing Then Return te
                Next
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Walks depth-first through visual containers, skipping menubars and toolbars. An empty
    ''' tabname returns the first table control. Otherwise the name must end with tabname once
    ''' underscores are removed on both sides: "TC_ORDER_ITEMS" with tabname "ITEMS" compares
    ''' "TCORDERITEMS" with "ITEMS". The result is also written to the table cache.
    ''' </summary>
    Private Function find_table(ByVal cont As SAPFEWSELib.GuiVContainer, ByVal tabname As String) As SAPFEWSELib.GuiComponent
        Try
            For Each c As SAPFEWSELib.GuiComponent In cont.Children
                If c.TypeAsNumber = SAPFEWSELib.GuiComponentType.GuiTableControl Then
                    Dim t As SAPFEWSELib.GuiTableControl = c
                    If tabname = "" OrElse c.Name.Replace("_", "").EndsWith(tabname.Replace("_", "")) Then
                        myActiveTable = t
                        myActiveTableName = tabname
                        Return myActiveTable
                    End If
                End If
                If c.TypeAsNumber <> SAPFEWSELib.GuiComponentType.GuiMenubar AndAlso c.TypeAsNumber <> SAPFEWSELib.GuiComponentType.GuiToolbar Then
                    Dim v As SAPFEWSELib.GuiVContainer = TryCast(c, SAPFEWSELib.GuiVContainer)
                    If v IsNot Nothing Then
                        Dim g As SAPFEWSELib.GuiComponent = find_table(v, tabname)
                        If g IsNot Nothing Then Return g
                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' row is absolute. The table scrolls so the row is visible, then the cell is found by name,
    ''' exactly or as "-colname" at the end, ignoring case. Returns Nothing for a missing table, row
    ''' or column, or on any exception.
    ''' </summary>
    Private Function find_table_cell(ByVal tabname As String, ByVal row As Integer, ByVal colname As String, Optional ByVal allowEnter As Boolean = False) As SAPFEWSELib.GuiComponent
        Try
            Dim t As SAPFEWSELib.GuiTableControl = GuiTableControl(tabname)
            If t Is Nothing Then Return Nothing
            Dim msg As String
            If row < 0 OrElse row > t.RowCount - 1 AndAlso allowEnter Then
                msg = ""
                Enter("", True, True, True, msg)
                t = GuiTableControl(tabname)
            End If
            If row < 0 OrElse row > t.RowCount - 1 Then Return Nothing

            Dim sb As SAPFEWSELib.GuiScrollbar = t.VerticalScrollbar
            Dim pos As Integer = sb.Position
            Dim pagesize As Integer = sb.PageSize
            If row < pos OrElse row > pos + pagesize - 1 Then
                Call WriteLog("Scroll table: row=" & row.ToString & " sb.Position=" & pos.ToString & " sb.PageSize=" & pagesize.ToString)
                ' The scroll puts the row at the top. The window and table object are fetched
                ' again, and a warning or popup is confirmed with an Enter that reports errors
                ' through ErrorMessage.
                sb.Position = row
                privActiveWindow = privGuiSession.ActiveWindow
                If MessageType = "W" OrElse ScreenId = "SAPMSDYP.0010" Then
                    msg = ""
                    Enter("", True, False, True, msg)
                End If
                privActiveWindow = privGuiSession.ActiveWindow
                t = GuiTableControl(tabname)
                sb = t.VerticalScrollbar
            End If

            Dim tr As SAPFEWSELib.GuiTableRow = t.GetAbsoluteRow(row)
            If tr.Length = 0 Then Return Nothing
            For i As Integer = 0 To tr.Length - 1
                If tr.Item(i).Name.ToUpper = colname.ToUpper OrElse tr.Item(i).Name.ToUpper.EndsWith("-" & colname.ToUpper) Then
                    Return tr.Item(i)
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Checks enabled buttons only. A "Button" is pressed; "ButtonAndMenu" and "Menu" get
    ''' PressContextButton. If no button matches, the id is tried as a context menu item and then as
    ''' a menu item, each failure falling through. False means none of these worked, and privClick
    ''' then moves on to screen elements.
    ''' </summary>
    Private Function ClickToolbarControl(ByVal id As String) As Boolean
        Dim tb As SAPFEWSELib.GuiToolbarControl = FindToolbarControl()
        If tb Is Nothing Then Return False

        For i As Integer = 0 To tb.ButtonCount - 1
            If tb.GetButtonEnabled(i) Then
                Dim buttontype As String = tb.GetButtonType(i)
                If buttontype = "Button" AndAlso tb.GetButtonId(i) = id Then
                    tb.PressButton(id)
                    privActiveWindow = privGuiSession.ActiveWindow
                    Return True
                End If
                If buttontype = "ButtonAndMenu" AndAlso tb.GetButtonId(i) = id Then
                    tb.PressContextButton(id)
                    privActiveWindow = privGuiSession.ActiveWindow
                    Return True
                End If
                If buttontype = "Menu" AndAlso tb.GetButtonId(i) = id Then
                    tb.PressContextButton(id)
                    privActiveWindow = privGuiSession.ActiveWindow
                    Return True
                End If
            End If
        Next

        Try
            tb.SelectContextMenuItem(id)
            privActiveWindow = privGuiSession.ActiveWindow
            Return True
        Catch ex As Exception
        End Try

        Try
            tb.SelectMenuItem(id)
            privActiveWindow = privGuiSession.ActiveWindow
            Return True
        Catch ex As Exception
        End Try

        Return False
    End Function
    ''' <summary>
    ''' Only GuiDialogShell children directly under the active window are searched for a toolbar
    ''' control.
    ''' </summary>
    Private Function FindToolbarControl() As SAPFEWSELib.GuiToolbarControl
        If privActiveWindow Is Nothing Then Return Nothing
        For Each c As SAPFEWSELib.GuiComponent In privActiveWindow.Children
            If c.TypeAsNumber = SAPFEWSELib.GuiComponentType.GuiDialogShell Then
                Dim tb As SAPFEWSELib.GuiToolbarControl = ToolbarControlEvalContainer(c)
                If tb IsNot Nothing Then Return tb
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the first Toolbar shell among the children, otherwise recurses through
    ''' ToolbarControlDrilldown, which enters only children with a height above zero.
    ''' </summary>
    Private Function ToolbarControlEvalContainer(ByVal cont As SAPFEWSELib.GuiComponent) As SAPFEWSELib.GuiToolbarControl
        For Each c As SAPFEWSELib.GuiComponent In CObj(cont).Children
            If c.TypeAsNumber = SAPFEWSELib.GuiComponentType.GuiShell AndAlso CObj(c).Subtype = "Toolbar" Then
                Return c
            End If
            Dim tb As SAPFEWSELib.GuiToolbarControl = ToolbarControlDrilldown(c)
            If tb IsNot Nothing Then Return tb
        Next
        Return Nothing
    End Function
    Private Function ToolbarControlDrilldown(ByVal cont As SAPFEWSELib.GuiComponent) As SAPFEWSELib.GuiToolbarControl
        Try
            If cont.ContainerType Then
                For Each c As SAPFEWSELib.GuiComponent In CObj(cont).children
                    If CObj(c).Height > 0 Then
                        Dim tb As SAPFEWSELib.GuiToolbarControl = ToolbarControlEvalContainer(c)
                        If tb IsNot Nothing Then Return tb
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Counts occurrences of ch in value. ReadTree and TreeToFolder use it to turn a node path into
    ''' a level, so a path without any backslash gives 0.
    ''' </summary>
    Private Function CountCharacter(ByVal value As String, ByVal ch As Char) As Integer
        Dim cnt As Integer = 0
        For Each c As Char In value
            If c = ch Then cnt += 1
        Next
        Return cnt
    End Function
    ''' <summary>
    ''' Only one target is used. With S10Active the line goes to the trace file and the S10 event
    ''' log. Otherwise it goes to the guixt object when one is set, or to the console only when
    ''' TraceActive is true.
    ''' </summary>
    Public Sub WriteLog(ByVal msg As String)
        If S10Active Then
            Call log_to_file(msg)
            Call s10log(msg)
            Return
        End If
        If myGuiXT IsNot Nothing Then
            myGuiXT.writelog(msg)
            Return
        End If
        If TraceActive Then
            Console.WriteLine(msg)
        End If
    End Sub
    ''' <summary>
    ''' Prefixes the current screen id. If reading it throws, the bare message is logged instead.
    ''' </summary>
    Private Sub s10log(ByVal msg As String)
        If S10Active Then
            Try
                UserSession.ic.LogEvent(ScreenId & " " & msg)
            Catch ex As Exception
                UserSession.ic.LogEvent(msg)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Writes only when TraceFolder is set and S10Active is true. Every line is written while
    ''' TraceActive is on; otherwise only lines starting with "error" in any case, which includes
    ''' all ErrorMessage entries. There is one file per day, user and process. pid is the part of
    ''' SessionID after its last dot, so "abc.42" gives "42". Write failures are ignored.
    ''' </summary>
    Private Sub log_to_file(ByVal msg As String)
        If TraceFolder <> "" AndAlso S10Active Then
            If TraceActive OrElse msg.ToLower.StartsWith("error") Then
                Dim logtime As DateTime = DateTime.Now
                Dim pid As String = UserSession.SessionID
                If pid.Contains(".") Then
                    pid = pid.Substring(pid.LastIndexOf(".") + 1)
                End If
                Dim transaction As String = ""
                If privGuiSession IsNot Nothing Then
                    transaction = privGuiSession.Info.Transaction.ToUpperInvariant
                End If
                Try
                    Using sw As IO.StreamWriter = IO.File.AppendText(TraceFolder & "\Trace." & logtime.ToString("yyyy-MM-dd") & "." & UserSession.User.ToLowerInvariant & "." & Process.GetCurrentProcess().Id & ".txt")
                        sw.WriteLine(logtime.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & "PID=" & pid & vbTab & UserSession.User & vbTab & transaction & vbTab & ScreenId & vbTab & msg)
                    End Using
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same paging and cell-name matching as ReadTable, but values go into folder slots read by
    ''' index from 1 until SlotByIndex returns Nothing. Slot names play the role of DataTable column
    ''' names, including the "_TEXT" suffix. Unlike ReadTable, no Enter is sent after scrolling.
    ''' </summary>
    Public Function TableToFolder(ByVal t As S10Net.Folder, Optional ByVal tabname As String = "") As Boolean
        Call WriteLog("TableToFolder """ & tabname & """")
        t.Clear()
        Dim tc As SAPFEWSELib.GuiTableControl = GuiTableControl(tabname)
        If tc Is Nothing Then Return False

        Dim sb As SAPFEWSELib.GuiScrollbar = tc.VerticalScrollbar
        If sb.Position > 0 Then
            sb.Position = 0
            privActiveWindow = privGuiSession.ActiveWindow
            tc = GuiTableControl(tabname)
            sb = tc.VerticalScrollbar
        End If

        Dim cols As SAPFEWSELib.GuiComponentCollection = tc.Columns

        Dim a As New List(Of String)

        For l As Integer = 0 To sb.Maximum
            If l > sb.Position + sb.PageSize - 1 Then
                sb.Position = l
                privActiveWindow = privGuiSession.ActiveWindow
                tc = GuiTableControl(tabname)
                cols = tc.Columns
                sb = tc.VerticalScrollbar
            End If
            If l = 0 Then
                For colindex As Integer = 0 To cols.Count - 1
                    Try
                        a.Add(tc.GetCell(l, colindex).Name)
                    Catch ex As Exception
                        a.Add("???")
                    End Try
                Next
            Else
                For colindex As Integer = 0 To cols.Count - 1
                    If a(colindex) = "???" Then
                        Try
                            a(colindex) = tc.GetCell(l, colindex).Name
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If
            Dim myrow As S10Net.Any = t.AddNew()

            Dim i As Integer = 1
            Do
                Dim slot As S10Net.Slot = myrow.ic.SlotByIndex(i)
                If slot Is Nothing Then Exit Do
                Dim n As String = slot.Name.ToUpper
                Dim text As Boolean = False
                If n.EndsWith("_TEXT") Then
                    text = True
                    n = n.Substring(0, n.Length - 5)
                End If
                For colindex As Integer = 0 To cols.Count - 1
                    If a(colindex) = n OrElse a(colindex).EndsWith("-" & n) Then
                        Try
                            slot.Value = fget_component(tc.GetCell(l - sb.Position, colindex), text)
                        Catch ex As Exception
                        End Try
                        Exit For
                    End If
                Next
                i += 1
            Loop
        Next

        If tc.RowCount > 0 Then
            tc.VerticalScrollbar.Position = 0
            privActiveWindow = privGuiSession.ActiveWindow
        End If

        Return True
    End Function
    ''' <summary>
    ''' Same logic as ReadGrid, with 1-based folder slots instead of DataTable columns. found stays
    ''' 0-based, hence found(i - 1). maxc starts at 0, so when no slot name matches a grid column
    ''' the loop writes nothing.
    ''' </summary>
    Public Function GridToFolder(ByVal t As S10Net.Folder, Optional ByVal index As Integer = 0) As Boolean
        Call WriteLog("GridToFolder")
        t.Clear()

        If GuiGridViews.Count <= index Then Return False
        Dim gr As SAPFEWSELib.GuiGridView = GuiGridViews(index)
        Dim found As New List(Of Boolean)

        Dim c As Integer = 1
        Dim maxc As Integer = 0
        For l As Integer = 0 To gr.RowCount - 1
            Dim myrow As S10Net.Any = t.AddNew()
            If l > gr.FirstVisibleRow + gr.VisibleRowCount - 1 Then
                gr.FirstVisibleRow = l
            End If
            If l = 0 Then
                Do
                    Dim slot As S10Net.Slot = myrow.ic.SlotByIndex(c)
                    If slot Is Nothing Then Exit Do
                    Try
                        Call gr.GetCellValue(0, slot.Name.ToUpper)
                        found.Add(True)
                        maxc = c
                    Catch ex As Exception
                        found.Add(False)
                    End Try
                    c += 1
                Loop
            End If
            For i As Integer = 1 To maxc
                If found(i - 1) Then
                    Dim s As S10Net.Slot = myrow.ic.SlotByIndex(i)
                    s.Value = gr.GetCellValue(l, s.Name.ToUpper)
                End If
            Next
        Next

        If gr.RowCount > 0 Then
            gr.FirstVisibleRow = 0
        End If
        Return True
    End Function
    ''' <summary>
    ''' Slot 1 receives each entry's key and slot 2 its value. Missing slots are skipped, so a
    ''' folder row with a single slot is accepted.
    ''' </summary>
    Public Function ComboBoxToFolder(ByVal t As S10Net.Folder, ByVal name As String) As Boolean
        Call WriteLog("  ComboBoxToFolder " & name)
        t.Clear()

        Dim g As SAPFEWSELib.GuiComponent = Nothing
        If name.StartsWith("/") OrElse name <> name.ToUpper Then
            g = privGuiSession.FindById(name, False)
        Else
            Try
                g = findByName(name, SAPFEWSELib.GuiComponentType.GuiComboBox)
            Catch ex As Exception
            End Try
        End If
        If g Is Nothing Then Return False
        If g.TypeAsNumber <> SAPFEWSELib.GuiComponentType.GuiComboBox Then Return False

        Dim entries As Object = CObj(g).Entries
        For l As Integer = 0 To entries.Count - 1
            Dim myrow As S10Net.Any = t.AddNew()
            Dim slot As S10Net.Slot = myrow.ic.SlotByIndex(1)
            If slot IsNot Nothing Then
                slot.Value = entries(l).Key
            End If
            slot = myrow.ic.SlotByIndex(2)
            If slot IsNot Nothing Then
                slot.Value = entries(l).Value
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Same selection of start nodes and levels as ReadTree, writing into the folder through
    ''' AddSubTreeToFolder.
    ''' </summary>
    Public Function TreeToFolder(ByVal t As S10Net.Folder, Optional ByVal nodeKey As String = "", Optional ByVal index As Integer = 0, Optional ByVal depth As Integer = 100000) As Boolean
        Call WriteLog("TreeToFolder")
        t.Clear()
        If GuiTrees.Count <= index Then Return False
        Dim gt As SAPFEWSELib.GuiTree = GuiTrees(index)
        If nodeKey = "" Then
            AddSubTreeToFolder(gt, gt.GetTreeType, t, gt.GetNodesCol, 0, depth)
        Else
            Dim col As SAPFEWSELib.GuiCollection = gt.GetSubNodesCol(nodeKey)
            If col IsNot Nothing Then
                Dim npath = gt.GetNodePathByKey(nodeKey)
                Dim level As Integer = CountCharacter(npath, "\"c)
                AddSubTreeToFolder(gt, gt.GetTreeType, t, col, level + 1, depth)
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Same pre-order walk, depth limit and folder expansion as AddSubTreeToDataTable, but values
    ''' go into folder slots looked up by lowercase name.
    ''' </summary>
    Private Sub AddSubTreeToFolder(ByVal gt As SAPFEWSELib.GuiTree, ByVal treetype As Integer, ByVal t As S10Net.Folder, ByVal keys As SAPFEWSELib.GuiCollection, ByVal level As Integer, ByVal depth As Integer)
        Try
            For Each nodeKey As String In keys
                Dim nodepath As String = gt.GetNodePathByKey(nodeKey)
                Dim myrow As S10Net.Any = t.AddNew()
                Dim slot As S10Net.Slot
                slot = myrow.ic.SlotByName("nodekey")
                If slot IsNot Nothing Then slot.Value = nodeKey
                slot = myrow.ic.SlotByName("nodepath")
                If slot IsNot Nothing Then slot.Value = gt.GetNodePathByKey(nodeKey)
                slot = myrow.ic.SlotByName("nodetext")
                If slot IsNot Nothing Then slot.Value = gt.GetNodeTextByKey(nodeKey)
                slot = myrow.ic.SlotByName("nodelevel")
                If slot IsNot Nothing Then slot.Value = level

                If treetype = 1 Then
                    slot = myrow.ic.SlotByName("nodelabel")
                    If slot IsNot Nothing Then slot.Value = gt.GetItemText(nodeKey, "1")
                End If
                If treetype = 2 Then
                    For Each s As String In gt.GetColumnNames
                        slot = myrow.ic.SlotByName(s.ToLower)
                        If slot IsNot Nothing Then
                            slot.Value = gt.GetItemText(nodeKey, s)
                        End If
                    Next
                End If
                If depth > 0 AndAlso gt.IsFolder(nodeKey) Then
                    If Not gt.IsFolderExpanded(nodeKey) Then
                        gt.ExpandNode(nodeKey)
                    End If
                    Dim children As SAPFEWSELib.GuiCollection = gt.GetSubNodesCol(nodeKey)
                    If children IsNot Nothing Then
                        AddSubTreeToFolder(gt, treetype, t, children, level + 1, depth - 1)
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Shared by all instances. It is set by the constructor and FromHwnd through GetObject, by
    ''' Logon through CreateObject, and cleared by PrivFree.
    ''' </summary>
    Private Shared sharedGuiApplication As SAPFEWSELib.GuiApplication
    ''' <summary>
    ''' Nothing means "not logged on"; most properties and Logon's early return test this first.
    ''' </summary>
    Private privGuiConnection As SAPFEWSELib.GuiConnection
    Private privGuiSession As SAPFEWSELib.GuiSession
    ''' <summary>
    ''' Backing field of privActiveWindow. Only the constructor writes it directly; every other
    ''' write goes through the cache-clearing setter.
    ''' </summary>
    Private myActiveWindow As SAPFEWSELib.GuiFrameWindow
    Private myActiveGridViews As List(Of SAPFEWSELib.GuiGridView) = Nothing
    Private myActiveTrees As List(Of SAPFEWSELib.GuiTree) = Nothing
    ''' <summary>
    ''' One-entry table cache, valid only together with myActiveTableName; both are cleared by the
    ''' privActiveWindow setter.
    ''' </summary>
    Private myActiveTable As SAPFEWSELib.GuiTableControl
    Private myActiveTableName As String


    ''' <summary>
    ''' Win32 imports. SetWindowPos moves or resizes the SAP GUI window in hide_window and Logon,
    ''' and IsWindow backs isValidWindowHandle in Enter.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As Integer) As Boolean
    End Function
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function IsWindow(ByVal hWnd As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function SetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    End Function
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function GetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As Integer
    End Function
    ''' <summary>
    ''' SetWindowPos flag bits, combined with Or. Logon's NOSENDCHANGING, NOCOPYBITS, NOZORDER and
    ''' NOMOVE give 1024 + 256 + 4 + 2 = 1286.
    ''' </summary>
    Const SWP_NOSIZE = 1
    Const SWP_NOMOVE = 2
    Const SWP_NOZORDER = 4
    Const SWP_NOREDRAW = 8
    Const SWP_NOACTIVATE = 16
    Const SWP_DRAWFRAME = 32
    Const SWP_FRAMECHANGED = 32
    Const SWP_SHOWWINDOW = 64
    Const SWP_HIDEWINDOW = 128
    Const SWP_NOCOPYBITS = 256
    Const SWP_NOOWNERZORDER = 512
    Const SWP_NOREPOSITION = 512
    Const SWP_NOSENDCHANGING = 1024
    Const SWP_DEFERERASE = 8192
    Const SWP_ASYNCWINDOWPOS = 16384

    Const WS_BORDER = &H800000
    Const WS_CAPTION = &HC00000
    Const WS_CHILD = &H40000000
    Const WS_DISABLED = &H8000000
    Const WS_DLGFRAME = &H400000
    Const WS_EX_ACCEPTFILES As Long = &H10
    Const WS_EX_DLGMODALFRAME As Long = &H1
    Const WS_EX_NOPARENTNOTIFY As Long = &H4
    Const WS_EX_TOPMOST As Long = &H8
    Const WS_EX_TRANSPARENT As Long = &H20
    Const WS_GROUP = &H20000
    Const WS_HSCROLL = &H100000
    Const WS_MAXIMIZE = &H1000000
    Const WS_MINIMIZE = &H20000000
    Const WS_ICONIC = WS_MINIMIZE
    Const WS_OVERLAPPED As Long = &H0
    Const WS_POPUP = &H80000000
    Const WS_SYSMENU = &H80000
    Const WS_POPUPWINDOW As Integer = (WS_POPUP Or WS_BORDER Or WS_SYSMENU)
    Const WS_TABSTOP = &H10000
    Const WS_THICKFRAME = &H40000
    Const WS_SIZEBOX = WS_THICKFRAME
    Const WS_TILED As Long = &H0
    Const WS_VISIBLE = &H10000000
    Const WS_VSCROLL = &H200000
    Const WS_MINIMIZEBOX = &H20000
    Const WS_MAXIMIZEBOX = &H10000
    Const MDIS_ALLCHILDSTYLES = &H1
    Const WS_OVERLAPPEDWINDOW As Long = (WS_OVERLAPPED Or WS_CAPTION Or WS_SYSMENU Or WS_THICKFRAME Or WS_MINIMIZEBOX Or WS_MAXIMIZEBOX)
    Const GWL_STYLE As Int32 = -16
    Const GWL_EXSTYLE As Int32 = -20

    ''' <summary>
    ''' Outside S10Active it turns on console output; under S10Active it makes log_to_file write
    ''' every line, not only errors.
    ''' </summary>
    Public TraceActive As Boolean = False
    ''' <summary>
    ''' An empty value turns off the trace file even while TraceActive is true.
    ''' </summary>
    Public TraceFolder As String = ""

End Class
