''' <summary>
''' What the command classes of a logged-in machine share: the machine (its EHome user id, MachID
''' and address), the persons to work on, and an ISAPI request whose result goes to the list.
''' </summary>
Public MustInherit Class C_MachineCommand
    Public m_lUserID As Integer = -1
    Public MachID As String = ""
    Public IP As String = ""
    Public dtZFP_Person As DataTable
    Public FilePath_Face As String = ""
    Protected Main As Mainserver

    Public Sub New(ByVal xMain As Mainserver)
        Main = xMain
    End Sub

    ''' <summary>
    ''' Sends one request and writes "what --> OK/Fail" to the list; True when the terminal answers
    ''' statusCode 1.
    ''' </summary>
    Protected Function Send(ByVal url As String, ByVal json As String, ByVal what As String) As Boolean
        Dim ok = C_ServiceHK.StatusCode(C_ServiceHK.PTXML(m_lUserID, url, json)) = 1
        Main.WriteText_To_Listbox(MachID & "--> " & what & If(ok, " OK ", " Fail ") & Now.ToString("dd-MM-yyyy HH:mm:ss"))
        Return ok
    End Function
End Class
