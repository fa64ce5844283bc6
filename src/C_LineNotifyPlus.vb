Public Class C_LineNotifyPlus
    Public Sub LoadMemLine(ByVal code As String)
    End Sub
    Public Sub LoadMemLineMachine()
    End Sub
End Class
