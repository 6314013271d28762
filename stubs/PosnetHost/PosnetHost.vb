' Stand-in for the bank's payment host, not the real one: it approves or declines each request by the
' rules of ../shared/PROTOCOL.md, keeping its transactions and World point balances in memory.
' Started as: dotnet run --project stubs/PosnetHost -- PORT. The tests start the same class in-process.
Public Class PosnetHost

    ' vftcode and its rate in percent.
    Private Shared ReadOnly VftRates As New Dictionary(Of String, Integer) From {{"VFT01", 2}, {"VFT02", 3}}
    ' KOI campaigns: code, message, card prefix.
    Private Shared ReadOnly Campaigns As String(,) = {
        {"KOI1", "Peşin fiyatına 3 taksit", "4506"},
        {"KOI2", "Çift World puan", "450634"},
        {"KOI3", "İlk alışverişe 10 TL indirim", "5400"}}
    ' What each reversal type may reverse.
    Private Shared ReadOnly Reverses As New Dictionary(Of String, String()) From {
        {"authrev", {"auth"}}, {"salerev", {"sale", "saleWP"}}, {"captrev", {"capt"}},
        {"returnrev", {"return"}}, {"vftsalerev", {"vftsale"}}, {"pointusagerev", {"pointusage"}}}

    ' An approved transaction: left is the amount not yet captured or returned, points those it holds.
    Private Class Tran
        Public type, authcode, ccno As String
        Public left, points As Long
        Public captured, reversed As Boolean
    End Class

    Private Class Declined
        Inherits Exception
        Public ReadOnly code As String
        Public Sub New(ByVal code As String, ByVal message As String)
            MyBase.New(message)
            Me.code = code
        End Sub
    End Class

    Private ReadOnly listener As New HttpListener
    Private ReadOnly trans As New Dictionary(Of String, Tran)
    Private ReadOnly balances As New Dictionary(Of String, Long)
    Private ReadOnly random As New Random
    Private lastKey As Long = 0

    Public Sub New(ByVal port As Integer)
        listener.Prefixes.Add("http://+:" & port & "/")
    End Sub

    Public Shared Sub Main(ByVal args() As String)
        Dim host As New PosnetHost(CInt(args(0)))
        host.Start()
        Console.WriteLine("Stand-in payment host listening on http://127.0.0.1:" & args(0) & "/")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Sub Start()
        listener.Start()
        Dim serving As New Thread(AddressOf Serve)
        serving.IsBackground = True
        serving.Start()
    End Sub

    Public Sub [Stop]()
        listener.Close()
    End Sub

    ' One request at a time, on any path, in proxy form too. The XML is the form field xmldata, or
    ' the whole body where there is none.
    Private Sub Serve()
        Do While listener.IsListening
            Dim context As HttpListenerContext = Nothing
            Try
                context = listener.GetContext()
                Dim body As String = New StreamReader(context.Request.InputStream).ReadToEnd()
                Dim reply As Byte() = CodePagesEncodingProvider.Instance.GetEncoding("ISO-8859-9").GetBytes(Answer(If(HttpUtility.ParseQueryString(body)("xmldata"), body)).ToString())
                context.Response.ContentType = "text/xml; charset=ISO-8859-9"
                context.Response.OutputStream.Write(reply, 0, reply.Length)
                context.Response.Close()
            Catch e As Exception When Not context Is Nothing
                Console.Error.WriteLine(e)
                context.Response.Abort()
            Catch
            End Try
        Loop
    End Sub

    Private Function Answer(ByVal xml As String) As XElement
        Try
            Dim request As XElement
            Try
                request = XElement.Parse(xml)
            Catch e As XmlException
                Throw New Declined("0001", "the body is not a posnetRequest XML: " & e.Message)
            End Try
            If request.Name <> "posnetRequest" Then Throw New Declined("0001", "the body is not a posnetRequest XML")
            If request.<mid>.Value = "" Or request.<tid>.Value = "" Then Throw New Declined("0002", "mid or tid is missing")
            Dim f As New Dictionary(Of String, String)
            Dim tran As XElement = request.Elements().FirstOrDefault(Function(e) e.Name <> "mid" And e.Name <> "tid")
            If tran Is Nothing Then Throw New Declined("0003", "no transaction type")
            For Each field As XElement In tran.Elements()
                f(field.Name.LocalName) = field.Value
            Next
            Return Run(tran.Name.LocalName, f)
        Catch d As Declined
            Return <posnetResponse><approved>0</approved><errorcode><%= d.code %></errorcode><errormessage><%= d.Message %></errormessage></posnetResponse>
        End Try
    End Function

    Private Function Run(ByVal type As String, ByVal f As Dictionary(Of String, String)) As XElement
        Dim extra As New List(Of XElement)
        Select Case type
            Case "auth", "sale", "saleWP", "vftsale"
                Need(f, "ccno expdate cvc orderid amount currency" & If(type = "saleWP", " wpAmount", "") & If(type = "vftsale", " vftcode", ""))
                Dim t As New Tran With {.type = type, .ccno = f("ccno"), .left = Number(f, "amount")}
                Dim inst As Integer = Number(f, "instnumber")
                If inst >= 2 Then
                    extra.Add(<instcount><%= inst %></instcount>)
                    extra.Add(<instamount><%= t.left \ inst %></instamount>)
                End If
                If type = "vftsale" Then extra.AddRange(Vft(f("vftcode"), t.left, inst))
                If type = "saleWP" Then
                    Dim wpAmount As Long = Number(f, "wpAmount")
                    If wpAmount > t.left Then Throw New Declined("0007", "wpAmount is above amount")
                    t.points = Spend(t.ccno, wpAmount * 2)
                    extra.AddRange(PointFields(t.ccno, t.points))
                End If
                For i As Integer = 0 To Campaigns.GetLength(0) - 1
                    If Campaigns(i, 0) = f.GetValueOrDefault("koicode") Then extra.Add(Koi(i))
                Next
                Return Approve(t, extra)
            Case "capt"
                Need(f, "hostlogkey authcode amount currency")
                Dim auth As Tran = Find(f, "auth")
                Dim amount As Long = Number(f, "amount")
                If auth.captured Then Throw New Declined("0006", "the auth is captured already")
                If amount > auth.left Then Throw New Declined("0007", "amount is above the auth's")
                auth.captured = True
                Return Approve(New Tran With {.type = type, .left = amount}, extra)
            Case "authrev", "salerev", "captrev", "returnrev", "vftsalerev", "pointusagerev"
                Need(f, If(type = "pointusagerev", "hostlogkey", "hostlogkey authcode"))
                Dim t As Tran = Find(f, Reverses(type))
                t.reversed = True
                If t.points > 0 Then
                    balances(t.ccno) += t.points
                    extra.AddRange(PointFields(t.ccno, t.points))
                End If
                Return Approve(New Tran With {.type = type}, extra)
            Case "return"
                Need(f, "hostlogkey amount currency")
                Dim t As Tran = Find(f, "sale", "saleWP", "capt", "vftsale")
                Dim amount As Long = Number(f, "amount")
                If amount > t.left Then Throw New Declined("0007", "amount is above what is left: " & t.left)
                t.left -= amount
                Return Approve(New Tran With {.type = type, .left = amount}, extra)
            Case "pointinquiry"
                Need(f, "ccno expdate")
                Return Reply(PointFields(f("ccno"), Balance(f("ccno"))))
            Case "pointusage"
                Need(f, "ccno expdate orderid amount currency")
                Dim t As New Tran With {.type = type, .ccno = f("ccno"), .points = Spend(f("ccno"), Number(f, "amount") * 2)}
                Return Approve(t, PointFields(t.ccno, t.points))
            Case "pointReturn"
                Need(f, "hostlogkey wpAmount currency")
                Dim t As Tran = Find(f, "saleWP")
                Dim points As Long = Number(f, "wpAmount") * 2
                If points > t.points Then Throw New Declined("0007", "wpAmount is above the points left: " & t.points)
                t.points -= points
                balances(t.ccno) += points
                Return Approve(New Tran With {.type = type}, PointFields(t.ccno, points))
            Case "vftinquiry"
                Need(f, "ccno amount instnumber vftcode")
                Return Reply(Vft(f("vftcode"), Number(f, "amount"), Number(f, "instnumber")))
            Case "koiinquiry"
                Need(f, "ccno")
                For i As Integer = 0 To Campaigns.GetLength(0) - 1
                    If f("ccno").StartsWith(Campaigns(i, 2)) Then extra.Add(Koi(i))
                Next
                extra.Add(<worldCampaignMessage>Kullanılabilir World puanınız: <%= Balance(f("ccno")) %></worldCampaignMessage>)
                Return Reply(extra)
        End Select
        Throw New Declined("0003", "unknown transaction type: " & type)
    End Function

    ' 0004 for the first field missing, then 0005 when ccno is among them and fails the Luhn check.
    Private Shared Sub Need(ByVal f As Dictionary(Of String, String), ByVal names As String)
        For Each name As String In names.Split(" "c)
            If f.GetValueOrDefault(name) = "" Then Throw New Declined("0004", name & " is missing")
        Next
        If names.StartsWith("ccno") AndAlso Not Luhn(f("ccno")) Then Throw New Declined("0005", "ccno fails the Luhn check")
    End Sub

    Private Shared Function Luhn(ByVal ccno As String) As Boolean
        Dim sum As Integer = 0
        For i As Integer = 0 To ccno.Length - 1
            Dim digit As Integer = AscW(ccno(ccno.Length - 1 - i)) - AscW("0"c)
            If digit < 0 Or digit > 9 Then Return False
            If i Mod 2 = 1 Then digit = If(digit > 4, digit * 2 - 9, digit * 2)
            sum += digit
        Next
        Return sum Mod 10 = 0
    End Function

    Private Shared Function Number(ByVal f As Dictionary(Of String, String), ByVal name As String) As Long
        Return CLng(Val(f.GetValueOrDefault(name)))
    End Function

    ' The approved, unreversed transaction that hostlogkey, and authcode where sent, name, of one of the kinds.
    Private Function Find(ByVal f As Dictionary(Of String, String), ByVal ParamArray kinds() As String) As Tran
        Dim t As Tran = Nothing
        If trans.TryGetValue(f("hostlogkey"), t) AndAlso Not t.reversed AndAlso kinds.Contains(t.type) AndAlso
           (f.GetValueOrDefault("authcode") = "" OrElse f("authcode") = t.authcode) Then Return t
        Throw New Declined("0006", "no approved, unreversed " & String.Join(" or ", kinds) & " matches")
    End Function

    ' A card's World points: 10000 to start, 2 points a kuruş.
    Private Function Balance(ByVal ccno As String) As Long
        If Not balances.ContainsKey(ccno) Then balances(ccno) = 10000
        Return balances(ccno)
    End Function

    Private Function Spend(ByVal ccno As String, ByVal points As Long) As Long
        If points > Balance(ccno) Then Throw New Declined("0008", "not enough points: " & Balance(ccno))
        balances(ccno) -= points
        Return points
    End Function

    ' point and pointAmount are the points named, totalPoint and totalPointAmount what the card has left.
    Private Function PointFields(ByVal ccno As String, ByVal points As Long) As XElement()
        Return {<point><%= points %></point>, <pointAmount><%= points \ 2 %></pointAmount>,
                <totalPoint><%= Balance(ccno) %></totalPoint>, <totalPointAmount><%= Balance(ccno) \ 2 %></totalPointAmount>}
    End Function

    Private Shared Function Vft(ByVal vftcode As String, ByVal amount As Long, ByVal inst As Integer) As XElement()
        Dim rate As Integer
        If Not VftRates.TryGetValue(vftcode, rate) Then Throw New Declined("0009", "unknown vftcode: " & vftcode)
        Return {<vft_rate><%= rate %></vft_rate>, <vft_amount><%= amount * (100 + rate * inst) \ 100 %></vft_amount>,
                <vft_daycount><%= 30 * inst %></vft_daycount>}
    End Function

    Private Shared Function Koi(ByVal i As Integer) As XElement
        Return <koiMessage><camp_code><%= Campaigns(i, 0) %></camp_code><camp_message><%= Campaigns(i, 1) %></camp_message></koiMessage>
    End Function

    ' Keeps the transaction under a new hostlogkey and a 6-digit authcode, and replies both.
    Private Function Approve(ByVal t As Tran, ByVal extra As IEnumerable(Of XElement)) As XElement
        lastKey += 1
        Dim key As String = lastKey.ToString("D18")
        t.authcode = random.Next(1000000).ToString("D6")
        trans(key) = t
        Return Reply(New XElement() {<hostlogkey><%= key %></hostlogkey>, <authcode><%= t.authcode %></authcode>}.Concat(extra))
    End Function

    Private Shared Function Reply(ByVal fields As IEnumerable(Of XElement)) As XElement
        Return <posnetResponse><approved>1</approved><%= fields %></posnetResponse>
    End Function

End Class
