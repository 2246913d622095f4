' Stand-in for the Windows window manager as SAP GUI and GuiXT show it: a tree of windows with
' handles, classes, texts and a message log. The GuiXT host stand-in answers the user32 calls of
' ixrefen (FindWindow, GetWindow, GetClassName, PostMessage, SendMessage, ...) from this model.
Namespace StandIn

    Public Class Win
        Public Handle As Integer
        Public ClassName As String = ""
        Public Text As String = ""
        Public Parent As Win
        Public ReadOnly Children As New List(Of Win)
        Public Visible As Boolean = True
        Public Enabled As Boolean = True
        ''' <summary>The object behind the window (a control stand-in, a session, a form).</summary>
        Public Control As Object
        ''' <summary>The messages the window got, key and button releases left out, e.g. "KEYDOWN 13", "CHAR a", "CLICK".</summary>
        Public ReadOnly Log As New List(Of String)
        ''' <summary>Called for each message: msg, wParam, lParam; returns the message result.</summary>
        Public Handler As Func(Of Integer, UInteger, IntPtr, IntPtr)
    End Class

    Public Module Windows
        Private ReadOnly all As New Dictionary(Of Integer, Win)
        Private nextHandle As Integer = &H10010
        Public Foreground As Win

        Public Function Create(className As String, text As String, Optional parent As Win = Nothing, Optional control As Object = Nothing) As Win
            SyncLock all
                Dim w As New Win With {.Handle = nextHandle, .ClassName = className, .Text = text, .Parent = parent, .Control = control}
                nextHandle += 16
                all(w.Handle) = w
                If parent IsNot Nothing Then parent.Children.Add(w)
                Return w
            End SyncLock
        End Function

        Public Function FromHandle(h As Long) As Win
            SyncLock all
                Dim w As Win = Nothing
                all.TryGetValue(CInt(h And &H7FFFFFFF), w)
                Return w
            End SyncLock
        End Function

        Public Sub Destroy(w As Win)
            SyncLock all
                For Each c In w.Children.ToList()
                    Destroy(c)
                Next
                all.Remove(w.Handle)
                If w.Parent IsNot Nothing Then w.Parent.Children.Remove(w)
                If Foreground Is w Then Foreground = Nothing
            End SyncLock
        End Sub

        ''' <summary>Top-level or child window by class and/or text (Nothing matches any).</summary>
        Public Function Find(parent As Win, className As String, text As String) As Win
            SyncLock all
                For Each w In all.Values.OrderBy(Function(x) x.Handle)
                    If w.Parent IsNot parent Then Continue For
                    If Not String.IsNullOrEmpty(className) AndAlso w.ClassName <> className Then Continue For
                    If text IsNot Nothing AndAlso (text <> "" OrElse parent Is Nothing) AndAlso w.Text <> text Then Continue For
                    Return w
                Next
                Return Nothing
            End SyncLock
        End Function

        ''' <summary>Delivers a message: records it and hands it to the window's handler.</summary>
        Public Function Deliver(w As Win, msg As Integer, wParam As UInteger, lParam As IntPtr) As IntPtr
            If w Is Nothing Then Return IntPtr.Zero
            Dim entry As String = Describe(msg, wParam)
            If entry IsNot Nothing Then SyncLock w.Log : w.Log.Add(entry) : End SyncLock
            If w.Handler IsNot Nothing Then Return w.Handler(msg, wParam, lParam)
            Return IntPtr.Zero
        End Function

        Public Function Describe(msg As Integer, wParam As UInteger) As String
            Select Case msg
                Case &H100 : Return "KEYDOWN " & wParam
                Case &H101 : Return Nothing
                Case &H102 : Return "CHAR " & ChrW(CInt(wParam))
                Case &H7 : Return "SETFOCUS"
                Case &H201 : Return "CLICK"
                Case &H202 : Return Nothing
                Case &H10 : Return "CLOSE"
                Case Else : Return "MSG " & msg & " " & wParam
            End Select
        End Function
    End Module

End Namespace
