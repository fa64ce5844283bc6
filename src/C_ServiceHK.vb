Imports System.Runtime.InteropServices
Imports System.Text
Imports Newtonsoft.Json

''' <summary>
''' The EHome service: listens for terminals on IP_server:Port_server through the EHome SDK, turns
''' each registration into a C_MachineEHome in C_MachineEHome.Mem2 and takes it out when the
''' terminal goes off line.
''' </summary>
Public Class C_ServiceHK
    Public FilePath_Facehttp As String = ""
    Public IP_server As String = ""
    Public Port_server As Integer
    Public EhomeKey As String = ""
    Public IP_Cloud As String = ""
    ''' <summary>
    ''' Set once the service listens; Nothing means no terminal can be reached.
    ''' </summary>
    Public ck_manchineEhome As C_MachineEHome
    ''' <summary>
    ''' Made in the constructor, so these helpers exist even when listening fails.
    ''' </summary>
    Public CkConnec As C_CkConnec
    Public cThreading As C_Threading
    Public Service_APIEventLog As New C_APIEventLog
    Dim Main As Mainserver
    Dim listenHandle As Integer = -1
    ''' <summary>
    ''' Kept in a field so the delegate handed to the SDK stays referenced, and is not collected,
    ''' for as long as the listener may call it.
    ''' </summary>
    Dim registerCB As HCEHomeCMS.DEVICE_REGISTER_CB

    Public Sub New(ByVal xMain As Mainserver)
        Main = xMain
        CkConnec = New C_CkConnec
        cThreading = New C_Threading(xMain)
    End Sub

    Public Sub OnstartServer()
        registerCB = AddressOf RegisterCB_
        ' IP_server, Port_server and EhomeKey must be set before this call; a negative handle
        ' means the SDK did not start listening.
        listenHandle = HCEHomeCMS.NET_ECMS_StartListen(IP_server, Port_server, EhomeKey, registerCB)
        If listenHandle < 0 Then
            Main.WriteError_To_Listbox("EHome Listen Fail : " & IP_server & ":" & Port_server)
            Exit Sub
        End If
        ' Set only after listening starts; the off-line branch of RegisterCB_ calls through it.
        ck_manchineEhome = New C_MachineEHome(Main)
        Main.WriteError_To_Listbox("EHome Listen : " & IP_server & ":" & Port_server)
    End Sub

    ''' <summary>
    ''' A registration is accepted only when RegisterEhome gives a MachID above zero, so a device
    ''' with no number there is refused; every data type other than ENUM_DEV_ON is handled as the
    ''' terminal going off line.
    ''' </summary>
    Private Function RegisterCB_(ByVal lUserID As Integer, ByVal dwDataType As Integer, ByVal DeviceID As String, ByVal DeviceSerial As String) As Boolean
        If dwDataType = HCEHomeCMS.ENUM_DEV_ON Then
            Dim m As New C_MachineEHome(Main)
            Return Val(m.RegisterEhome(DeviceID, lUserID, DeviceSerial).MachID & "") > 0
        End If
        Dim offline = ck_manchineEhome.UpdateTimetoDatabase(lUserID)
        Main.WriteText_To_Listbox(offline & " --> Disconnect : " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
        Return True
    End Function

    Public Sub EHome_Closing()
        HCEHomeCMS.NET_ECMS_StopListen(listenHandle)
        ck_manchineEhome = Nothing
    End Sub

    ''' <summary>
    ''' Carries one ISAPI request to the terminal lUserID through the SDK's pass-through call and
    ''' returns its answer, or "" when it can't be reached.
    ''' </summary>
    Public Shared Function PTXML(ByVal lUserID As Integer, ByVal url As String, ByVal body As String) As String
        ' Answers longer than 64 KiB are cut to this size.
        Const dwOutputLen As Integer = 65536
        Dim struPTXML As New HCEHomeCMS.NET_EHOME_PTXML_PARAM
        ' The URL goes in the system's default code page and the body as UTF-8; both lengths are
        ' byte counts, not character counts.
        Dim byUrl = Encoding.Default.GetBytes(url)
        Dim byInput = Encoding.UTF8.GetBytes(body)
        struPTXML.pRequestUrl = Marshal.AllocHGlobal(byUrl.Length)
        Marshal.Copy(byUrl, 0, struPTXML.pRequestUrl, byUrl.Length)
        struPTXML.dwRequestUrlLen = CUInt(byUrl.Length)
        ' At least one byte is allocated so an empty body, as Reboot and Info send, still gives a
        ' usable pointer, while dwInSize stays 0.
        struPTXML.pInBuffer = Marshal.AllocHGlobal(Math.Max(byInput.Length, 1))
        Marshal.Copy(byInput, 0, struPTXML.pInBuffer, byInput.Length)
        struPTXML.dwInSize = CUInt(byInput.Length)
        struPTXML.pOutBuffer = Marshal.AllocHGlobal(dwOutputLen)
        ' Zeroed first, so after the call the unused tail is all zero bytes and TrimEnd(ChrW(0))
        ' leaves only the answer.
        Marshal.Copy(New Byte(dwOutputLen - 1) {}, 0, struPTXML.pOutBuffer, dwOutputLen)
        struPTXML.dwOutSize = dwOutputLen
        struPTXML.byRes = New Byte(31) {}
        Dim ptrCfg = Marshal.AllocHGlobal(Marshal.SizeOf(struPTXML))
        ' False because ptrCfg is fresh memory with no earlier structure to release; the SDK reads
        ' the pointers inside it, so the three buffers must stay allocated until after the call.
        Marshal.StructureToPtr(struPTXML, ptrCfg, False)
        Dim strOutput = ""
        If HCEHomeCMS.NET_ECMS_PutPTXMLConfig(lUserID, ptrCfg) Then
            Dim byOutput(dwOutputLen - 1) As Byte
            ' The answer is copied out before the buffers are freed below; when the call fails,
            ' strOutput stays empty.
            Marshal.Copy(struPTXML.pOutBuffer, byOutput, 0, dwOutputLen)
            strOutput = Encoding.UTF8.GetString(byOutput).TrimEnd(ChrW(0))
        End If
        Marshal.FreeHGlobal(struPTXML.pRequestUrl)
        Marshal.FreeHGlobal(struPTXML.pInBuffer)
        Marshal.FreeHGlobal(struPTXML.pOutBuffer)
        Marshal.FreeHGlobal(ptrCfg)
        Return strOutput
    End Function

    ''' <summary>
    ''' The statusCode of an ISAPI answer; 0 when there is none.
    ''' </summary>
    Public Shared Function StatusCode(ByVal answer As String) As Integer
        Try
            ' An empty or non-JSON answer, as PTXML gives when the terminal cannot be reached,
            ' ends in the Catch, so callers treat anything but 1 as a failure.
            Return JsonConvert.DeserializeObject(Of ResponseStatus)(answer).statusCode
        Catch ex As Exception
            Return 0
        End Try
    End Function
End Class

''' <summary>
''' Requests to a connected EHome terminal that answer with a status.
''' </summary>
Public Class C_CkConnec
    Public Function Reboot(ByVal machine As C_MachineEHome, ByVal main As Mainserver) As Boolean
        Return Send(machine, main, "/ISAPI/System/reboot", "", "Reboot")
    End Function

    Public Function Settime(ByVal machine As C_MachineEHome, ByVal main As Mainserver) As Boolean
        ' localTime carries the server's clock with its UTC offset, so the text ends in an offset
        ' such as +07:00.
        Dim json = "{""Time"":{""timeMode"":""manual"",""localTime"":""" & Now.ToString("yyyy-MM-ddTHH:mm:sszzz", Globalization.CultureInfo.InvariantCulture) & """}}"
        Return Send(machine, main, "/ISAPI/System/time?format=json", json, "Set Time")
    End Function

    Private Function Send(ByVal machine As C_MachineEHome, ByVal main As Mainserver, ByVal url As String, ByVal json As String, ByVal name As String) As Boolean
        ' Same test as C_MachineCommand.Send, but the list line names the terminal by DeviceID_
        ' rather than MachID.
        Dim ok = C_ServiceHK.StatusCode(C_ServiceHK.PTXML(machine.m_iUserID, url, json)) = 1
        main.WriteText_To_Listbox(machine.DeviceID_ & "--> " & name & If(ok, " OK ", " Fail ") & Now.ToString("dd-MM-yyyy HH:mm:ss"))
        Return ok
    End Function
End Class

''' <summary>
''' Reads a connected EHome terminal's information into the list.
''' </summary>
Public Class C_Threading
    Dim Main As Mainserver

    Public Sub New(ByVal xMain As Mainserver)
        Main = xMain
    End Sub

    Public Sub Info(ByVal machine As C_MachineEHome, ByVal text As String)
        ' The raw deviceInfo JSON is written to the list as it comes; an empty answer shows as
        ' Fail.
        Dim answer = C_ServiceHK.PTXML(machine.m_iUserID, "/ISAPI/System/deviceInfo?format=json", "")
        Main.WriteText_To_Listbox(machine.DeviceID_ & "--> Info : " & text & If(answer = "", "Fail", answer))
    End Sub
End Class
