Imports Microsoft.Win32

''' <summary>
''' "SET Data Base SERVER": the database connections and server settings that LoadRegisty reads,
''' shown from the registry and saved back to it. The next LoadRegisty (the next start) uses them.
''' </summary>
Public Class frmConfig
    Inherits Form
    ''' <summary>
    ''' Each name is at once a registry value name, the label of a row and a key of txtSetting, and
    ''' both the constructor and btnSave walk this array, so a name added here is shown and saved
    ''' with no other change to the form.
    ''' </summary>
    Public Shared ReadOnly SettingNames() As String = {"adoConn", "sqlconBosch", "xIp", "xPort", "xPortEhome", "EhomeKey", "IP_Cloud", "relogT1", "relogT2", "ckReboot"}
    Public txtSetting As New Dictionary(Of String, TextBox)
    Public ckBosch As New CheckBox With {.Text = "ckDB_Bosch", .AutoSize = True}
    Public WithEvents btnSave As New Button With {.Text = "Save"}

    Public Sub New()
        Text = "SET Data Base SERVER"
        Size = New Size(620, 400)
        Dim panel As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .AutoScroll = True}
        ' CreateSubKey opens the key, or creates it on first use, so a missing key gives empty
        ' boxes rather than an error; the "" default with & "" turns each missing value into empty
        ' text.
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(RegistryKey)
            For Each settingName In SettingNames
                txtSetting(settingName) = New TextBox With {.Width = 450, .Text = key.GetValue(settingName, "") & ""}
                panel.Controls.Add(New Label With {.Text = settingName, .AutoSize = True})
                panel.Controls.Add(txtSetting(settingName))
            Next
            ' The box was saved as Boolean.ToString text, so only the exact text "True" checks it.
            ckBosch.Checked = (key.GetValue("ckDB_Bosch", "") & "") = "True"
        End Using
        panel.Controls.Add(ckBosch)
        panel.Controls.Add(btnSave)
        Controls.Add(panel)
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSave.Click
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(RegistryKey)
            For Each settingName In SettingNames
                key.SetValue(settingName, txtSetting(settingName).Text)
            Next
            key.SetValue("ckDB_Bosch", ckBosch.Checked.ToString())
        End Using
        ' The Using block has closed the key by now, so the values just saved are in the registry
        ' when LoadRegisty reads them.
        LoadRegisty()
        Close()
    End Sub
End Class
