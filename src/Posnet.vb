' Client for a payment gateway reached over HTTP. C_Posnet keeps merchant IDs, the host URL, an
' optional proxy and a campaign code. Each public Do…Tran method fills a C_PosnetRequest with only
' the fields its operation uses and passes it, with a transaction-type string, to DoTran. DoTran
' resets the shared response, builds the request XML through C_PosnetXML, posts it as the form
' field xmldata and decodes the reply as ISO-8859-9. The parser then fills the response, and the
' Get… accessors read it until the next call. C_PosnetIP keeps its own settings and posts to a
' fixed service URL.
Imports System.Text
Imports System.Net
Imports System.Collections.Specialized
Imports System.Xml
Imports System.Xml.XPath

''' <summary>
''' Merchant credential holder passed whole to CreateRequestXML; C_Posnet sets only mid and tid, and
''' the constructor starts every field at "" so the XML builder never receives Nothing.
''' </summary>
Public Class C_MerchantInfo
    Public mid As String
    Public tid As String
    Public id As String
    Public username As String
    Public password As String
    Public key As String

    Public Sub New()
        Me.mid = ""
        Me.tid = ""
        Me.id = ""
        Me.username = ""
        Me.password = ""
        Me.key = ""
    End Sub

End Class

Public Class C_Posnet

    ''' <summary>
    ''' One request state and one response object per C_Posnet, reused by every call: each Do… call
    ''' overwrites the previous results, so callers read the getters before starting the next
    ''' transaction.
    ''' </summary>
    Protected merc As New C_MerchantInfo
    Protected resp As New C_PosnetResponse

    ''' <summary>
    ''' Raw XML of the latest exchange, kept for GetXMLRequest and GetXMLResponse and cleared by
    ''' Init when DoTran starts.
    ''' </summary>
    Private strRequestXMLData As String = ""
    Private strResponseXMLData As String = ""
    Private hostURL As String = ""
    ''' <summary>
    ''' Copied into the auth, sale, saleWP and vftsale requests only; every other request keeps the
    ''' request object's default "".
    ''' </summary>
    Private koicode As String = ""

    ''' <summary>
    ''' setProxyConfig replaces this object whole; DoTran builds a proxy only while it is not
    ''' Nothing and reports useProxy as True.
    ''' </summary>
    Private proxyConfig As C_ProxyConfig = New C_ProxyConfig()

    ' DoTran decodes replies as ISO-8859-9, a code page that .NET serves only through this provider.
    Shared Sub New()
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
    End Sub

    Public Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' Clears only the per-call results; merchant IDs, URL, proxy and koicode survive so one
    ''' configured instance can run many transactions.
    ''' </summary>
    Private Sub Init()
        resp.Init()
        strRequestXMLData = ""
        strResponseXMLData = ""
    End Sub

    Public Function GetXMLRequest() As String
        Return strRequestXMLData
    End Function
    ''' <summary>
    ''' The stored reply is left unchanged; only the returned copy loses its line feeds, so a reply
    ''' of "&lt;a&gt;" &amp; Lf &amp; "&lt;/a&gt;" comes back as "&lt;a&gt;&lt;/a&gt;".
    ''' </summary>
    Public Function GetXMLResponse() As String
        Return C_PosnetUtil.Trim(strResponseXMLData, ControlChars.Lf)
    End Function

    ''' <summary>
    ''' The four values are applied to a fresh object and swapped in at the end, so if any setter
    ''' throws, proxyConfig keeps its earlier value.
    ''' </summary>
    Public Sub setProxyConfig(ByVal useProxy As Boolean, ByVal url As String, ByVal user As String, ByVal password As String)

        Dim tmpProxyConfig As C_ProxyConfig

        tmpProxyConfig = New C_ProxyConfig()

        tmpProxyConfig.setUseProxy(useProxy)
        tmpProxyConfig.setProxyUrl(url)
        tmpProxyConfig.setProxyUser(user)
        tmpProxyConfig.setProxyPassword(password)

        proxyConfig = tmpProxyConfig

    End Sub


    Public Sub SetURL(ByVal hostURL As String)
        Me.hostURL = hostURL
    End Sub

    Public Sub SetMid(ByVal merchantID As String)
        merc.mid = merchantID
    End Sub

    Public Sub SetTid(ByVal terminalID As String)
        merc.tid = terminalID
    End Sub

    ''' <summary>
    ''' Affects only transactions started after this call, because each transaction method copies
    ''' the value into its request when it builds it.
    ''' </summary>
    Public Sub SetKOICode(ByVal koicode As String)
        Me.koicode = koicode
    End Sub

    ''' <summary>
    ''' These accessors return whatever the last DoTran left in resp; after a failed call they hold
    ''' "" except approved, which Init resets to "0", and the error fields set by DoTran.
    ''' </summary>
    Public Function GetApprovedCode() As String
        Return resp.approved
    End Function
    Public Function GetResponseCode() As String
        Return resp.errorcode
    End Function
    Public Function GetResponseText() As String
        Return resp.errormessage
    End Function
    Public Function GetHostlogkey() As String
        Return resp.hostlogkey
    End Function
    Public Function GetAuthcode() As String
        Return resp.authcode
    End Function
    Public Function GetPoint() As String
        Return resp.point
    End Function
    Public Function GetPointAmount() As String
        Return resp.pointAmount
    End Function
    Public Function GetTotalPoint() As String
        Return resp.totalPoint
    End Function
    Public Function GetTotalPointAmount() As String
        Return resp.totalPointAmount
    End Function
    Public Function GetInstalmentNumber() As String
        Return resp.instcount
    End Function
    Public Function GetInstalmentAmount() As String
        Return resp.instamount
    End Function
    Public Function GetKontor() As String
        Return resp.kontor
    End Function
    Public Function GetKontorAmount() As String
        Return resp.kontorAmount
    End Function
    Public Function GetVFTRate() As String
        Return resp.vft_rate
    End Function
    Public Function GetVFTAmount() As String
        Return resp.vft_amount
    End Function
    Public Function GetVFTDayCount() As String
        Return resp.vft_daycount
    End Function
    Public Function GetCampMessageCount() As Integer
        Return resp.koiMessages.Count
    End Function
    ''' <summary>
    ''' The index is 1-based, as with Collection; zero, a negative value or one past the count
    ''' returns "". With two messages, indexes 1 and 2 work and 0 or 3 return "". Or evaluates every
    ''' test, but each test is safe on an empty collection.
    ''' </summary>
    Public Function GetCampMessage(ByVal index As Integer) As String
        If resp.koiMessages.Count = 0 Or index < 1 Or index > resp.koiMessages.Count Then
            Return ""
        End If
        ' Late-bound read: the item stored by the parser must expose camp_message, as
        ' CampInfoStructure does.
        Return resp.koiMessages.Item(index).camp_message
    End Function
    Public Function GetCampCode(ByVal index As Integer) As String
        If resp.koiMessages.Count = 0 Or index < 1 Or index > resp.koiMessages.Count Then
            Return ""
        End If
        Return resp.koiMessages.Item(index).camp_code
    End Function

    Public Function GetWorldCampMessageCount() As Integer
        Return resp.worldCampaignMessages.Count
    End Function

    ''' <summary>
    ''' Same 1-based bounds rule as GetCampMessage, but here the items are plain strings.
    ''' </summary>
    Public Function GetWorldCampMessage(ByVal index As Integer) As String
        If resp.worldCampaignMessages.Count = 0 Or index < 1 Or index > resp.worldCampaignMessages.Count Then
            Return ""
        End If
        Return CType(resp.worldCampaignMessages.Item(index), String)
    End Function


    ''' <summary>
    ''' Card authorisation. It sends card data and the current koicode; multpoint and extpoint
    ''' default to "" and travel in multiplepoint and extrapoint.
    ''' </summary>
    Public Function DoAuthTran( _
                    ByVal ccno As String, _
                    ByVal expdate As String, _
                    ByVal cvc As String, _
                    ByVal orderid As String, _
                    ByVal amount As String, _
                    ByVal currency As String, _
                    ByVal instnumber As String, _
                    Optional ByVal multpoint As String = "", _
                    Optional ByVal extpoint As String = "" _
                    ) As Boolean

        Dim posnetRequest As C_PosnetRequest = New C_PosnetRequest()

        posnetRequest.ccno = ccno
        posnetRequest.expdate = expdate
        posnetRequest.cvc = cvc
        posnetRequest.orderid = orderid
        posnetRequest.amount = amount
        posnetRequest.currency = currency
        posnetRequest.instnumber = instnumber
        posnetRequest.multiplepoint = multpoint
        posnetRequest.extrapoint = extpoint
        posnetRequest.koicode = koicode

        Return DoTran(posnetRequest, "auth")

    End Function

    ''' <summary>
    ''' Fills the same fields as DoAuthTran; only the transaction type "sale" differs.
    ''' </summary>
    Public Function DoSaleTran( _
                    ByVal ccno As String, _
                    ByVal expdate As String, _
                    ByVal cvc As String, _
                    ByVal orderid As String, _
                    ByVal amount As String, _
                    ByVal currency As String, _
                    ByVal instnumber As String, _
                    Optional ByVal multpoint As String = "", _
                    Optional ByVal extpoint As String = "" _
                    ) As Boolean

        Dim posnetRequest As C_PosnetRequest = New C_PosnetRequest()

        posnetRequest.ccno = ccno
        posnetRequest.expdate = expdate
        posnetRequest.cvc = cvc
        posnetRequest.orderid = orderid
        posnetRequest.amount = amount
        posnetRequest.currency = currency
        posnetRequest.instnumber = instnumber
        posnetRequest.multiplepoint = multpoint
        posnetRequest.extrapoint = extpoint
        posnetRequest.koicode = koicode

        Return DoTran(posnetRequest, "sale")

    End Function

    ''' <summary>
    ''' Like DoSaleTran, but also sends wpAmount next to amount under the type "saleWP".
    ''' </summary>
    Public Function DoSaleWPTran( _
                    ByVal ccno As String, _
                    ByVal expdate As String, _
                    ByVal cvc As String, _
                    ByVal orderid As String, _
                    ByVal amount As String, _
                    ByVal wpAmount As String, _
                    ByVal currency As String, _
                    ByVal instnumber As String, _
                    Optional ByVal multpoint As String = "", _
                    Optional ByVal extpoint As String = "" _
                    ) As Boolean

        Dim posnetRequest As C_PosnetRequest = New C_PosnetRequest()

        posnetRequest.ccno = ccno
        posnetRequest.expdate = expdate
        posnetRequest.cvc = cvc
        posnetRequest.orderid = orderid
        posnetRequest.amount = amount
        posnetRequest.wpAmount = wpAmount
        posnetRequest.currency = currency
        posnetRequest.instnumber = instnumber
        posnetRequest.multiplepoint = multpoint
        posnetRequest.extrapoint = extpoint
        posnetRequest.koicode = koicode

        Return DoTran(posnetRequest, "saleWP")

    End Function

    ''' <summary>
    ''' Refers to an earlier authorisation by hostlogkey and authcode instead of card data; koicode
    ''' is not attached, so the request keeps "".
    ''' </summary>
    Public Function DoCaptTran( _
                    ByVal hostlogkey As String, _
                    ByVal authcode As String, _
                    ByVal amount As String, _
                    ByVal currency As String, _
                    ByVal instnumber As String, _
                    Optional ByVal multpoint As String = "", _
                    Optional ByVal extpoint As String = "" _
                    ) As Boolean

        Dim posnetRequest As C_PosnetRequest = New C_PosnetRequest()

        posnetRequest.hostlogkey = hostlogkey
        posnetRequest.authcode = authcode
        posnetRequest.amount = amount
        posnetRequest.currency = currency
        posnetRequest.instnumber = instnumber
        posnetRequest.multiplepoint = multpoint
        posnetRequest.extrapoint = extpoint

        Return DoTran(posnetRequest, "capt")
    End Function

    ''' <summary>
    ''' Reversal requests carry only hostlogkey and authcode; the type string alone tells the
    ''' gateway which operation to reverse.
    ''' </summary>
    Public Function DoAuthReverseTran( _
                    ByVal hostlogkey As String, _
                    ByVal authcode As String _
                    ) As Boolean

        Dim posnetRequest As C_PosnetRequest = New C_PosnetRequest()

        posnetRequest.hostlogkey = hostlogkey
        posnetRequest.authcode = authcode

        Return DoTran(posnetRequest, "authrev")
    End Function

    ''' <summary>
    ''' Same two identifying fields as DoAuthReverseTran, sent as "salerev".
    ''' </summary>
    Public Function DoSaleReverseTran( _
                    ByVal hostlogkey As String, _
                    ByVal authcode As String _
                    ) As Boolean

        Dim posnetRequest As C_PosnetRequest = New C_PosnetRequest()

        posnetRequest.hostlogkey = hostlogkey
        posnetRequest.authcode = authcode

        Return DoTran(posnetRequest, "salerev")
    End Function

    ''' <summary>
    ''' Same two identifying fields as DoAuthReverseTran, sent as "captrev".
    ''' </summary>
    Public Function DoCaptReverseTran( _
                    ByVal hostlogkey As String, _
                    ByVal authcode As String _
                    ) As Boolean

        Dim posnetRequest As C_PosnetRequest = New C_PosnetRequest()

        posnetRequest.hostlogkey = hostlogkey
        posnetRequest.authcode = authcode

        Return DoTran(posnetRequest, "captrev")

    End Function

    ''' <summary>
    ''' A return names the original transaction by hostlogkey alone and carries amount and currency,
    ''' but no authcode.
    ''' </summary>
    Public Function DoReturnTran( _
                    ByVal hostlogkey As String, _
                    ByVal amount As String, _
                    ByVal currency As String _
                    ) As Boolean

        Dim posnetRequest As C_PosnetRequest = New C_PosnetRequest()

        posnetRequest.hostlogkey = hostlogkey
        posnetRequest.amount = amount
        posnetRequest.currency = currency

        Return DoTran(posnetRequest, "return")

    End Function

    ''' <summary>
    ''' Same two identifying fields as the other reversals, sent as "returnrev".
    ''' </summary>
    Public Function DoReturnReverseTran( _
                    ByVal hostlogkey As String, _
                    ByVal authcode As String _
                    ) As Boolean

        Dim posnetRequest As C_PosnetRequest = New C_PosnetRequest()

        posnetRequest.hostlogkey = hostlogkey
        posnetRequest.authcode = authcode

        Return DoTran(posnetRequest, "returnrev")
    End Function
    ''' <summary>
    ''' Point usage sends card number and expiry without cvc, together with orderid, amount and
    ''' currency.
    ''' </summary>
    Public Function DoPointUsageTran( _
                    ByVal ccno As String, _
                    ByVal expdate As String, _
                    ByVal orderid As String, _
                    ByVal amount As String, _
                    ByVal currency As String _
                    ) As Boolean


        Dim posnetRequest As C_PosnetRequest = New C_PosnetRequest()

        posnetRequest.ccno = ccno
        posnetRequest.expdate = expdate
        posnetRequest.orderid = orderid
        posnetRequest.amount = amount
        posnetRequest.currency = currency

        Return DoTran(posnetRequest, "pointusage")

    End Function

    ''' <summary>
    ''' Only hostlogkey is sent; no authcode is needed for this reversal.
    ''' </summary>
    Public Function DoPointReverseTran( _
                    ByVal hostlogkey As String _
                    ) As Boolean

        Dim posnetRequest As C_PosnetRequest = New C_PosnetRequest()

        posnetRequest.hostlogkey = hostlogkey

        Return DoTran(posnetRequest, "pointusagerev")
    End Function

    ''' <summary>
    ''' Inquiry needs only card number and expiry; no amount or orderid is set.
    ''' </summary>
    Public Function DoPointInquiryTran( _
                    ByVal ccno As String, _
                    ByVal expdate As String _
                    ) As Boolean

        Dim posnetRequest As C_PosnetRequest = New C_PosnetRequest()

        posnetRequest.ccno = ccno
        posnetRequest.expdate = expdate

        Return DoTran(posnetRequest, "pointinquiry")
    End Function
    ''' <summary>
    ''' The amount goes in wpAmount rather than amount, with currency and hostlogkey.
    ''' </summary>
    Public Function DoPointReturnTran( _
                    ByVal hostlogkey As String, _
                    ByVal wpAmount As String, _
                    ByVal currency As String _
                    ) As Boolean

        Dim posnetRequest As C_PosnetRequest = New C_PosnetRequest()

        posnetRequest.hostlogkey = hostlogkey
        posnetRequest.wpAmount = wpAmount
        posnetRequest.currency = currency

        Return DoTran(posnetRequest, "pointReturn")
    End Function
    ''' <summary>
    ''' Sends card number, amount, instalment count and vftcode, without expiry, cvc or currency.
    ''' </summary>
    Public Function DoVFTInquiry(ByVal ccno As String, ByVal amount As String, ByVal instnumber As String, ByVal vftcode As String) As Boolean

        Dim posnetRequest As C_PosnetRequest = New C_PosnetRequest()

        posnetRequest.ccno = ccno
        posnetRequest.amount = amount
        posnetRequest.instnumber = instnumber
        posnetRequest.vftcode = vftcode

        Return DoTran(posnetRequest, "vftinquiry")
    End Function
    ''' <summary>
    ''' Full card sale plus vftcode; like the other sale types it attaches the current koicode.
    ''' </summary>
    Public Function DoVFTSale( _
                    ByVal ccno As String, _
                    ByVal expdate As String, _
                    ByVal cvc As String, _
                    ByVal orderid As String, _
                    ByVal amount As String, _
                    ByVal currency As String, _
                    ByVal instnumber As String, _
                    ByVal vftcode As String _
                    ) As Boolean

        Dim posnetRequest As C_PosnetRequest = New C_PosnetRequest()

        posnetRequest.ccno = ccno
        posnetRequest.expdate = expdate
        posnetRequest.cvc = cvc
        posnetRequest.orderid = orderid
        posnetRequest.amount = amount
        posnetRequest.currency = currency
        posnetRequest.instnumber = instnumber
        posnetRequest.vftcode = vftcode
        posnetRequest.koicode = koicode

        Return DoTran(posnetRequest, "vftsale")
    End Function

    ''' <summary>
    ''' Identified by hostlogkey and authcode, as the other reversals are.
    ''' </summary>
    Public Function DoVFTSaleReverse(ByVal hostlogkey As String, ByVal authcode As String) As Boolean

        Dim posnetRequest As C_PosnetRequest = New C_PosnetRequest()

        posnetRequest.hostlogkey = hostlogkey
        posnetRequest.authcode = authcode

        Return DoTran(posnetRequest, "vftsalerev")
    End Function

    ''' <summary>
    ''' Only the card number is sent.
    ''' </summary>
    Public Function DoKOIInquiry(ByVal ccno As String) As Boolean

        Dim posnetRequest As C_PosnetRequest = New C_PosnetRequest()

        posnetRequest.ccno = ccno

        Return DoTran(posnetRequest, "koiinquiry")
    End Function

    ''' <summary>
    ''' Runs one exchange for any request and type string. It returns False after a proxy setup
    ''' error or an upload WebException or ArgumentException, and otherwise returns the parser's
    ''' verdict. Any other exception type propagates to the caller.
    ''' </summary>
    Public Function DoTran(ByVal posnetRequest As C_PosnetRequest, ByVal tranType As String) As Boolean

        Dim xmlProcess As C_PosnetXML = New C_PosnetXML()

        Dim hc As New WebClient()

        Dim varCol As New NameValueCollection

        Dim resultBytes As Byte()

        ' Init runs first, so a failed call never leaves the previous transaction's results
        ' readable, and the error fields set below land on a cleared response.
        Init()


        ' A proxy URL the Uri constructor rejects, or any other failure here, only sets
        ' errormessage and returns False; errorcode stays "" from Init, unlike the 901 used for
        ' upload failures.
        If Not proxyConfig Is Nothing Then
            If proxyConfig.getUseProxy() Then
                Try
                    Dim proxyAddress As Uri = New Uri(proxyConfig.getProxyUrl())
                    Dim myWebProxy As WebProxy = New WebProxy()

                    myWebProxy.Address = proxyAddress
                    ' Addresses on the local network also go through the proxy.
                    myWebProxy.BypassProxyOnLocal = False
                    myWebProxy.Credentials = New NetworkCredential(proxyConfig.getProxyUser(), proxyConfig.getProxyPassword())

                    hc.Proxy = myWebProxy
                Catch e As Exception
                    resp.errormessage = ("Proxy Setting Error : " + e.Message)
                    Return False
                End Try
            End If
        End If

        ' Built before the upload, so GetXMLRequest shows the request even when sending fails.
        strRequestXMLData = xmlProcess.CreateRequestXML(merc, posnetRequest, tranType)

        'http connection header'
        'header eklenmesi degistirilmesi buradan yapilir'
        hc.Headers.Add("user-agent", "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.2; .NET CLR 1.0.3705;)")

        ' UploadValues sends a form-encoded POST with one field, xmldata, carrying the whole
        ' request XML; the decode step sits inside the same Try.
        Try
            'burada httpdeki post method ile variable olarak 'xmldata' ve degeri 
            'gonderiliyor'
            varCol.Add("xmldata", strRequestXMLData)

            'http connection...
            resultBytes = hc.UploadValues(hostURL, "POST", varCol)

            'turkcede kapali yazilan karakterlerin (dogru yazilim hali) okunmasi 
            'istendiginden farkli bir yontem kullanarak byte[] her karaktere donusturuluyor. 
            '(ISO-8859-9 - turkish encoding)
            strResponseXMLData = System.Text.Encoding.GetEncoding("ISO-8859-9").GetString(resultBytes)

            'error handling....
        Catch e2 As WebException
                ' Both failure kinds below use errorcode 901, so only the errormessage prefix
                ' tells an HTTP error from a parameter error; an inner exception's message is
                ' preferred when one exists.
                If e2.InnerException Is Nothing Then
                    resp.errormessage = ("HTTP Connection Error : " + e2.Message)
                Else
                    resp.errormessage = ("HTTP Connection Error : " + e2.InnerException.Message)
                End If
                resp.errorcode = "901" ' def. HTTP Connection Problems
                Return False
        Catch e3 As ArgumentException
                ' UploadValues raises ArgumentException types, for example when SetURL was given
                ' Nothing.
                If e3.InnerException Is Nothing Then
                    resp.errormessage = ("Parameter Error : " + e3.Message)
                Else
                    resp.errormessage = ("Parameter Error : " + e3.InnerException.Message)
                End If
                resp.errorcode = "901" ' def. Parameter Error
                Return False
        End Try

        ' The parser fills resp from the decoded reply and decides the method's result.
        Return xmlProcess.ParseResponseXML(strResponseXMLData, resp)

    End Function


End Class

'******************************************************************************
'******************************************************************************
Public Class C_PosnetIP

    ''' <summary>
    ''' Settings kept as plain strings through the setters below; the constructor defaults host and
    ''' own IP to the loopback address and port to "2222".
    ''' </summary>
    Private strhost_str As String = ""
    Private strownip_str As String = ""
    Private strenckey_str As String = ""
    Private strport_str As String = ""
    Private strmid_str As String = ""
    Private strtid_str As String = ""
    Private strkoicode_str As String = ""
    ''' <summary>
    ''' Result fields; Init resets approved to "0" and the rest to "".
    ''' </summary>
    Private strapproved_str As String = ""
    Private strretinstnumber_str As String = ""
    Private strretinstamount_str As String = ""
    Private strauthcode_str As String = ""
    Private strhostlogkey_str As String = ""
    Private strpointtl_str As String = ""
    Private strtppoint_str As String = ""
    Private strtppointtl_str As String = ""
    Private strvft_amount_str As String = ""
    Private strvft_rate_str As String = ""
    Private strvft_daycount_str As String = ""
    Private strresponsetext_str As String = ""
    Private strresponsecode_str As String = ""
    Private strmsgcount_str As String = ""
    ''' <summary>
    ''' Upper bound 4 gives five slots, indexes 0 through 4.
    ''' </summary>
    Private CampMessages(4) As String
    '******************************************************************************
    '******************************************************************************
    'CLASS INI

    Sub New()
        ' Sets connection defaults, then Init clears the result fields and blanks the campaign
        ' slots.
        strhost_str = "127.0.0.1"
        strownip_str = "127.0.0.1"
        strport_str = "2222"
        strkoicode_str = ""
        Init()
    End Sub


    '******************************************************************************
    '******************************************************************************
    Public Sub SetHostIP(ByVal hostip As String)

        strhost_str = hostip

    End Sub
    Public Sub SetOwnIP(ByVal ownip As String)

        strownip_str = ownip

    End Sub
    Public Sub SetEncKey(ByVal enckey As String)

        strenckey_str = enckey

    End Sub
    Public Sub SetPort(ByVal port As String)

        strport_str = port

    End Sub
    '******************************************************************************
    Public Sub SetMid(ByVal merchantID As String)

        strmid_str = merchantID

    End Sub
    '******************************************************************************
    Public Sub SetTid(ByVal terminalID As String)

        strtid_str = terminalID

    End Sub

    Public Sub SetKOICode(ByVal koicode As String)

        strkoicode_str = koicode

    End Sub

    '******************************************************************************
    Private Sub Init()
        strapproved_str = "0"
        strretinstnumber_str = ""
        strretinstamount_str = ""
        strauthcode_str = ""
        strhostlogkey_str = ""
        strpointtl_str = ""
        strtppoint_str = ""
        strtppointtl_str = ""
        strvft_amount_str = ""
        strvft_rate_str = ""
        strvft_daycount_str = ""
        strresponsetext_str = ""
        strresponsecode_str = ""
        Dim i As Integer
        ' Each of the five slots is filled with 120 spaces rather than "", so every slot starts at
        ' a fixed width.
        For i = 0 To CampMessages.Length - 1
            CampMessages(i) = Space(120)
        Next
    End Sub
    '******************************************************************************
    Private Function GenerateTranSeqNo() As String

        Dim randomNo As String

        ' Randomize reseeds from the system timer before each draw.
        Randomize()
        ' Rnd returns a value in [0, 1), so 999 * Rnd() + 1 lies in [1, 1000) and Int gives a
        ' whole number from 1 to 999.
        randomNo = Int((999 * Rnd()) + 1)

        ' Left-pads to three digits: 7 has length 1, so Space(2) becomes "00" and the result is
        ' "007"; 999 stays "999".
        Return (Space(3 - Len(randomNo)).Replace(" ", "0") + randomNo)
    End Function
    '******************************************************************************
    Private Function RemoveNullChars(ByVal text As String) As String

        ' Keeps only the text before the first null character, then trims spaces. For example
        ' "AB" & ControlChars.NullChar & "xy" gives "AB".
        Dim nullcharloc As Short

        ' InStr is 1-based and returns 0 when no null character is found, which leaves the text
        ' untouched.
        nullcharloc = InStr(text, ControlChars.NullChar)

        If (nullcharloc > 0) Then
            ' With the null at position 1, Left takes zero characters and the result is "".
            text = Left(text, nullcharloc - 1)
        End If

        ' Only spaces at the two ends are removed; other characters remain.
        Return (Trim(text))

    End Function


    '******************************************************************************
    '******************************************************************************

    Public Function DoAuthTranXML( _
                    ByVal ccno As String, _
                    ByVal expdate As String, _
                    ByVal cvc As String, _
                    ByVal orderid As String, _
                    ByVal amount As String, _
                    ByVal currencycode As String, _
                    ByVal instnumber As String, _
                    Optional ByVal multpoint As String = "00", _
                    Optional ByVal extpoint As String = "000000" _
                    ) As String

        ' Posts a body made of the XML declaration alone to a fixed service URL, then prints and
        ' returns the reply.
        Dim err As String = ""
        Dim xmlString As String
        Dim xmlResponse As String
        Dim resultBytes As Byte()
        Dim serviceURL = "http://devhost.example:7070/PosnetWebService/XML"

        Dim response As New System.Xml.XmlDocument
        Dim hc As New WebClient()

        xmlString = "<?xml version='1.0' encoding='UTF-8' standalone='no' ?>"

        'http connection header'
        hc.Headers.Add("user-agent", "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.2; .NET CLR 1.0.3705;)")

        ' The declaration is pure ASCII, so ASCII bytes match its UTF-8 form.
        resultBytes = System.Text.Encoding.ASCII.GetBytes(xmlString)

        xmlResponse = ""
        err = ""

        ' On failure the message, preferring the inner exception's, goes to the console, and Throw
        ' rethrows the original exception with its stack trace intact.
        Try
            resultBytes = hc.UploadData(serviceURL, "POST", resultBytes)
            xmlResponse = System.Text.Encoding.ASCII.GetString(resultBytes)
        Catch ex As Exception
            If ex.InnerException Is Nothing Then
                err = ex.Message
            Else
                err = ex.InnerException.Message
            End If
            System.Console.WriteLine(err)
            Throw
        End Try

        System.Console.WriteLine(xmlResponse)

        ' LoadXml throws XmlException when the reply is not well-formed, so a malformed reply
        ' reaches the caller as an exception instead of a return value.
        response.LoadXml(xmlResponse)

        Return (xmlResponse)
    End Function

End Class
