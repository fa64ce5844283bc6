Imports Newtonsoft.Json

''' <summary>
''' Sends persons to a machine as its users; the employee number is the PersonCode.
''' </summary>
Public Class C_User
    Inherits C_MachineCommand
    Public m_lDeviceIndex As Integer

    Public Sub New(ByVal xMain As Mainserver)
        MyBase.New(xMain)
    End Sub

    Public Sub SendUser()
        For Each r As DataRow In dtZFP_Person.Rows
            Dim json = JsonConvert.SerializeObject(New With {.UserInfo = New With {.employeeNo = r("PersonCode") & "", .name = Trim(r("FnameT") & " " & r("LnameT")), .userType = "normal"}})
            Send("/ISAPI/AccessControl/UserInfo/SetUp?format=json", json, "Send User " & r("PersonCode"))
        Next
    End Sub
End Class
