' Stand-in for the GuiXT service that SAP Logon runs: the window "GuiXT Central Service" hands out a
' service window per user; that window takes the WM_COPYDATA commands of guixt.Logon, InputScript,
' ProcessScript, Logoff and the *Msg functions, working on a host session, and answers by global atom
' or by a UTF-16 file.
Imports StandIn

Namespace GuiXTHost

    Public Class Service
        Private Const Magic As Integer = 20230627

        <StructLayout(LayoutKind.Sequential)>
        Private Structure COPYDATASTRUCT
            Public dwData As IntPtr
            Public cbData As Integer
            Public lpData As IntPtr
        End Structure

        <DllImport("libguixtshim.so")>
        Private Shared Function GlobalAddAtomA(s As String) As Integer
        End Function

        Private Shared central As Win
        Private Shared defaultFolder As String

        ''' <summary>Starts the central service window (once); sessions get their scripts from projectFolder
        ''' as Install names them unless the logon names a FOLDER.</summary>
        Public Shared Function Start() As Win
            Exports.Bind()
            If central Is Nothing Then
                central = Windows.Create("GuiXT Central Service", "GuiXT Central Service")
                central.Handler = Function(msg, wp, lp) If(msg = &H4A, New IntPtr(NewServiceWindow(Read(lp)).Handle), IntPtr.Zero)
            End If
            Return central
        End Function

        ''' <summary>What SAP Logon's setup leaves: the GuiXT option in the registry (activated or
        ''' not) and sapgui.exe in the SAP GUI folder under ProgramW6432.</summary>
        Public Shared Sub Install(activated As Boolean, projectFolder As String)
            defaultFolder = projectFolder
            Dim key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\SAP\SAPGUI Front\SAP Frontend Server\Customize")
            key.SetValue("GuiXT", If(activated, "1", "0"))
            key.Close()
            Dim programs = IO.Path.Combine(IO.Path.GetTempPath(), "programs")
            ' The folder name holds backslashes as the code joins it; Mono starts the process with
            ' them read as separators, so the program is there in both spellings.
            For Each folder In {"sap\FrontEnd\SAPGUI", "sap/FrontEnd/SAPGUI"}
                Dim exe = IO.Path.Combine(IO.Path.Combine(programs, folder), "sapgui.exe")
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(exe))
                IO.File.WriteAllText(exe, "#!/bin/sh" & vbLf & "exit 0" & vbLf)
                Diagnostics.Process.Start("chmod", "+x """ & exe & """").WaitForExit()
            Next
            Environment.SetEnvironmentVariable("ProgramW6432", programs)
            Start()
        End Sub

        Private Shared Function [Get](d As Dictionary(Of String, String), name As String) As String
            Dim v As String = Nothing
            Return If(d.TryGetValue(name, v), v, "")
        End Function

        Private Shared Function Read(lp As IntPtr) As String
            Dim cds = Marshal.PtrToStructure(Of COPYDATASTRUCT)(lp)
            If cds.dwData.ToInt64() <> Magic Then Return Nothing
            Return Marshal.PtrToStringUni(cds.lpData, cds.cbData \ 2)
        End Function

        Private Shared Function NewServiceWindow(user As String) As Win
            Dim s = Session.Create(defaultFolder)
            Dim w = Windows.Create("GuiXT Service", "GuiXT Service " & user, control:=s)
            w.Handler = Function(msg, wp, lp) If(msg = &H4A, New IntPtr(Command(s, w, Read(lp))), IntPtr.Zero)
            Return w
        End Function

        ''' <summary>One command: number, then null-separated fields. Returns -1 on failure, 0 for a
        ''' result in the file (or none), or the atom that holds the result.</summary>
        Private Shared Function Command(s As Session, w As Win, content As String) As Integer
            If content Is Nothing Then Return -1
            Dim f = content.Split(ChrW(0))
            Select Case f(0)
                Case "1" : Return Answer([Get](s.Variables, f(1)), f(2))
                Case "2" : s.Variables(f(1)) = f(2)
                Case "3" : Return Answer([Get](s.Texts, f(1)), f(2))
                Case "4" : s.Texts(f(1)) = f(2)
                Case "5" : Return Answer(s.Expand(f(1)), f(2))
                Case "6" : Return Answer(s.FilePath(f(1)), Nothing)
                Case "7"
                    s.Variables("_s10inputscripterrormessage") = ""
                    For i = 2 To f.Length - 2 Step 2
                        If f(i) <> "" Then s.Variables(f(i)) = f(i + 1)
                    Next
                    Dim file = s.FilePath(f(1))
                    If IO.File.Exists(file) Then s.RunScript(file) Else s.Variables("_s10inputscripterrormessage") = "E: InputScript " & f(1) & " not found"
                Case "8" : Return If(s.Busy, -1, 0)
                Case "9"
                    Windows.Destroy(w)
                Case "10"
                    For i = 1 To f.Length - 2 Step 2
                        If f(i) <> "" Then s.Variables("_logon." & f(i).ToLowerInvariant()) = f(i + 1)
                    Next
                    s.Variables("_client") = s.Variables("_logon.client")
                    s.Variables("_user") = s.Variables("_logon.user")
                    s.Variables("_language") = s.Variables("_logon.language")
                    If IO.Directory.Exists(s.Variables("_logon.folder")) Then s.ScriptFolder = s.Variables("_logon.folder")
                    s.Variables("_s10inputscripterrormessage") = If(s.Variables("_logon.user") = "" OrElse s.Variables("_logon.password") = "", "E: Name or password is incorrect", "")
                Case "11"
                    Dim pars = f.Skip(2).TakeWhile(Function(x) x <> "").ToArray()
                    Dim file = s.FilePath(f(1) & If(f(1).EndsWith(".txt"), "", ".txt"))
                    s.Variables("_vbreturn") = ""
                    For i = 0 To pars.Length - 1
                        s.Variables("_par" & (i + 1)) = pars(i)
                    Next
                    If IO.File.Exists(file) Then s.Variables("_vbreturn") = s.RunScript(file)
                Case Else
                    Return -1
            End Select
            Return 0
        End Function

        ''' <summary>Short results travel as a global atom, longer ones (or any when a file is named)
        ''' in the UTF-16 file.</summary>
        Private Shared Function Answer(value As String, file As String) As Integer
            If value.Length > 0 AndAlso value.Length < 255 AndAlso value.IndexOf(ChrW(0)) < 0 Then Return GlobalAddAtomA(value)
            If file Is Nothing Then Return If(value = "", 0, -1)
            IO.File.WriteAllText(file, value, Text.Encoding.Unicode)
            Return 0
        End Function
    End Class

End Namespace
