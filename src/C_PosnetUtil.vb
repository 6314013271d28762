''' <summary>
''' Removes every occurrence of one character anywhere in the string, not only at the ends, so
''' trimming Lf from "a" &amp; Lf &amp; "b" &amp; Lf gives "ab"; GetXMLResponse uses it this way.
''' </summary>
Public Class C_PosnetUtil

    '* GLOBALLY TRIMS THE STRING BY REMOVING UNWANTED CHARACTER
    Public Shared Function Trim(ByVal value As String, ByVal trimChar As Char) As String
        Dim i, j As Integer
        Dim chars(value.Length) As Char
        j = 0

        For i = 0 To value.Length - 1
            If Not value.Chars(i) = trimChar Then
                chars(j) = value.Chars(i)
                j = j + 1
            End If
        Next  'while
        Return (New String(chars, 0, j))
    End Function

End Class
