Imports System.Net
Imports IxdeVo.Wrappers.CardConnectApi.CardConnect

''' <summary>
''' The gateway replacement (stubs/Gateways), started once in-process on 127.0.0.1 for the VB tests.
''' </summary>
Friend Module Gateway
    Friend Const MerchId = "800000000001"
    Friend Const Visa = "4111111111111111"
    Friend ReadOnly Url As String = Start()

    Private Function Start() As String
        ' 002 and 003 leave the last response of each instance open, so more than the default two connections per host are needed.
        ServicePointManager.DefaultConnectionLimit = 1000
        Return Gateways.Server.Shared
    End Function

    Friend Function NewCardConnect(Optional password As String = "testpass") As CardConnect
        Return New CardConnect(Url & "/cardconnect/rest") With {.MerchantId = MerchId, .UserName = "testuser", .Password = password}
    End Function
End Module
