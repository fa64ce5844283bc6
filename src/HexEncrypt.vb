''' <summary>
''' Licence codes (ZFM_Machine.SN_Code) are stored as hex text.
''' </summary>
Public Class HexEncrypt
    ''' <summary>
    ''' The text behind a hex code; text that is not hex throws.
    ''' </summary>
    Public Function Decrypt(ByVal code As String) As String
        Dim bytes(code.Length \ 2 - 1) As Byte
        For i As Integer = 0 To bytes.Length - 1
            bytes(i) = Convert.ToByte(code.Substring(i * 2, 2), 16)
        Next
        Return System.Text.Encoding.ASCII.GetString(bytes)
    End Function
End Class
