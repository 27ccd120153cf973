Imports System.Text

Public Class Utilities
    ' Hex text to bytes in the caller's buffer; length gets their count.
    Public Sub Str2Bin(hex As String, buffer As Byte(), ByRef length As Integer)
        length = hex.Length \ 2
        For i = 0 To length - 1
            buffer(i) = Convert.ToByte(hex.Substring(2 * i, 2), 16)
        Next
    End Sub

    ' The first n characters of the text as hex text.
    Public Function Bin2Str(text As String, n As Integer) As String
        Return BitConverter.ToString(Encoding.Default.GetBytes(Left(text, n))).Replace("-", "")
    End Function
End Class
