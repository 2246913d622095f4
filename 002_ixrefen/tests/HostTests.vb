' Jobs G1-G3 and O7 through guixt._InternalCBN with the GuiXT host stand-in.

Public Class HostTests
    Private Shared ReadOnly ixrefenPath As String = GetType(ixrefen.guixt).Assembly.Location

    <Fact>
    Public Sub GetMethodMetaInfo_describes_odata_read_and_answers_E13_E14()
        Dim s = Session.Create()
        Dim info As String = s.Call("ixrefen.dll", "guixt", "GetMethodMetaInfo", "read", "odata", ixrefenPath)
        Assert.Equal("", s.LastError)
        Assert.Matches("^S\d+\r\n1\t\w+\tString\tRequired\t", info)
        Assert.StartsWith("E13" & vbTab, s.Call("ixrefen.dll", "guixt", "GetMethodMetaInfo", "read", "nosuchclass", ixrefenPath))
        Assert.StartsWith("E14" & vbTab, s.Call("ixrefen.dll", "guixt", "GetMethodMetaInfo", "nosuchmethod", "odata", ixrefenPath))
    End Sub
End Class
