''' <summary>
''' JSON reply that echoes the caller's msgId beside an OK or FAIL status.
''' </summary>
Public Class MessageResponse
    Public status As String
    Public msgId As String
End Class
