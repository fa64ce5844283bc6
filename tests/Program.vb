Imports System.Data.Odbc

''' <summary>
''' The program as its start makes it: the main window shown on a UI thread of its own, against the
''' stand-ins that stubs/start.sh runs and the settings it writes. Closed windows are started anew.
''' </summary>
<CollectionDefinition("Program")>
Public Class Program
    Implements ICollectionFixture(Of Program), IDisposable
    Shared current As Mainserver

    Public Sub Dispose() Implements IDisposable.Dispose
        If current IsNot Nothing AndAlso Not current.IsDisposed Then current.Invoke(New Action(AddressOf current.Close))
    End Sub

    Public Shared ReadOnly Property Form As Mainserver
        Get
            SyncLock GetType(Program)
                If current Is Nothing OrElse current.IsDisposed Then current = Start()
                Return current
            End SyncLock
        End Get
    End Property

    Shared Function Start() As Mainserver
        LoadRegisty()
        Sql("delete from ZFP_ExportFormat; insert into ZFP_ExportFormat(ExportID,FormatText) values(4,'000000')")
        Dim form As Mainserver = Nothing
        Dim loaded As New ManualResetEvent(False)
        Dim t As New Thread(Sub()
                                form = New Mainserver()
                                Dim handle = form.Handle
                                AddHandler form.Shown, Sub() loaded.Set()
                                Application.Run(form)
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.IsBackground = True
        t.Start()
        Assert.True(loaded.WaitOne(60000), "the main window did not open")
        Until(Function() form.txtstatus.Text = "On line")
        Return form
    End Function

    ''' <summary>
    ''' Runs on the window's UI thread, as a click does.
    ''' </summary>
    Public Shared Sub UI(ByVal action As Action)
        Form.Invoke(action)
    End Sub

    ''' <summary>
    ''' Waits up to 20 s for a condition.
    ''' </summary>
    Public Shared Sub Until(ByVal condition As Func(Of Boolean), Optional ByVal what As String = "")
        For i = 1 To 200
            If condition() Then Return
            Thread.Sleep(100)
        Next
        Assert.True(False, "timed out: " & what)
    End Sub

    Public Shared Function ListText() As String
        Dim text = ""
        UI(Sub() text = String.Join(vbLf, Form.ListBox1.Items.Cast(Of Object)()))
        Return text
    End Function

    ''' <summary>
    ''' A terminal stand-in registered over EHome; its HTTP side listens when httpPort is given.
    ''' </summary>
    Public Shared Function Terminal(ByVal DeviceID As String, ByVal serial As String, Optional ByVal httpPort As Integer = 0) As Stubs.TerminalDevice
        Dim f = Form
        Until(Function() Not C_MachineEHome.Mem2.ContainsKey(DeviceID) OrElse C_MachineEHome.Mem2(DeviceID).m_iUserID < 0, "the last " & DeviceID & " off line")
        Dim t As New Stubs.TerminalDevice(DeviceID, serial)
        t.Connect("127.0.0.1", xPortEhome)
        Until(Function() C_MachineEHome.Mem2.ContainsKey(DeviceID) AndAlso C_MachineEHome.Mem2(DeviceID).m_iUserID >= 0, "registration of " & DeviceID)
        If httpPort > 0 Then t.ListenHttp(httpPort)
        Return t
    End Function

    ''' <summary>
    ''' Calls one of the window's private handlers (timer ticks), as its timer does.
    ''' </summary>
    Public Shared Sub Tick(ByVal handler As String)
        GetType(Mainserver).GetMethod(handler, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Form, {Nothing, EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Runs SQL on the program's database (through the SQL Server stand-in); returns the first value.
    ''' </summary>
    Public Shared Function Sql(ByVal text As String, ParamArray values() As Object) As Object
        If adoConn = "" Then LoadRegisty()
        Using c As New OdbcConnection(adoConn), cmd As New OdbcCommand(text, c)
            c.Open()
            For Each v In values
                cmd.Parameters.AddWithValue("@p", v)
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Clicks a button whose handler shows a message box, and closes that box.
    ''' </summary>
    Public Shared Sub ClickAndCloseMessage(ByVal button As Button)
        Dim page = TryCast(button.Parent.Parent, TabPage)
        If page IsNot Nothing Then UI(Sub() Form.TabControl1.SelectedTab = page)
        Form.BeginInvoke(New Action(Sub() button.PerformClick()))
        Dim box As Form = Nothing
        Until(Function()
                  UI(Sub() box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name.Contains("MessageBox")))
                  Return box IsNot Nothing
              End Function, "message box")
        UI(Sub() box.Close())
    End Sub
End Class
