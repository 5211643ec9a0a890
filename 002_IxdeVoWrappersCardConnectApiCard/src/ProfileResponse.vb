''' <summary>
''' Reply of the profile add, update and delete calls; it carries the same fields as a
''' transaction reply (profileid, acctid, respstat, resptext, token, ...).
''' </summary>
Public Class ProfileResponse
    Inherits CardConnectResponse

    Public Sub New(json As String)
        MyBase.New(json)
    End Sub
End Class

''' <summary>
''' One stored account of a profile.
''' </summary>
Public Class ProfileGetResponse
    Inherits CardConnectResponse

    Public Sub New(json As String)
        MyBase.New(json)
    End Sub

    Public Property email() As String
    Public Property address() As String
    Public Property city() As String
    Public Property region() As String
    Public Property postal() As String
    Public Property country() As String
End Class

''' <summary>
''' Settlement status of a batch; "Null batches" leaves it empty.
''' </summary>
Public Class SettlementResponse
    Inherits GenericResponse

    Public Sub New(json As String)
        MyBase.New(json)
    End Sub

    Public Property merchid() As String
    Public Property batchid() As String
    Public Property hoststat() As String
    Public Property txns() As Txn()
End Class

''' <summary>
''' A transaction of a settlement batch.
''' </summary>
Public Class Txn
    Property retref As String
    Property setlamount As String
    Property setlstat As String
End Class

''' <summary>
''' One funding (deposit) of a funding reply.
''' </summary>
Public Class Funding
    Property fundingid As String
    Property netsales As String
End Class
