Imports Microsoft.Win32
Imports System.Globalization
Imports Newtonsoft.Json.Linq

''' <summary>
''' Values shared by the whole program. The database and server settings live in the registry
''' (HKEY_CURRENT_USER\Software\TigerWebServerHK): frmConfig writes them, LoadRegisty reads them.
''' The server row (ZFM_ConfigServer) fills the rest in Mainserver.getIPfromDB.
''' </summary>
Public Module Common
    Public Const RegistryKey As String = "Software\TigerWebServerHK"

    Public adoConn As String = ""
    Public sqlconBosch As String = ""
    Public ckDB_Bosch As Boolean = False
    Public sqlStr As String = ""
    Public cmdsqlStr As String = ""
    Public cExecute As connExecute

    Public xIp As String = ""
    Public xPort As String = ""
    Public xPortEhome As Integer = 7660
    Public EhomeKey As String = ""
    Public IP_Cloud As String = ""
    Public relogT1 As String = ""
    Public relogT2 As String = ""
    Public ckReboot As String = ""

    Public pathPhoto As String = ""
    Public FilePath_Face As String = ""
    Public FilePath_Facehttp As String = ""
    Public FilePath_temperature As String = ""
    Public SetURL As String = ""
    Public SendLang As String = ""
    Public UseSecound As String = ""
    Public Ck_LineNotifyPlus As Boolean = False
    Public chkLinePerson As Boolean = False
    Public chkLineCmb As Boolean = False
    Public chkLineMach As Boolean = False
    Public chkUnRegisPerson As Boolean = False
    Public TempOver As String = ""
    Public Ck_LineNotifyImage As Boolean = False
    Public useTemp As Boolean = False
    Public Ck_TigerDB As Boolean = False
    Public formatpersonCode As String = "00000"
    Public Service_LineNotifyPlus As New C_LineNotifyPlus

    ''' <summary>
    ''' Reads the settings that frmConfig saves. A value that was never saved keeps its default.
    ''' </summary>
    Public Sub LoadRegisty()
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(RegistryKey)
            adoConn = key.GetValue("adoConn", adoConn) & ""
            sqlconBosch = key.GetValue("sqlconBosch", sqlconBosch) & ""
            ckDB_Bosch = (key.GetValue("ckDB_Bosch", "False") & "") = "True"
            xIp = key.GetValue("xIp", xIp) & ""
            xPort = key.GetValue("xPort", xPort) & ""
            xPortEhome = Val(key.GetValue("xPortEhome", xPortEhome) & "")
            EhomeKey = key.GetValue("EhomeKey", EhomeKey) & ""
            IP_Cloud = key.GetValue("IP_Cloud", IP_Cloud) & ""
            relogT1 = key.GetValue("relogT1", relogT1) & ""
            relogT2 = key.GetValue("relogT2", relogT2) & ""
            ckReboot = key.GetValue("ckReboot", ckReboot) & ""
        End Using
    End Sub

    ''' <summary>
    ''' The person code of an event: the employee number in formatpersonCode, or with the Bosch
    ''' database on, the person of the card number when the Bosch list knows it.
    ''' </summary>
    Public Function PersonCodeOf(ByVal employeeNo As String, ByVal cardNo As String) As String
        If ckDB_Bosch AndAlso C_APIEventLog.MemLine.ContainsKey(cardNo & "") Then Return C_APIEventLog.MemLine(cardNo)
        Return If(IsNumeric(employeeNo), Format(Val(employeeNo), formatpersonCode), employeeNo & "")
    End Function

    ''' <summary>
    ''' Records one access event of PersonCode (see PersonCodeOf): seconds are dropped unless
    ''' UseSecound is on, and an event already recorded is not recorded again. True when a new
    ''' record was written.
    ''' </summary>
    Public Function SaveTimeRecord(ByVal PersonCode As String, ByVal timeRecord As DateTime, ByVal MachID As String, ByVal temperature As String) As Boolean
        If PersonCode = "" Then Return False
        If UseSecound <> "True" Then timeRecord = timeRecord.AddSeconds(-timeRecord.Second)
        Dim c As New connExecute(0)
        Dim command = Sub(sql As String)
                          c.sqlStr = sql
                          c.cmdConnection()
                          c.sqlParameter_Value("@p1", "NV", PersonCode)
                          c.sqlParameter_Value("@p2", "NV", timeRecord.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
                          c.sqlParameter_Value("@p3", "NM", Val(MachID))
                      End Sub
        Try
            command("select count(*) from ZFP_TimeRecord where PersonCode=? and TimeRecord=? and MachID=?")
            If CInt(c.ExecuteScalar("", Nothing)) > 0 Then Return False
            command("insert into ZFP_TimeRecord(PersonCode,TimeRecord,MachID,Temperature) values(?,?,?,?)")
            c.sqlParameter_Value("@p4", "NV", temperature & "")
            Return c.ExecuteNonQuery() > 0
        Finally
            c.Close()
        End Try
    End Function

    ''' <summary>
    ''' A terminal's JSON, its time texts kept as they are written.
    ''' </summary>
    Public Function ParseJson(ByVal text As String) As JObject
        Return JObject.Load(New Newtonsoft.Json.JsonTextReader(New IO.StringReader(text)) With {.DateParseHandling = Newtonsoft.Json.DateParseHandling.None})
    End Function

    ''' <summary>
    ''' The wall-clock time of a terminal's ISAPI time text, as in 2026-12-14T08:00:00+07:00.
    ''' </summary>
    Public Function EventTime(ByVal text As String) As DateTime
        Return DateTimeOffset.Parse(text, CultureInfo.InvariantCulture).DateTime
    End Function

    ''' <summary>
    ''' Reads the access events between T1 and T2 from the EHome terminal lUserID (the AcsEvent
    ''' search, 30 at a time until all are read) and records each. Returns how many were read, or
    ''' -1 when the terminal does not answer.
    ''' </summary>
    Public Function RecordEvents(ByVal lUserID As Integer, ByVal MachID As String, ByVal T1 As DateTime, ByVal T2 As DateTime) As Integer
        Dim pos = 0
        Do
            Dim answer = C_ServiceHK.PTXML(lUserID, "/ISAPI/AccessControl/AcsEvent?format=json", "{""AcsEventCond"":{""searchID"":""1"",""searchResultPosition"":" & pos & ",""maxResults"":30,""major"":5,""minor"":0,""startTime"":""" & T1.ToString("yyyy-MM-ddTHH:mm:sszzz", CultureInfo.InvariantCulture) & """,""endTime"":""" & T2.ToString("yyyy-MM-ddTHH:mm:sszzz", CultureInfo.InvariantCulture) & """}}")
            If answer = "" Then Return -1
            Dim acs = ParseJson(answer)("AcsEvent")
            For Each ev In If(acs("InfoList"), New JArray())
                SaveTimeRecord(PersonCodeOf(ev.Value(Of String)("employeeNoString"), ev.Value(Of String)("cardNo")), EventTime(ev.Value(Of String)("time")), MachID, ev.Value(Of String)("currTemperature"))
                pos += 1
            Next
            If acs.Value(Of String)("responseStatusStrg") <> "MORE" Then Return pos
        Loop
    End Function
End Module
