Public Class Client_Tcp
    Public mySocket As Net.Sockets.Socket
    Public Sub New(ByVal xMain As Mainserver)
    End Sub
    Public Sub Analysis(ByVal data() As Byte)
    End Sub
End Class
