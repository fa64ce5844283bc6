Imports Newtonsoft.Json

''' <summary>
''' Sends a person's stored fingerprints (ZFP_FingerPrint) to a machine, or takes them off.
''' </summary>
Public Class C_sendFinger
    Inherits C_MachineCommand

    Public Sub New(ByVal xMain As Mainserver)
        MyBase.New(xMain)
    End Sub

    ''' <summary>
    ''' Sends each fingerprint stored for PersonCode as its own request, with FingerID as the
    ''' terminal's fingerPrintID; a person with none stored sends nothing.
    ''' </summary>
    Public Sub getPerson(ByVal PersonCode As String)
        Dim c As New connExecute(0)
        Dim fingers As New DataTable
        fingers.Load(c.ExecuteReader("select FingerID,FingerData from ZFP_FingerPrint where PersonCode=?", {New Odbc.OdbcParameter("@p1", PersonCode)}, CommandBehavior.Default))
        c.Close()
        For Each r As DataRow In fingers.Rows
            ' FingerData is passed as stored text; CInt makes fingerPrintID a JSON number.
            Dim json = JsonConvert.SerializeObject(New With {.FingerPrintCfg = New With {.employeeNo = PersonCode, .fingerPrintID = CInt(r("FingerID")), .fingerType = "normalFP", .fingerData = r("FingerData") & ""}})
            Send("/ISAPI/AccessControl/FingerPrintDownload?format=json", json, "Send Finger " & PersonCode & " " & r("FingerID"))
        Next
    End Sub

    ''' <summary>
    ''' PersonCard is the card number (PersonCardID) of the person whose fingerprints go.
    ''' </summary>
    Public Sub DeleteFinger(ByVal PersonCard As String)
        Dim c As New connExecute(0)
        ' The card number is turned into PersonCode, which the terminal knows as the employee
        ' number, as C_User sends it.
        Dim PersonCode = c.ExecuteScalar("select PersonCode from ZFP_Person where PersonCardID=?", {New Odbc.OdbcParameter("@p1", PersonCard)}) & ""
        c.Close()
        ' byEmployeeNo asks the terminal to remove that employee's fingerprints in one request
        ' rather than one FingerID at a time.
        Dim json = JsonConvert.SerializeObject(New With {.FingerPrintDelete = New With {.mode = "byEmployeeNo", .EmployeeNoDetail = New With {.employeeNo = PersonCode}}})
        Send("/ISAPI/AccessControl/FingerPrint/Delete?format=json", json, "Delete Finger " & PersonCode)
    End Sub
End Class
