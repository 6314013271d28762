''' <summary>
''' Plain data holder for one gateway request: each C_Posnet transaction method fills only the
''' fields its operation uses and passes it to DoTran, so the rest stay Nothing except koicode,
''' which starts as "".
''' </summary>
Public Class C_PosnetRequest

    Public ccno As String
    Public expdate As String
    Public cvc As String
    Public orderid As String
    Public amount As String
    Public currency As String
    Public instnumber As String
    Public hostlogkey As String
    Public authcode As String
    Public vftcode As String
    Public extrapoint As String
    Public multiplepoint As String
    Public koicode As String = ""
    Public merchantData As String
    Public bankData As String
    Public sign As String
    Public wpAmount As String

End Class
