' Each job runs through C_Posnet against the stand-in host, started in-process on a free port.
Public Class PosnetJobTests
    Implements IDisposable

    ' Its prefix has two KOI campaigns, KOI1 and KOI2.
    Private Const Card As String = "4506340000000019"
    ''' <summary>
    ''' Field initializers run in declared order, so port is set before host is built on it. xUnit
    ''' builds a new instance for each test, so each test has its own host, port and balances.
    ''' </summary>
    Private ReadOnly port As Integer = FreePort()
    Private ReadOnly host As New PosnetStubs.PosnetHost(port)
    ''' <summary>
    ''' A fresh client for each test. Within a test, the values read from one reply feed the next
    ''' call.
    ''' </summary>
    Private ReadOnly posnet As New C_Posnet

    Public Sub New()
        host.Start()
        posnet.SetURL("http://127.0.0.1:" & port & "/PosnetWebService/XML")
        posnet.SetMid("6706598320")
        posnet.SetTid("67005551")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        host.Stop()
    End Sub

    Friend Shared Function FreePort() As Integer
        ' Port 0 lets the OS pick a free port, and Stop frees it again. The port is then free for
        ' the host, or unused when NoHostOrNoURL wants a port nobody listens on.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        ' Assigning to the function name sets the return value, so the Stop after it still runs.
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    ' A reply was read, and it is approved when code is "", else declined with that errorcode.
    Private Sub Check(ByVal ok As Boolean, ByVal code As String)
        ' ok is True for declined replies too. It is False only when no reply was read, and the
        ' assert then prints the response text.
        Assert.True(ok, posnet.GetResponseText())
        Assert.Equal(code, posnet.GetResponseCode())
        Assert.Equal(If(code = "", "1", "0"), posnet.GetApprovedCode())
    End Sub

    ' Checks the call is approved and gives its hostlogkey and authcode.
    Private Function Approved(ByVal ok As Boolean) As String()
        Check(ok, "")
        Assert.Matches("^[0-9]{6}$", posnet.GetAuthcode())
        Return {posnet.GetHostlogkey(), posnet.GetAuthcode()}
    End Function

    Private Function Sale(Optional ByVal amount As String = "10000") As Boolean
        Return posnet.DoSaleTran(Card, "2912", "000", "order-1", amount, "TL", "00")
    End Function

    Private Function Auth() As Boolean
        Return posnet.DoAuthTran(Card, "2912", "000", "order-1", "10000", "TL", "00")
    End Function

    Private Function Points() As String()
        Return {posnet.GetPoint(), posnet.GetPointAmount(), posnet.GetTotalPoint(), posnet.GetTotalPointAmount()}
    End Function

    <Fact>
    Public Sub AuthThenCaptureOfPart()
        Dim tran = Approved(Auth())
        ' Adds 1 and wraps within six digits, so "999999" becomes "000000". The code always
        ' differs from the real authcode and still looks like a valid one.
        Dim wrong As String = ((CInt(tran(1)) + 1) Mod 1000000).ToString("D6")
        Check(posnet.DoCaptTran(tran(0), wrong, "6000", "TL", "00"), "0006")
        ' 10001 is 1 above the auth's 10000, so the host declines it with 0007.
        Check(posnet.DoCaptTran(tran(0), tran(1), "10001", "TL", "00"), "0007")
        ' An approved capture gets its own hostlogkey, not the auth's.
        Assert.NotEqual(tran(0), Approved(posnet.DoCaptTran(tran(0), tran(1), "6000", "TL", "00"))(0))
        ' Even the 4000 still left is refused with 0006. The first capture marks the auth
        ' captured, so each auth takes only one capture.
        Check(posnet.DoCaptTran(tran(0), tran(1), "4000", "TL", "00"), "0006")
    End Sub

    <Fact>
    Public Sub SaleInInstalmentsAndTheCardChecks()
        ' Instalments "03" give 3 in the reply. The instalment amount is 9000 \ 3 = 3000.
        Check(posnet.DoSaleTran(Card, "2912", "000", "order-1", "9000", "TL", "03"), "")
        Assert.Equal("3", posnet.GetInstalmentNumber())
        Assert.Equal("3000", posnet.GetInstalmentAmount())
        ' Changing the last digit from 9 to 8 fails the Luhn check (0005). The empty instalment
        ' number shows the earlier sale's values were not kept.
        Check(posnet.DoSaleTran("4506340000000018", "2912", "000", "order-1", "9000", "TL", "03"), "0005")
        Assert.Equal("", posnet.GetInstalmentNumber())
        ' An empty cvc is left out of the request, so the host reports cvc as the first missing
        ' field (0004).
        Check(posnet.DoSaleTran(Card, "2912", "", "order-1", "9000", "TL", "03"), "0004")
        Assert.Contains("cvc", posnet.GetResponseText())
    End Sub

    <Fact>
    Public Sub SaleWithPointsThenPointReturn()
        ' A wpAmount of 1000 costs 2000 of the card's 10000 points. That leaves 8000 points, worth
        ' 4000.
        Dim tran = Approved(posnet.DoSaleWPTran(Card, "2912", "000", "order-1", "5000", "1000", "TL", "00"))
        Assert.Equal(New String() {"2000", "1000", "8000", "4000"}, Points())
        ' Returning 400 gives back 800 points, so the balance is 8800. The sale now holds 1200
        ' points.
        Approved(posnet.DoPointReturnTran(tran(0), "400", "TL"))
        Assert.Equal(New String() {"800", "400", "8800", "4400"}, Points())
        ' 700 would need 1400 points, more than the 1200 the sale holds, so it is declined with
        ' 0007.
        Check(posnet.DoPointReturnTran(tran(0), "700", "TL"), "0007")
        ' Reversing the sale gives back the 1200 points it still holds.
        Approved(posnet.DoSaleReverseTran(tran(0), tran(1)))
        ' The balance was 8800, and the 1200 points come back: 8800 + 1200 = 10000.
        Assert.Equal("10000", posnet.GetTotalPoint())
    End Sub

    Private Sub ReverseTwice(ByVal reverse As Func(Of String, String, Boolean), ByVal tran As String())
        ' The first reversal is approved. The second finds the transaction already reversed and
        ' gets 0006.
        Check(reverse(tran(0), tran(1)), "")
        Check(reverse(tran(0), tran(1)), "0006")
    End Sub

    <Fact>
    Public Sub EachReversalTakesItsOwnKindOnce()
        Dim auth = Approved(Me.Auth())
        ' A sale reversal may not reverse an auth. The auth stays unreversed, so the auth reversal
        ' below still succeeds.
        Check(posnet.DoSaleReverseTran(auth(0), auth(1)), "0006")
        ReverseTwice(AddressOf posnet.DoAuthReverseTran, auth)
        ReverseTwice(AddressOf posnet.DoSaleReverseTran, Approved(Sale()))
        ' A new auth is needed because the first one is reversed, and a reversed auth cannot be
        ' captured.
        auth = Approved(Me.Auth())
        ReverseTwice(AddressOf posnet.DoCaptReverseTran, Approved(posnet.DoCaptTran(auth(0), auth(1), "10000", "TL", "00")))
        ' The return reversal uses the hostlogkey and authcode from the return's own reply, not
        ' the sale's.
        ReverseTwice(AddressOf posnet.DoReturnReverseTran, Approved(posnet.DoReturnTran(Approved(Sale())(0), "100", "TL")))
        ReverseTwice(AddressOf posnet.DoVFTSaleReverse, Approved(posnet.DoVFTSale(Card, "2912", "000", "order-1", "10000", "TL", "03", "VFT01")))
    End Sub

    <Fact>
    Public Sub ReturnUpToWhatIsLeft()
        Dim sale = Approved(Me.Sale())
        ' The return is approved under its own hostlogkey, and the sale has 6000 left.
        Assert.NotEqual(sale(0), Approved(posnet.DoReturnTran(sale(0), "4000", "TL"))(0))
        ' 6001 is 1 above the 6000 left. The decline leaves the remainder as it was.
        Check(posnet.DoReturnTran(sale(0), "6001", "TL"), "0007")
        ' Exactly the remainder is allowed, which brings the sale down to 0.
        Approved(posnet.DoReturnTran(sale(0), "6000", "TL"))
    End Sub

    <Fact>
    Public Sub PointInquiryUsageAndItsReversal()
        ' A card unknown to the host starts at 10000 points. The inquiry reports that balance as
        ' both point and totalPoint.
        Check(posnet.DoPointInquiryTran(Card, "2912"), "")
        Assert.Equal(New String() {"10000", "5000", "10000", "5000"}, Points())
        ' An amount of 1000 uses 2000 points, which leaves 8000.
        Dim usage = Approved(posnet.DoPointUsageTran(Card, "2912", "order-1", "1000", "TL"))
        Assert.Equal(New String() {"2000", "1000", "8000", "4000"}, Points())
        ' 4001 needs 8002 points, but only 8000 are left, so it is declined with 0008.
        Check(posnet.DoPointUsageTran(Card, "2912", "order-2", "4001", "TL"), "0008")
        ' A point usage reversal is named by its hostlogkey alone, and it gives back the 2000
        ' points.
        Approved(posnet.DoPointReverseTran(usage(0)))
        Check(posnet.DoPointInquiryTran(Card, "2912"), "")
        Assert.Equal("10000", posnet.GetPoint())
    End Sub

    <Fact>
    Public Sub VftInquiryAndSale()
        Check(posnet.DoVFTInquiry(Card, "10000", "03", "VFT01"), "")
        ' VFT01 has rate 2 with 3 instalments: 10000 * (100 + 2 * 3) \ 100 = 10600. The day count
        ' is 30 * 3 = 90.
        Assert.Equal(New String() {"2", "10600", "90"}, {posnet.GetVFTRate(), posnet.GetVFTAmount(), posnet.GetVFTDayCount()})
        ' An unknown vftcode is declined with 0009.
        Check(posnet.DoVFTInquiry(Card, "10000", "03", "VFT99"), "0009")
        Approved(posnet.DoVFTSale(Card, "2912", "000", "order-1", "10000", "TL", "02", "VFT02"))
        ' VFT02 has rate 3 with 2 instalments, which also gives 10600, but over 60 days.
        Assert.Equal(New String() {"3", "10600", "60"}, {posnet.GetVFTRate(), posnet.GetVFTAmount(), posnet.GetVFTDayCount()})
    End Sub

    <Fact>
    Public Sub KoiCampaignsOfTheCardAndOfTheSetCode()
        ' The card starts with 4506 and with 450634, but not with 5400, so the inquiry gives KOI1
        ' and KOI2.
        Check(posnet.DoKOIInquiry(Card), "")
        Assert.Equal(2, posnet.GetCampMessageCount())
        Assert.Equal(New String() {"KOI1", "Peşin fiyatına 3 taksit", "KOI2", "Çift World puan"},
                     {posnet.GetCampCode(1), posnet.GetCampMessage(1), posnet.GetCampCode(2), posnet.GetCampMessage(2)})
        ' Campaign messages are read from index 1. Index 0, or an index past the count, gives ""
        ' instead of failing.
        Assert.Equal(New String() {"", "", "", ""}, {posnet.GetCampCode(0), posnet.GetCampMessage(0), posnet.GetCampCode(3), posnet.GetCampMessage(3)})
        Assert.Equal(1, posnet.GetWorldCampMessageCount())
        Assert.Equal("Kullanılabilir World puanınız: 10000", posnet.GetWorldCampMessage(1))
        Assert.Equal("", posnet.GetWorldCampMessage(2))

        ' KOI3's prefix does not match this card. A sale still gets the campaign whose code is
        ' sent, whatever the card's prefix.
        posnet.SetKOICode("KOI3")
        Approved(Sale())
        ' A count of 1 shows the inquiry's two campaign messages were not carried into this reply.
        Assert.Equal(1, posnet.GetCampMessageCount())
        Assert.Equal("İlk alışverişe 10 TL indirim", posnet.GetCampMessage(1))
    End Sub

    <Fact>
    Public Sub DoTranWithATypeTheHostDoesNotKnow()
        ' mid and tid are present, so the host gets as far as the unknown type and answers 0003.
        Check(posnet.DoTran(New C_PosnetRequest(), "refund"), "0003")
    End Sub

    <Fact>
    Public Sub ThroughTheProxy()
        posnet.setProxyConfig(True, "http://127.0.0.1:" & port, "user", "secret")
        posnet.SetURL("http://posnet-host.invalid/PosnetWebService/XML")
        Approved(Sale())
        posnet.setProxyConfig(True, "not a url", "user", "secret")
        ' A proxy URL that cannot be used fails before anything is sent, with no response code. A
        ' failed connection instead gives 901.
        Assert.False(Sale())
        Assert.StartsWith("Proxy Setting Error : ", posnet.GetResponseText())
        Assert.Equal("", posnet.GetResponseCode())
    End Sub

    <Fact>
    Public Sub NoHostOrNoURL()
        ' FreePort has just released this port, so nothing listens on it and the connection fails.
        posnet.SetURL("http://127.0.0.1:" & FreePort() & "/")
        Assert.False(Sale())
        Assert.Equal("901", posnet.GetResponseCode())
        Assert.StartsWith("HTTP Connection Error : ", posnet.GetResponseText())
        Dim unset As New C_Posnet
        ' No URL is set, so the call fails with a parameter error (901) before any connection is
        ' tried.
        Assert.False(unset.DoSaleTran(Card, "2912", "000", "order-1", "10000", "TL", "00"))
        Assert.Equal("901", unset.GetResponseCode())
        Assert.StartsWith("Parameter Error : ", unset.GetResponseText())
    End Sub

    ' DoAuthTranXML posts a bare XML declaration to its fixed URL; the default proxy takes it to the host.
    <Fact>
    Public Sub OlderClientReachesTheHostThroughTheDefaultProxy()
        Dim saved As IWebProxy = WebRequest.DefaultWebProxy
        ' DefaultWebProxy is shared by the whole process, so it is restored in Finally even when
        ' an assert fails.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & port)
        Try
            Dim reply = XElement.Parse(New C_PosnetIP().DoAuthTranXML(Card, "2912", "000", "order-1", "10000", "TL", "00"))
            Assert.Equal("0001", reply.<errorcode>.Value)
        Finally
            WebRequest.DefaultWebProxy = saved
        End Try
    End Sub

    <Fact>
    Public Sub XmlRequestAndResponseAreWhatCrossedTheWire()
        ' The refund is declined, but the request and reply XML are still kept. A decline changes
        ' no host state, so sending the same XML again gets the same reply.
        posnet.DoTran(New C_PosnetRequest With {.ccno = Card}, "refund")
        Dim sent = New Specialized.NameValueCollection From {{"xmldata", posnet.GetXMLRequest()}}
        ' Posts the kept request as the form field xmldata, just as the host reads it, and decodes
        ' the raw reply bytes as ISO-8859-9.
        Dim reply = Text.Encoding.GetEncoding("ISO-8859-9").GetString(New WebClient().UploadValues("http://127.0.0.1:" & port & "/", sent))
        Assert.Contains(vbLf, reply)
        ' GetXMLResponse equals the raw reply with only its LF characters removed.
        Assert.Equal(reply.Replace(vbLf, ""), posnet.GetXMLResponse())
        ' Only ccno was set, so it is the only field inside the refund element.
        Assert.Contains("<refund><ccno>" & Card & "</ccno></refund>", posnet.GetXMLRequest())
    End Sub

End Class
