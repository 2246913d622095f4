''' <summary>
''' Raised when a gateway call fails in a way the caller is expected to handle
''' meaningfully. Carries usable prose; the request and response files on disk
''' carry the technical detail.
''' </summary>
Public Class GatewayException : Inherits Exception
    ''' <summary>
    ''' Only a message is kept. No inner exception is attached.
    ''' </summary>
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
