''' <summary>
''' Exception type that carries a caller-supplied message and adds no other state.
''' </summary>
Public Class C_PosnetException
    Inherits System.Exception

    Public Sub New(ByVal message As String)
        MyBase.new(message)
    End Sub

End Class
