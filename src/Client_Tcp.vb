Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

''' <summary>
''' One HTTP request that a terminal posts to the web server: an access event as JSON, alone or in
''' a multipart body with its pictures. The event becomes a time record, the pictures are kept,
''' the terminal gets its answer and the LINE notice goes out. Anything else (a heartbeat, no JSON)
''' is answered and logged only.
''' </summary>
Public Class Client_Tcp
    Public mySocket As Socket
    Dim Main As Mainserver
    ''' <summary>
    ''' Keeps each byte as one character, so pictures come out of the text unchanged.
    ''' </summary>
    Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)

    Public Sub New(ByVal xMain As Mainserver)
        Main = xMain
    End Sub

    ''' <summary>
    ''' data is the request followed by zero bytes.
    ''' </summary>
    Public Sub Analysis(ByVal data() As Byte)
        Dim raw = Latin1.GetString(data, 0, Array.FindLastIndex(data, Function(b) b <> 0) + 1)
        Dim headEnd = raw.IndexOf(vbCrLf & vbCrLf)
        Dim body = If(headEnd < 0, "", raw.Substring(headEnd + 4))
        Dim json As JObject = Nothing
        Dim pictures As New Dictionary(Of String, Byte())
        Dim boundary = Regex.Match(If(headEnd < 0, raw, raw.Substring(0, headEnd)), "boundary=""?([^"";\r\n]+)", RegexOptions.IgnoreCase)
        For Each part In If(boundary.Success, body.Split({"--" & boundary.Groups(1).Value}, StringSplitOptions.None), {vbCrLf & vbCrLf & body})
            Dim p = part.IndexOf(vbCrLf & vbCrLf)
            If p < 0 Then Continue For
            Dim content = part.Substring(p + 4)
            If content.EndsWith(vbCrLf) Then content = content.Substring(0, content.Length - 2)
            If part.Substring(0, p).ToLower().Contains("image/") Then
                pictures(If(part.Substring(0, p).ToLower().Contains("thermal"), "ThermalPic", "VisibleLightPic")) = Latin1.GetBytes(content)
            ElseIf json Is Nothing AndAlso content.TrimStart().StartsWith("{") Then
                json = ParseJson(Encoding.UTF8.GetString(Latin1.GetBytes(content)))
            End If
        Next
        If json Is Nothing Then
            Main.WriteText_To_Listbox("Web Server : no event " & mySocket.RemoteEndPoint.ToString())
            Answer()
            Exit Sub
        End If
        Dim c As New connExecute(0)
        c.sqlStr = "update ZFM_Machine set Last_Time=getdate() where IPAddress2=?"
        c.cmdConnection()
        c.sqlParameter_Value("@p1", "NV", json.Value(Of String)("ipAddress") & "")
        c.ExecuteNonQuery()
        Dim ev = json("AccessControllerEvent")
        Dim PersonCode = If(ev Is Nothing, "", PersonCodeOf(ev.Value(Of String)("employeeNoString"), ev.Value(Of String)("cardNo")))
        If PersonCode = "" Then
            Main.WriteText_To_Listbox("Web Server : " & json.Value(Of String)("eventType") & " " & json.Value(Of String)("ipAddress"))
            c.Close()
            Answer()
            Exit Sub
        End If
        Dim MachID = c.ExecuteScalar("select MachID from ZFM_Machine where IPAddress2=?", {New Odbc.OdbcParameter("@p1", json.Value(Of String)("ipAddress") & "")}) & ""
        Dim known = CInt(c.ExecuteScalar("select count(*) from ZFP_Person where PersonCode=?", {New Odbc.OdbcParameter("@p1", PersonCode)})) > 0
        c.Close()
        If Not known AndAlso Not chkUnRegisPerson Then
            Main.WriteText_To_Listbox("Web Server : " & PersonCode & " unregistered, not recorded")
            Answer()
            Exit Sub
        End If
        Dim timeRecord = EventTime(json.Value(Of String)("dateTime"))
        Dim temperature = If(useTemp, ev.Value(Of String)("currTemperature") & "", "")
        Dim picture = SavePictures(pictures, PersonCode & "_" & timeRecord.ToString("yyyyMMddHHmmss"), temperature)
        Dim added = SaveTimeRecord(PersonCode, timeRecord, MachID, temperature), notify = added And Ck_LineNotifyPlus
        Answer()
        If added Then
            Main.WriteText_To_Listbox("Web Server : " & PersonCode & " " & timeRecord.ToString("dd-MM-yyyy HH:mm:ss") & " " & temperature)
            If notify Then Service_LineNotifyPlus.SendLine(PersonCode, timeRecord, MachID, temperature, picture)
        End If
    End Sub

    ''' <summary>
    ''' With a temperature, the pictures go to Temperature\VisibleLightPic and ThermalPic: kept as
    ''' .jpg when it is over TempOver, else without an extension (delFilePathServer clears those).
    ''' Without one, the picture goes to the photo path. Returns the visible picture's file.
    ''' </summary>
    Private Function SavePictures(ByVal pictures As Dictionary(Of String, Byte()), ByVal name As String, ByVal temperature As String) As String
        Dim saved = ""
        For Each pic In pictures
            Dim file As String
            If temperature <> "" And FilePath_temperature <> "" Then
                Dim over = TempOver <> "" AndAlso Val(temperature) > Val(TempOver)
                If Not over And pic.Key = "ThermalPic" Then Continue For
                file = FilePath_temperature & "\" & pic.Key & "\" & name & If(over, ".jpg", "")
            ElseIf pathPhoto <> "" And pic.Key = "VisibleLightPic" Then
                file = pathPhoto & "\" & name & ".jpg"
            Else
                Continue For
            End If
            IO.File.WriteAllBytes(file, pic.Value)
            If pic.Key = "VisibleLightPic" Then saved = file
        Next
        Return saved
    End Function

    Private Sub Answer()
        Dim json = "{""statusCode"":1,""statusString"":""OK""}"
        mySocket.Send(Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Type: application/json" & vbCrLf & "Content-Length: " & json.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & json))
        mySocket.Shutdown(SocketShutdown.Send)
        mySocket.Close()
    End Sub
End Class
