''' <summary>
''' Holds only a public guixt helper, created anew for each splittercontrol instance.
''' </summary>
Public Class splittercontrol

    Public guixt As New guixt

End Class
