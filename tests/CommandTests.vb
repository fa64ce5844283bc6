''' <summary>
''' The command queue (ZFP_CommanManchine) and the scheduled relog.
''' </summary>
<Collection("Program")>
Public Class CommandTests
    ''' <summary>
    ''' Queues a relog command for the machine with the given content, in the "relog=from,to" form
    ''' the tests use.
    ''' </summary>
    Shared Sub Queue(ByVal m As C_MachineEHome, ByVal content As String)
        Program.Sql("insert into ZFP_CommanManchine(MachID,CmdContent,CmdName) values(?,?,'relog')", CInt(m.MachID), content)
    End Sub

    Shared Function Count(ByVal sql As String, ParamArray values() As Object) As Integer
        Return CInt(Program.Sql(sql, values))
    End Function

    <Fact>
    Public Sub RelogRecordsTheWindowsEventsOnceInThePersonCodeFormat()
        Dim t = Program.Terminal("EH-RELOG", "SNRELOG01")
        Dim m = C_MachineEHome.Mem2("EH-RELOG")
        Program.Sql("delete from ZFP_TimeRecord where MachID=?", CInt(m.MachID))
        Dim day As New DateTime(2026, 3, 2, 8, 0, 0)
        ' Thirty-three persons each log once within the minute 08:00, at seconds 1 to 33. Person
        ' 12 then logs again at 08:00:50, and person 5 logs at 13:00:07, outside the morning
        ' window.
        For i = 1 To 33
            t.AddEvent(i.ToString(), day.AddSeconds(i))
        Next
        t.AddEvent("12", day.AddSeconds(50))
        t.AddEvent("5", day.AddHours(5).AddSeconds(7))
        Queue(m, "relog=2026-03-02 00:00:00,2026-03-02 11:59:59")
        Program.Form.LoadComman(m)
        ' Without UseSecound the seconds are dropped, so person 12's two events both fall on
        ' 08:00:00 and count once. The PersonCode is padded to the 000000 format that
        ' Program.Start writes, giving 000012. A relog that succeeds removes its command row.
        Assert.Equal(33, Count("select count(*) from ZFP_TimeRecord where MachID=?", CInt(m.MachID)))
        Assert.Equal(1, Count("select count(*) from ZFP_TimeRecord where MachID=? and PersonCode='000012' and TimeRecord='2026-03-02 08:00:00'", CInt(m.MachID)))
        Assert.Equal(0, Count("select count(*) from ZFP_CommanManchine where MachID=?", CInt(m.MachID)))

        ' UseSecound is global, so it is switched back before the assertion and the remaining
        ' tests see the default. With it on, the afternoon window keeps person 5's seconds,
        ' 13:00:07.
        UseSecound = "True"
        Queue(m, "relog=2026-03-02 12:00:00,2026-03-02 23:59:59")
        Program.Form.LoadComman(m)
        UseSecound = "False"
        Assert.Equal(1, Count("select count(*) from ZFP_TimeRecord where MachID=? and PersonCode='000005' and TimeRecord='2026-03-02 13:00:07'", CInt(m.MachID)))
        t.Disconnect()
    End Sub

    <Fact>
    Public Sub FailedCommandStaysCountedAndIsReported()
        Dim t = Program.Terminal("EH-GONE", "SNGONE001")
        Dim m = C_MachineEHome.Mem2("EH-GONE")
        Program.Sql("delete from ZFP_TmpRelog")
        ' The first content has one date and no comma, so it fails each time. The second is a
        ' valid morning window.
        Queue(m, "relog=2026-03-03 12:00:00")
        Queue(m, "relog=2026-03-03 00:00:00,2026-03-03 11:59:59")
        t.AddEvent("7", New DateTime(2026, 3, 3, 9, 0, 0))
        Dim check As New C_LoadComman(Program.Form) With {.MachID = m.MachID, .ehomename = "EH-GONE"}
        ' In each of the three rounds the error check must not report yet. Over all three, event 7
        ' is recorded once, the valid command is removed, and the failing command's no_ in
        ' ZFP_TmpRelog reaches 3.
        For i = 1 To 3
            check.ChkcommandError()
            Assert.DoesNotContain("EH-GONE--> Command Error", Program.ListText())
            Program.Form.LoadComman(m)
        Next
        Assert.Equal(1, Count("select count(*) from ZFP_TimeRecord where MachID=?", CInt(m.MachID)))
        Assert.Equal(1, Count("select count(*) from ZFP_CommanManchine where MachID=?", CInt(m.MachID)))
        Assert.Equal(3, Count("select t.no_ from ZFP_TmpRelog t inner join ZFP_CommanManchine c on c.Cmd_ID=t.Cmd_ID where c.MachID=?", CInt(m.MachID)))
        ' The report carries the content, the exception message and the failure count.
        check.ChkcommandError()
        Assert.Contains("EH-GONE--> Command Error : relog=2026-03-03 12:00:00 | Index was outside the bounds of the array. | 3", Program.ListText())

        ' Once the machine has left Mem2, LoadComman still counts the command, now as Off line,
        ' which brings the count to 4.
        t.Disconnect()
        Program.Until(Function() Not C_MachineEHome.Mem2.ContainsKey("EH-GONE"), "off line")
        Program.Form.LoadComman(m)
        check.ChkcommandError()
        Assert.Contains("EH-GONE--> Command Error : relog=2026-03-03 12:00:00 | Off line | 4", Program.ListText())
    End Sub

    <Fact>
    Public Sub LoadCommandLeavesUnregisteredMachinesAlone()
        Dim t = Program.Terminal("EH-UNREG", "SNUNREG01")
        Dim m = C_MachineEHome.Mem2("EH-UNREG")
        Queue(m, "relog=2026-03-04,2026-03-05")
        ' A terminal that has just connected is not registered, so LoadCommand leaves its command
        ' queued. The row is then deleted because Queue adds to a table that all tests share.
        Program.Form.LoadCommand()
        Assert.Equal(1, Count("select count(*) from ZFP_CommanManchine where MachID=?", CInt(m.MachID)))
        Program.Sql("delete from ZFP_CommanManchine where MachID=?", CInt(m.MachID))
        t.Disconnect()
    End Sub

    <Fact>
    Public Sub RelogTimeQueuesTwoWindowsADayForYesterdayAndToday()
        ' The machine row is inserted directly, not by a terminal connecting.
        Program.Sql("insert into ZFM_Machine(MachName,SN,IPAddress) values('relog','SNRELOGT1','relog')")
        Dim id = CInt(Program.Sql("select MachID from ZFM_Machine where SN='SNRELOGT1'"))
        Dim before = relogT1
        ' Setting relogT1 to the current minute in HH:mm makes chkRelog queue now, and relogT1 is
        ' restored right after. The expected result is four windows, the morning and afternoon
        ' halves of yesterday and today, each queued once.
        relogT1 = Now.ToString("HH:mm", Globalization.CultureInfo.InvariantCulture)
        Program.Form.chkRelog()
        relogT1 = before
        Dim y = Today.AddDays(-1).ToString("yyyy-MM-dd"), d = Today.ToString("yyyy-MM-dd")
        For Each content In {y & " 00:00:00," & y & " 11:59:59", y & " 12:00:00," & y & " 23:59:59", d & " 00:00:00," & d & " 11:59:59", d & " 12:00:00," & d & " 23:59:59"}
            Assert.Equal(1, Count("select count(*) from ZFP_CommanManchine where MachID=? and CmdName='relog' and CmdContent=?", id, "relog=" & content))
        Next
        ' RelogAuto adds one more command whose content spans yesterday to today, giving 5 rows.
        ' Every command row is cleared at the end.
        Program.Form.RelogAuto()
        Assert.Equal(5, Count("select count(*) from ZFP_CommanManchine where MachID=?", id))
        Assert.Equal(1, Count("select count(*) from ZFP_CommanManchine where MachID=? and CmdContent=?", id, "relog=" & y & "," & d))
        Program.Sql("delete from ZFP_CommanManchine")
    End Sub
End Class
