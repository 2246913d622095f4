''' <summary>
''' Finds the numbered HTML viewer (default 1) through the shared guixt helper, then reads its
''' current URL or focuses its window, returning an empty string when lookup fails.
''' </summary>
Public Class htmlviewercontrol

    Public guixt As New guixt

    Public Function GetURL(Optional ByVal htmlViewerNo As Integer = 1) As String

        Dim HtmlControl As SAPHTMLCONTROLLib.SAPHTMLControl = guixt.getcontrol("htmlviewer", htmlViewerNo)
        If HtmlControl Is Nothing Then Return ""

        Return HtmlControl.GetCurrentURL()

    End Function

    Public Function SetFocus(Optional ByVal htmlViewerNo As Integer = 1) As String

        Dim HtmlWindow As IntPtr = guixt.getcontrolwindow("htmlviewer", htmlViewerNo)
        ' For an IntPtr, Nothing means IntPtr.Zero, so a zero handle counts as not found; "X"
        ' marks success.
        If HtmlWindow = Nothing Then Return ""

        guixt.SetFocus(HtmlWindow)

        Return "X"

    End Function


End Class
