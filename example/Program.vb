' The README's example: a sale and its reversal through C_Posnet, sent to the host URL given.
Module Program

    Sub Main(ByVal args() As String)
        Dim posnet As New C_Posnet
        ' args(0) is the host URL. Run with no argument, this line throws before any request is
        ' sent.
        posnet.SetURL(args(0))
        posnet.SetMid("6706598320")
        posnet.SetTid("67005551")

        posnet.DoSaleTran("4506340000000019", "2912", "000", "order-1", "1250", "TL", "00")
        Show("sale", posnet)
        ' Both arguments are read before the call runs, so the reversal names the sale by its own
        ' hostlogkey and authcode. The reversal's reply then replaces them for the Show below.
        posnet.DoSaleReverseTran(posnet.GetHostlogkey(), posnet.GetAuthcode())
        Show("sale reversal", posnet)
    End Sub

    Private Sub Show(ByVal name As String, ByVal posnet As C_Posnet)
        Console.WriteLine(name & ": approved " & posnet.GetApprovedCode() & ", hostlogkey " & posnet.GetHostlogkey() &
                          ", authcode " & posnet.GetAuthcode() & ", response code " & posnet.GetResponseCode() &
                          ", text " & posnet.GetResponseText())
    End Sub

End Module
