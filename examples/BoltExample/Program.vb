' Example: a card-present sale on a terminal through 003's Bolt client, e.g. against the gateway replacement
' (stubs/Gateways): BoltExample.exe <bolt-url> <amount-in-cents> [hsn merchantId authKey]
Imports System.Net
Imports IxdeVo.Wrappers.CardConnectApi.Bolt

Module Program
    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.WriteLine("usage: BoltExample.exe <bolt-url> <amount-in-cents> [hsn merchantId authKey]")
            Return 2
        End If
        ' The client leaves its responses open: allow more than two connections to the gateway.
        ServicePointManager.DefaultConnectionLimit = 100
        Dim terminal = New Bolt(args(0)) With {
            .MerchantId = If(args.Length > 3, args(3), "800000000001"),
            .AuthKey = If(args.Length > 4, args(4), "bolt-key-1")
        }
        terminal.UpdateDevices()
        Console.WriteLine($"Terminals: {String.Join(", ", terminal.Devices)}")
        terminal.SelectedHSN = If(args.Length > 2, args(2), terminal.Devices.FirstOrDefault())
        ' The same steps as a card-present payment: connect, set the clock, charge, clear the screen, disconnect.
        terminal.Connect(True)
        terminal.SetDateTime(Date.Now)
        Dim sale = terminal.authCard(Integer.Parse(args(1)), False, True, False, True, Bolt.DebitAID.credit, False, True, Nothing)
        terminal.ClearDisplay()
        terminal.Disconnect()
        Console.WriteLine($"{terminal.SelectedHSN}: {sale.respstat} {sale.resptext}, retref {sale.retref}, amount {sale.amount}, token {sale.Token}, auth code {sale.authcode}")
        Return If(sale.respstat = "A", 0, 1)
    End Function
End Module
