' Holds one error's code, message, status, timestamp and request path as plain public fields, with
' no logic or validation.
Imports Newtonsoft.Json
Public Class CardConnectError
    Public errorCode As Integer
    Public errorMessage As String
    Public [error] As String
    Public status As String
    Public timestamp As DateTime
    Public message As String
    Public path As String
End Class
