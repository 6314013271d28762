' Holds the outcome of one gateway call as strings plus two campaign-message collections. C_Posnet
' owns one instance and clears it through Init before every transaction. On a transport failure
' C_Posnet fills errorcode and errormessage itself; otherwise the XML parser fills the fields, and
' the getters read them back.
Imports System.XML

Public Class C_PosnetResponse

    Public approved As String = "0"
    Public errorcode As String
    Public errormessage As String
    Public hostlogkey As String
    Public authcode As String
    Public instcount As String
    Public instamount As String
    Public point As String
    Public pointAmount As String
    Public totalPoint As String
    Public totalPointAmount As String
    Public kontor As String
    Public kontorAmount As String
    Public vft_amount As String
    Public vft_rate As String
    Public vft_daycount As String
    ''' <summary>
    ''' VB Collections are 1-based; koiMessages items are read late-bound through camp_code and
    ''' camp_message, while worldCampaignMessages items are converted to String.
    ''' </summary>
    Public koiMessages As New Collection
    Public worldCampaignMessages As New Collection

    ''' <summary>
    ''' Structure fields declared with Dim are Public, which lets GetCampCode and GetCampMessage
    ''' reach them through late binding.
    ''' </summary>
    Public Structure CampInfoStructure
        Dim camp_code As String
        Dim camp_message As String
    End Structure

    Sub New()
        Init()
    End Sub

    Public Sub Init()
        approved = "0"
        errorcode = ""
        errormessage = ""
        hostlogkey = ""
        authcode = ""
        instcount = ""
        instamount = ""
        point = ""
        pointAmount = ""
        totalPoint = ""
        totalPointAmount = ""
        vft_amount = ""
        vft_rate = ""
        vft_daycount = ""
        kontor = ""
        kontorAmount = ""
        koiMessages.Clear()
        worldCampaignMessages.Clear()
    End Sub

End Class
