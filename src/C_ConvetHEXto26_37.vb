''' <summary>
''' The card number that a Wiegand reader gives for a card's code data.
''' </summary>
Public Class C_ConvetHEXto26_37
    ''' <summary>
    ''' hex is the code data as hex text: the Wiegand bits with a parity bit at each end. Up to 26
    ''' bits it is read as Wiegand 26 (24 data bits), up to 37 bits as Wiegand 37 (35 data bits);
    ''' the card number is the data bits as a decimal. Anything else gives "".
    ''' </summary>
    Public Function Convert_26_37(ByVal hex As String) As String
        Dim value As Long
        If hex = "" OrElse Not Long.TryParse(hex, Globalization.NumberStyles.HexNumber, Nothing, value) Then Return ""
        If value < (1L << 26) Then Return ((value >> 1) And &HFFFFFFL).ToString()
        If value < (1L << 37) Then Return ((value >> 1) And ((1L << 35) - 1)).ToString()
        Return ""
    End Function
End Class
