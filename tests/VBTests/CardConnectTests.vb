Imports IxdeVo.Wrappers.CardConnectApi.CardConnect
Imports Xunit

Public Class CardConnectTests
    <Fact>
    Public Sub BypassApprovesAndDeclinesWithATraceEntry()
        ' Nothing listens on port 1, so every reply in this test must come from Bypass and not
        ' from the network.
        Dim cc = New CardConnect("http://127.0.0.1:1")
        Dim entries = New List(Of Trace.TraceEntry)
        ' TraceAdded delivers each entry, and the test later counts the entries whose Command is
        ' "Bypass".
        AddHandler cc.Trace.TraceAdded, Sub(s, e) entries.Add(e.Entry)
        cc.Bypass = True
        Dim ok = cc.Authorize("4111111111111111", "1230", "500", "USD", Nothing)
        Assert.Equal("A", ok.respstat)
        ' A bypassed reply returns the amount unchanged as "500". A server reply formats amounts
        ' as dollars, for example "1250" comes back as "12.50".
        Assert.Equal("500", ok.amount)
        ' Setting BypassStatus to "Decline" makes the next bypassed call return "C".
        cc.BypassStatus = "Decline"
        Assert.Equal("C", cc.Void("1", Nothing).respstat)
        ' Two bypassed calls produce exactly two "Bypass" entries, one per call.
        Assert.Equal(2, entries.Where(Function(t) t.Command = "Bypass").Count())
    End Sub

    <Fact>
    Public Sub RepliesAreReadFromAnObjectOrTheFirstElementOfAnArray()
        ' amount is a JSON number, and the String case takes its text, giving "5.5". userfields is
        ' a string holding encoded JSON, so it is parsed and each property's Name and Value become
        ' a dictionary entry.
        Dim one = New CardConnectResponse("{""respstat"":""A"",""retref"":""12"",""amount"":5.5,""userfields"":""{\""VCTranUID\"":\""u1\""}""}")
        Assert.Equal("A", one.respstat)
        Assert.Equal("5.5", one.amount)
        Assert.Equal("u1", one.userfields("VCTranUID"))
        ' For array text only the first element is read, so the fields of P2 are ignored.
        Dim arr = New ProfileGetResponse("[{""profileid"":""P1"",""email"":""a@b.c""},{""profileid"":""P2""}]")
        Assert.Equal("P1", arr.profileid)
        Assert.Equal("a@b.c", arr.email)
        ' By contrast, ProfileGetAllResponse builds one ProfileGetResponse per element, in the
        ' order of the array.
        Dim all = New ProfileGetAllResponse("[{""profileid"":""P1""},{""profileid"":""P2""}]")
        Assert.Equal({"P1", "P2"}, all.Select(Function(p) p.profileid).ToArray())
        Assert.Equal("x", ObjectToDictionaryHelper.ToDictionary(New With {.a = "x"})("a"))
    End Sub

    <Fact>
    Public Sub AuthorizeCaptureRefundVoidAndInquire()
        Dim cc = NewCardConnect()
        Dim order = Guid.NewGuid().ToString("N")
        Dim auth = cc.Authorize(Visa, "1230", "1250", "USD", New Dictionary(Of String, String) From {{"capture", "N"}, {"orderid", order}})
        Assert.Equal(("A", "12.50", "Authorized"), (auth.respstat, auth.amount, auth.setlstat))
        Assert.Equal("Y", cc.Inquire(auth.retref).voidable)
        ' Capturing "1000" of a 1250 authorization shows that a partial capture is allowed. The
        ' order lookup below then reports the captured amount, "10.00".
        Assert.Equal("Queued for Capture", cc.Capture(auth.retref, "1000", Nothing).setlstat)
        Dim refund = cc.Refund(auth.retref, "400", Nothing)
        Assert.Equal(("A", "4.00"), (refund.respstat, refund.amount))
        Dim byOrder = cc.InquireByOrderID(order)
        ' After the capture and the refund, the order is expected to be no longer voidable but
        ' still refundable.
        Assert.Equal((auth.retref, "10.00", "N", "Y"), (byOrder.retref, byOrder.amount, byOrder.voidable, byOrder.refundable))
        Dim other = cc.Authorize(Visa, "1230", "500", "USD", Nothing)
        ' A second authorization without a capture flag can still be voided, and Inquire then
        ' reports "Voided".
        Assert.Equal("A", cc.Void(other.retref, Nothing).respstat)
        Assert.Equal("Voided", cc.Inquire(other.retref).setlstat)
    End Sub

    <Fact>
    Public Sub ReverseVoidsThenRefundsThenCredits()
        Dim cc = NewCardConnect()
        Dim capture = New Dictionary(Of String, String) From {{"capture", "Y"}}
        ' An ACH sale (account with an ABA routing number) can still be voided.
        Dim ach = cc.Authorize("12345678", "011000015", "", "2000", "USD", capture)
        Assert.Equal("A", cc.Reverse(ach.retref, Nothing, Nothing).respstat)
        Assert.Equal("Voided", cc.Inquire(ach.retref).setlstat)
        ' After a partial refund only a refund is left.
        Dim sale = cc.Authorize(Visa, "1230", "3000", "USD", capture)
        cc.Refund(sale.retref, "1000", Nothing)
        ' After a partial refund, Reverse issues a refund with its own new retref. The requested
        ' "500" comes back as "5.00".
        Dim refund = cc.Reverse(sale.retref, "500", Nothing)
        Assert.Equal(("A", "5.00"), (refund.respstat, refund.amount))
        Assert.NotEqual(sale.retref, refund.retref)
        ' A voided sale is reversed by an authorization of the negated amount.
        Dim voided = cc.Authorize(Visa, "1230", "700", "USD", capture)
        cc.Void(voided.retref, Nothing)
        Dim credit = cc.Reverse(voided.retref, "700", Nothing)
        ' The credit carries the voided sale's token, so it goes to the same card.
        Assert.Equal(("A", "7.00", voided.token), (credit.respstat, credit.amount, credit.token))
        ' An unknown reference is reported rather than credited.
        Dim unknown = cc.Reverse("1", "700", Nothing)
        Assert.Equal(("C", "Txn not found"), (unknown.respstat, unknown.resptext))
    End Sub

    <Fact>
    Public Sub BinSettlementAndFundingFollowTheCapturedTransactions()
        Dim cc = NewCardConnect()
        Dim sale = cc.Authorize("5454545454545454", "1230", "1500", "USD", New Dictionary(Of String, String) From {{"capture", "Y"}})
        ' Bin is looked up by the token returned from the sale, not by the card number.
        Dim bin = cc.Bin(sale.token)
        Assert.Equal(("M", True), (bin.product, bin.success))
        Dim batch = cc.Settlement(Date.Today)
        ' Settlement by date holds the captured sale, and the captured 1500 cents is shown as
        ' "15.00".
        Assert.Contains(batch.txns, Function(t) t.retref = sale.retref AndAlso t.setlamount = "15.00")
        ' The overload that takes a batch id returns the same batch as the lookup by date.
        Assert.Equal(batch.batchid, cc.Settlement(batch.batchid).batchid)
        Assert.Contains(cc.Funding(Date.Today).txns, Function(t) t.retref = sale.retref)
        ' No captures on that day: "Null batches".
        Assert.Null(cc.Settlement(Date.Today.AddDays(1)).batchid)
    End Sub

    <Fact>
    Public Sub ProfilesAreAddedReadChargedAndDeleted()
        Dim cc = NewCardConnect()
        Dim created = cc.Profile("", "", New Dictionary(Of String, String) From {{"name", "Pat Sample"}, {"email", "pat@example.com"}}, 12)
        ' The first account of a new profile gets acctid "1".
        Assert.Equal(("A", "1"), (created.respstat, created.acctid))
        ' The counter follows the name, padded to 27 characters, with three digits.
        Assert.Equal("Pat Sample".PadRight(27) & "012", created.name)
        Dim pid = created.profileid
        Assert.Equal("pat@example.com", cc.ProfileGet(pid, "1").email)
        ' Passing the existing profile id adds a second account. ProfileGetAll then lists the
        ' acctids "1" and "2" in order.
        Dim second = cc.Profile(pid, "", New Dictionary(Of String, String) From {{"account", "5454545454545454"}, {"expiry", "0131"}})
        Assert.Equal({"1", "2"}, cc.ProfileGetAll(pid).Select(Function(p) p.acctid).ToArray())
        ' With no card number and no expiry, the "profile" field in the form "pid/acctid" charges
        ' the stored account, as the matching token shows.
        Dim charged = cc.Authorize(Nothing, Nothing, "100", "USD", New Dictionary(Of String, String) From {{"profile", pid & "/" & second.acctid}})
        Assert.Equal(("A", second.token), (charged.respstat, charged.token))
        Assert.Equal("A", cc.ProfileDelete(pid, second.acctid).respstat)
        ' An empty acctid deletes the whole profile, after which ProfileGet answers "C".
        Assert.Equal("A", cc.ProfileDelete(pid, "").respstat)
        Assert.Equal("C", cc.ProfileGet(pid, "").respstat)
        ' Without extra fields the default card is stored.
        Assert.Equal("A", cc.Profile("", "", Nothing).respstat)
    End Sub

    <Fact>
    Public Sub DeclinedCardsAndBadCredentialsComeBackAsC()
        Dim cc = NewCardConnect()
        ' With correct credentials, both TestCreds and Ping return True.
        Assert.True(cc.TestCreds())
        Assert.True(cc.Ping())
        ' The replacement declines a card number that fails the Luhn check.
        Dim declined = cc.Authorize("4111111111111112", "1230", "100", "USD", Nothing)
        Assert.Equal(("C", "Invalid card"), (declined.respstat, declined.resptext))
        Dim bad = NewCardConnect("wrong")
        Assert.False(bad.TestCreds())
        ' Refused credentials do not throw. Authorize still returns a reply with respstat "C".
        Dim refused = bad.Authorize(Visa, "1230", "100", "USD", Nothing)
        Assert.Equal("C", refused.respstat)
        Assert.StartsWith("Unauthorized (", refused.resptext)
        ' A wrong path (404), and a host name the listener does not serve (an HTML page, 400).
        Dim lost = New CardConnect(Url & "/cardconnect") With {.MerchantId = MerchId, .UserName = "testuser", .Password = "testpass"}
        Dim notFound = lost.Authorize(Visa, "1230", "100", "USD", Nothing)
        ' resptext is built as the status text followed by the detail in parentheses.
        Assert.Equal(("C", "Not Found (No such service: /cardconnect/auth)"), (notFound.respstat, notFound.resptext))
        Dim html = New CardConnect(Url.Replace("127.0.0.1", "localhost") & "/cardconnect/rest") With {.MerchantId = MerchId, .UserName = "testuser", .Password = "testpass"}
        Assert.StartsWith("Bad Request (", html.Void("1", Nothing).resptext)
    End Sub
End Class
