' Stand-in for Hikvision's EHome SDK (HCEHomeCMS, a Windows DLL that can't be had here): the
' members the program calls. It listens on the EHome port for terminal stand-ins (stubs/Stubs.vb,
' "terminal"), which speak one JSON object a line: first {"deviceID","serial","key"}, then an answer
' {"body"} to each request {"url","body"} sent to them. A registration becomes the register
' callback with ENUM_DEV_ON, a closed connection the callback with ENUM_DEV_OFF.
Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports Newtonsoft.Json.Linq

Public Class HCEHomeCMS
    Public Const ENUM_DEV_ON As Integer = 0
    Public Const ENUM_DEV_OFF As Integer = 1

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_EHOME_PTXML_PARAM
        Public pRequestUrl As IntPtr
        Public dwRequestUrlLen As UInteger
        Public pInBuffer As IntPtr
        Public dwInSize As UInteger
        Public pOutBuffer As IntPtr
        Public dwOutSize As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public byRes() As Byte
    End Structure

    Public Delegate Function DEVICE_REGISTER_CB(ByVal lUserID As Integer, ByVal dwDataType As Integer, ByVal DeviceID As String, ByVal DeviceSerial As String) As Boolean

    Class Device
        Public Client As TcpClient
        Public Reader As StreamReader
        Public Writer As StreamWriter
        Public Answers As New Concurrent.BlockingCollection(Of String)
    End Class

    Shared listener As TcpListener
    Shared devices As New Dictionary(Of Integer, Device)
    Shared nextUserID As Integer = 0

    ''' <summary>
    ''' Starts listening; returns the listen handle, or -1 when the address can't be taken. A
    ''' terminal whose key is not the server's key (when one is set) is turned away.
    ''' </summary>
    Public Shared Function NET_ECMS_StartListen(ByVal IP As String, ByVal Port As Integer, ByVal Key As String, ByVal fnCB As DEVICE_REGISTER_CB) As Integer
        Try
            listener = New TcpListener(IPAddress.Parse(IP), Port)
            listener.Start()
        Catch ex As Exception
            Return -1
        End Try
        Dim l = listener
        Dim t As New Threading.Thread(Sub()
                                          Try
                                              Do
                                                  Dim c = l.AcceptTcpClient()
                                                  Threading.ThreadPool.QueueUserWorkItem(Sub() Serve(c, Key, fnCB))
                                              Loop
                                          Catch ex As Exception
                                          End Try
                                      End Sub)
        t.IsBackground = True
        t.Start()
        Return 0
    End Function

    Shared Sub Serve(ByVal c As TcpClient, ByVal Key As String, ByVal fnCB As DEVICE_REGISTER_CB)
        Dim d As New Device With {.Client = c, .Reader = New StreamReader(c.GetStream(), Encoding.UTF8), .Writer = New StreamWriter(c.GetStream(), New UTF8Encoding(False))}
        d.Writer.AutoFlush = True
        Dim lUserID As Integer
        Try
            Dim reg = JObject.Parse(d.Reader.ReadLine())
            If Key <> "" AndAlso reg.Value(Of String)("key") <> Key Then
                c.Close()
                Return
            End If
            SyncLock devices
                lUserID = nextUserID
                nextUserID += 1
                devices(lUserID) = d
            End SyncLock
            If Not fnCB(lUserID, ENUM_DEV_ON, reg.Value(Of String)("deviceID"), reg.Value(Of String)("serial")) Then
                Drop(lUserID)
                Return
            End If
            ' Every line after the registration answers a request, until the terminal closes.
            Do
                Dim line = d.Reader.ReadLine()
                If line Is Nothing Then Exit Do
                d.Answers.Add(line)
            Loop
        Catch ex As Exception
        End Try
        If Drop(lUserID) Then fnCB(lUserID, ENUM_DEV_OFF, "", "")
    End Sub

    Shared Function Drop(ByVal lUserID As Integer) As Boolean
        SyncLock devices
            If Not devices.ContainsKey(lUserID) Then Return False
            devices(lUserID).Client.Close()
            devices.Remove(lUserID)
            Return True
        End SyncLock
    End Function

    Public Shared Function NET_ECMS_StopListen(ByVal iHandle As Integer) As Boolean
        If listener Is Nothing Then Return False
        listener.Stop()
        For Each id In devices.Keys.ToArray()
            Drop(id)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Carries one ISAPI request (URL and body) to the terminal lUserID and writes its answer into
    ''' the output buffer. False when the terminal is not connected or does not answer in 10 s.
    ''' </summary>
    Public Shared Function NET_ECMS_PutPTXMLConfig(ByVal lUserID As Integer, ByVal lpPTXMLParam As IntPtr) As Boolean
        Dim p = CType(Marshal.PtrToStructure(lpPTXMLParam, GetType(NET_EHOME_PTXML_PARAM)), NET_EHOME_PTXML_PARAM)
        Dim url(CInt(p.dwRequestUrlLen) - 1) As Byte
        Marshal.Copy(p.pRequestUrl, url, 0, url.Length)
        Dim body(CInt(p.dwInSize) - 1) As Byte
        If body.Length > 0 Then Marshal.Copy(p.pInBuffer, body, 0, body.Length)
        Dim d As Device = Nothing
        SyncLock devices
            If Not devices.TryGetValue(lUserID, d) Then Return False
        End SyncLock
        Dim answer As String = Nothing
        Try
            SyncLock d
                d.Writer.WriteLine(New JObject(New JProperty("url", Encoding.Default.GetString(url)), New JProperty("body", Encoding.UTF8.GetString(body))).ToString(Newtonsoft.Json.Formatting.None))
                If Not d.Answers.TryTake(answer, 10000) Then Return False
            End SyncLock
            answer = JObject.Parse(answer).Value(Of String)("body")
        Catch ex As Exception
            Return False
        End Try
        Dim out = Encoding.UTF8.GetBytes(answer)
        Marshal.Copy(out, 0, p.pOutBuffer, Math.Min(out.Length, CInt(p.dwOutSize) - 1))
        Return True
    End Function
End Class
