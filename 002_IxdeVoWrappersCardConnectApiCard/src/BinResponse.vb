' Holds the fields of a card-number range lookup response: the constructor passes the raw JSON
' string to the GenericResponse base, and the public properties here hold the flags, ranges and
' error text of that response.
#Region "Imports"

Imports Newtonsoft.Json

#End Region


Public Class BinResponse
    Inherits GenericResponse

    Public Sub New(json As String)
        MyBase.New(json)
    End Sub

    Public Property country As String
    Public Property product As String
    Public Property cardusestring As String
    Public Property gsa As Boolean
    Public Property corporate As Boolean
    Public Property fsa As Boolean
    Public Property subtype As String
    Public Property purchase As Boolean
    Public Property prepaid As Boolean
    Public Property binlo As String
    Public Property issuer As String
    Public Property binhi As String
    Public Property success As Boolean
    Public Property errormsg As String
End Class
