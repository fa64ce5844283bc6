Public Class C_APIEventLog
    Public Sub LoadMemLine()
    End Sub
End Class
