''' <summary>
''' Holds an error code and two message texts as public fields.
''' </summary>
Public Class CardConnectError
    Public errorCode As Integer
    Public errorMessage As String
    Public message As String
End Class
