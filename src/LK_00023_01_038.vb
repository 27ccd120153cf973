' The answer of service 00023/01/038 (face photo): the image as base64 text.
Public Class LK_00023_01_038
    Public Property image As String
End Class
