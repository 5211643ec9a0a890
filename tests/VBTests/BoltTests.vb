Imports IxdeVo.Wrappers.CardConnectApi.Bolt
Imports Xunit

Public Class BoltTests
    ''' <summary>
    ''' Builds a client for one terminal and calls Connect(True) before returning it, so the tests
    ''' can issue commands on it directly. The authKey parameter is there so one test can open a
    ''' session with a key the server refuses, while every other caller uses "bolt-key-1".
    ''' </summary>
    Private Shared Function Connected(hsn As String, Optional authKey As String = "bolt-key-1") As Bolt
        Dim terminal = New Bolt(Url & "/bolt/api") With {.MerchantId = MerchId, .AuthKey = authKey, .SelectedHSN = hsn}
        terminal.Connect(True)
        Return terminal
    End Function

    <Fact>
    Public Sub SessionPromptsAndCardReads()
        ' The test walks one whole session in this order: list the devices, pick the first one,
        ' connect, prompt, read cards, clear the display and disconnect.
        Dim terminal = New Bolt(Url & "/bolt/api") With {.MerchantId = MerchId, .AuthKey = "bolt-key-1"}
        terminal.UpdateDevices()
        ' UpdateDevices is expected to fill Devices with exactly these two HSNs in this order. The
        ' next check expects terminalDetails to return the same list.
        Assert.Equal({"HSN-0001", "HSN-0002"}, terminal.Devices.ToArray())
        Assert.Equal(terminal.Devices, terminal.terminalDetails().terminals)
        terminal.SelectedHSN = terminal.Devices(0)
        terminal.Connect(True)
        ' Right after Connect, the session's expiry must lie in the future.
        Assert.True(terminal.ConnectionExpires > Date.Now)
        Assert.True(terminal.IsConnected())
        terminal.SetDateTime(Date.Now)
        terminal.Display("Total 12.50")
        ' A successful Display leaves ErrorMsg empty. The unreachable-host test reads the same
        ' property to find the exception name.
        Assert.Equal("", terminal.ErrorMsg)
        Assert.True(terminal.readConfirmation("Total 12.50 OK?"))
        ' Both length limits are 5, so exactly five digits are asked for. The terminal answers
        ' "12345".
        Assert.Equal("12345", terminal.readInput("ZIP code", Bolt.InputFormat.NumericEntry, 5, 5))
        Assert.NotNull(terminal.CapImage("Sign here"))
        Dim swiped = terminal.readCard(1250, True, True, False, True, Bolt.DebitAID.credit)
        ' The token must be 16 characters, because Substring(12) yields the last four digits
        ' "1111". The expiry comes back as "1230".
        Assert.Equal(("1111", "1230"), (swiped.Token.Substring(12), swiped.expiry))
        Assert.NotNull(swiped.sigImage)
        ' The overload without an amount reads the same card and returns the same token, but it
        ' leaves expiry as Nothing.
        Dim keyed = terminal.readCard(False, False, True)
        Assert.Equal(swiped.Token, keyed.Token)
        Assert.Null(keyed.expiry)
        terminal.ClearDisplay()
        ' Disconnect returns True on success, and IsConnected then reports False.
        Assert.True(terminal.Disconnect())
        Assert.False(terminal.IsConnected())
    End Sub

    <Fact>
    Public Sub AuthCardAndAuthManualChargeTheTerminalsCard()
        Dim terminal = Connected("HSN-0001")
        ' An amount of 1250 comes back as "12.50", so amounts go in as cents and return as dollars
        ' with two decimals.
        Dim sale = terminal.authCard(1250, True, True, False, True, Bolt.DebitAID.credit, False, True, New Dictionary(Of String, String) From {{"orderid", "ORD-1"}})
        Assert.Equal(("A", "12.50"), (sale.respstat, sale.amount))
        Assert.NotNull(sale.sigImage)
        ' The terminal charges through the same CardConnect store.
        Dim cc = NewCardConnect()
        Dim stored = cc.Inquire(sale.retref)
        ' The orderid passed in the extra dictionary is stored and read back as orderId.
        Assert.Equal(("Queued for Capture", "ORD-1"), (stored.setlstat, stored.orderId))
        ' The eight-argument overload has no DebitAID. Called with every flag False, the charge
        ' stays "Authorized" rather than queued for capture.
        Dim manual = terminal.authCard(500, False, False, False, False, False, False, Nothing)
        Assert.Equal(("A", "Authorized"), (manual.respstat, cc.Inquire(manual.retref).setlstat))
        ' A debit card is declined unless its PIN is asked for.
        Assert.Equal("A", terminal.authCard(300, False, False, True, False, Bolt.DebitAID.debit, False, True, Nothing).respstat)
        ' The only difference from the approved debit call above is the fourth argument, True
        ' there and False here.
        Dim noPin = terminal.authCard(300, False, False, False, False, Bolt.DebitAID.debit, False, True, Nothing)
        Assert.Equal(("C", "PIN required"), (noPin.respstat, noPin.resptext))
        ' HSN-0002 holds a card number that fails the Luhn check.
        Dim declined = Connected("HSN-0002").authCard(300, False, False, False, False, Bolt.DebitAID.credit, False, True, Nothing)
        Assert.Equal(("C", "Invalid card"), (declined.respstat, declined.resptext))
    End Sub

    <Fact>
    Public Sub UnknownTerminalsAndBadKeysAreReported()
        Dim terminal = Connected("HSN-0001")
        Dim errors = New List(Of String)
        ' Failures are also raised through the Error event. Collecting each ErrorMsg lets the test
        ' check that the event fires as well as the reply carrying the text.
        AddHandler terminal.Error, Sub(s, e) errors.Add(e.ErrorMsg)
        Assert.Equal("A", terminal.authCard(100, False, False, False, False, False, True, Nothing).respstat)
        ' After a successful call, a failing one reports its own status (403: no such terminal).
        terminal.SelectedHSN = "HSN-9999"
        Dim manual = terminal.authCard(100, False, False, False, False, False, True, Nothing)
        Assert.Equal(("C", "Invalid Terminal ID"), (manual.respstat, manual.resptext))
        ' A readCard on the unknown terminal returns an object whose Token is Nothing rather than
        ' throwing.
        Assert.Null(terminal.readCard(100, False, False, False, False, Bolt.DebitAID.credit).Token)
        Assert.Contains("Invalid Terminal ID", errors)
        Dim refused = Connected("HSN-0001", "wrong-key").authCard(100, False, False, False, False, Bolt.DebitAID.credit, False, True, Nothing)
        ' Unlike the CardConnect client's "Unauthorized (" text, this resptext has no space before
        ' the parenthesis.
        Assert.Equal(("C", "Unauthorized(Unauthorized)"), (refused.respstat, refused.resptext))
    End Sub

    <Fact>
    Public Sub AFailedCommandLeavesTheTerminalFreeForTheNext()
        ' Nothing listens on port 1.
        Dim gone = New Bolt("http://127.0.0.1:1/bolt/api") With {.MerchantId = MerchId, .AuthKey = "bolt-key-1", .SelectedHSN = "HSN-0001", .SessionKey = "k"}
        ' Every call below on the unreachable host is expected to fail without throwing. The
        ' results are Nothing for objects, False for Booleans, an empty string from readInput, and
        ' an ErrorMsg that names WebException.
        gone.Connect(True)
        Assert.False(gone.IsConnected())
        Assert.Null(gone.CapImage("Sign here"))
        gone.Display("Total")
        Assert.Contains("WebException", gone.ErrorMsg)
        Assert.Null(gone.terminalDetails())
        Assert.False(gone.readConfirmation("OK?"))
        Assert.Equal("", gone.readInput("ZIP code", Bolt.InputFormat.NumericEntry))
        Assert.Null(gone.readCard(100, False, False, False, False, Bolt.DebitAID.credit).Token)
        Assert.Null(gone.readCard(False, False, False).Token)
        Assert.Null(gone.authCard(100, False, False, False, False, False, True, Nothing).retref)
        Assert.False(gone.Disconnect())
        ' An extra parameter already in the body is refused.
        Dim terminal = Connected("HSN-0001")
        ' The extra dictionary repeats "amount", so authCard returns Nothing instead of a reply.
        ' The next call shows that the terminal still accepts a command afterwards.
        Assert.Null(terminal.authCard(100, False, False, False, False, False, True, New Dictionary(Of String, String) From {{"amount", "200"}}))
        Assert.Equal("A", terminal.authCard(100, False, False, False, False, False, True, Nothing).respstat)
    End Sub

    <Fact>
    Public Sub ConnectingAgainFreesTheEarlierConnection()
        ' A domain of its own has its own gateway and connection pool, here of two per host.
        Dim domain = AppDomain.CreateDomain("TwoConnections", Nothing, AppDomain.CurrentDomain.SetupInformation)
        ' DoCallBack runs ConnectThreeTimes synchronously in the new domain. The result travels
        ' back through SetData and GetData.
        domain.DoCallBack(AddressOf ConnectThreeTimes)
        Assert.True(CBool(domain.GetData("done")))
    End Sub

    Private Shared Sub ConnectThreeTimes()
        Dim terminal = New Bolt(Url & "/bolt/api") With {.MerchantId = MerchId, .AuthKey = "bolt-key-1", .SelectedHSN = "HSN-0001"}
        ' With only two connections per host, a third Connect could stall if the earlier
        ' connections stayed held. The wait below turns such a stall into False instead of a hang.
        Net.ServicePointManager.DefaultConnectionLimit = 2
        Dim connecting = Task.Run(Sub()
                                      For i = 1 To 3
                                          terminal.Connect(True)
                                      Next
                                  End Sub)
        ' Wait returns False if the three connects have not finished within 10000 ms, and this
        ' value is what the calling domain asserts on.
        AppDomain.CurrentDomain.SetData("done", connecting.Wait(10000))
    End Sub
End Class
