''' <summary>
''' OpenAI/Grok only - arise at the end of an customized agent turn bubble chat loop. 
''' ' 1. The model answers with plain Content and STOP means to show it  
''' ' 2. If the model what to do something content is hidden and STOP means done or error.
''' ' This two cases need a dessision to take and the 1 should be one avoid when possible. 
''' </summary>
Friend Class ChatReply
    ''' <summary>
    ''' Content starts empty and ToolCalls as an empty list. FinishReason may stay Nothing.
    ''' </summary>
    Public Content As String = ""
    Public FinishReason As String
    Public ToolCalls As New List(Of Object)
End Class
