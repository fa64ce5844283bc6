Imports System.Net.Sockets

''' <summary>
''' Access events that terminals post to the web server, and the LINE notices.
''' </summary>
<Collection("Program")>
Public Class WebServerTests
    ''' <summary>
    ''' File the stubs write received LINE notices to; STUB_DATA overrides the /tmp/tiger-stubs
    ''' folder.
    ''' </summary>
    Shared ReadOnly Received As String = If(Environment.GetEnvironmentVariable("STUB_DATA"), "/tmp/tiger-stubs") & "/received.txt"

    Sub New()
        ' The value is unused; only the access to Program.Form matters before the setup below.
        Dim started = Program.Form
        Program.Sql("delete from ZFM_Machine where IPAddress2='127.0.0.1'; insert into ZFM_Machine(MachName,SN,IPAddress,IPAddress2) values('web','SNWEB0001','web','127.0.0.1')")
        ' Malee Sook has code 000021 and LINE UID U-MALEE; terminals post employee number 21 for
        ' her and the records are counted under 000021.
        Program.Sql("delete from ZFP_Person where PersonID>=900; insert into ZFP_Person(PersonID,PersonCode,FnameT,LnameT,Cmb1ID,UID) values(901,'000021','Malee','Sook',1,'U-MALEE')")
        ' LINE and unregistered-person options start off, and temperature checking is on with a
        ' limit of 37.5.
        Program.Sql("update ZFM_ConfigServer set chkLinePerson=0,chkLineCmb=0,chkLineMach=0,chkUnRegisPerson=0,UseTemp=1,TempOver='37.5' where ID=1")
        ' The settings are reloaded so the server sees the rows just written; tests that change a
        ' setting call this again.
        Program.Form.getIPfromDB()
    End Sub

    Shared Function Records(ByVal PersonCode As String) As Integer
        Return CInt(Program.Sql("select count(*) from ZFP_TimeRecord where PersonCode=?", PersonCode))
    End Function

    ''' <summary>
    ''' Sends the request, and the part given as later a second after it.
    ''' </summary>
    Shared Function PostRaw(ByVal request As String, Optional ByVal later As String = "") As String
        ' Connects to the form's xPort on the local machine.
        Using c As New TcpClient("127.0.0.1", CInt(xPort))
            For Each part In {request, later}
                Dim bytes = Text.Encoding.UTF8.GetBytes(part)
                c.GetStream().Write(bytes, 0, bytes.Length)
                ' When later is given, a one-second pause follows each part, so the second part
                ' arrives separately from the first.
                If later <> "" Then Thread.Sleep(1000)
            Next
            ' ReadToEnd returns only once the server closes the connection, so the whole reply is
            ' returned.
            Return New StreamReader(c.GetStream()).ReadToEnd()
        End Using
    End Function

    <Fact>
    Public Sub EventIsRecordedOnceAndAnswered()
        Dim t As New Stubs.TerminalDevice("WEB", "SNWEB0001")
        Dim time As New DateTime(2026, 4, 1, 8, 30, 0)
        Program.Sql("delete from ZFP_TimeRecord where PersonCode='000021'")
        ' The same event is posted twice; both posts get 200 OK and the record count stays at 1.
        For i = 1 To 2
            Assert.StartsWith("HTTP/1.1 200 OK", t.PostEvent("127.0.0.1", CInt(xPort), "21", "", time))
            Assert.Equal(1, Records("000021"))
        Next
        ' The picture is named by code and the event time as yyyyMMddHHmmss: 000021 and 08:30 on 1
        ' April give 000021_20260401083000.jpg.
        Assert.True(File.Exists(pathPhoto & "/000021_20260401083000.jpg"))
        Assert.NotNull(Program.Sql("select Last_Time from ZFM_Machine where IPAddress2='127.0.0.1'"))
    End Sub

    <Fact>
    Public Sub TemperatureOverTheLimitKeepsBothPictures()
        Dim t As New Stubs.TerminalDevice("WEB", "SNWEB0001")
        ' 38.2 is over the 37.5 limit and 36.4 is not.
        t.PostEvent("127.0.0.1", CInt(xPort), "21", "38.2", New DateTime(2026, 4, 1, 9, 0, 0))
        t.PostEvent("127.0.0.1", CInt(xPort), "21", "36.4", New DateTime(2026, 4, 1, 10, 0, 0))
        Assert.True(File.Exists(FilePath_temperature & "/VisibleLightPic/000021_20260401090000.jpg"))
        Assert.True(File.Exists(FilePath_temperature & "/ThermalPic/000021_20260401090000.jpg"))
        ' For the normal reading the visible picture is kept without the .jpg extension and no
        ' thermal picture is kept.
        Assert.True(File.Exists(FilePath_temperature & "/VisibleLightPic/000021_20260401100000"))
        Assert.False(File.Exists(FilePath_temperature & "/ThermalPic/000021_20260401100000"))
        Assert.Equal("38.2", Program.Sql("select Temperature from ZFP_TimeRecord where PersonCode='000021' and TimeRecord='2026-04-01 09:00:00'"))
    End Sub

    <Fact>
    Public Sub UnregisteredPersonIsRecordedOnlyWhenTheSettingSaysSo()
        Dim t As New Stubs.TerminalDevice("WEB", "SNWEB0001")
        Program.Sql("delete from ZFP_TimeRecord where PersonCode='000404'")
        ' With chkUnRegisPerson at 0, employee 404 has no person row and nothing is stored; after
        ' the setting is turned on and reloaded, the same event is stored.
        t.PostEvent("127.0.0.1", CInt(xPort), "404", "", New DateTime(2026, 4, 2, 8, 0, 0))
        Assert.Equal(0, Records("000404"))
        Program.Sql("update ZFM_ConfigServer set chkUnRegisPerson=1 where ID=1")
        Program.Form.getIPfromDB()
        t.PostEvent("127.0.0.1", CInt(xPort), "404", "", New DateTime(2026, 4, 2, 8, 0, 0))
        Assert.Equal(1, Records("000404"))
    End Sub

    <Fact>
    Public Sub PlainJsonBodyIsRecordedAndRequestsWithoutAnEventAreOnlyAnswered()
        Program.Sql("delete from ZFP_TimeRecord where PersonCode='000021'")
        Dim json = "{""ipAddress"":""127.0.0.1"",""dateTime"":""2026-04-03T07:45:00+07:00"",""eventType"":""AccessControllerEvent"",""AccessControllerEvent"":{""employeeNoString"":""21""}}"
        ' Content-Length uses json.Length, which equals the byte count here because the body is
        ' ASCII.
        Assert.Contains("""statusCode"":1", PostRaw("POST /event HTTP/1.1" & vbCrLf & "Content-Type: application/json" & vbCrLf & "Content-Length: " & json.Length & vbCrLf & vbCrLf & json))
        Assert.Equal(1, Records("000021"))
        json = json.Replace("07:45", "07:46")
        ' Headers and body are sent a second apart to check that a split body is still read; the
        ' minute changes so the event is not a duplicate.
        PostRaw("POST /event HTTP/1.1" & vbCrLf & "Content-Length: " & json.Length & vbCrLf & vbCrLf, json)
        Assert.Equal(2, Records("000021"))
        Dim before = CInt(Program.Sql("select count(*) from ZFP_TimeRecord"))
        ' A post with an empty employee number and a plain GET are both answered 200 OK, but
        ' neither adds a record.
        Assert.StartsWith("HTTP/1.1 200 OK", New Stubs.TerminalDevice("WEB", "SNWEB0001").PostEvent("127.0.0.1", CInt(xPort), ""))
        Assert.StartsWith("HTTP/1.1 200 OK", PostRaw("GET / HTTP/1.1" & vbCrLf & vbCrLf))
        Assert.Equal(before, CInt(Program.Sql("select count(*) from ZFP_TimeRecord")))
        ' Some request in this test must be logged as a heartbeat from 127.0.0.1.
        Program.Until(Function() Program.ListText().Contains("Web Server : heartBeat 127.0.0.1"), "heartbeat logged")
    End Sub

    <Fact>
    Public Sub LineNoticeReachesThePersonOnlyWhenAsked()
        Dim t As New Stubs.TerminalDevice("WEB", "SNWEB0001")
        File.Delete(Received)
        ' The 08:00 event comes while chkLinePerson is 0, so it sends no notice.
        t.PostEvent("127.0.0.1", CInt(xPort), "21", "", New DateTime(2026, 4, 4, 8, 0, 0))
        Program.Sql("update ZFM_ConfigServer set chkLinePerson=1 where ID=1")
        Program.Form.getIPfromDB()
        ' Turning the setting on and reloading does not by itself send a notice for the earlier
        ' event.
        Assert.False(File.Exists(Received))
        t.PostEvent("127.0.0.1", CInt(xPort), "21", "", New DateTime(2026, 4, 4, 17, 0, 0))
        Program.Until(Function() File.Exists(Received), "LINE notice")
        Dim notice = File.ReadAllText(Received)
        Assert.Contains("to=U-MALEE", notice)
        Assert.Contains("Malee Sook", notice)
        Assert.Contains("04/04/2026 17:00:00", notice)
        ' The notice is for the 17:00 event only, with the time written as 04/04/2026 17:00:00.
        Assert.DoesNotContain("08:00:00", notice)
    End Sub
End Class
