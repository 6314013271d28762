''' <summary>
''' Writes each request and reads each reply in the wire format that C_Posnet.DoTran posts and
''' receives.
''' </summary>
Public Class C_PosnetXML

    ''' <summary>
    ''' mid and tid, then an element named by tranType holding one element for each request field
    ''' that is neither Nothing nor "", in the field order of C_PosnetRequest.
    ''' </summary>
    Public Function CreateRequestXML(ByVal merc As C_MerchantInfo, ByVal posnetRequest As C_PosnetRequest, ByVal tranType As String) As String
        Dim doc As New XmlDocument
        doc.AppendChild(doc.CreateXmlDeclaration("1.0", "ISO-8859-9", Nothing))
        Dim root As XmlNode = doc.AppendChild(doc.CreateElement("posnetRequest"))
        root.AppendChild(doc.CreateElement("mid")).InnerText = merc.mid
        root.AppendChild(doc.CreateElement("tid")).InnerText = merc.tid
        Dim tran As XmlNode = root.AppendChild(doc.CreateElement(tranType))
        For Each field As System.Reflection.FieldInfo In GetType(C_PosnetRequest).GetFields()
            Dim value As String = field.GetValue(posnetRequest)
            If value <> "" Then tran.AppendChild(doc.CreateElement(field.Name)).InnerText = value
        Next
        Return doc.OuterXml
    End Function

    ''' <summary>
    ''' Sets each resp field named in a posnetResponse and adds its koiMessage and
    ''' worldCampaignMessage elements in reply order. Any other text gives False and an
    ''' "XML Parse Error" message.
    ''' </summary>
    Public Function ParseResponseXML(ByVal xml As String, ByVal resp As C_PosnetResponse) As Boolean
        Dim doc As New XmlDocument
        Try
            doc.LoadXml(xml)
            If doc.DocumentElement.Name <> "posnetResponse" Then
                Throw New XmlException("the root element is " + doc.DocumentElement.Name + ", not posnetResponse")
            End If
        Catch e As XmlException
            resp.errormessage = ("XML Parse Error : " + e.Message)
            Return False
        End Try

        For Each node As XmlNode In doc.DocumentElement.ChildNodes
            Select Case node.Name
                Case "koiMessage"
                    Dim camp As New C_PosnetResponse.CampInfoStructure
                    camp.camp_code = node.CreateNavigator().Evaluate("string(camp_code)")
                    camp.camp_message = node.CreateNavigator().Evaluate("string(camp_message)")
                    resp.koiMessages.Add(camp)
                Case "worldCampaignMessage"
                    resp.worldCampaignMessages.Add(node.InnerText)
                Case Else
                    Dim field As System.Reflection.FieldInfo = GetType(C_PosnetResponse).GetField(node.Name)
                    If Not field Is Nothing AndAlso field.FieldType Is GetType(String) Then field.SetValue(resp, node.InnerText)
            End Select
        Next
        Return True
    End Function

End Class
