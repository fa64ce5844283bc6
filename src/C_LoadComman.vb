Public Class C_LoadComman
    Public MachID As String = ""
    Public ehomename As String = ""
    Public Sub New(ByVal xMain As Mainserver)
    End Sub
    Public Sub LoadcommandDT()
    End Sub
    Public Sub ChkcommandError()
    End Sub
End Class
