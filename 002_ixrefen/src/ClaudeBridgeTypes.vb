''' <summary>
''' Request and response shapes for a command bridge. A request names a command with optional
''' arguments, and a response reports success, result or error, duration and a trace file path.
''' </summary>
Public Class ClaudeBridgeRequest
    Public Property Id As String
    Public Property Cmd As String
    Public Property Args As System.Collections.Generic.Dictionary(Of String, Object)
    Public Property Trace As Boolean
    Public Function Arg(name As String, Optional defaultValue As String = Nothing) As String
        Dim v As Object = Nothing
        ' Arg falls back to the default when Args is missing, the key is absent or the value is
        ' Nothing.
        If Args IsNot Nothing AndAlso Args.TryGetValue(name, v) AndAlso v IsNot Nothing Then Return Convert.ToString(v)
        Return defaultValue
    End Function
End Class
Public Class ClaudeBridgeResponse
    Public Property Id As String
    Public Property Ok As Boolean
    Public Property Result As Object
    Public Property [Error] As String
    Public Property DurationMs As Long
    Public Property TraceFile As String = String.Empty
End Class
