''' <summary>
''' Tests the XML layer without any host: the request a C_Posnet call writes, and how
''' ParseResponseXML fills a C_PosnetResponse. The request test reads the XML back from
''' GetXMLRequest after a call that cannot be posted. The parse tests build replies with XML
''' literals and check each field and both message lists. A theory feeds in a non-XML text and a
''' well-formed XML with the wrong root, and expects each to be refused.
''' </summary>
Public Class PosnetXMLTests

    Private Shared Function Names(ByVal tran As IEnumerable(Of XElement)) As String()
        ' Takes the local names of the children of the given elements, in document order.
        Return tran.Elements().Select(Function(e) e.Name.LocalName).ToArray()
    End Function

    ' With no URL set the post fails, but GetXMLRequest still holds what CreateRequestXML wrote.
    <Fact>
    Public Sub RequestHoldsMidTidTheTypeAndOnlyTheFieldsSet()
        Dim posnet As New C_Posnet
        posnet.SetMid("6706598320")
        posnet.SetTid("67005551")
        posnet.SetKOICode("KOI1")
        ' The orderid holds <, & and quotes to check that they are escaped on the way out and read
        ' back unchanged.
        posnet.DoAuthTran("4506340000000019", "2912", "000", "a<b & ""c""", "1250", "TL", "00")
        Assert.StartsWith("<?xml version=""1.0"" encoding=""ISO-8859-9""?>", posnet.GetXMLRequest())
        Dim request As XElement = XElement.Parse(posnet.GetXMLRequest())
        Assert.Equal("6706598320", request.<mid>.Value)
        Assert.Equal("67005551", request.<tid>.Value)
        ' instnumber "00" is sent because it is not empty. koicode comes from SetKOICode, while
        ' hostlogkey and authcode are left out.
        Assert.Equal(New String() {"ccno", "expdate", "cvc", "orderid", "amount", "currency", "instnumber", "koicode"}, Names(request.<auth>))
        Assert.Equal("a<b & ""c""", request.<auth>.<orderid>.Value)
        Assert.Equal("KOI1", request.<auth>.<koicode>.Value)

        posnet.DoCaptTran("000000000000000001", "123456", "1250", "TL", "00")
        request = XElement.Parse(posnet.GetXMLRequest())
        ' The capt request has no card fields, because this call sets none of them.
        Assert.Equal(New String() {"amount", "currency", "instnumber", "hostlogkey", "authcode"}, Names(request.<capt>))
    End Sub

    <Fact>
    Public Sub ParseSetsEveryFieldAndBothMessageLists()
        Dim fields = GetType(C_PosnetResponse).GetFields().Where(Function(f) f.FieldType Is GetType(String)).ToArray()
        ' Each string field's value is its name plus ç, a non-ASCII letter. The message elements
        ' are interleaved to check that each list keeps its own order.
        Dim reply = <posnetResponse>
                        <%= fields.Select(Function(f) New XElement(f.Name, f.Name & " ç")) %>
                        <koiMessage><camp_code>KOI1</camp_code><camp_message>first</camp_message></koiMessage>
                        <worldCampaignMessage>world one</worldCampaignMessage>
                        <koiMessage><camp_code>KOI2</camp_code><camp_message>second</camp_message></koiMessage>
                        <worldCampaignMessage>world two</worldCampaignMessage>
                    </posnetResponse>
        Dim resp As New C_PosnetResponse
        Assert.True(New C_PosnetXML().ParseResponseXML(reply.ToString(), resp))
        For Each f In fields
            Assert.Equal(f.Name & " ç", CStr(f.GetValue(resp)))
        Next
        Assert.Equal(2, resp.koiMessages.Count)
        ' Index 1 is the first koiMessage.
        Assert.Equal("KOI1", CStr(resp.koiMessages(1).camp_code))
        Assert.Equal("first", CStr(resp.koiMessages(1).camp_message))
        Assert.Equal("KOI2", CStr(resp.koiMessages(2).camp_code))
        Assert.Equal("second", CStr(resp.koiMessages(2).camp_message))
        Assert.Equal(New Object() {"world one", "world two"}, resp.worldCampaignMessages.Cast(Of Object)().ToArray())
    End Sub

    <Theory>
    <InlineData("not xml")>
    <InlineData("<posnetRequest><approved>1</approved></posnetRequest>")>
    Public Sub ParseRefusesWhatIsNotAPosnetResponse(ByVal text As String)
        Dim resp As New C_PosnetResponse
        ' Both texts are refused: the first fails to parse, and the second is well-formed XML
        ' whose root is not posnetResponse.
        Assert.False(New C_PosnetXML().ParseResponseXML(text, resp))
        Assert.StartsWith("XML Parse Error : ", resp.errormessage)
        ' approved stays "0" even though the second text holds approved 1. The text is refused
        ' before any field is set.
        Assert.Equal("0", resp.approved)
    End Sub

End Class
