''' <summary>
''' The window's own jobs: start, Start/Stop, the settings tab, frmConfig, the log list, closing.
''' </summary>
<Collection("Program")>
Public Class MainserverTests
    <Fact>
    Public Sub StartReadsSettingsAndBringsTheSchemaUpToDate()
        ' Program.Form starts the window once for the collection, or anew after a test has closed
        ' it.
        Dim form = Program.Form
        Assert.Contains("Start Web Server", Program.ListText())
        Assert.Equal("127.0.0.1", form.txtIP.Text)
        ' formatpersonCode comes from ZFP_ExportFormat row 4, which Program.Start writes as 000000
        ' before the window opens.
        Assert.Equal("000000", formatpersonCode)
        ' UpdateDatabase added the columns and the relog table to the schema of src/Schema.sql.
        Assert.NotNull(Program.Sql("select count(*) from ZFP_TmpRelog"))
        Assert.NotNull(Program.Sql("select UseSecound from ZFM_ConfigServer where ID=1"))
        ' Both the settings tab and pathPhoto reflect Path_server of the server row.
        Assert.Equal(Program.Sql("select Path_server from ZFM_ConfigServer where ID=1"), form.txt_Path_server.Text)
        Assert.Equal(form.txt_Path_server.Text, pathPhoto)
    End Sub

    <Fact>
    Public Sub StartStopTogglesTheWebServer()
        Dim form = Program.Form
        ' The window starts with the server on, so the first click stops it: the status reads Off
        ' line, the button offers Start again and connections to xPort are refused.
        Program.UI(Sub() form.BtnStart.PerformClick())
        Assert.Equal("Off line", form.txtstatus.Text)
        Assert.Equal("Start Web Server", form.BtnStart.Text)
        Assert.Throws(Of Net.Sockets.SocketException)(Sub() Call New Net.Sockets.TcpClient("127.0.0.1", CInt(xPort)).Close())
        ' Starting again takes time, so the wait ends only when the status reads On line.
        Program.UI(Sub() form.BtnStart.PerformClick())
        Program.Until(Function() form.txtstatus.Text = "On line")
        Assert.Equal("Stop Web Server", form.BtnStart.Text)
        Call New Net.Sockets.TcpClient("127.0.0.1", CInt(xPort)).Close()

        ' With an empty IP the click only shows a message, and the status stays On line. txtIP is
        ' restored before the assertion so that later tests keep the right address.
        Program.UI(Sub() form.txtIP.Text = "")
        Program.ClickAndCloseMessage(form.BtnStart)
        Program.UI(Sub() form.txtIP.Text = xIp)
        Assert.Equal("On line", form.txtstatus.Text)
    End Sub

    <Fact>
    Public Sub ListMenuAndTrayMenu()
        Dim form = Program.Form
        ' The first click turns writing to the list off and the second turns it on again, so only
        ' the line written while it is on appears.
        Program.UI(Sub() form.ShowListToolStripMenuItem.PerformClick())
        form.WriteText_To_Listbox("while disabled")
        Program.UI(Sub() form.ShowListToolStripMenuItem.PerformClick())
        form.WriteText_To_Listbox("while enabled")
        Assert.DoesNotContain("while disabled", Program.ListText())
        Assert.Contains("while enabled", Program.ListText())

        ' The tray icon carries ContextMenuStrip2, and its items hide and show the window.
        Assert.Same(form.ContextMenuStrip2, form.NotifyIcon1.ContextMenuStrip)
        Program.UI(Sub() form.HideToolStripMenuItem.PerformClick())
        Assert.False(form.Visible)
        Program.UI(Sub() form.ToolStripMenuItem3.PerformClick())
        Assert.True(form.Visible)
    End Sub

    <Fact>
    Public Sub SettingsTabSavesTheServerRow()
        Dim form = Program.Form
        Program.UI(Sub()
                       ' Button13 shows a message box after saving, hence ClickAndCloseMessage.
                       ' The row with ID 1 then holds the new web path and Ck_TigerDB, and
                       ' pathPhoto takes the new server path at once.
                       form.ckDB.Checked = True
                       form.txt_Path_server.Text = "/tmp/tiger-stubs/photo"
                       form.txt_Path_Web.Text = "http://127.0.0.1:8095/photo"
                   End Sub)
        Program.ClickAndCloseMessage(form.Button13)
        Assert.Equal("http://127.0.0.1:8095/photo", Program.Sql("select Path_Web from ZFM_ConfigServer where ID=1"))
        Assert.True(CBool(Program.Sql("select Ck_TigerDB from ZFM_ConfigServer where ID=1")))
        Assert.Equal("/tmp/tiger-stubs/photo", pathPhoto)
    End Sub

    <Fact>
    Public Sub FrmConfigSavesWhatTheNextStartReads()
        Dim form = Program.Form
        Program.UI(Sub() form.TabControl1.SelectedTab = form.TabPage2)
        ' BeginInvoke posts the click without waiting, so if the handler shows frmConfig modally,
        ' this thread is not held until it closes. The loop then looks for the window among the
        ' open forms on the UI thread.
        form.BeginInvoke(New Action(Sub() form.Button3.PerformClick()))
        Dim config As frmConfig = Nothing
        Program.Until(Function()
                          Program.UI(Sub() config = Application.OpenForms.OfType(Of frmConfig)().FirstOrDefault())
                          Return config IsNot Nothing
                      End Function, "frmConfig")
        Dim before = relogT1
        Program.UI(Sub()
                       ' txtSetting is indexed by setting name and shows the values read at start,
                       ' such as adoConn.
                       Assert.Equal(adoConn, config.txtSetting("adoConn").Text)
                       config.txtSetting("relogT1").Text = "02:30"
                       config.btnSave.PerformClick()
                   End Sub)
        ' Clearing relogT1 proves that the value comes back from the registry through LoadRegisty,
        ' not from memory. The registry entry is put back afterwards.
        relogT1 = ""
        LoadRegisty()
        Assert.Equal("02:30", relogT1)
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey(RegistryKey).SetValue("relogT1", before)
    End Sub

    <Fact>
    Public Sub ListSavesToErrorFilePast200Lines()
        Dim form = Program.Form
        Dim dir = Application.StartupPath & "/ErrorFile"
        Dim before = Directory.GetFiles(dir, "Error*.txt").Length
        For i = 1 To 202
            form.WriteError_To_Listbox("line " & i)
        Next
        Program.Until(Function() Directory.GetFiles(dir, "Error*.txt").Length > before, "saved list")
        Assert.Contains("line 150" & Environment.NewLine, File.ReadAllText(Directory.GetFiles(dir, "Error*.txt").OrderBy(AddressOf File.GetLastWriteTime).Last()))
        Assert.DoesNotContain("line 150" & vbLf, Program.ListText())
        ' Selecting a list line copies its text into TextBox1.
        Program.UI(Sub() form.ListBox1.SelectedIndex = form.ListBox1.Items.IndexOf("line 202"))
        Assert.Equal("line 202", form.TextBox1.Text)
    End Sub

    <Fact>
    Public Sub ClosingStopsTheListeners()
        Dim form = Program.Form
        ' After closing, both the web port and the EHome port refuse connections, and the next use
        ' of Program.Form starts a new window.
        Program.UI(Sub() form.Close())
        Assert.Throws(Of Net.Sockets.SocketException)(Sub() Call New Net.Sockets.TcpClient("127.0.0.1", CInt(xPort)).Close())
        Assert.Throws(Of Net.Sockets.SocketException)(Sub() Call New Net.Sockets.TcpClient("127.0.0.1", xPortEhome).Close())
    End Sub
End Class
