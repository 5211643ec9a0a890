Public Class BoltErrorEvent
    Inherits EventArgs
    Public Property ErrorMsg As String
End Class

Public Class BoltStatusChangeEvent
    Inherits EventArgs
    ''' <summary>
    ''' "Connected" or "Disconnected".
    ''' </summary>
    Public Property Status As String
End Class

''' <summary>
''' Reply of v3/terminalDetails.
''' </summary>
Public Class TerminalDetailResponse
    Public Property merchantId As String
    Public Property terminals As List(Of String)
End Class
