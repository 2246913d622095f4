' Plain holder pairing an integer parent with popup key text; no behaviour.
Imports System
Imports Microsoft.Win32


Public Class popupsendkeys
    Public parent As Integer
    Public popupkeys As String

End Class
