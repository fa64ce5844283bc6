Imports Newtonsoft.Json

''' <summary>
''' Takes the faces and the users of the persons of dtZFP_Person off a machine.
''' </summary>
Public Class C_DeleteUser
    Inherits C_MachineCommand

    Public Sub New(ByVal xMain As Mainserver)
        MyBase.New(xMain)
    End Sub

    ''' <summary>
    ''' Read anew from dtZFP_Person on each call, so the request and its list text name the same
    ''' codes as long as the table does not change in between.
    ''' </summary>
    Private Function Codes() As String()
        Return (From r In dtZFP_Person.Rows.Cast(Of DataRow)() Select CStr(r("PersonCode"))).ToArray()
    End Function

    Public Sub Delete_ByFaceUser()
        ' Removes entries from face library 1 of type blackFD, the same library C_SendFace fills,
        ' with each person's PersonCode used as the FPID.
        Dim json = JsonConvert.SerializeObject(New With {.FPID = From c In Codes() Select New With {.value = c}})
        Send("/ISAPI/Intelligent/FDLib/FDSearch/Delete?format=json&FDID=1&faceLibType=blackFD", json, "Delete Face " & Join(Codes(), ","))
    End Sub

    Public Sub Delete_ByUser()
        ' PersonCode is the employee number, as C_User sends it.
        Dim json = JsonConvert.SerializeObject(New With {.UserInfoDelCond = New With {.EmployeeNoList = From c In Codes() Select New With {.employeeNo = c}}})
        Send("/ISAPI/AccessControl/UserInfo/Delete?format=json", json, "Delete User " & Join(Codes(), ","))
    End Sub
End Class
