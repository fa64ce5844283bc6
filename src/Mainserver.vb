' Runs the form that hosts a device server. At load it upgrades the database schema, copies
' settings from ZFM_ConfigServer into shared globals, starts a TCP listener on the configured
' address and port, and starts the device service in C_ServiceHK. The listener thread queues each
' accepted socket to a pool thread, which reads one request into a byte array and hands it to
' Client_Tcp.Analysis. Three System.Timers timers drive background work: a per-minute tick for
' relog commands and device reboots, a five-minute tick for a process watchdog, file cleanup,
' offline reboots and clock sync, and a 30-second tick that loads queued device commands. Device
' work and control updates are marshalled onto the UI thread with Me.Invoke, and log lines go to
' ListBox1, which spills to a file under ErrorFile once it passes 200 entries.
Imports System.Net.Sockets
Imports System.Net
Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json
Imports System.Text
Imports System.Globalization
Imports System.Runtime.InteropServices

''' <summary>
''' The listener thread, pool threads and timer threads all reach tcp, listening, Ehome and the list
''' box through this one instance, as well as the UI thread does.
''' </summary>
Public Class Mainserver
    Dim ckonLoad As Boolean = False
    Dim ckicon As Integer = 1
    Private Sub Mainserver_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        If ckonLoad = False Then
            ckonLoad = True
        Else
        End If
    End Sub
    ''' <summary>
    ''' Both steps share one Try, so an error in the first skips the rest. A listener that was never
    ''' created (no IP/port at start) is skipped.
    ''' </summary>
    Private Sub Mainserver_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            If tcp IsNot Nothing Then tcp.Stop()
            Ehome.EHome_Closing()
            Ehome = Nothing
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Replaces the DataCheckTcp created at field initialisation with a fresh table. Anything that
    ''' adds rows must use the three columns TCP, Time and txtSendReceive, in that order and with
    ''' those types.
    ''' </summary>
    Public Sub Add_Table()
        DataCheckTcp = New DataTable()
        DataCheckTcp.Columns.Add("TCP", GetType(String))
        DataCheckTcp.Columns.Add("Time", GetType(DateTime))
        DataCheckTcp.Columns.Add("txtSendReceive", GetType(String))
    End Sub
    ''' <summary>
    ''' listening is set True by ListenClient just before its accept loop, and Btstart reads it to
    ''' choose between stopping and starting. tcp is created on the listener thread, so it stays
    ''' Nothing until that thread has run.
    ''' </summary>
    Dim listening As Boolean = False, tcp As TcpListener
    Public DataCheckTcp As New Data.DataTable
    ''' <summary>
    ''' This flag gates only WriteText_To_Listbox, while WriteError_To_Listbox writes whatever its
    ''' value. Form1_Load turns it on and the Show List menu item toggles it.
    ''' </summary>
    Public ckDisplayData As Boolean = False
    ''' <summary>
    ''' Both list writers test Count &gt; MaxShowList before adding, so the list holds at most 201
    ''' lines. Adding the 202nd first saves all 201 to a file, then clears the list, leaving the new
    ''' line as the only entry.
    ''' </summary>
    Const MaxShowList = 200
    Dim listenThread As System.Threading.Thread
    Dim Tcp_SocketTread As Thread
    Dim CurrentDateLineVb6 As DateTime
    ''' <summary>
    ''' Fixed culture passed to date formatting, so relog times and file names come out in en-US
    ''' form on timer and pool threads too. The culture that Form1_Load sets applies only to the UI
    ''' thread.
    ''' </summary>
    Public CIEn As New CultureInfo("en-US")
    ''' <summary>
    ''' Holds the timestamp part of the most recent file name built by SaveTextFile. The Save File
    ''' menu item rebuilds the full path from it to open that file.
    ''' </summary>
    Public ErrorFile As String = ""
    ''' <summary>
    ''' Starts as a 1024-byte buffer, but SendTestUsers replaces it with the encoded URL bytes, so
    ''' after that its length equals the URL's length.
    ''' </summary>
    Private m_szUrl(1023) As Byte
    Private strTemp As String
    Private m_strInputXml As String
    ''' <summary>
    ''' Unmanaged block holding the marshalled parameter structure for the current SendTestUsers
    ''' call. It is allocated and freed inside each call.
    ''' </summary>
    Private ptrCfg As IntPtr = IntPtr.Zero
    Private MyTread As Thread

    ''' <summary>
    ''' Applies each schema addition in its own Try. A statement that fails, for example because the
    ''' column already exists from an earlier start, does not stop the others, so the method runs on
    ''' every load without stopping at the first column that is already present.
    ''' </summary>
    Public Sub UpdateDatabase()
        ' Uses the shared cExecute and cmdsqlStr rather than locals, so nothing else may use them
        ' until the Close at the end of this method.
        cExecute = New connExecute(0)
        cExecute.cmdConnection()
        Try
            cmdsqlStr = "alter table ZFM_ConfigServer add [Path_WebBioPhoto] nvarchar(1000) NULL"
            cExecute.sqlStr = cmdsqlStr
            cExecute.cmdTxt()
            cExecute.ExecuteNonQuery()
        Catch ex As Exception

        End Try
        ' The update that sets chkCard and chkFinger to 0 runs only if the ALTER succeeded.
        ' Existing rows are therefore zeroed on the first run only, and later runs skip both
        ' statements.
        Try
            cmdsqlStr = "Alter table ZFM_Machine add chkCard bit, chkFinger bit"
            cExecute.sqlStr = cmdsqlStr
            cExecute.cmdTxt()
            cExecute.ExecuteNonQuery()

            cmdsqlStr = "update ZFM_Machine set chkCard=0 , chkFinger=0"
            cExecute.sqlStr = cmdsqlStr
            cExecute.cmdTxt()
            cExecute.ExecuteNonQuery()
        Catch ex As Exception

        End Try
        ' CODEDATA is added to ZFP_Person only when ckDB_Bosch is set; SyncData and SyncData2
        ' write that column.
        If ckDB_Bosch = True Then
            Try
                cmdsqlStr = "alter table ZFP_Person add [CODEDATA] nvarchar(250) NULL"
                cExecute.sqlStr = cmdsqlStr
                cExecute.cmdTxt()
                cExecute.ExecuteNonQuery()
            Catch ex As Exception

            End Try
        End If
        Try
            cmdsqlStr = "alter table ZFM_Machine add [IPAddress2] nvarchar(20) NULL"
            cExecute.sqlStr = cmdsqlStr
            cExecute.cmdTxt()
            cExecute.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Try
            cmdsqlStr = "alter table ZFP_CommanManchine add [Remark_] nvarchar(250) NULL"
            cExecute.sqlStr = cmdsqlStr
            cExecute.cmdTxt()
            cExecute.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Try
            ' A NOT NULL column with a default fills existing rows with 0 as it is added. The
            ' update after it runs only when the ALTER succeeds.
            cExecute.sqlStr = "Alter TABLE [ZFM_TimeZone] add chkUseHolidayType2 BIT NOT NULL DEFAULT 0"
            cExecute.cmdTxt()
            cExecute.ExecuteNonQuery()

            cExecute.sqlStr = "update ZFM_TimeZone set chkUseHolidayType2=0"
            cExecute.cmdTxt()
            cExecute.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Try
            ' Five columns are added in one statement, so if any one of them already exists the
            ' whole statement fails, none are added, and the update is skipped. getIPfromDB reads
            ' these columns inside Try blocks that fall back to False.
            cExecute.sqlStr = "alter table ZFM_ConfigServer add chkLinePerson bit,chkLineCmb bit,chkLineMach bit,chkUnRegisPerson bit,Ck_LineNotifyImage bit "
            cExecute.cmdTxt()
            cExecute.ExecuteNonQuery()

            cExecute.sqlStr = "update ZFM_ConfigServer set chkLinePerson=0,chkLineCmb=0,chkLineMach=0,chkUnRegisPerson=0,Ck_LineNotifyImage=0 "
            cExecute.cmdTxt()
            cExecute.ExecuteNonQuery()


        Catch ex As Exception
        End Try
        Try
            ' ZFM_Cmb1 and ZFP_Person get their UID columns in separate Try blocks, so a column
            ' that exists in one table does not keep the other from being added.
            cExecute.sqlStr = "alter table ZFM_Cmb1 add UID nvarchar(200) NULL"

            cExecute.cmdTxt()
            cExecute.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Try
            cExecute.sqlStr = "alter table ZFP_Person add UID nvarchar(200) NULL"

            cExecute.cmdTxt()
            cExecute.ExecuteNonQuery()
        Catch ex As Exception
        End Try

        Try
            ' getIPfromDB reads UseSecound through & "", so a null value there becomes an empty
            ' string rather than "False".
            cExecute.sqlStr = "alter table ZFM_ConfigServer add UseSecound bit"

            cExecute.cmdTxt()
            cExecute.ExecuteNonQuery()
            cExecute.sqlStr = "update ZFM_ConfigServer set UseSecound=0"
            cExecute.cmdTxt()
            cExecute.ExecuteNonQuery()
        Catch ex As Exception
        End Try

        Try
            ' Creates ZFP_TmpRelog, keyed on Cmd_ID, with CreateDate defaulting to the server
            ' time. Once the table exists, the error on later runs is swallowed like the others.
            cExecute.sqlStr = "CREATE TABLE [ZFP_TmpRelog]([Cmd_ID] [numeric](18, 0) NOT NULL,[no_] [smallint] NULL,[CreateDate] [datetime] NULL,CONSTRAINT [PK_ZFP_TmpRelog] PRIMARY KEY CLUSTERED ([Cmd_ID] ASC ) ON [PRIMARY] ) ON [PRIMARY] ALTER TABLE [ZFP_TmpRelog] ADD  CONSTRAINT [DF_ZFP_TmpRelog_CreateDate]  DEFAULT (getdate()) FOR [CreateDate]"

            cExecute.cmdTxt()
            cExecute.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        ' Closes the shared command. RelogAuto and SyncData make a new one before they use it
        ' again.
        cExecute.Close()

    End Sub

    ''' <summary>
    ''' The order matters: the schema upgrade comes before any read of the new columns, the settings
    ''' fill txtIP and txtPort before Btstart reads them, and getIPfromDB sets FilePath_Facehttp
    ''' before server_hk passes it on.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'set format
        Dim cultureInfo As New CultureInfo("en-US")
        ' Only the UI thread gets this culture. Timer and pool threads keep their own, which is
        ' why CIEn is passed explicitly elsewhere.
        Threading.Thread.CurrentThread.CurrentCulture = cultureInfo

        DateTimePicker1.Value = Now
        EventLog.WriteEntry("Hikvision Load", "Load")
        StartHour = Now.AddHours(5)
        Add_Table()

        LoadRegisty()

        ' Runs before LoadConfigServer and getIPfromDB, which read Path_WebBioPhoto, UseSecound
        ' and the notify flags added here.
        Call UpdateDatabase()
        Call LoadConfigServer()

        ' xIp and xPort must hold values by this point, because Btstart reads the text boxes, not
        ' the globals.
        txtIP.Text = xIp
        txtPort.Text = xPort
        pathPhoto = ""
        ' pathPhoto follows the path text box as LoadConfigServer filled it; Button13 repeats this
        ' after saving.
        If Not txt_Path_server.Text Is Nothing Then
            pathPhoto = txt_Path_server.Text
        End If

        ckDisplayData = True
        ShowListToolStripMenuItem.Text = "Disable List"
        ckonLoad = False
        Application.EnableVisualStyles()
        ckicon = 2
        CurrentDateLineVb6 = Now
        ' The handlers are attached before Btstart starts the timers. The per-minute timer's first
        ' tick comes 65 s after the start.
        AddHandler ts_Evenlog.Elapsed, AddressOf timer_evnet
        AddHandler Ehome_Evenlog.Elapsed, AddressOf Ehome_evnet
        ' With an empty IP or port, Btstart shows a warning and starts neither the listener nor
        ' any timer, so none of the timed work runs until the Start button is pressed.
        Call Btstart()
        Call leadformat()
        ' Called for its side effects: it loads the shared settings and creates the temperature
        ' photo folders under FilePath_Face.
        dtZFM_Machine = getIPfromDB()
        Timeclr_CG = New DateTime(2019, 12, 27, 9, 0, 0)
        DateReloadForm = Now.AddHours(2)

        ' server_hk creates Ehome. LoadCommand, Ehome_evnet and FormClosed all dereference Ehome,
        ' so it must exist before their first use.
        Call server_hk()
        If ckDB_Bosch Then
            btnSync.Visible = True
        End If
        ' Btstart already started this 30-second timer, and the handler is attached here, after
        ' server_hk has created Ehome. The first tick, 30 s after start, then finds Ehome set, as
        ' long as load finishes within that time.
        AddHandler Ehome_loadcommand.Elapsed, AddressOf Ehome_evloadcommand
        ' The test buttons are shown only on the one machine name checked here.
        If Environment.MachineName = "DEVPC01" Then
            Button2.Visible = True
            Button4.Visible = True
            btnGetmem.Visible = True
            btnSendUser.Visible = True
            Button5.Visible = True
            Button7.Visible = True

        End If
    End Sub
    Dim dtZFM_Machine As Data.DataTable
    Dim Timeclr_CG As DateTime
    Dim DateReloadForm As DateTime
    Dim StartHour As DateTime
    Dim ckDateTime As Boolean = False
    ''' <summary>
    ''' The first tick comes after 65 s; each tick then sets the next one second into the next
    ''' minute, so every HH:mm minute gets one tick. chkRelog and timer_evnet both compare against
    ''' HH:mm strings.
    ''' </summary>
    Dim ts_Evenlog As New System.Timers.Timer(65000)
    ''' <summary>
    ''' 300000 ms gives a five-minute tick for Ehome_evnet.
    ''' </summary>
    Dim Ehome_Evenlog As New System.Timers.Timer(300000)
    ''' <summary>
    ''' 30000 ms gives a 30-second tick for LoadCommand.
    ''' </summary>
    Public Ehome_loadcommand As New System.Timers.Timer(30000)

    ''' <summary>
    ''' Reads the person-code format from the ZFP_ExportFormat row with ExportID 4. If several rows
    ''' match, the last one read wins. A missing row, a blank or null text, or any database error
    ''' leaves the default "00000".
    ''' </summary>
    Public Sub leadformat()
        Try
            Dim cExecute As New connExecute(0)
            cExecute.Open()
            Dim dr As IDataReader = cExecute.ExecuteReader("select * from ZFP_ExportFormat where ExportID=4 ", Nothing, CommandBehavior.Default)
            formatpersonCode = "00000"
            While dr.Read()
                ' & "" turns a DBNull into an empty string, which the blank test below replaces
                ' with the default.
                formatpersonCode = dr("FormatText") & ""
            End While
            dr.Close()
            cExecute.Close()
        Catch ex As Exception
        End Try
        If formatpersonCode.Trim() = "" Then
            formatpersonCode = "00000"
        End If
    End Sub

    ''' <summary>
    ''' Loads the first ZFM_ConfigServer row into shared settings. An empty table makes Rows(0)
    ''' throw out of the method, since those reads sit outside any Try.
    ''' </summary>
    Public Function getIPfromDB() As Data.DataTable
        Dim dataSet1 As New DataSet
        Dim myData As New Mydata(adoConn, "", "")
        Try
            ' On a new DataSet the table does not exist yet, so Tables returns Nothing, Clear
            ' throws, and the catch swallows it.
            dataSet1.Tables("ZFM_ConfigServer").Clear()
        Catch ex As Exception
        End Try
        sqlStr = "SELECT * FROM ZFM_ConfigServer "
        myData.GetDataset(dataSet1, sqlStr, "ZFM_ConfigServer", False)
        ' Each & "" turns a null column into an empty string rather than throwing.
        SetURL = dataSet1.Tables("ZFM_ConfigServer").Rows(0)("SetURL") & ""
        FilePath_Face = dataSet1.Tables("ZFM_ConfigServer").Rows(0)("Path_server") & ""
        FilePath_Facehttp = dataSet1.Tables("ZFM_ConfigServer").Rows(0)("Path_WebBioPhoto") & ""
        SendLang = dataSet1.Tables("ZFM_ConfigServer").Rows(0)("SendLang") & ""
        UseSecound = dataSet1.Tables("ZFM_ConfigServer").Rows(0)("UseSecound") & ""
        ' When a photo path is set, the Temperature folder and its VisibleLightPic and ThermalPic
        ' subfolders are created if absent. delFilePathServer later lists VisibleLightPic.
        If FilePath_Face <> "" Then
            FilePath_temperature = FilePath_Face & "\Temperature"
            If Not Directory.Exists(FilePath_temperature) Then
                Directory.CreateDirectory(FilePath_temperature)
            End If
            If Not Directory.Exists(FilePath_temperature & "\VisibleLightPic") Then
                Directory.CreateDirectory(FilePath_temperature & "\VisibleLightPic")
            End If
            If Not Directory.Exists(FilePath_temperature & "\ThermalPic") Then
                Directory.CreateDirectory(FilePath_temperature & "\ThermalPic")
            End If
        End If
        Try
            ' Or evaluates all three flags. A null in any one of them makes the comparison throw,
            ' so the catch turns the notify feature off even when another flag is True.
            If dataSet1.Tables("ZFM_ConfigServer").Rows(0)("chkLinePerson") = True Or dataSet1.Tables("ZFM_ConfigServer").Rows(0)("chkLineCmb") = True Or dataSet1.Tables("ZFM_ConfigServer").Rows(0)("chkLineMach") = True Then
                Ck_LineNotifyPlus = True
            Else
                Ck_LineNotifyPlus = False
            End If
            ' These three run only when the test above did not throw, so after a null flag they
            ' keep whatever values they held before.
            chkLinePerson = dataSet1.Tables("ZFM_ConfigServer").Rows(0)("chkLinePerson")
            chkLineCmb = dataSet1.Tables("ZFM_ConfigServer").Rows(0)("chkLineCmb")
            chkLineMach = dataSet1.Tables("ZFM_ConfigServer").Rows(0)("chkLineMach")
        Catch ex As Exception
            Ck_LineNotifyPlus = False
        End Try
        Try
            ' Both settings share one Try. A null chkUnRegisPerson, or a failing TempOver read
            ' after it, resets both to False and "".
            chkUnRegisPerson = dataSet1.Tables("ZFM_ConfigServer").Rows(0)("chkUnRegisPerson")
            TempOver = dataSet1.Tables("ZFM_ConfigServer").Rows(0)("TempOver") & ""
        Catch ex As Exception
            chkUnRegisPerson = False
            TempOver = ""
        End Try
        Try
            Ck_LineNotifyImage = dataSet1.Tables("ZFM_ConfigServer").Rows(0)("Ck_LineNotifyImage")
        Catch ex As Exception
            Ck_LineNotifyImage = False
        End Try
        Try
            ' A null or missing UseTemp column leaves temperature handling off.
            useTemp = dataSet1.Tables("ZFM_ConfigServer").Rows(0)("UseTemp")
        Catch ex As Exception
            useTemp = False
        End Try
        ' If loading the notify member lists fails, the feature is switched off rather than left
        ' half set up.
        If Ck_LineNotifyPlus Then
            Try
                Service_LineNotifyPlus.LoadMemLine("")
                Service_LineNotifyPlus.LoadMemLineMachine()
            Catch ex As Exception
                Ck_LineNotifyPlus = False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Shows the stored settings (ZFM_ConfigServer ID=1) on the settings tab that Button13 saves.
    ''' </summary>
    Public Sub LoadConfigServer()
        Dim dataSet1 As New DataSet
        Dim myData As New Mydata(adoConn, "", "")
        ' Only the row with ID 1 is read; if it is missing, Rows(0) throws out of Load.
        myData.GetDataset(dataSet1, "SELECT Ck_TigerDB,Path_server,Path_Web FROM ZFM_ConfigServer Where ID=1", "ZFM_ConfigServer", False)
        With dataSet1.Tables("ZFM_ConfigServer").Rows(0)
            ' Compares the text form with "True", so a null or false bit gives False.
            Ck_TigerDB = (!Ck_TigerDB & "") = "True"
            ckDB.Checked = Ck_TigerDB
            txt_Path_server.Text = !Path_server & ""
            txt_Path_Web.Text = !Path_Web & ""
        End With
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Dim frm As New frmConfig
        frm.ShowDialog()
    End Sub

    ''' <summary>
    ''' Toggles the server on the state in listening. Stopping halts the three timers and the
    ''' listener; starting launches ListenClient on a new thread and starts the timers without
    ''' waiting for the listener to come up.
    ''' </summary>
    Public Sub Btstart()
        If txtIP.Text = "" Or txtPort.Text = "" Then
            MessageBox.Show("กรูณาตั้งค่า IP/port ก่อนการใช้งาน", "คำเตือน", MessageBoxButtons.OK, MessageBoxIcon.Hand)
        Else
            Try
                ' Stopping the listener makes the blocked AcceptSocket on the listener thread
                ' throw, which that thread logs as it ends.
                If listening Then
                    ts_Evenlog.Stop()
                    Ehome_Evenlog.Stop()
                    Ehome_loadcommand.Stop()
                    tcp.Stop()
                    listening = False
                    BtnStart.Text = "Start Web Server"
                    ListBox1.Items.Add(Format(Now, "dd-MMM-yyy HH:mm ") & "Stop Web Server")
                    txtstatus.Text = "Off line"
                Else
                    ' The listener and its UI text updates happen on the new thread, so a failed
                    ' start is reported there, not in this Try.
                    listenThread = New Thread(AddressOf ListenClient)
                    listenThread.Start()
                    ts_Evenlog.Start()
                    Ehome_Evenlog.Start()
                    Ehome_loadcommand.Start()
                End If
            Catch ex As Exception
                WriteError_To_Listbox("listening:BtnStart_Click:" & ex.Message & "|" & ex.StackTrace)
            End Try
        End If
    End Sub

    Private Sub BtnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnStart.Click
        Btstart()
    End Sub

    ''' <summary>
    ''' Owns the listener for its whole life: it binds the socket, switches the button and status
    ''' text through WriteText, then blocks in AcceptSocket for each connection.
    ''' </summary>
    Private Sub ListenClient()
        ' listening stays False until the bind succeeds, so Btstart treats a failed start as
        ' stopped.
        listening = False
        Try
            ' Reads txtIP and txtPort from this worker thread. A malformed address or port makes
            ' Parse or ToInt32 throw into the catch below.
            tcp = New TcpListener(IPAddress.Parse(txtIP.Text), Convert.ToInt32(txtPort.Text))
            tcp.Start()
            WriteError_To_Listbox(Format(Now, "dd-MMM-yyy HH:mm ") & "Start Web Server")
            WriteText("Stop Web Server", BtnStart)
            WriteText("On line", txtstatus)
        Catch ex As Exception
            ' A listener that cannot start is fatal: the message goes to a timestamped file under
            ' ErrorFile, any partial listener is stopped, and End terminates the process.
            Dim xFile As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "yyyy-MMM-dd HH-mm-ss") & "ListenClient.txt"
            File.AppendAllText(xFile, ex.Message, Encoding.UTF8)
            Try
                tcp.Stop()
            Catch ex2 As Exception
            End Try
            End
        End Try
        Try
            listening = True
            ' The loop has no other exit in practice. It ends when AcceptSocket throws after
            ' Btstart stops the listener, and the catch logs that.
            Do While listening
                Dim mySocket As Socket = Nothing
                mySocket = tcp.AcceptSocket()
                ' Each connection is handled on a pool thread, so a slow client does not hold up
                ' further accepts.
                ThreadPool.QueueUserWorkItem(AddressOf Tcp_Socket, mySocket)
            Loop
            tcp.Stop()
        Catch ex As Exception
            WriteError_To_Listbox("listening:AcceptSocket:" & ex.Message & "|" & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a pool thread for one accepted socket: it reads the whole request, copies it into
    ''' data and passes it to a new Client_Tcp, which also receives the socket. This method does not
    ''' close the socket after Analysis.
    ''' </summary>
    Private Sub Tcp_Socket(ByVal obj As Object)
        Dim mySocket As Socket = CType(obj, Socket)
        ' After this 700 ms wait the request is read until its headers and the Content-Length bytes
        ' after them are in, or the peer stops sending.
        Thread.Sleep(700)
        Dim bytesRead As Integer = 0, n As Integer, headEnd As Integer, received As String
        ' The buffer is 2 MiB (2,097,152 bytes). Once it is full, Receive is asked for 0 bytes and
        ' returns 0, which ends the loop, so a longer request is cut at that size.
        Dim buffer(2097151) As Byte
        Dim data() As Byte = Nothing
        Dim i As Integer
        Try
            ' On a socket error the connection is logged and closed without calling Analysis.
            Do
                ' Each Receive appends at bytesRead and asks only for the room left, so earlier
                ' bytes are not overwritten.
                n = mySocket.Receive(buffer, bytesRead, buffer.Length - bytesRead, SocketFlags.None)
                bytesRead += n
                ' The whole buffer is decoded again on each pass. ASCII maps each byte to one
                ' character, so indexes in received match byte offsets in buffer.
                received = Encoding.ASCII.GetString(buffer, 0, bytesRead)
                ' Worked case: headers ending at index 300 with "Content-Length: 120" keep the
                ' loop reading until bytesRead reaches 300 + 4 + 120 = 424. Without that header,
                ' Val("") is 0 and reading stops as soon as the blank line has arrived.
                headEnd = received.IndexOf(vbCrLf & vbCrLf)
            Loop Until n = 0 OrElse (headEnd >= 0 AndAlso bytesRead >= headEnd + 4 + Val(RegularExpressions.Regex.Match(received.Substring(0, headEnd), "Content-Length:\s*(\d+)", RegularExpressions.RegexOptions.IgnoreCase).Groups(1).Value))
        Catch ex As SocketException
            ' Analysis is skipped for a failed receive, and the socket is closed here.
            WriteError_To_Listbox("MySocket : " & ex.Message & "|" & ex.StackTrace)
            mySocket.Close()
            Exit Sub
        End Try
        ' data is sized 5000 bytes past the received count; with a new buffer those extra bytes
        ' are zeros.
        bytesRead = bytesRead + 5000
        i = 0
        Try
            ' If the enlarged count passes the buffer's end, the copy throws only after every
            ' buffer byte has been copied, so Analysis still gets all received data.
            data = New Byte(bytesRead - 1) {}
            Do While i < bytesRead
                data(i) = buffer(i)
                i += 1
            Loop
        Catch ex As Exception
            WriteError_To_Listbox("databyte : " & ex.Message & "|" & ex.StackTrace)
        End Try
        Try
            ' Client_Tcp gets the form, through which it can reach the logging helpers, and the
            ' open socket for replying.
            Dim client As New Client_Tcp(Me)
            client.mySocket = mySocket
            client.Analysis(data)
        Catch ex As Exception
            WriteError_To_Listbox("Analysis : " & ex.Message & "|" & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' obj is late-bound, so any control with InvokeRequired and Text works. Off the UI thread, the
    ''' call re-enters itself through Me.Invoke and waits until the UI thread has set the text.
    ''' </summary>
    Private Sub WriteText(ByVal [text] As String, ByVal obj As Object)
        Try
            If obj.InvokeRequired Then
                Dim d As New CallBackWriteText(AddressOf WriteText)
                Me.Invoke(d, New Object() {[text], obj})
            Else
                obj.Text = [text]
            End If
        Catch ex As Exception
            MessageBox.Show("WriteText:" & ex.Message & "|" & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Writes whatever ckDisplayData says. From other threads, Me.Invoke blocks the caller until
    ''' the UI thread has added the line, so a busy UI thread slows the listener and timer threads
    ''' that log.
    ''' </summary>
    Public Sub WriteError_To_Listbox(ByVal [text] As String)
        Try
            If ListBox1.InvokeRequired Then
                Dim d As New CallBackWriteText_To_Listbox(AddressOf WriteError_To_Listbox)
                Me.Invoke(d, New Object() {[text]})
            Else
                ' Saving, clearing and adding happen under one lock, so the saved file and the
                ' cleared list cover the same lines.
                SyncLock LockObj
                    If ListBox1.Items.Count > MaxShowList Then
                        SaveTextFile()
                        ListBox1.Items.Clear()
                    End If
                    ListBox1.Items.Add([text])
                End SyncLock
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same path as WriteError_To_Listbox, but nothing is shown while ckDisplayData is off; such
    ''' lines are dropped, not saved.
    ''' </summary>
    Public Sub WriteText_To_Listbox(ByVal [text] As String)
        Try
            If ckDisplayData Then
                If ListBox1.InvokeRequired Then
                    Dim d As New CallBackWriteText_To_Listbox(AddressOf WriteText_To_Listbox)
                    Me.Invoke(d, New Object() {[text]})
                Else
                    SyncLock LockObj
                        If ListBox1.Items.Count > MaxShowList Then
                            SaveTextFile()
                            ListBox1.Items.Clear()
                        End If
                        ListBox1.Items.Add([text])
                    End SyncLock
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' CInt of text that is not a number, or a value outside the bar's range, throws, and the catch
    ''' drops the update silently.
    ''' </summary>
    Public Sub WriteProgress(ByVal [text] As String)
        Try
            If ProgressBar1.InvokeRequired Then
                Dim d As New CallBackWriteProgress(AddressOf WriteProgress)
                Me.Invoke(d, New Object() {[text]})
            Else
                ProgressBar1.Value = CInt([text])
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes every list line, each followed by a dash separator, to
    ''' ErrorFile\Error&lt;stamp&gt;.txt. Failures, such as a missing ErrorFile folder, are
    ''' swallowed.
    ''' </summary>
    Public Sub SaveTextFile()
        Try
            ' The stamp uses a 12-hour clock with AM/PM, so a save at 2:05:09 PM ends in
            ' "020509PM".
            ErrorFile = Now.ToString("yyyy-MM-dd hhmmsstt", CIEn)
            Dim sb As New StringBuilder
            Dim i As Integer
            Dim xPath As String
            For i = 0 To ListBox1.Items.Count - 1
                sb.AppendLine(CStr(ListBox1.Items(i)))
                sb.AppendLine("------------------------------------------------")
            Next
            xPath = Application.StartupPath & "\ErrorFile\Error" & ErrorFile & ".txt"
            ' Two saves in the same second produce the same name, and the second is skipped rather
            ' than overwriting the first.
            If Not File.Exists(xPath) Then
                My.Computer.FileSystem.WriteAllText(xPath, sb.ToString(), False)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private ckFormload As Boolean = False
    Dim LockObj As New Object



    ''' <summary>
    ''' Copies the selected line into TextBox1 so that long entries can be read in full.
    ''' </summary>
    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
        Dim xText As String = CStr(ListBox1.SelectedItem)
        Try
            TextBox1.Text = xText
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Delegate signatures match the methods that re-invoke themselves through Me.Invoke.
    ''' </summary>
    Delegate Sub CallBackWriteText(ByVal [text] As String, ByVal obj As Object)
    Delegate Sub CallBackWriteText_To_Listbox(ByVal [text] As String)
    Delegate Sub CallBackWriteProgress(ByVal [text] As String)

    ''' <summary>
    ''' Saves the settings tab to the ZFM_ConfigServer row with ID 1, then updates Ck_TigerDB and
    ''' pathPhoto in memory so running code sees them without a restart. FilePath_Face, read from
    ''' Path_server at load, keeps its old value until getIPfromDB runs again.
    ''' </summary>
    Private Sub Button13_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button13.Click
        Dim cExecute As New connExecute(0)
        cExecute.Open()
        cExecute.cmdConnection()
        ' The checkbox is stored as 1 or 0.
        Dim ckDB_ As Integer = 0
        If ckDB.Checked Then
            Ck_TigerDB = True
            ckDB_ = 1
        Else
            Ck_TigerDB = False
        End If
        ' The three values below are added in the order of the ? marks: flag, server path, web
        ' path.
        cExecute.sqlStr = "Update ZFM_ConfigServer set Ck_TigerDB=? ,Path_server=?,Path_Web=?    Where ID=1"
        cExecute.cmdConnection()
        cExecute.sqlParameter_Value("@p1", "NM", ckDB_)
        cExecute.sqlParameter_Value("@p2", "NV", txt_Path_server.Text)
        cExecute.sqlParameter_Value("@p3", "NV", txt_Path_Web.Text)
        cExecute.ExecuteNonQuery()
        cExecute.Close()
        pathPhoto = ""
        If Not txt_Path_server.Text Is Nothing Then
            pathPhoto = txt_Path_server.Text
        End If
        MessageBox.Show("บันทึกการติดตั้งค่า เรียบร้อย", "ข้อความ", MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Saves the list, then opens the file with the shell's default handler. If a file with the
    ''' same second's name already existed, that earlier file is the one opened.
    ''' </summary>
    Private Sub SaveFileToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveFileToolStripMenuItem.Click
        SaveTextFile()
        Process.Start(Application.StartupPath & "\ErrorFile\Error" & ErrorFile & ".txt")
    End Sub
    Private Sub ClearListToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearListToolStripMenuItem.Click
        ListBox1.Items.Clear()
        TextBox1.Text = ""
    End Sub
    Private Sub ShowListToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShowListToolStripMenuItem.Click
        If Not ckDisplayData Then
            ckDisplayData = True
            ShowListToolStripMenuItem.Text = "Disable List"
        Else
            ckDisplayData = False
            ShowListToolStripMenuItem.Text = "Enable List"
        End If
    End Sub
    ''' <summary>
    ''' Hiding leaves the server running; ToolStripMenuItem3 brings the form back with Activate and
    ''' Show.
    ''' </summary>
    Private Sub HideToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HideToolStripMenuItem.Click
        Me.Hide()
    End Sub
    ''' <summary>
    ''' Stops the listener if one exists, then End terminates the process at once. A listener that
    ''' was never created makes Stop throw, which is ignored.
    ''' </summary>
    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Try
            tcp.Stop()
        Catch ex As Exception

        End Try
        End
    End Sub
    Private Sub ToolStripMenuItem3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItem3.Click
        Me.Activate()
        Me.Show()
    End Sub
    ''' <summary>
    ''' Same exit path as the Exit menu item.
    ''' </summary>
    Private Sub ToolStripMenuItem5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItem5.Click
        Try
            tcp.Stop()
        Catch ex As Exception

        End Try
        End
    End Sub
    Private Sub ToolStripMenuItem4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItem4.Click
        Me.Hide()
    End Sub
    ''' <summary>
    ''' Queues one relog command per machine that spans yesterday and today, as
    ''' "relog=yyyy-MM-dd,yyyy-MM-dd". Machines come from ZFM_Machine, and a failed insert is
    ''' skipped for that machine only.
    ''' </summary>
    Sub RelogAuto()
        Dim dataSet1 As New DataSet
        Dim myData As New Mydata(adoConn, "", "")
        Try
            dataSet1.Tables("ZFM_Machine").Clear()
        Catch ex As Exception
        End Try

        sqlStr = "select MachID,SN_Code,SN FROM ZFM_Machine "
        myData.GetDataset(dataSet1, sqlStr, "ZFM_Machine", False)
        If dataSet1.Tables("ZFM_Machine").Rows.Count > 0 Then

            ' Uses the shared cExecute and cmdsqlStr, so it must not overlap UpdateDatabase,
            ' SyncData or another caller of them.
            cExecute = New connExecute(0)
            Dim RowCurrent As DataRow
            For Each RowCurrent In dataSet1.Tables("ZFM_Machine").Rows
                ' The date text uses the current thread's culture, since no culture is passed
                ' here.
                Dim EventLog_ = "relog=" & Date.Now.AddDays(-1).ToString("yyyy-MM-dd") & "," & Date.Now.ToString("yyyy-MM-dd")

                cExecute.cmdConnection()
                Try
                    ' MachID goes into the SQL text directly; the content and name are literal
                    ' strings.
                    cmdsqlStr = "insert into ZFP_CommanManchine(MachID,CmdContent,CmdName) values(" & RowCurrent("MachID") & ",'" & EventLog_ & "','relog')"
                    cExecute.sqlStr = cmdsqlStr
                    cExecute.cmdTxt()
                    cExecute.ExecuteNonQuery()

                Catch ex As Exception

                End Try
            Next
            cExecute.Close()

        End If
    End Sub
    ''' <summary>
    ''' Queues relog commands for every machine, one per windowHours-hour window, for yesterday and
    ''' today. windowHours is meant to divide 24. With 12, each machine gets four commands:
    ''' 00:00:00–11:59:59 and 12:00:00–23:59:59 for each of the two days.
    ''' </summary>
    Sub RelogAuto2(windowHours As Integer)
        ' Its own command and SQL text, apart from the shared ones that the sync uses.
        Dim sqlStr As String, cExecute As connExecute
        Dim dataSet1 As New DataSet
        Dim myData As New Mydata(adoConn, "", "")
        Try
            dataSet1.Tables("ZFM_Machine").Clear()
        Catch ex As Exception
        End Try

        sqlStr = "select MachID,SN_Code,SN FROM ZFM_Machine "
        myData.GetDataset(dataSet1, sqlStr, "ZFM_Machine", False)
        If dataSet1.Tables("ZFM_Machine").Rows.Count > 0 Then

            cExecute = New connExecute(0)
            ' today is the same as Now.Date, so the Do body runs for yesterday, then for today,
            ' and then stops.
            Dim yesterday As DateTime = Now.Date.AddDays(-1)
            Dim today As DateTime = New DateTime(Now.Year, Now.Month, Now.Day)

            ' relogDay starts at yesterday for the first machine; the reset after each machine
            ' starts the next one there too.
            Dim relogDay As Date = yesterday
            ' Assigning to Integer rounds 24/windowHours: 5 hours give 4.8, rounded to 5 windows, the
            ' last running from 20:00:00 to hour 24. 0 hours make the conversion throw.
            Dim windows As Integer = 24 / windowHours
            Dim RowCurrent As DataRow
            For Each RowCurrent In dataSet1.Tables("ZFM_Machine").Rows
                ' With 8 hours there are 3 windows: 00:00:00–07:59:59, 08:00:00–15:59:59 and
                ' 16:00:00–23:59:59.
                Dim fromHour = 0
                Dim toHour As Integer = windowHours - 1
                Do
                    For i As Integer = 1 To windows
                        ' Hours are zero-padded to two digits, and each window runs from :00:00 of
                        ' fromHour to :59:59 of toHour.
                        Dim fromTime = relogDay.ToString("yyyy-MM-dd", CIEn) & " " & fromHour.ToString.PadLeft(2, "0") & ":00:00"
                        Dim toTime = relogDay.ToString("yyyy-MM-dd", CIEn) & " " & toHour.ToString.PadLeft(2, "0") & ":59:59"
                        sqlStr = " INSERT INTO ZFP_CommanManchine(MachID,CmdContent,CmdName) VALUES(?,?,?)"
                        cExecute.sqlStr = sqlStr
                        cExecute.cmdConnection()
                        cExecute.sqlParameter_Value("@p1", "NM", Val(RowCurrent("MachID") & ""))
                        cExecute.sqlParameter_Value("@p2", "NV", "relog=" & fromTime & "," & toTime)
                        cExecute.sqlParameter_Value("@p3", "NV", "relog")
                        ' A failed insert skips only that window; the hours still advance, so the
                        ' following windows are queued.
                        Try
                            cExecute.ExecuteNonQuery()
                        Catch ex As Exception
                        End Try
                        fromHour += windowHours
                        toHour += windowHours
                    Next
                    ' Moving to the next day resets the hours so that each day's windows start at
                    ' midnight.
                    relogDay = relogDay.AddDays(1)
                    fromHour = 0
                    toHour = windowHours - 1
                Loop Until relogDay > today
                ' Without this reset the next machine would start on the day after today. Because
                ' the Do tests at its end, it would get one day of windows for tomorrow only.
                relogDay = yesterday
            Next
            cExecute.Close()

        End If
    End Sub
    ''' <summary>
    ''' Fires RelogAuto2 with 12-hour windows when the current "HH:mm" equals relogT1 or relogT2. An
    ''' empty time disables that slot. ckDateTime, set on a match, keeps a second tick in the same
    ''' minute from queuing the commands again.
    ''' </summary>
    Public Sub chkRelog()
        If relogT1 <> "" Then
            If relogT1 = Date.Now.ToString("HH:mm", CIEn) Then
                If ckDateTime = False Then
                    ' The timer is stopped while commands are queued, so a long run cannot overlap
                    ' another Elapsed call, and restarted afterwards.
                    ts_Evenlog.Stop()
                    RelogAuto2(12)
                    ckDateTime = True
                    ts_Evenlog.Start()
                End If
            Else
                ' A tick in any other minute clears the flag so that the next match fires again.
                ckDateTime = False
            End If
        End If
        If relogT2 <> "" Then
            If relogT2 = Date.Now.ToString("HH:mm", CIEn) Then
                If ckDateTime = False Then
                    ts_Evenlog.Stop()
                    RelogAuto2(12)
                    ckDateTime = True
                    ts_Evenlog.Start()
                End If
            Else
                ckDateTime = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Runs on a timer thread once a minute. It reschedules itself, checks the relog times, then
    ''' reboots every logged-in device when the clock equals ckReboot.
    ''' </summary>
    Private Sub timer_evnet(ByVal sender As Object, ByVal e As EventArgs)
        ' Mod binds tighter than the subtraction. A tick at 10:15:20.500 has 20500 ms into the
        ' minute, giving 61000 − 20500 = 40500 ms and a next tick at 10:16:01.000.
        ts_Evenlog.Interval = 61000 - Now.TimeOfDay.TotalMilliseconds Mod 60000
        Call chkRelog()
        ' ckReboot is an "HH:mm" string. With one tick a minute exactly one tick per day matches it,
        ' so each device gets one reboot call per day.
        If ckReboot = Now.ToString("HH:mm") Then
            ' Devices whose m_iUserID is negative are skipped.
            For Each ck_manchineEhome In C_MachineEHome.Mem2.Values
                Dim ck_manchineEhome_My As C_MachineEHome = ck_manchineEhome
                If ck_manchineEhome_My.m_iUserID < 0 Then
                    Continue For
                End If
                ' Each reboot runs on the UI thread through Invoke, so this timer thread waits for
                ' each device in turn, and an error on one device does not stop the others.
                Me.Invoke(New MethodInvoker(Sub()
                                                Try
                                                    If Ehome.CkConnec.Reboot(ck_manchineEhome_My, Me) Then
                                                    Else
                                                    End If
                                                Catch ex As Exception
                                                End Try
                                            End Sub))
            Next
        End If


    End Sub


    ''' <summary>
    ''' Runs the user upload synchronously on the UI thread through Me.Invoke, so the caller blocks
    ''' until C_User.SendUser returns for this machine.
    ''' </summary>
    Sub thread_sendUserALL(ByVal ck_manchine As C_Machine, ByVal dtuser As Data.DataTable)
        Me.Invoke(New MethodInvoker(Function()
                                        Dim cmd As New C_User(Me)
                                        cmd.m_lDeviceIndex = 0
                                        cmd.m_lUserID = ck_manchine.m_iUserID
                                        cmd.MachID = ck_manchine.MachID
                                        cmd.IP = ck_manchine.IP_
                                        cmd.dtZFP_Person = dtuser
                                        cmd.SendUser()
                                    End Function))
    End Sub
    ''' <summary>
    ''' CheckPicture runs before SendFace, on the UI thread, with the face folder read from the
    ''' shared FilePath_Face.
    ''' </summary>
    Sub thread_sendFaceALL(ByVal ck_manchine As C_Machine, ByVal dtuser As Data.DataTable)
        Me.Invoke(New MethodInvoker(Function()
                                        Dim cmd As New C_SendFace(Me)
                                        cmd.m_lUserID = ck_manchine.m_iUserID
                                        cmd.MachID = ck_manchine.MachID
                                        cmd.IP = ck_manchine.IP_
                                        cmd.FilePath_Face = FilePath_Face
                                        cmd.dtZFP_Person = dtuser
                                        cmd.CheckPicture()
                                        cmd.SendFace()
                                    End Function))
    End Sub
    ''' <summary>
    ''' Removes the listed people from the machine, face records first and then user records, both
    ''' on the UI thread.
    ''' </summary>
    Sub thread_sendDeleteUser(ByVal ck_manchine As C_Machine, ByVal dtuser As Data.DataTable)
        Me.Invoke(New MethodInvoker(Function()
                                        Dim cmd As New C_DeleteUser(Me)
                                        cmd.m_lUserID = ck_manchine.m_iUserID
                                        cmd.MachID = ck_manchine.MachID
                                        cmd.IP = ck_manchine.IP_
                                        cmd.dtZFP_Person = dtuser
                                        cmd.Delete_ByFaceUser()
                                        cmd.Delete_ByUser()
                                    End Function))
    End Sub
    ''' <summary>
    ''' The caller returns at once; a pool thread then waits on the UI thread while C_sendFinger
    ''' loads and sends the person's fingerprints.
    ''' </summary>
    Sub thread_sendFinger(ByVal ck_manchine As C_Machine, ByVal PersonCode As String)
        ThreadPool.QueueUserWorkItem(
                Sub()
                    Me.Invoke(New MethodInvoker(Function()
                                                    Dim cmd As New C_sendFinger(Me)
                                                    cmd.m_lUserID = ck_manchine.m_iUserID
                                                    cmd.MachID = ck_manchine.MachID
                                                    cmd.IP = ck_manchine.IP_
                                                    cmd.getPerson(PersonCode)
                                                End Function))
                End Sub, "")
    End Sub
    ''' <summary>
    ''' Same pattern as thread_sendFinger, deleting the fingerprints for the given card.
    ''' </summary>
    Sub thread_DelFinger(ByVal ck_manchine As C_Machine, ByVal PersonCard As String)

        ThreadPool.QueueUserWorkItem(
                Sub()
                    Me.Invoke(New MethodInvoker(Function()
                                                    Dim cmd As New C_sendFinger(Me)
                                                    cmd.m_lUserID = ck_manchine.m_iUserID
                                                    cmd.MachID = ck_manchine.MachID
                                                    cmd.IP = ck_manchine.IP_
                                                    cmd.DeleteFinger(PersonCard)
                                                End Function))
                End Sub, "")
    End Sub



    ''' <summary>
    ''' The machine and case_ go to the constructor; the login ID, machine ID, IP and face folder
    ''' are set as fields before the pull runs on the UI thread.
    ''' </summary>
    Sub thread_getUserMachineToDB(ByVal ck_manchine As C_Machine, ByVal case_ As String)

        Me.Invoke(New MethodInvoker(Function()
                                        Dim cmd As New C_getUserMachineToDB(Me, ck_manchine, case_)
                                        cmd.m_lUserID = ck_manchine.m_iUserID
                                        cmd.MachID = ck_manchine.MachID
                                        cmd.IP = ck_manchine.IP_
                                        cmd.FilePath_Face = FilePath_Face
                                        cmd.getData_MachineToDB()
                                    End Function))
    End Sub


    ''' <summary>
    ''' Pulls one day of logs from every machine in C_Machine.Mem. Each pull is queued to the pool,
    ''' then run on the UI thread.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        For Each ck_manchine In C_Machine.Mem.Values
            ' A copy per iteration, so each queued lambda works on its own machine.
            Dim ck_manchine_My As C_Machine = ck_manchine
            ThreadPool.QueueUserWorkItem(
                Sub()
                    Me.Invoke(New MethodInvoker(Function()
                                                    Dim d As New C_GetLog(Me, ck_manchine_My)
                                                    d.m_lUserID = ck_manchine_My.m_iUserID
                                                    d.MachID = ck_manchine_My.MachID
                                                    d.IP = ck_manchine_My.IP_
                                                    ' Worked case: a picked date with any time of day
                                                    ' gives T1 at midnight and T2 at the following
                                                    ' midnight, so the range covers exactly that day.
                                                    Dim T1 As Date = DateTimePicker1.Value.Date
                                                    Dim T2 As Date
                                                    T2 = T1.AddDays(1)

                                                    d.get_log(T1, T2)
                                                End Function))
                End Sub, "")

        Next

    End Sub
    ''' <summary>
    ''' Creates the device service and sets its server IP, port, key, cloud address and photo URL
    ''' before OnstartServer is called.
    ''' </summary>
    Public Sub server_hk()
        Ehome = New C_ServiceHK(Me)
        Ehome.FilePath_Facehttp = FilePath_Facehttp
        Ehome.IP_server = txtIP.Text
        ' The listener uses txtPort; the device service uses the separate xPortEhome.
        Ehome.Port_server = xPortEhome
        Ehome.EhomeKey = EhomeKey
        Ehome.IP_Cloud = IP_Cloud
        Ehome.OnstartServer()
        ' The event-log member list is loaded only when ckDB_Bosch is set.
        If ckDB_Bosch Then
            Ehome.Service_APIEventLog.LoadMemLine()
        End If
    End Sub
    ''' <summary>
    ''' Runs on a timer thread every 30 s.
    ''' </summary>
    Private Sub Ehome_evloadcommand(ByVal sender As Object, ByVal e As EventArgs)
        Call LoadCommand()
    End Sub

    Public Ehome As C_ServiceHK

    ''' <summary>
    ''' Two passes over the registered devices: the first loads pending commands for each validated
    ''' device, the second checks command errors for each. They are separate Trys, so an exception
    ''' in the first pass abandons the rest of that pass while the second still runs.
    ''' </summary>
    Public Sub LoadCommand()
        ' Nothing is done until the service holds a device reference.
        If Ehome.ck_manchineEhome Is Nothing Then
            Exit Sub
        End If
        Try
            For Each ck_manchineEhome_ In C_MachineEHome.Mem2.Values
                If ck_manchineEhome_.IsValidate Then
                    Dim commands As New C_LoadComman(Me)
                    commands.MachID = ck_manchineEhome_.MachID
                    commands.ehomename = ck_manchineEhome_.DeviceID_
                    commands.LoadcommandDT()
                End If
            Next
        Catch
        End Try

        Try
            For Each ck_manchineEhome_ In C_MachineEHome.Mem2.Values
                If ck_manchineEhome_.IsValidate Then
                    Dim commands As New C_LoadComman(Me)
                    commands.MachID = ck_manchineEhome_.MachID
                    commands.ehomename = ck_manchineEhome_.DeviceID_
                    ' Per-device Try, so one device's error check failing does not skip the
                    ' devices after it.
                    Try
                        commands.ChkcommandError()
                    Catch ex As Exception

                    End Try
                End If

            Next
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Single-device form of the first LoadCommand pass, with no exception handling here, so errors
    ''' reach the caller.
    ''' </summary>
    Public Sub LoadComman(Ehomemanchine As C_MachineEHome)
        Dim commands As New C_LoadComman(Me)
        commands.MachID = Ehomemanchine.MachID
        commands.ehomename = Ehomemanchine.DeviceID_
        commands.LoadcommandDT()
    End Sub

    ''' <summary>
    ''' Scans all processes for one whose lower-cased name matches the name tested here, and ends
    ''' this process at once if that one reports Responding as False.
    ''' </summary>
    Sub chkNotrespone()
        Dim XProcess() As Process
        XProcess = Process.GetProcesses
        For k = 0 To XProcess.Length - 1
            If XProcess(k).ProcessName.ToLower = "tiger web serverhk" Then
                If XProcess(k).Responding = False Then
                    End
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Five-minute housekeeping on a timer thread: the watchdog, cleanup of old files, reboots of
    ''' machines silent for over 10 minutes, then a clock sync for each logged-in device, with a
    ''' refresh of device info after each sync that succeeds.
    ''' </summary>
    Private Sub Ehome_evnet(ByVal sender As Object, ByVal e As EventArgs)
        Call chkNotrespone()
        Try
            ' Both cleanups share one Try, so a missing tmpStorage folder also skips the photo
            ' cleanup.
            delFileTmpStorage(3000)
            delFilePathServer()
        Catch ex As Exception

        End Try
        ' The offline reboot is skipped on the machine name checked here.
        If Environment.MachineName = "DEVPC01" Then
        Else
            Call chkMachOffline()
        End If

        ' Clock sync needs the service's device reference; without it the tick ends after the
        ' cleanup.
        If Ehome.ck_manchineEhome Is Nothing Then
            Exit Sub
        End If
        For Each ck_manchineEhome In C_MachineEHome.Mem2.Values
            Dim ck_manchineEhome_My As C_MachineEHome = ck_manchineEhome
            If ck_manchineEhome_My.m_iUserID < 0 Then
                Continue For
            End If
            Me.Invoke(New MethodInvoker(Function()
                                            Try
                                                ' Runs on the UI thread; a clock sync that fails or
                                                ' throws leaves that device's info untouched and
                                                ' moves on to the next device.
                                                If Ehome.CkConnec.Settime(ck_manchineEhome_My, Me) Then
                                                    Ehome.cThreading.Info(ck_manchineEhome_My, "")
                                                Else
                                                End If
                                            Catch ex As Exception
                                            End Try
                                        End Function))
        Next
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Deletes temporary files older than 12 hours, then error logs older than one month. At most
    ''' itime temporary files are looked at per call.
    ''' </summary>
    Public Sub delFileTmpStorage(ByVal itime As Integer)
        Dim xPath As String = Application.StartupPath & "\tmpStorage"
        Dim dirInfo As New DirectoryInfo(xPath)
        ' Worked case: with 5000 files and itime 3000, only the first 3000 enumerated are checked
        ' on this run, and the rest wait for later runs.
        Dim files() As FileInfo = dirInfo.EnumerateFiles("*").Take(itime).ToArray()
        Dim dirError As DirectoryInfo
        For Each xFile As FileInfo In files
            If xFile.LastWriteTime < Now.AddHours(-12) Then
                My.Computer.FileSystem.DeleteFile(xFile.FullName)
            End If
        Next
        xPath = Application.StartupPath & "\ErrorFile"
        dirError = New DirectoryInfo(xPath)
        Dim errFiles() As FileInfo = dirError.GetFiles()
        ' Error files are visited from the oldest creation time; the age test still uses the last
        ' write time.
        files = errFiles.OrderBy(Function(p) p.CreationTime).ToArray()
        Try
            For Each xFile As FileInfo In files
                If xFile.LastWriteTime < Now.AddMonths(-1) Then
                    My.Computer.FileSystem.DeleteFile(xFile.FullName)
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Deletes files without an extension from the visible-light folder once they are more than 2
    ''' hours old; files with an extension stay.
    ''' </summary>
    Public Sub delFilePathServer()
        Dim xPath As String = FilePath_Face & "\Temperature\VisibleLightPic"
        Dim fileList() As String = Directory.GetFiles(xPath)
        ' GetExtension returns "" for a name without a dot, which is the test used here.
        Dim files = fileList.Where(Function(filPath) String.IsNullOrEmpty(Path.GetExtension(filPath)))
        For Each xFile As String In files
            Dim dirInfo As New DirectoryInfo(xFile)
            If dirInfo.LastWriteTime < Now.AddHours(-2) Then
                My.Computer.FileSystem.DeleteFile(xFile)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reboots, over HTTP, each machine whose Last_Time is more than 10 minutes old and that has a
    ''' second IP, a user name and a password stored.
    ''' </summary>
    Public Sub chkMachOffline()
        Dim dataSet1 As New DataSet
        Dim myData As New Mydata(adoConn, "", "")
        ' Last_Time 10:00 is selected at 10:11 (11 > 10) but not at 10:10. A null Last_Time makes
        ' DATEDIFF null, so that machine is never selected.
        sqlStr = "SELECT * from ZFM_Machine where DATEDIFF(MINUTE,Last_Time , getdate()) > 10"
        Try
            dataSet1.Tables("ZFM_Machine").Clear()
        Catch ex As Exception
        End Try
        myData.GetDataset(dataSet1, sqlStr, "ZFM_Machine", False)
        For Each RowCurrent As DataRow In dataSet1.Tables("ZFM_Machine").Rows
            If RowCurrent("IPAddress2") & "" <> "" And RowCurrent("UserName") & "" <> "" And RowCurrent("PWD") & "" <> "" Then
                Dim strUrl As String = "/ISAPI/System/Reboot"
                Dim url = "http://" & RowCurrent("IPAddress2") & "" & strUrl
                ' The body is empty; the device's reboot endpoint is called with PUT using the
                ' stored credentials.
                HttpPostData(url, "PUT", RowCurrent("UserName") & "", RowCurrent("PWD") & "", RowCurrent("MachName") & "", "")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sends json as the request body with the given method and credentials, reads the reply, and
    ''' logs start and success lines worded for a reboot whatever the URL. Any failure is logged
    ''' with its message only; no value is returned.
    ''' </summary>
    Public Function HttpPostData(ByVal url_ As String, ByVal Method As String, ByVal username As String, ByVal pass As String, ByVal MachName As String, ByVal json As String) As String
        Dim request As HttpWebRequest = CType(WebRequest.Create(url_), HttpWebRequest)
        request.ContentType = "application/json"
        request.Method = Method
        ' NetworkCredential lets HttpWebRequest answer the device's authentication challenge with
        ' these credentials.
        request.Credentials = New NetworkCredential(username, pass)
        WriteError_To_Listbox("สั่ง Reboot เครื่อง : " & MachName & " " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
        Try
            Dim response As WebResponse
            Dim reader As StreamReader
            Dim responseText As String
            ' An empty json writes a zero-length body, which is what the reboot calls send.
            Using writer As New StreamWriter(request.GetRequestStream())
                writer.Write(json)
                writer.Flush()
                writer.Close()
            End Using
            response = request.GetResponse()
            reader = New StreamReader(response.GetResponseStream())
            responseText = reader.ReadToEnd()
            response.Close()
            WriteError_To_Listbox("Reboot เครื่อง : " & MachName & " สำเร็จ " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
        Catch ex As Exception
            ' Errors from writing the body or from a non-success status both end up here.
            WriteError_To_Listbox("Error HttpPostData : " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sends 100 test users with employee numbers 1 to 100 to one URL, building the body here for
    ''' each number, whatever json the caller passes. Each reply is logged as success when its
    ''' statusCode is 1.
    ''' </summary>
    Public Function HttpPutData(ByVal url_ As String, ByVal Method As String, ByVal username As String, ByVal pass As String, ByVal MachName As String, ByVal json As String) As String
        For i As Integer = 1 To 100
            Dim request As HttpWebRequest = CType(WebRequest.Create(url_), HttpWebRequest)
            request.ContentType = "application/json"
            request.Method = Method
            request.Credentials = New NetworkCredential(username, pass)
            ' Only employeeNo changes between requests; the name, validity period, door right and
            ' verify mode are the same for all 100.
            json = "{""UserInfo"":{""employeeNo"":""" & i & """,""name"":""Test Person"",""userType"":""normal"",""Valid"":{""enable"":true,""beginTime"":""2017-08-01T17:30:08"",""endTime"":""2030-08-01T17:30:08""},""doorRight"": ""1"",""RightPlan"":[{""doorNo"":1,""planTemplateNo"":""1"",""userVerifyMode"":""fpOrCard""}]}}"
            Try
                Dim response As WebResponse
                Dim reader As StreamReader
                Dim responseText As String
                Dim status As ResponseStatus
                Using writer As New StreamWriter(request.GetRequestStream())
                    writer.Write(json)
                    writer.Flush()
                    writer.Close()
                End Using
                response = request.GetResponse()
                reader = New StreamReader(response.GetResponseStream())
                responseText = reader.ReadToEnd()
                response.Close()
                ' The reply is parsed as ResponseStatus; a statusCode of 1 counts as success.
                status = JsonConvert.DeserializeObject(Of ResponseStatus)(responseText)
                If 1 = status.statusCode Then
                    WriteText_To_Listbox("เริ่มส่งรหัสพนักงาน : " & i & " สำเร็จ " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                Else
                    WriteText_To_Listbox("เริ่มส่งรหัสพนักงาน : " & i & " Set Employee Failed | statusCode = " & status.statusCode & " " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                End If
            Catch ex As Exception
                WriteError_To_Listbox("Error HttpPutData : " & ex.Message)
            End Try
            ' This runs on the UI thread from Button5, so DoEvents keeps the form repainting
            ' between requests.
            Application.DoEvents()
        Next
    End Function

    ''' <summary>
    ''' Posts an access-event search for the given start and end times and puts the raw reply, or
    ''' the error message, in txtjson.
    ''' </summary>
    Public Function HttpcountEventlog(ByVal url_ As String, ByVal Method As String, ByVal username As String, ByVal pass As String, ByVal MachName As String, ByVal json As String, ByVal startTime As String, ByVal endTime As String) As String
        Dim request As HttpWebRequest = CType(WebRequest.Create(url_), HttpWebRequest)
        request.ContentType = "application/json"
        request.Method = Method
        request.Credentials = New NetworkCredential(username, pass)
        ' startTime and endTime go into the JSON as typed; only the first page of up to 30
        ' results, from position 0, is asked for.
        Dim strJson As String = "{""AcsEventCond"":{""searchID"":""1"",""searchResultPosition"":0,""maxResults"":30,""major"":5,""minor"":0,""startTime"":""" & startTime & """,""endTime"":""" & endTime
        strJson &= """}}"
        Try
            Dim response As WebResponse
            Dim reader As StreamReader
            Dim responseText As String
            Using writer As New StreamWriter(request.GetRequestStream())
                writer.Write(strJson)
                writer.Flush()
                writer.Close()
            End Using
            response = request.GetResponse()
            reader = New StreamReader(response.GetResponseStream())
            responseText = reader.ReadToEnd()
            txtjson.Text = responseText
        Catch ex As Exception
            txtjson.Text = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Logs each logged-in device's ID and whether it has validated, one line per device.
    ''' </summary>
    Private Sub btnGetmem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGetmem.Click
        If Ehome.ck_manchineEhome Is Nothing Then
            Exit Sub
        End If
        For Each ck_manchineEhome In C_MachineEHome.Mem2.Values
            Dim ck_manchineEhome_My As C_MachineEHome = ck_manchineEhome
            If ck_manchineEhome_My.m_iUserID < 0 Then
                Continue For
            End If
            Me.Invoke(New MethodInvoker(Function()
                                            WriteText_To_Listbox("Ehome : " & ck_manchineEhome_My.DeviceID_ & " ลงทะเบียน : " & ck_manchineEhome_My.IsValidate.ToString())
                                        End Function))
        Next
    End Sub

    ''' <summary>
    ''' Runs the sync on the UI thread, so the form does not respond until SyncData2 returns.
    ''' </summary>
    Private Sub btnSync_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSync.Click
        WriteText_To_Listbox("เริ่ม Sync : " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
        SyncData2()
        WriteText_To_Listbox("สำเร็จ Sync : " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
    End Sub

    ''' <summary>
    ''' Copies active people with cards from the second source into ZFP_Person, matching on PersonID
    ''' equal to the numeric card number. Missing people are inserted with that number as their
    ''' PersonID and default group, position and privilege values.
    ''' </summary>
    Public Sub SyncData()
        Dim dataSet1 As New DataSet
        Dim myData As New Mydata(adoConn, sqlconBosch, "")
        Dim myData2 As Mydata
        Try
            dataSet1.Tables("PERSONS").Clear()
        Catch ex As Exception
        End Try
        ' CONVERT with style 2 gives the card data as hex text without a "0x" prefix.
        sqlStr = "SELECT bsuser.PERSONS.PERSID, bsuser.CARDS.CARDNO, bsuser.PERSONS.LASTNAME, bsuser.PERSONS.FIRSTNAME, bsuser.CARDS.CODEDATA , CONVERT(VARCHAR(20),bsuser.CARDS.CODEDATA, 2) as CodeHex "
        sqlStr &= " FROM bsuser.PERSONS "
        sqlStr &= " inner JOIN bsuser.CARDS ON bsuser.PERSONS.PERSID = bsuser.CARDS.PERSID"
        sqlStr &= " where bsuser.PERSONS.[STATUS] = 1"
        myData.GetDataset(dataSet1, sqlStr, "PERSONS", False)
        myData2 = New Mydata(adoConn, "", "")
        Try
            dataSet1.Tables("ZFP_Person").Clear()
        Catch ex As Exception
        End Try
        sqlStr = "SELECT PersonID,PersonCode,PersonCardID,FnameT,LnameT,CODEDATA FROM ZFP_Person "
        myData2.GetDataset(dataSet1, sqlStr, "ZFP_Person", False)
        cExecute = New connExecute(0)
        cExecute.cmdConnection()
        For Each RowCurrent As DataRow In dataSet1.Tables("PERSONS").Rows
            ' A card number that is not numeric gives Val 0, so it is matched against PersonID 0.
            Dim rowFind() As DataRow = dataSet1.Tables("ZFP_Person").Select("PersonID=" & Val(RowCurrent("CARDNO") & "") & "")
            If rowFind.Count = 0 Then
                Try
                    cmdsqlStr = "insert into ZFP_Person(PersonID,PersonCode,PersonCardID,FnameT,LnameT,CODEDATA,Cmb1ID,Cmb2ID,PositionID,privilege_) values(?,?,?,?,?,?,1,1,1,0) "
                    cExecute.sqlStr = cmdsqlStr
                    cExecute.cmdConnection()
                    ' The card number becomes the PersonID, and the person ID becomes the person
                    ' code.
                    cExecute.sqlParameter_Value("@p1", "NM", Val(RowCurrent("CARDNO") & ""))
                    cExecute.sqlParameter_Value("@p2", "NV", RowCurrent("PERSID") & "")
                    cExecute.sqlParameter_Value("@p3", "NV", RowCurrent("CARDNO") & "")
                    cExecute.sqlParameter_Value("@p4", "NV", RowCurrent("LASTNAME") & "")
                    cExecute.sqlParameter_Value("@p5", "NV", RowCurrent("FIRSTNAME") & "")
                    cExecute.sqlParameter_Value("@p6", "NV", RowCurrent("CodeHex") & "")
                    cExecute.ExecuteNonQuery()
                Catch ex As Exception
                End Try
            End If
        Next
        cExecute.Close()
    End Sub

    ''' <summary>
    ''' Copies every person with a card from the second source into ZFP_Person, matching on
    ''' PersonCode equal to the source person ID. New rows get the next free PersonID and card data
    ''' converted by Convert_26_37.
    ''' </summary>
    Public Sub SyncData2()
        ' Its own command and SQL text, apart from the shared ones that the timers use.
        Dim sqlStr As String, cExecute As connExecute
        Dim dataSet1 As New DataSet
        Dim myData As New Mydata(adoConn, sqlconBosch, "")
        Dim myData2 As Mydata
        Dim newPersonID As String
        Try
            dataSet1.Tables("PERSONS").Clear()
        Catch ex As Exception
        End Try
        ' Unlike SyncData, no status filter is applied, and PERSNO is read for the card ID column.
        sqlStr = "SELECT bsuser.PERSONS.PERSID ,bsuser.PERSONS.PERSNO , bsuser.CARDS.CARDNO, bsuser.PERSONS.LASTNAME, bsuser.PERSONS.FIRSTNAME, bsuser.CARDS.CODEDATA , CONVERT(VARCHAR(20),bsuser.CARDS.CODEDATA, 2) as CodeHex "
        sqlStr &= " FROM bsuser.PERSONS "
        sqlStr &= " inner JOIN bsuser.CARDS ON bsuser.PERSONS.PERSID = bsuser.CARDS.PERSID"
        myData.GetDataset(dataSet1, sqlStr, "PERSONS", False)
        myData2 = New Mydata(adoConn, "", "")
        Try
            dataSet1.Tables("ZFP_Person").Clear()
        Catch ex As Exception
        End Try
        sqlStr = "SELECT PersonID,PersonCode,PersonCardID,FnameT,LnameT,CODEDATA FROM ZFP_Person "
        myData2.GetDataset(dataSet1, sqlStr, "ZFP_Person", False)
        cExecute = New connExecute(0)
        For Each RowCurrent As DataRow In dataSet1.Tables("PERSONS").Rows
            ' Matching uses the copy loaded above; rows inserted in this loop are added to it, so a
            ' person with several cards is inserted once.
            Dim rowFind() As DataRow = dataSet1.Tables("ZFP_Person").Select("PersonCode='" & RowCurrent("PERSID") & "" & "'")
            If rowFind.Count = 0 Then
                Dim convertHex As New C_ConvetHEXto26_37
                Dim codeData As String = convertHex.Convert_26_37(RowCurrent("CodeHex") & "")
                ' Worked case: a highest PersonID of 57 gives 58. An empty table makes
                ' ExecuteScalar return Nothing, CDbl(Nothing) is 0, and 0 + 1 gives 1.
                sqlStr = " select top 1 PersonID From ZFP_Person order by PersonID desc "
                cExecute.sqlStr = sqlStr
                cExecute.cmdConnection()
                cExecute.cmdTxt()
                Try
                    ' A null or non-numeric top value makes CDbl throw, and the catch also starts
                    ' at 1.
                    newPersonID = CDbl(cExecute.ExecuteScalar("", Nothing)) + 1
                Catch ex As Exception
                    newPersonID = "1"
                End Try
                Try
                    cmdsqlStr = "insert into ZFP_Person(PersonID,PersonCode,PersonCardID,FnameT,LnameT,CODEDATA,Cmb1ID,Cmb2ID,PositionID,privilege_) values(?,?,?,?,?,?,1,1,1,0) "
                    cExecute.sqlStr = cmdsqlStr
                    cExecute.cmdConnection()
                    ' PersonID comes from the computed value, PersonCode from the source person ID
                    ' and PersonCardID from PERSNO.
                    cExecute.sqlParameter_Value("@p1", "NM", Val(newPersonID & ""))
                    cExecute.sqlParameter_Value("@p2", "NV", RowCurrent("PERSID") & "")
                    cExecute.sqlParameter_Value("@p3", "NV", RowCurrent("PERSNO") & "")
                    cExecute.sqlParameter_Value("@p4", "NV", RowCurrent("LASTNAME") & "")
                    cExecute.sqlParameter_Value("@p5", "NV", RowCurrent("FIRSTNAME") & "")
                    cExecute.sqlParameter_Value("@p6", "NV", codeData)
                    cExecute.ExecuteNonQuery()
                    ' Rows.Add fills columns in the order of the SELECT, so the two values land in
                    ' PersonID and PersonCode, which the filter at the top of the loop reads.
                    dataSet1.Tables("ZFP_Person").Rows.Add(Val(newPersonID), RowCurrent("PERSID") & "")
                Catch ex As Exception
                End Try
            End If
        Next
        cExecute.Close()
    End Sub

    ''' <summary>
    ''' Test button, shown only on the machine named in Form1_Load: reboots one fixed device with
    ''' fixed credentials.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim strUrl As String = "/ISAPI/System/Reboot"
        Dim url = "http://192.168.15.185" & strUrl
        HttpPostData(url, "PUT", "admin", "YOUR_DEVICE_PASSWORD", "", "")
    End Sub

    ''' <summary>
    ''' Test button: runs a face-library search for one fixed employee number on a fixed device.
    ''' </summary>
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        Dim strUrl As String = "/ISAPI/Intelligent/FDLib/FDSearch?format=json"
        Dim url = "http://192.168.16.156" & strUrl
        HttpPostDataPhoto(url, "POST", "admin", "YOUR_DEVICE_PASSWORD", "", "A123456789")
    End Sub

    ''' <summary>
    ''' Searches face library 1 for the given employee number, asking for up to 3 results. When the
    ''' reply reports success and exactly one match, each face URL in the match list is requested
    ''' with the same credentials.
    ''' </summary>
    Public Function HttpPostDataPhoto(ByVal url_ As String, ByVal Method As String, ByVal username As String, ByVal pass As String, ByVal MachName As String, ByVal Employee As String) As String
        Dim request As HttpWebRequest = CType(WebRequest.Create(url_), HttpWebRequest)
        request.ContentType = "application/json"
        request.Method = Method
        request.Credentials = New NetworkCredential(username, pass)
        Dim strJson As String = ""
        ' Employee goes into the JSON as given; a value containing quotes would change the request
        ' body.
        strJson = "{""searchResultPosition"":0,""maxResults"":3,""faceLibType"":""blackFD"",""FDID"":""1"",""FPID"":""" & Employee & """}"
        Dim countFace As Integer = 0
        Dim response As WebResponse
        Dim reader As StreamReader
        Dim responseText As String
        Dim result As Root
        Dim strImage As String
        Try
            Using writer As New StreamWriter(request.GetRequestStream())
                writer.Write(strJson)
                writer.Flush()
                writer.Close()
            End Using
            response = request.GetResponse()
            reader = New StreamReader(response.GetResponseStream())
            responseText = reader.ReadToEnd()
            ' The protocol setting is process-wide and applies to connections opened after this
            ' line, such as the image requests below.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
            result = JsonConvert.DeserializeObject(Of Root)(responseText)
            If result.statusCode = 1 Then
                ' Zero matches or more than one match fetch nothing.
                If result.totalMatches = 1 Then
                    strImage = String.Empty
                    For Each item As MatchListItem In result.MatchList
                        Dim faceUrl As String = item.faceURL
                        Dim requestImage As WebRequest = WebRequest.Create(faceUrl)
                        requestImage.Method = "GET"
                        requestImage.ContentType = "application/json"
                        requestImage.Headers.Add("Accept-Encoding", "gzip, deflate, br")
                        requestImage.Credentials = New NetworkCredential(username, pass)
                        Using responseImage As WebResponse = requestImage.GetResponse()
                            Using responseImage.GetResponseStream()
                            End Using
                        End Using
                    Next
                End If
            End If
        Catch ex As Exception
            WriteText_To_Listbox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds the current UTC time in the form "Ddd, D Mon YYYY HH:mm:ss GMT", with the day of the
    ''' month not zero-padded.
    ''' </summary>
    Public Function sendDate() As String
        ' DayOfWeek enum names are English whatever the culture, so taking the first three letters
        ' gives "Mon", "Tue" and so on.
        Dim strDay As String = DateTime.UtcNow.DayOfWeek.ToString().Remove(3)
        Dim strMonth As String = ""
        Select Case DateTime.UtcNow.Month
            Case 1
                strMonth = "Jan"
            Case 2
                strMonth = "Feb"
            Case 3
                strMonth = "Mar"
            Case 4
                strMonth = "Apr"
            Case 5
                strMonth = "May"
            Case 6
                strMonth = "Jun"
            Case 7
                strMonth = "Jul"
            Case 8
                strMonth = "Aug"
            Case 9
                strMonth = "Sep"
            Case 10
                strMonth = "Oct"
            Case 11
                strMonth = "Nov"
            Case 12
                strMonth = "Dec"
        End Select
        ' Hours, minutes and seconds are padded to two digits.
        Dim strHour As String = DateTime.UtcNow.Hour.ToString("00")
        Dim strMinute As String = DateTime.UtcNow.Minute.ToString("00")
        Dim strSecond As String = DateTime.UtcNow.Second.ToString("00")
        Return strDay & ", " & DateTime.UtcNow.Day & " " & strMonth & " " & DateTime.UtcNow.Year & " " & strHour & ":" & strMinute & ":" & strSecond & " GMT"
    End Function

    ''' <summary>
    ''' Runs the test upload on its own thread, so the click returns at once; each send is then
    ''' marshalled to the UI thread.
    ''' </summary>
    Private Sub btnSendUser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSendUser.Click
        MyTread = New Thread(AddressOf ListenSendUser)
        MyTread.Start()
    End Sub

    ''' <summary>
    ''' Only the device whose DeviceID_ equals the ID tested here receives the test users.
    ''' </summary>
    Private Sub ListenSendUser()
        If Ehome.ck_manchineEhome Is Nothing Then
            Exit Sub
        End If
        For Each ck_manchineEhome As C_MachineEHome In C_MachineEHome.Mem2.Values
            If ck_manchineEhome.DeviceID_ = "341AMF" Then
                SendTestUsers(ck_manchineEhome)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sends 100 test users to one device through NET_ECMS_PutPTXMLConfig. For each, it fills a
    ''' parameter structure with unmanaged copies of the URL, the JSON body and a zeroed output
    ''' buffer, marshals the structure, makes the call, parses the reply and frees the memory.
    ''' </summary>
    Private Sub SendTestUsers(ByVal Ehomemanchine As C_MachineEHome)
        For i As Integer = 1 To 100
            ' Invoke is synchronous, so each lambda runs before i advances and sees its own
            ' employee number.
            Me.Invoke(New MethodInvoker(Function()
                                            strTemp = "/ISAPI/AccessControl/UserInfo/SetUp?format=json"
                                            m_strInputXml = "{""UserInfo"":{""employeeNo"":""" & i & """,""name"":""Test"",""userType"":""normal"",""Valid"":{""enable"":true,""beginTime"":""2017-08-01T17:30:08"",""endTime"":""2030-08-01T17:30:08""},""doorRight"": ""1"",""RightPlan"":[{""doorNo"":1,""planTemplateNo"":""1"",""userVerifyMode"":""fpOrCard""}]}}"
                                            ' The output buffer is 5120 bytes, and dwOutSize tells
                                            ' the call that size.
                                            Dim dwOutputLen As Integer = 5120
                                            Dim struPTXML As HCEHomeCMS.NET_EHOME_PTXML_PARAM
                                            struPTXML = New HCEHomeCMS.NET_EHOME_PTXML_PARAM()
                                            Dim byInput(strTemp.Length - 1) As Byte
                                            m_szUrl = Encoding.Default.GetBytes(strTemp)
                                            ' 300 bytes are reserved for the URL; the one used
                                            ' here is 47 bytes long, and Copy writes only
                                            ' m_szUrl.Length bytes.
                                            struPTXML.pRequestUrl = Marshal.AllocHGlobal(300)
                                            Marshal.Copy(m_szUrl, 0, struPTXML.pRequestUrl, m_szUrl.Length)
                                            struPTXML.dwRequestUrlLen = CUInt(m_szUrl.Length)
                                            strTemp = m_strInputXml
                                            If "" = strTemp Then
                                                struPTXML.pInBuffer = IntPtr.Zero
                                                struPTXML.dwInSize = 0
                                            Else
                                                ' The body is sent as UTF-8 while the URL uses the
                                                ' system default encoding.
                                                byInput = Encoding.UTF8.GetBytes(strTemp)
                                                struPTXML.pInBuffer = Marshal.AllocHGlobal(byInput.Length)
                                                Marshal.Copy(byInput, 0, struPTXML.pInBuffer, byInput.Length)
                                                struPTXML.dwInSize = CUInt(byInput.Length)
                                            End If
                                            struPTXML.pOutBuffer = Marshal.AllocHGlobal(dwOutputLen)
                                            Dim strOutput As String
                                            Dim statusCode As Integer
                                            ' The output buffer is zeroed byte by byte so that
                                            ' unused space reads as nulls.
                                            For j As Integer = 0 To dwOutputLen - 1
                                                Marshal.WriteByte(struPTXML.pOutBuffer, j, 0)
                                            Next
                                            struPTXML.dwOutSize = CUInt(dwOutputLen)
                                            struPTXML.byRes = New Byte(31) {}
                                            Try
                                                ptrCfg = Marshal.AllocHGlobal(Marshal.SizeOf(struPTXML))
                                                Marshal.StructureToPtr(struPTXML, ptrCfg, True)
                                            Catch ex As ArgumentException
                                                Marshal.FreeHGlobal(struPTXML.pRequestUrl)
                                                Marshal.FreeHGlobal(struPTXML.pInBuffer)
                                                Marshal.FreeHGlobal(struPTXML.pOutBuffer)
                                                Marshal.FreeHGlobal(ptrCfg)
                                            End Try
                                            ' A failed call frees all four blocks and ends this
                                            ' lambda; the loop goes on with the next number.
                                            If Not HCEHomeCMS.NET_ECMS_PutPTXMLConfig(Ehomemanchine.m_iUserID, ptrCfg) Then
                                                Marshal.FreeHGlobal(struPTXML.pRequestUrl)
                                                Marshal.FreeHGlobal(struPTXML.pInBuffer)
                                                Marshal.FreeHGlobal(struPTXML.pOutBuffer)
                                                Marshal.FreeHGlobal(ptrCfg)
                                                Return Nothing
                                            End If
                                            strOutput = String.Empty
                                            Try
                                                ' The whole output buffer, dwOutSize bytes, is read
                                                ' as ANSI text.
                                                strOutput = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, CInt(struPTXML.dwOutSize))
                                            Catch ex As ArgumentException
                                                Marshal.FreeHGlobal(struPTXML.pOutBuffer)
                                            End Try
                                            statusCode = 1
                                            Try
                                                ' An empty reply is neither parsed nor logged.
                                                If strOutput <> String.Empty Then
                                                    Dim status As ResponseStatus = JsonConvert.DeserializeObject(Of ResponseStatus)(strOutput)
                                                    If 1 = status.statusCode Then
                                                        WriteText_To_Listbox(Ehomemanchine.DeviceID_ & "--> เริ่มส่งรหัสพนักงาน : " & i & " สำเร็จ " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                                                        statusCode = 0
                                                    Else
                                                        WriteText_To_Listbox(Ehomemanchine.DeviceID_ & "--> เริ่มส่งรหัสพนักงาน : " & i & " Set Employee Failed | statusCode = " & status.statusCode & " " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                                                        statusCode = status.statusCode
                                                    End If
                                                End If
                                            Catch ex As Exception
                                                WriteText_To_Listbox("Set_Person Error --> " & ex.Message & " | " & ex.StackTrace)
                                            End Try
                                            ' The memory blocks are freed after each number, so
                                            ' every pass allocates its own.
                                            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
                                            Marshal.FreeHGlobal(struPTXML.pInBuffer)
                                            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
                                            Marshal.FreeHGlobal(ptrCfg)
                                        End Function))
        Next
    End Sub

    ''' <summary>
    ''' Test button: runs HttpPutData against a fixed device with fixed credentials.
    ''' </summary>
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        Dim strUrl As String = "/ISAPI/AccessControl/UserInfo/SetUp?format=json"
        Dim url = "http://192.168.16.190" & strUrl
        HttpPutData(url, "PUT", "admin", "YOUR_DEVICE_PASSWORD", "", "")
    End Sub

    ''' <summary>
    ''' Blocks the UI thread for 300000 ms, five minutes, during which the form does not respond and
    ''' invoked work waits.
    ''' </summary>
    Private Sub Button7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button7.Click
        Thread.Sleep(300000)
    End Sub

    ''' <summary>
    ''' Queries access events from the device address in txtIPTest for the times typed in txtD1 and
    ''' txtD2, and shows the reply in txtjson.
    ''' </summary>
    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        Dim strUrl As String = "/ISAPI/AccessControl/AcsEvent?format=json"
        Dim url = "http://" & txtIPTest.Text & strUrl
        HttpcountEventlog(url, "POST", "admin", "YOUR_DEVICE_PASSWORD", "", "", txtD1.Text, txtD2.Text)
    End Sub
End Class
