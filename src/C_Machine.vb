''' <summary>
''' A logged-in machine that the form's thread_ commands work on. m_iUserID is the terminal's EHome
''' user id, through which its ISAPI requests are carried.
''' </summary>
Public Class C_Machine
    ''' <summary>
    ''' Shared by every instance and keyed by MachID, as C_MachineEHome.Mem2 is for EHome.
    ''' </summary>
    Public Shared Mem As New Dictionary(Of String, C_Machine)
    Public m_iUserID As Integer = -1
    Public MachID As String = ""
    Public IP_ As String = ""
End Class
