''' <summary>
''' The EHome service with terminal stand-ins: registration, reboot, upkeep, count, Get mem and the
''' developer's send-users button.
''' </summary>
<Collection("Program")>
Public Class EhomeTests
    ''' <summary>
    ''' Expected in the list after a newly connected terminal's DeviceID. It is compared as it
    ''' stands.
    ''' </summary>
    Const PleaseRegister As String = "กรุณาลงทะเบียนเครื่องสแกน"

    ''' <summary>
    ''' Counts ZFM_Machine rows for a serial, so a reconnect that duplicated the row would show up
    ''' as 2.
    ''' </summary>
    Shared Function Rows(ByVal serial As String) As Integer
        Return CInt(Program.Sql("select count(*) from ZFM_Machine where SN=?", serial))
    End Function

    <Fact>
    Public Sub NewTerminalIsAddedUnregisteredThenFoundThenCorrected()
        ' First connection of an unknown serial: one row is added with MachName set to the
        ' DeviceID and Last_Time filled, and its entry in Mem2 is not validated.
        Dim t = Program.Terminal("EH-NEW1", "SNNEW0001")
        Assert.Equal(1, Rows("SNNEW0001"))
        Assert.Equal("EH-NEW1", Program.Sql("select MachName from ZFM_Machine where SN='SNNEW0001'"))
        Assert.NotNull(Program.Sql("select Last_Time from ZFM_Machine where SN='SNNEW0001'"))
        Assert.Contains("EH-NEW1--> " & PleaseRegister, Program.ListText())
        Assert.False(C_MachineEHome.Mem2("EH-NEW1").IsValidate)
        t.Disconnect()
        ' Mem2 must drop the entry before the next connection, or Program.Terminal would still see
        ' the old one.
        Program.Until(Function() Not C_MachineEHome.Mem2.ContainsKey("EH-NEW1"), "off line")

        ' The same DeviceID and serial connecting again must reuse the row.
        t = Program.Terminal("EH-NEW1", "SNNEW0001")
        Assert.Equal(1, Rows("SNNEW0001"))
        t.Disconnect()
        Program.Until(Function() Not C_MachineEHome.Mem2.ContainsKey("EH-NEW1"), "off line")

        ' The same serial under a new DeviceID: the row's IPAddress takes the new DeviceID and no
        ' row is added.
        t = Program.Terminal("EH-NEW2", "SNNEW0001")
        Assert.Equal("EH-NEW2", Program.Sql("select IPAddress from ZFM_Machine where SN='SNNEW0001'"))
        Assert.Equal(1, Rows("SNNEW0001"))

        ' It registers again before its first connection is seen to drop: the new one is kept.
        Dim first = C_MachineEHome.Mem2("EH-NEW2").m_iUserID, again As New Stubs.TerminalDevice("EH-NEW2", "SNNEW0001")
        again.Connect("127.0.0.1", xPortEhome)
        ' A changed m_iUserID shows that the second login replaced the first in Mem2.
        Program.Until(Function() C_MachineEHome.Mem2("EH-NEW2").m_iUserID <> first, "new login ID")
        t.Disconnect()
        ' The pause lets the drop of the first connection be handled. The reboot must still reach
        ' the second device, as its Log shows.
        Thread.Sleep(1000)
        Assert.True(Program.Form.Ehome.CkConnec.Reboot(C_MachineEHome.Mem2("EH-NEW2"), Program.Form))
        Assert.Contains(again.Log, Function(l) l.StartsWith("/ISAPI/System/reboot"))
        again.Disconnect()
    End Sub

    <Fact>
    Public Sub StaleEntryIsReplacedAndFailedRegistrationIsRefused()
        ' An entry built directly, with only its DeviceID set, sits in Mem2 before the device
        ' connects. The wait passes only once registration has replaced it with a logged-in entry
        ' whose m_iUserID is 0 or more.
        C_MachineEHome.Mem2("EH-STALE") = New C_MachineEHome(Program.Form) With {.DeviceID_ = "EH-STALE"}
        Dim t = Program.Terminal("EH-STALE", "SNSTALE01")
        Program.Until(Function() C_MachineEHome.Mem2("EH-STALE").m_iUserID >= 0, "replaced")
        t.Disconnect()

        Dim conn = adoConn
        ' Pointing adoConn at port 1 makes the database calls of registration fail, so the device
        ' must not be in Mem2 after 3 s and no row may exist for its serial. The Finally restores
        ' the connection for the tests that follow.
        adoConn = "Driver={MariaDB Unicode};Server=127.0.0.1;Port=1;Database=tiger;User=root"
        Try
            Dim refused As New Stubs.TerminalDevice("EH-FAIL", "SNFAIL001")
            refused.Connect("127.0.0.1", xPortEhome)
            Thread.Sleep(3000)
            Assert.False(C_MachineEHome.Mem2.ContainsKey("EH-FAIL"))
        Finally
            adoConn = conn
        End Try
        Assert.Equal(0, Rows("SNFAIL001"))

        ' A DeviceID longer than the IPAddress column: neither the new row nor the correction of a
        ' known one can be written.
        Dim longID = "EH-" & New String("L"c, 50)
        ' The ID is 53 characters: "EH-" plus 50. refusals counts the expected "Connect Fail"
        ' lines so far, so each wait needs one new line: first for adding a row, then for
        ' correcting the known SNSTALE01 row, which keeps IPAddress EH-STALE.
        Dim refusals = 0
        For Each serial In {"SNLONG001", "SNSTALE01"}
            refusals += 1
            ' The device object is not kept; only the list and the tables are checked.
            Call New Stubs.TerminalDevice(longID, serial).Connect("127.0.0.1", xPortEhome)
            Program.Until(Function() Program.ListText().Split(CChar(vbLf)).Count(Function(l) l.StartsWith(longID & "--> Connect Fail")) = refusals, "refused " & serial)
        Next
        Assert.Equal(0, Rows("SNLONG001"))
        Assert.Equal("EH-STALE", Program.Sql("select IPAddress from ZFM_Machine where SN='SNSTALE01'"))
        Assert.False(C_MachineEHome.Mem2.ContainsKey(longID))
    End Sub

    <Fact>
    Public Sub RebootAtTheRebootMinute()
        Dim t = Program.Terminal("EH-BOOT", "SNBOOT001")
        ' Using the current minute makes the tick send a reboot. ckReboot is cleared before the
        ' assertions so that later ticks do not reboot.
        ckReboot = Now.ToString("HH:mm")
        Program.Tick("timer_evnet")
        ckReboot = ""
        Assert.Contains(t.Log, Function(l) l.StartsWith("/ISAPI/System/reboot"))
        Assert.Contains("EH-BOOT--> Reboot OK", Program.ListText())
        ' The next tick comes one second into the next minute, so no HH:mm minute is skipped.
        Dim interval = CType(GetType(Mainserver).GetField("ts_Evenlog", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Program.Form), Timers.Timer).Interval
        ' For a tick at 10:15:42.300, the interval would be about 18700 ms, landing at 10:16:01.
        ' The check allows up to 61000 ms and a landing second of 0 or 1.
        Assert.True(interval <= 61000 AndAlso Now.AddMilliseconds(interval).Second < 2, "next tick in " & interval & " ms")
        t.Disconnect()
    End Sub

    <Fact>
    Public Sub UpkeepCleansFilesRebootsSilentMachinesAndSetsTheTime()
        ' HTTP listens on 8181, the address given as IPAddress2 to the silent machine row, whose
        ' Last_Time in 2020 marks it as silent. Both its reboot and this device's time request
        ' therefore land in this device's Log.
        Dim t = Program.Terminal("EH-KEEP", "SNKEEP001", 8181)
        Program.Sql("insert into ZFM_Machine(MachName,SN,IPAddress,IPAddress2,UserName,PWD,Last_Time) values('silent','SNSILENT1','silent','127.0.0.1:8181','admin','pw','2020-01-01')")
        Dim old = Application.StartupPath & "/tmpStorage/old.tmp", fresh = Application.StartupPath & "/tmpStorage/fresh.tmp"
        Dim oldError = Application.StartupPath & "/ErrorFile/old.txt", oldPic = FilePath_Face & "/Temperature/VisibleLightPic/oldpic"
        For Each f In {old, fresh, oldError, oldPic}
            File.WriteAllText(f, "x")
        Next
        ' The ages are set against the upkeep's cut-offs: the 13-hour-old tmp file, the
        ' two-month-old error file and the 3-hour-old picture must be deleted, while the
        ' just-written fresh.tmp stays.
        File.SetLastWriteTime(old, Now.AddHours(-13))
        File.SetLastWriteTime(oldError, Now.AddMonths(-2))
        File.SetLastWriteTime(oldPic, Now.AddHours(-3))
        Program.Tick("Ehome_evnet")
        Assert.False(File.Exists(old) Or File.Exists(oldError) Or File.Exists(oldPic))
        Assert.True(File.Exists(fresh))
        ' This reboot is logged as "/ISAPI/System/Reboot " with a capital R and a trailing space,
        ' unlike the path the reboot-minute test looks for.
        Assert.Contains(t.Log, Function(l) l.StartsWith("/ISAPI/System/Reboot "))
        Assert.Contains(t.Log, Function(l) l.StartsWith("/ISAPI/System/time"))
        Assert.Contains("EH-KEEP--> Info : {", Program.ListText())
        t.StopHttp()
        t.Disconnect()
    End Sub

    <Fact>
    Public Sub CountShowsTheTerminalsEventSearch()
        ' This device is not connected over EHome: Button6 on TabPage2 only queries the HTTP
        ' address typed in txtIPTest.
        Dim t As New Stubs.TerminalDevice("EH-COUNT", "SNCOUNT01")
        t.ListenHttp(8182)
        t.AddEvent("7", New DateTime(2022, 8, 26, 7, 0, 0))
        Dim form = Program.Form
        Program.UI(Sub()
                       form.TabControl1.SelectedTab = form.TabPage2
                       form.txtIPTest.Text = "127.0.0.1:8182"
                       form.Button6.PerformClick()
                   End Sub)
        ' One event was added, so the search's totalMatches is 1.
        Assert.Contains("""totalMatches"": 1", form.txtjson.Text)
        t.StopHttp()
        Program.UI(Sub()
                       ' Port 1 has no listener. The box must then hold some text that is not an
                       ' event search result.
                       form.txtIPTest.Text = "127.0.0.1:1"
                       form.Button6.PerformClick()
                   End Sub)
        Assert.DoesNotContain("AcsEvent", form.txtjson.Text)
        Assert.NotEqual("", form.txtjson.Text)
    End Sub

    <Fact>
    Public Sub DeveloperButtonsListTerminalsAndSendTestUsers()
        Dim t = Program.Terminal("341AMF", "SN341AMF1")
        Dim form = Program.Form
        Program.UI(Sub()
                       ' The two buttons are hidden in normal use, and PerformClick does nothing
                       ' on a hidden button.
                       form.btnGetmem.Visible = True
                       form.btnSendUser.Visible = True
                       form.btnGetmem.PerformClick()
                       form.btnSendUser.PerformClick()
                   End Sub)
        ' Get mem lists the connected terminal with its registration state, here False. The text
        ' is compared as it stands.
        Assert.Contains("Ehome : 341AMF ลงทะเบียน : False", Program.ListText())
        ' Sending runs in the background: the device must receive 100 users, and the list must
        ' then report 100 results.
        Program.Until(Function() t.Users.Count = 100, "100 users")
        Program.Until(Function() Program.ListText().Contains("341AMF--> เริ่มส่งรหัสพนักงาน : 100 สำเร็จ"), "100 results")
        t.Disconnect()
    End Sub
End Class
