Public Class imagecontrol

    Public guixt As guixt = New guixt

    Public Function GetURL() As String
        Dim urlpic As SAPIMAGELib.SAPImageCtrl
        Dim funcrcode As String
        urlpic = CType(guixt.getcontrol("picture", 1), SAPIMAGELib.SAPImageCtrl)
        ' Returns an empty string, never Nothing, when no picture control is found.
        If urlpic Is Nothing Then
            funcrcode = ""
        Else
            funcrcode = urlpic.GetURL
        End If
        Return funcrcode
    End Function
End Class
