''' <summary>
''' Returns the URL of the first picture control that guixt finds, or an empty string when it
''' returns no control.
''' </summary>
Public Class imagecontrol

    Public guixt As guixt = New guixt

    Public Function GetURL() As String
        Dim urlpic As SAPIMAGELib.SAPImageCtrl
        Dim url As String
        urlpic = CType(guixt.getcontrol("picture", 1), SAPIMAGELib.SAPImageCtrl)
        If urlpic Is Nothing Then
            url = ""
        Else
            url = urlpic.GetURL
        End If
        Return url
    End Function
End Class
