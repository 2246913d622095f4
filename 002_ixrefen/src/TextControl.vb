Public Class TextControl

    Public guixt As New guixt

    '---------------------------------------------
    ' Returns the number of lines of text in the text control
    ' textNo: control instance number (1, 2, ...). Default = 1.
    ' Usage:
    '   GetLineCount()            -> number -- textControl
    '   GetLineCount(2)           -> number -- second textControl
    '---------------------------------------------
    Public Function GetLineCount(Optional ByVal textNo As Integer = 1, Optional ByVal tc As TEXTEDITLib.ITextEditCtrl = Nothing) As Integer

        ' Handle
        If tc Is Nothing Then
            ' textNo counts from 1; when tc is passed in, no lookup happens and textNo is ignored.
            tc = guixt.getcontrol("textedit", textNo)
        End If
        If tc Is Nothing Then Return 0

        ' Get text
        Dim s As String = guixt.GetProperty(tc, "Text", Nothing)
        ' Trailing Chr(13)s are dropped first, so text made only of carriage returns counts as 0
        ' lines rather than 1.
        If s.TrimEnd(Chr(13)) = "" Then Return 0

        ' Count lines
        Dim lines As Integer = 1
        ' Lines are counted by CR alone; for example "a" & Chr(13) & "b" & Chr(13) & Chr(13) trims
        ' to two segments and returns 2.
        For Each ch In s.TrimEnd(Chr(13))
            If ch = vbCr Then lines += 1
        Next
        Return lines

    End Function

    '---------------------------------------------
    ' Gets textcontrol content 
    ' If textname is not "" then writes the text into that named session variable
    ' returns the content of the textcontrol1
    ' Usage:
    '   GetText() -> returns text   -- textControl used
    '   GetText("t1") -> returns text and sets text into variable named t1 -- textControl
    '---------------------------------------------
    Public Function GetText(Optional ByVal textName As String = "", Optional ByVal textNo As Integer = 1, Optional ByVal tc As TEXTEDITLib.ITextEditCtrl = Nothing) As String

        ' Handle
        If tc Is Nothing Then
            tc = guixt.getcontrol("textedit", textNo)
        End If
        If tc Is Nothing Then Return ""

        ' Gets and returns the text - also replaces rc by Chr(13)+Chr(10) and discard last rcs
        Dim t As String = guixt.GetProperty(tc, "Text", Nothing).Replace(vbCrLf, Chr(13)).TrimEnd(Chr(13)).Replace(Chr(13), vbCrLf)


        ' If varname not empty then save it in a variable named as textname
        If textName <> "" Then
            ' The variable receives the same normalized text that is returned, for example "a" &
            ' vbCrLf & "b" & vbCr becomes "a" & vbCrLf & "b".
            guixt.SetText(textName, t)
        End If

        Return t

    End Function

    '---------------------------------------------
    ' Sets a textcontrol text content (replacing it)
    ' Usage:
    '   SetText("t1") -> sets as the textcontrol content the value of variable named t1 -- textControl
    ' Returns the text set or "" if not set
    '---------------------------------------------
    Public Function SetText(ByVal textName As String, Optional ByVal textNo As Integer = 1, Optional ByVal tc As TEXTEDITLib.ITextEditCtrl = Nothing) As String

        ' Handle
        If tc Is Nothing Then
            tc = guixt.getcontrol("textedit", textNo)
        End If
        If tc Is Nothing Then Return ""
        If textName = "" Then Return ""
        ' A read-only control is left untouched and "" is returned, the same result as a missing
        ' control or empty name.
        If tc.ReadOnly Then Return ""

        ' Gets the text from the named variable
        Dim t As String = guixt.GetText(textName)

        ' sets the text
        guixt.SetProperty(tc, "Text", t.Replace(vbCrLf, Chr(13)))

        ' Signal change
        guixt.SetProperty(tc, "TextModified", True)

        ' Returns
        Return t

    End Function

    ' Returns "X" if textcontrol is readOnly else ""
    Public Function GetReadonly(Optional ByVal textNo As Integer = 1, Optional ByVal tc As TEXTEDITLib.ITextEditCtrl = Nothing) As String

        ' Handle
        If tc Is Nothing Then
            tc = guixt.getcontrol("textedit", textNo)
        End If
        If tc Is Nothing Then Return ""

        If tc.ReadOnly Then Return "X"
        Return "" ' not readOnly

    End Function

    ' Sets textcontrol as readOnly (default) if undo is "X" will set to editable mode
    ' Returns "X" if set or "" if not set
    Public Function SetReadonly(Optional ByVal undo As String = "N", Optional ByVal textNo As Integer = 1, Optional ByVal tc As TEXTEDITLib.ITextEditCtrl = Nothing) As String

        ' Handle
        If tc Is Nothing Then
            tc = guixt.getcontrol("textedit", textNo)
        End If
        If tc Is Nothing Then Return ""

        ' Only "X" in either case makes the control editable; any other value, including the
        ' default "N", makes it read-only.
        guixt.SetProperty(tc, "ReadOnly", undo.ToUpper <> "X")
        ' "X" is returned whenever the control exists, whichever direction was set.
        Return "X"

    End Function

    Public Function SetFocus(Optional ByVal textNo As Integer = 1) As String
        Dim hwnd As IntPtr = guixt.getcontrolwindow("textedit", textNo)
        ' A zero handle means no window was found for that instance number.
        If hwnd = Nothing Then Return ""
        guixt.SetFocus(hwnd)
        Return "X"
    End Function

End Class
