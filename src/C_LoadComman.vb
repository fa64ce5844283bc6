Imports System.Data.Odbc
Imports System.Globalization

''' <summary>
''' Carries out the commands queued for one EHome machine (ZFP_CommanManchine), in order, on its
''' terminal. A command carried out leaves the queue; one that fails stays, with the reason in
''' Remark_ and its tries counted in ZFP_TmpRelog.
''' </summary>
Public Class C_LoadComman
    Public MachID As String = ""
    Public ehomename As String = ""
    Dim Main As Mainserver
    ''' <summary>
    ''' A command that has failed this many times is reported by ChkcommandError.
    ''' </summary>
    Const MaxTry As Integer = 3

    Public Sub New(ByVal xMain As Mainserver)
        Main = xMain
    End Sub

    Public Sub LoadcommandDT()
        Dim c As New connExecute(0)
        Dim dt As New DataTable
        dt.Load(c.ExecuteReader("select Cmd_ID,CmdName,CmdContent from ZFP_CommanManchine where MachID=? order by Cmd_ID", {New OdbcParameter("@p1", Val(MachID))}, CommandBehavior.Default))
        For Each r As DataRow In dt.Rows
            Dim reason = RunCommand(r("CmdName") & "", r("CmdContent") & "")
            If reason = "" Then
                Exec(c, "delete from ZFP_CommanManchine where Cmd_ID=?", r("Cmd_ID"))
                Exec(c, "delete from ZFP_TmpRelog where Cmd_ID=?", r("Cmd_ID"))
            Else
                Exec(c, "update ZFP_CommanManchine set Remark_=? where Cmd_ID=?", reason, r("Cmd_ID"))
                If Exec(c, "update ZFP_TmpRelog set no_=no_+1 where Cmd_ID=?", r("Cmd_ID")) = 0 Then Exec(c, "insert into ZFP_TmpRelog(Cmd_ID,no_) values(?,1)", r("Cmd_ID"))
            End If
        Next
        c.Close()
    End Sub

    ''' <summary>
    ''' Carries out one command; returns "" when done, else why it failed. relog=from,to records the
    ''' terminal's access events of that window; a day without a time runs to its end.
    ''' </summary>
    Private Function RunCommand(ByVal CmdName As String, ByVal CmdContent As String) As String
        Dim m As C_MachineEHome = Nothing
        If Not C_MachineEHome.Mem2.TryGetValue(ehomename, m) OrElse m.m_iUserID < 0 Then Return "Off line"
        If CmdName <> "relog" Then Return "Unknown command"
        Dim T1, T2 As DateTime
        Try
            Dim window = CmdContent.Substring(CmdContent.IndexOf("=") + 1).Split(","c)
            T1 = DateTime.Parse(window(0), CultureInfo.InvariantCulture) : T2 = DateTime.Parse(window(1), CultureInfo.InvariantCulture)
        Catch ex As Exception
            Return ex.Message
        End Try
        If T2 = T2.Date Then T2 = T2.AddDays(1).AddSeconds(-1)
        Dim n = RecordEvents(m.m_iUserID, MachID, T1, T2)
        If n < 0 Then Return "No answer"
        Main.WriteText_To_Listbox(ehomename & "--> " & CmdContent & " : " & n)
        Return ""
    End Function

    Private Function Exec(ByVal c As connExecute, ByVal sql As String, ParamArray values() As Object) As Integer
        c.sqlStr = sql
        c.cmdConnection()
        For Each v In values
            c.sqlParameter_Value("@p", If(TypeOf v Is String, "NV", "NM"), v)
        Next
        Return c.ExecuteNonQuery()
    End Function

    ''' <summary>
    ''' Lists the machine's commands that have failed MaxTry times or more.
    ''' </summary>
    Public Sub ChkcommandError()
        Dim c As New connExecute(0)
        Dim dt As New DataTable
        dt.Load(c.ExecuteReader("select c.CmdContent,c.Remark_,t.no_ from ZFP_CommanManchine c inner join ZFP_TmpRelog t on t.Cmd_ID=c.Cmd_ID where c.MachID=? and t.no_>=?", {New OdbcParameter("@p1", Val(MachID)), New OdbcParameter("@p2", MaxTry)}, CommandBehavior.Default))
        c.Close()
        For Each r As DataRow In dt.Rows
            Main.WriteText_To_Listbox(ehomename & "--> Command Error : " & r("CmdContent") & " | " & r("Remark_") & " | " & r("no_"))
        Next
    End Sub
End Class
