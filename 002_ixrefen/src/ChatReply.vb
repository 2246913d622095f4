''' <summary>
''' One streamed answer of the gateway, which ChatSession reads at the end of each round:
''' 1. Without ToolCalls, Content is the answer shown to the user.
''' 2. With ToolCalls, the tools run and their results go back to the model; Content is not shown.
''' </summary>
Friend Class ChatReply
    ''' <summary>
    ''' Content starts empty and ToolCalls as an empty list. FinishReason may stay Nothing.
    ''' </summary>
    Public Content As String = ""
    Public FinishReason As String
    Public ToolCalls As New List(Of Object)
End Class
