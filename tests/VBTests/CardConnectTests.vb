Imports IxdeVo.Wrappers.CardConnectApi.CardConnect
Imports Xunit

Public Class CardConnectTests
    <Fact>
    Public Sub BypassApprovesAndDeclinesWithATraceEntry()
        Dim cc = New CardConnect("http://127.0.0.1:1")
        Dim entries = New List(Of Trace.TraceEntry)
        AddHandler cc.Trace.TraceAdded, Sub(s, e) entries.Add(e.Entry)
        cc.Bypass = True
        Dim ok = cc.Authorize("4111111111111111", "1230", "500", "USD", Nothing)
        Assert.Equal("A", ok.respstat)
        Assert.Equal("500", ok.amount)
        cc.BypassStatus = "Decline"
        Assert.Equal("C", cc.Void("1", Nothing).respstat)
        Assert.Equal(2, entries.Where(Function(t) t.Command = "Bypass").Count())
    End Sub

    <Fact>
    Public Sub RepliesAreReadFromAnObjectOrTheFirstElementOfAnArray()
        Dim one = New CardConnectResponse("{""respstat"":""A"",""retref"":""12"",""amount"":5.5,""userfields"":""{\""VCTranUID\"":\""u1\""}""}")
        Assert.Equal("A", one.respstat)
        Assert.Equal("5.5", one.amount)
        Assert.Equal("u1", one.userfields("VCTranUID"))
        Dim arr = New ProfileGetResponse("[{""profileid"":""P1"",""email"":""a@b.c""},{""profileid"":""P2""}]")
        Assert.Equal("P1", arr.profileid)
        Assert.Equal("a@b.c", arr.email)
        Dim all = New ProfileGetAllResponse("[{""profileid"":""P1""},{""profileid"":""P2""}]")
        Assert.Equal({"P1", "P2"}, all.Select(Function(p) p.profileid).ToArray())
    End Sub
End Class
