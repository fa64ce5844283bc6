' Stand-in for a Hikvision access-control / temperature terminal. It registers over EHome with its
' DeviceID and serial (the JSON-line protocol of stubs/HCEHomeCMS.vb), answers the ISAPI requests
' the program sends, through EHome and as plain HTTP on its own port on 127.0.0.1, keeps the users,
' faces and fingerprints sent to it in memory, answers event searches from the events given to it,
' and posts an access event (JSON and a picture, multipart) to the program's web server.
Imports System.Drawing
Imports Newtonsoft.Json.Linq

Public Class TerminalDevice
    Public DeviceID As String
    Public Serial As String
    Public Users As New SortedDictionary(Of String, JToken)
    Public Faces As New SortedDictionary(Of String, String)
    Public Fingers As New SortedDictionary(Of String, String)
    Public Events As New List(Of JObject)
    Public Log As New List(Of String)
    Dim ehome As TcpClient
    Dim http As HttpListener

    Public Sub New(ByVal xDeviceID As String, ByVal xSerial As String)
        DeviceID = xDeviceID
        Serial = xSerial
    End Sub

    ''' <summary>
    ''' Registers with the EHome server and answers its requests until Disconnect.
    ''' </summary>
    Public Sub Connect(ByVal host As String, ByVal port As Integer, Optional ByVal key As String = "")
        ehome = New TcpClient(host, port)
        Dim reader As New StreamReader(ehome.GetStream(), Encoding.UTF8)
        Dim writer As New StreamWriter(ehome.GetStream(), New UTF8Encoding(False)) With {.AutoFlush = True}
        writer.WriteLine(New JObject(New JProperty("deviceID", DeviceID), New JProperty("serial", Serial), New JProperty("key", key)).ToString(Newtonsoft.Json.Formatting.None))
        Background(Function()
                       Dim line = reader.ReadLine()
                       If line Is Nothing Then Return False
                       Dim req = JObject.Parse(line)
                       writer.WriteLine(New JObject(New JProperty("body", Answer(req.Value(Of String)("url"), req.Value(Of String)("body")))).ToString(Newtonsoft.Json.Formatting.None))
                       Return True
                   End Function)
    End Sub

    ''' <summary>
    ''' Runs one step after another on a background thread while they return True and throw nothing.
    ''' </summary>
    Shared Sub Background(ByVal [step] As Func(Of Boolean))
        Dim t As New Thread(Sub()
                                Try
                                    Do While [step]()
                                    Loop
                                Catch ex As Exception
                                End Try
                            End Sub)
        t.IsBackground = True
        t.Start()
    End Sub

    Public Sub Disconnect()
        ehome.Close()
    End Sub

    ''' <summary>
    ''' Answers ISAPI requests as plain HTTP on 127.0.0.1:port.
    ''' </summary>
    Public Sub ListenHttp(ByVal port As Integer)
        http = New HttpListener()
        http.Prefixes.Add("http://127.0.0.1:" & port & "/")
        http.Start()
        Background(Function()
                       Dim ctx = http.GetContext()
                       Dim out = Encoding.UTF8.GetBytes(Answer(ctx.Request.RawUrl, New StreamReader(ctx.Request.InputStream).ReadToEnd()))
                       ctx.Response.OutputStream.Write(out, 0, out.Length)
                       ctx.Response.Close()
                       Return True
                   End Function)
    End Sub

    Public Sub StopHttp()
        http.Close()
    End Sub

    ''' <summary>
    ''' Adds an access event that event searches will find.
    ''' </summary>
    Public Sub AddEvent(ByVal employeeNo As String, ByVal time As DateTime, Optional ByVal temperature As String = "")
        SyncLock Events
            Dim ev As New JObject(New JProperty("major", 5), New JProperty("minor", 75), New JProperty("time", time.ToString("yyyy-MM-ddTHH:mm:ss") & "+07:00"), New JProperty("employeeNoString", employeeNo))
            If temperature <> "" Then ev("currTemperature") = CDbl(Val(temperature))
            Events.Add(ev)
        End SyncLock
    End Sub

    Shared ReadOnly OK As String = "{""statusCode"":1,""statusString"":""OK""}"

    Public Function Answer(ByVal url As String, ByVal body As String) As String
        SyncLock Me
            Log.Add(url & " " & body)
            Console.WriteLine(DeviceID & " <- " & url & " " & body)
            Dim req = If(body.Trim().StartsWith("{"), JObject.Load(New Newtonsoft.Json.JsonTextReader(New StringReader(body)) With {.DateParseHandling = Newtonsoft.Json.DateParseHandling.None}), New JObject())
            Dim path = url.Split("?"c)(0).ToLower()
            Select Case True
                ' Unlike a real terminal, this stub changes nothing here: a time with a body is
                ' answered OK without setting any clock, and a reboot only answers OK, with no
                ' restart and no dropped EHome connection.
                Case path.EndsWith("/system/reboot"), path.EndsWith("/system/time") AndAlso body <> ""
                    Return OK
                Case path.EndsWith("/system/time")
                    ' The time given is the host's own clock with a fixed +07:00 offset, where a
                    ' real terminal gives its own clock in its configured time zone.
                    Return "{""Time"":{""localTime"":""" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "+07:00""}}"
                Case path.EndsWith("/system/deviceinfo")
                    Return New JObject(New JProperty("DeviceInfo", New JObject(New JProperty("deviceName", DeviceID), New JProperty("serialNumber", Serial)))).ToString()
                Case path.EndsWith("/userinfo/setup")
                    Users(req("UserInfo").Value(Of String)("employeeNo")) = req("UserInfo")
                Case path.EndsWith("/userinfo/delete")
                    For Each e In req("UserInfoDelCond")("EmployeeNoList")
                        Users.Remove(e.Value(Of String)("employeeNo"))
                    Next
                Case path.EndsWith("/userinfo/search")
                    Return Page("UserInfoSearch", "UserInfo", Users.Values.ToList(), req("UserInfoSearchCond"))
                Case path.EndsWith("/fdlib/fdsetup")
                    ' Only the URL is kept. A real terminal fetches the picture from faceURL and
                    ' fails the call when it can't; this stub answers OK for any URL, reachable or
                    ' not.
                    Faces(req.Value(Of String)("FPID")) = req.Value(Of String)("faceURL")
                Case path.EndsWith("/fdlib/fdsearch/delete")
                    For Each e In req("FPID")
                        Faces.Remove(e.Value(Of String)("value"))
                    Next
                Case path.EndsWith("/fdlib/fdsearch")
                    Dim found = From f In Faces Where req.Value(Of String)("FPID") Is Nothing OrElse f.Key = req.Value(Of String)("FPID") Select New JObject(New JProperty("FPID", f.Key), New JProperty("faceURL", f.Value))
                    Return New JObject(New JProperty("statusCode", 1), New JProperty("totalMatches", found.Count()), New JProperty("MatchList", New JArray(found))).ToString()
                Case path.EndsWith("/fingerprintdownload")
                    Fingers(req("FingerPrintCfg").Value(Of String)("employeeNo") & "/" & req("FingerPrintCfg").Value(Of String)("fingerPrintID")) = req("FingerPrintCfg").Value(Of String)("fingerData")
                Case path.EndsWith("/fingerprint/delete")
                    For Each k In Fingers.Keys.Where(Function(x) x.StartsWith(req("FingerPrintDelete")("EmployeeNoDetail").Value(Of String)("employeeNo") & "/")).ToList()
                        Fingers.Remove(k)
                    Next
                Case path.EndsWith("/acsevent")
                    Dim cond = req("AcsEventCond")
                    ' Only the time range of the condition is used, and each offset is dropped
                    ' before comparing. The major and minor event types, which a real terminal
                    ' filters by, are ignored, so every stored event in the range matches.
                    Dim T1 = DateTimeOffset.Parse(cond.Value(Of String)("startTime")).DateTime, T2 = DateTimeOffset.Parse(cond.Value(Of String)("endTime")).DateTime
                    SyncLock Events
                        Return Page("AcsEvent", "InfoList", Events.Where(Function(e) DateTimeOffset.Parse(e.Value(Of String)("time")).DateTime >= T1 AndAlso DateTimeOffset.Parse(e.Value(Of String)("time")).DateTime <= T2).Cast(Of JToken).ToList(), cond)
                    End SyncLock
                Case Else
                    Return "{""statusCode"":4,""statusString"":""Invalid Operation""}"
            End Select
            Return OK
        End SyncLock
    End Function

    ''' <summary>
    ''' One page of a search: maxResults items from searchResultPosition, "MORE" while more remain.
    ''' </summary>
    Shared Function Page(ByVal name As String, ByVal listName As String, ByVal items As List(Of JToken), ByVal cond As JToken) As String
        Dim pos = cond.Value(Of Integer)("searchResultPosition"), max = cond.Value(Of Integer)("maxResults")
        Dim part = items.Skip(pos).Take(max).ToList()
        Return New JObject(New JProperty(name, New JObject(New JProperty("searchID", cond.Value(Of String)("searchID")),
            New JProperty("responseStatusStrg", If(part.Count = 0, "NO MATCH", If(pos + part.Count < items.Count, "MORE", "OK"))),
            New JProperty("numOfMatches", part.Count), New JProperty("totalMatches", items.Count), New JProperty(listName, New JArray(part))))).ToString()
    End Function

    ''' <summary>
    ''' Posts an access event (or, with no employee or card number, a heartbeat) to the web server at
    ''' host:port as one multipart request, with a picture, and a thermal picture when it carries a
    ''' temperature; returns the server's answer.
    ''' </summary>
    Public Function PostEvent(ByVal host As String, ByVal port As Integer, ByVal employeeNo As String, Optional ByVal temperature As String = "", Optional ByVal time As DateTime = Nothing, Optional ByVal cardNo As String = "") As String
        If time = Nothing Then time = Now
        Dim ev As New JObject(New JProperty("ipAddress", "127.0.0.1"), New JProperty("dateTime", time.ToString("yyyy-MM-ddTHH:mm:ss") & "+07:00"), New JProperty("eventType", If(employeeNo & cardNo = "", "heartBeat", "AccessControllerEvent")))
        If employeeNo & cardNo <> "" Then
            ev("AccessControllerEvent") = New JObject(New JProperty("deviceName", DeviceID), New JProperty("majorEventType", 5), New JProperty("subEventType", 75), New JProperty("employeeNoString", employeeNo), New JProperty("cardNo", cardNo))
            If temperature <> "" Then ev("AccessControllerEvent")("currTemperature") = CDbl(Val(temperature))
        End If
        Dim boundary = "MIME_boundary"
        Dim ms As New MemoryStream()
        Dim add = Sub(partHead As String, data As Byte())
                      Dim h = Encoding.UTF8.GetBytes("--" & boundary & vbCrLf & partHead & vbCrLf & "Content-Length: " & data.Length & vbCrLf & vbCrLf)
                      ms.Write(h, 0, h.Length)
                      ms.Write(data, 0, data.Length)
                      ms.Write(Encoding.ASCII.GetBytes(vbCrLf), 0, 2)
                  End Sub
        add("Content-Disposition: form-data; name=""AccessControllerEvent""" & vbCrLf & "Content-Type: application/json", Encoding.UTF8.GetBytes(ev.ToString()))
        If employeeNo & cardNo <> "" Then
            Dim pic As New MemoryStream()
            ' The picture is a blank 8 by 8 JPEG, and it is sent again as the thermal picture; a
            ' real terminal sends the images it captured.
            Using b As New Bitmap(8, 8)
                b.Save(pic, Imaging.ImageFormat.Jpeg)
            End Using
            add("Content-Disposition: form-data; name=""Picture""; filename=""Picture.jpg""" & vbCrLf & "Content-Type: image/jpeg", pic.ToArray())
            If temperature <> "" Then add("Content-Disposition: form-data; name=""ThermalPicture""; filename=""ThermalPicture.jpg""" & vbCrLf & "Content-Type: image/jpeg", pic.ToArray())
        End If
        Dim tail = Encoding.ASCII.GetBytes("--" & boundary & "--" & vbCrLf)
        ms.Write(tail, 0, tail.Length)
        Dim head = Encoding.ASCII.GetBytes("POST /event HTTP/1.1" & vbCrLf & "Host: " & host & ":" & port & vbCrLf & "Content-Type: multipart/form-data; boundary=" & boundary & vbCrLf & "Content-Length: " & ms.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
        Using c As New TcpClient(host, port)
            Dim s = c.GetStream()
            Dim all = head.Concat(ms.ToArray()).ToArray()
            s.Write(all, 0, all.Length)
            Return New StreamReader(s).ReadToEnd()
        End Using
    End Function
End Class

Module Terminal
    ''' <summary>
    ''' terminal DeviceID serial [EHome host:port] [HTTP port] [key], then commands on standard input:
    ''' event employeeNo yyyy-MM-ddTHH:mm:ss [temperature] | post host:port employeeNo [temperature] |
    ''' show | quit
    ''' </summary>
    Sub Run(ByVal args() As String)
        Dim t As New TerminalDevice(args(1), args(2))
        Dim ehome = If(args.Length > 3, args(3), "127.0.0.1:7660").Split(":"c)
        t.Connect(ehome(0), CInt(ehome(1)), If(args.Length > 5, args(5), ""))
        t.ListenHttp(If(args.Length > 4, CInt(args(4)), 8081))
        Console.WriteLine("terminal " & t.DeviceID & " registered at " & String.Join(":", ehome))
        Do
            Dim line = Console.ReadLine()
            If line Is Nothing OrElse line = "quit" Then Exit Do
            Dim w = line.Split(" "c)
            Try
                Select Case w(0)
                    Case "event" : t.AddEvent(w(1), DateTime.Parse(w(2)), If(w.Length > 3, w(3), ""))
                    Case "post" : Console.WriteLine(t.PostEvent(w(1).Split(":"c)(0), CInt(w(1).Split(":"c)(1)), If(w.Length > 2, w(2), ""), If(w.Length > 3, w(3), "")))
                    Case "show"
                        Console.WriteLine("users: " & String.Join(", ", t.Users.Keys) & vbLf & "faces: " & String.Join(", ", t.Faces.Keys) & vbLf & "fingers: " & String.Join(", ", t.Fingers.Keys) & vbLf & "events: " & t.Events.Count)
                End Select
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try
        Loop
        t.Disconnect()
    End Sub
End Module
