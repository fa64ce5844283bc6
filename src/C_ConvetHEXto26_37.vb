Public Class C_ConvetHEXto26_37
    Public Function Convert_26_37(ByVal hex As String) As String
        Return hex
    End Function
End Class
