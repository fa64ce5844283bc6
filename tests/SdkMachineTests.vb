''' <summary>
''' Commands on a logged-in machine through the form's thread_ calls, on a terminal stand-in.
''' </summary>
<Collection("Program")>
Public Class SdkMachineTests
    ReadOnly t As Stubs.TerminalDevice
    ReadOnly mach As C_Machine

    Sub New()
        t = Program.Terminal("EH-SDK", "SNSDK0001")
        ' The user ID and MachID are copied from the C_MachineEHome.Mem2 entry stored under the
        ' same name the terminal was created with, so this C_Machine addresses that terminal.
        mach = New C_Machine With {.m_iUserID = C_MachineEHome.Mem2("EH-SDK").m_iUserID, .MachID = C_MachineEHome.Mem2("EH-SDK").MachID, .IP_ = "127.0.0.1"}
        ' The machine is put into C_Machine.Mem under its MachID before any thread_ call runs.
        C_Machine.Mem(mach.MachID) = mach
        ' Every ZFP_Person row with PersonID 950 or more is removed and persons 951 to 953 are
        ' inserted again, so each test starts from the same three people with card IDs C951 to
        ' C953.
        Program.Sql("delete from ZFP_Person where PersonID>=950; insert into ZFP_Person(PersonID,PersonCode,PersonCardID,FnameT,LnameT) values(951,'000951','C951','Ann','A'),(952,'000952','C952','Ben','B'),(953,'000953','C953','Cat','C')")
    End Sub

    ''' <summary>
    ''' The condition is appended unquoted after where, so callers pass a ready SQL fragment such as
    ''' PersonID&gt;=950.
    ''' </summary>
    Shared Function Persons(ByVal where As String) As DataTable
        Dim ds As New DataSet
        Call New Mydata(adoConn).GetDataset(ds, "select * from ZFP_Person where " & where, "ZFP_Person", False)
        Return ds.Tables("ZFP_Person")
    End Function

    <Fact>
    Public Sub SendUsersAndFacesThenDeleteOne()
        For Each code In {"000951", "000952"}
            File.WriteAllText(FilePath_Face & "/" & code & ".jpg", "jpg")
        Next
        ' Only 000951 and 000952 get face files; 000953's is removed so that sending its face must
        ' log No Picture.
        File.Delete(FilePath_Face & "/000953.jpg")
        ' Users are sent first, then faces, both from the same three rows.
        Program.Form.thread_sendUserALL(mach, Persons("PersonID>=950"))
        Program.Form.thread_sendFaceALL(mach, Persons("PersonID>=950"))
        Assert.Equal({"000951", "000952", "000953"}, t.Users.Keys.ToArray())
        Assert.Equal({"000951", "000952"}, t.Faces.Keys.ToArray())
        Assert.Contains(mach.MachID & "--> No Picture 000953", Program.ListText())
        ' Deleting 951 by its row removes it from both Users and Faces on the terminal, as the
        ' next two asserts check.
        Program.Form.thread_sendDeleteUser(mach, Persons("PersonID=951"))
        Assert.Equal({"000952", "000953"}, t.Users.Keys.ToArray())
        Assert.Equal({"000952"}, t.Faces.Keys.ToArray())
        Assert.Contains(mach.MachID & "--> Delete User 000951 OK", Program.ListText())
        t.Disconnect()
    End Sub

    <Fact>
    Public Sub SendAndDeleteAPersonsFingerprints()
        ' Person 000951 has fingers 1 and 2 and 000952 has finger 1, so Fingers.Count reaching 2
        ' shows that only 000951's prints were sent.
        Program.Sql("delete from ZFP_FingerPrint; insert into ZFP_FingerPrint(PersonCode,FingerID,FingerData) values('000951',1,'AAAA'),('000951',2,'BBBB'),('000952',1,'CCCC')")
        Program.Form.thread_sendFinger(mach, "000951")
        Program.Until(Function() t.Fingers.Count = 2, "fingerprints sent")
        ' Fingers is keyed by person code and finger ID joined with a slash.
        Assert.Equal("BBBB", t.Fingers("000951/2"))
        ' Deletion is requested by the card ID C951 of the same person, not by the code.
        Program.Form.thread_DelFinger(mach, "C951")
        Program.Until(Function() t.Fingers.Count = 0, "fingerprints deleted")
        t.Disconnect()
    End Sub

    <Fact>
    Public Sub MachineUsersAreReadIntoAnEmptyPersonTable()
        ' With the table empty, both machine users must arrive as new rows.
        Program.Sql("delete from ZFP_Person")
        ' Two answers are queued for the same path and two calls follow, so rows for 000077 and
        ' 000078 are expected, giving a count of 2.
        t.Answer("/ISAPI/AccessControl/UserInfo/SetUp?format=json", "{""UserInfo"":{""employeeNo"":""000077"",""name"":""Dao""}}")
        t.Answer("/ISAPI/AccessControl/UserInfo/SetUp?format=json", "{""UserInfo"":{""employeeNo"":""000078"",""name"":""Fah""}}")
        Program.Form.thread_getUserMachineToDB(mach, "")
        Program.Form.thread_getUserMachineToDB(mach, "")
        Assert.Equal(2, CInt(Program.Sql("select count(*) from ZFP_Person")))
        Assert.Equal("Fah", Program.Sql("select FnameT from ZFP_Person where PersonCode='000078'"))
        t.Disconnect()
    End Sub

    <Fact>
    Public Sub TestButtonRecordsTheChosenDaysLogs()
        ' MachID is passed as an Integer to the ? placeholder.
        Program.Sql("delete from ZFP_TimeRecord where MachID=?", CInt(mach.MachID))
        ' The events fall on 6 and 7 May at 07:55; only the first matches the date picked below.
        t.AddEvent("951", New DateTime(2026, 5, 6, 7, 55, 0))
        t.AddEvent("952", New DateTime(2026, 5, 7, 7, 55, 0))
        Dim form = Program.Form
        ' PerformClick raises Click only when the button can be selected, so Button1 is shown for
        ' the click and hidden again, all inside Program.UI.
        Program.UI(Sub()
                       form.DateTimePicker1.Value = New DateTime(2026, 5, 6)
                       form.Button1.Visible = True
                       form.Button1.PerformClick()
                       form.Button1.Visible = False
                   End Sub)
        ' Exactly one record for this machine must appear; the 7 May event must not be stored.
        Program.Until(Function() CInt(Program.Sql("select count(*) from ZFP_TimeRecord where MachID=?", CInt(mach.MachID))) = 1, "the day's log")
        Assert.Equal("000951", Program.Sql("select PersonCode from ZFP_TimeRecord where MachID=?", CInt(mach.MachID)))
        t.Disconnect()
    End Sub
End Class
