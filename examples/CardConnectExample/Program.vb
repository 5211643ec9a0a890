' Example: an authorization with capture through 002's CardConnect client, e.g. against the gateway replacement
' (stubs/Gateways): CardConnectExample.exe <rest-url> <card-number> <MMyy> <amount-in-cents> [merchid user password]
Imports System.Net
Imports IxdeVo.Wrappers.CardConnectApi.CardConnect

Module Program
    Function Main(args As String()) As Integer
        If args.Length < 4 Then
            Console.WriteLine("usage: CardConnectExample.exe <rest-url> <card-number> <MMyy> <amount-in-cents> [merchid user password]")
            Return 2
        End If
        ' The client leaves its responses open: allow more than two connections to the gateway.
        ServicePointManager.DefaultConnectionLimit = 100
        Dim cc = New CardConnect(args(0)) With {
            .MerchantId = If(args.Length > 4, args(4), "800000000001"),
            .UserName = If(args.Length > 5, args(5), "testuser"),
            .Password = If(args.Length > 6, args(6), "testpass")
        }
        If Not cc.TestCreds() Then
            Console.WriteLine($"Credentials refused: {cc.Error}")
            Return 1
        End If
        Dim auth = cc.Authorize(args(1), args(2), args(3), "USD", New Dictionary(Of String, String) From {{"capture", "Y"}, {"orderid", Guid.NewGuid().ToString("N")}})
        Console.WriteLine($"{auth.respstat} {auth.resptext}: retref {auth.retref}, amount {auth.amount}, token {auth.token}, auth code {auth.authcode}")
        If auth.respstat <> "A" Then Return 1
        Dim stored = cc.Inquire(auth.retref)
        Console.WriteLine($"Inquire: {stored.setlstat}, voidable {stored.voidable}, refundable {stored.refundable}, batch {stored.batchid}")
        Return 0
    End Function
End Module
