''' <summary>
''' Keeps one in-memory record per connected terminal and keeps it in step with that terminal's
''' ZFM_Machine row. All instances share the Mem2 dictionary, keyed by device ID. RegisterEhome is
''' the entry point. It either reuses a live record, or fills this instance through getDataDeviceID,
''' which finds or creates the row by serial number, then stamps Last_Time and adds the instance to
''' Mem2. loadMachine later refreshes the card, finger and validation flags of a registered record,
''' and UpdateTimetoDatabase drops a record found by user ID. GenSN_Code decides validation by
''' comparing a digit form of the serial with the decrypted stored code.
''' </summary>
Public Class C_MachineEHome
    ''' <summary>
    ''' -1 marks a record as not live: ckEhome and RegisterEhome reuse a stored record only when
    ''' this is 0 or more.
    ''' </summary>
    Public m_iUserID As Integer = -1
    Public DeviceID_ As String = ""
    Public ckActive_Time As Date
    Public LastTime As Date = Now
    Public LastTimeEvenlog As Date = Now
    ''' <summary>
    ''' Set only at registration: reload about six hours later, and relog one hour later.
    ''' </summary>
    Public LastTime_Reload As Date
    Public LastTime_Relog As Date
    Public ConnecTime As Date = Now
    Public MachID As String = ""
    Public chkCard As Boolean = False
    Public chkFinger As Boolean = False
    Public Remark As String = ""
    Public SN As String = ""
    Public IsValidate As Boolean = False
    Public DeviceType As String = "att"
    Public MachName As String = ""
    ''' <summary>
    ''' Shared by every instance and created by the first constructor call, so it exists once any
    ''' instance does.
    ''' </summary>
    Public Shared Mem2 As Dictionary(Of String, C_MachineEHome)

    Dim Main As Mainserver

    Public Sub New(ByVal xMain As Mainserver)
        Main = xMain
        If Mem2 Is Nothing Then Mem2 = New Dictionary(Of String, C_MachineEHome)
    End Sub
    Public Sub getDataDeviceID(ByVal DeviceID As String, ByVal sn_ As String)
        ' MachID is a String, so this stores "0". RegisterEhome treats Val(MachID) <= 0 as a
        ' failed load.
        MachID = 0
' After every insert or update the row is read again, so the fields below always come from the
' stored row. The SN is corrected before the IPAddress, and each correction takes its own pass.
' A failed insert or update ends the load with MachID 0.
Reload:
        ''Ham Tra ve du lieu theo DevcieID
        Dim da As Mydata
        Dim ds As New DataSet

        Dim dr As connExecute

        da = New Mydata(adoConn)
        Try
            ds.Tables("ZFM_Machine").Clear()
        Catch ex As Exception

        End Try
        ' The row is found by serial, not by device ID, so a terminal that reconnects from a new
        ' address finds its old row.
        sqlStr = "SELECT * FROM ZFM_Machine Where SN='" & Replace(sn_, "'", "''") & "'  "  'Vi C78 khong co thong tin ว่า
        Call da.GetDataset(ds, sqlStr, "ZFM_Machine", False)
        If ds.Tables("ZFM_Machine").Rows.Count > 0 Then
            MachID = ds.Tables("ZFM_Machine").Rows(0)("MachID") & ""
            ' VB's <> is an exact comparison, so a stored SN that the query matched but that
            ' differs in any character is rewritten to sn_.
            If ds.Tables("ZFM_Machine").Rows(0)("SN") & "" <> sn_ Then
                dr = New connExecute(0)
                dr.Open()
                Try
                    dr.sqlStr = " update ZFM_Machine set SN='" & Replace(sn_, "'", "''") & "' where MachID= " & MachID & " "
                    dr.cmdConnection()
                    dr.ExecuteNonQuery()

                Catch ex As Exception
                    dr.Close()
                    MachID = 0
                    Exit Sub
                End Try
                dr.Close()
                GoTo Reload
            ElseIf (DeviceID & "") <> ds.Tables("ZFM_Machine").Rows(0)("IPAddress") & "" Then
                dr = New connExecute(0)
                dr.Open()
                Try
                    dr.sqlStr = " update ZFM_Machine Set IPAddress='" & Replace(DeviceID, "'", "''") & "' where MachID= " & MachID & " "
                    dr.cmdConnection()
                    dr.ExecuteNonQuery()

                Catch ex As Exception
                    dr.Close()
                    MachID = 0
                    Exit Sub
                End Try
                dr.Close()
                GoTo Reload

            End If


            DeviceID_ = ds.Tables("ZFM_Machine").Rows(0)("IPAddress") & ""
            SN = ds.Tables("ZFM_Machine").Rows(0)("SN") & ""
            MachName = ds.Tables("ZFM_Machine").Rows(0)("MachName") & ""
            Try
                ' A null or non-boolean column throws here and keeps the previous value, which is
                ' False on a new instance.
                chkCard = ds.Tables("ZFM_Machine").Rows(0)("chkCard")
            Catch ex As Exception

            End Try
            Try
                chkFinger = ds.Tables("ZFM_Machine").Rows(0)("chkFinger")
            Catch ex As Exception
            End Try
            Remark = ds.Tables("ZFM_Machine").Rows(0)("Remark") & ""
            ' A row just inserted has an empty SN_Code, so it loads as not validated and logs the
            ' registration prompt.
            IsValidate = GenSN_Code(SN, ds.Tables("ZFM_Machine").Rows(0)("SN_Code") & "")
            DeviceType = ds.Tables("ZFM_Machine").Rows(0)("DeviceType") & ""
            If IsValidate = False Then
                Main.WriteText_To_Listbox(DeviceID & "--> " & "กรุณาลงทะเบียนเครื่องสแกน !!!")
            End If
            Exit Sub
        Else
            '
            dr = New connExecute(0)
            dr.Open()
            Try
                ' A new row uses DeviceID as both name and address, with card and finger off and
                ' type 'att'. After the reload it goes through the found-row branch above.
                dr.sqlStr = "Insert into ZFM_Machine(MachName,SN,SN_Code,IPAddress,chkCard,chkFinger,DeviceType) values('" & Replace(DeviceID, "'", "''") & "','" & Replace(sn_, "'", "''") & "','','" & Replace(DeviceID, "'", "''") & "',0,0,'att')"
                dr.cmdConnection()
                dr.ExecuteNonQuery()

            Catch ex As Exception
                dr.Close()
                Exit Sub
            End Try
            dr.Close()
            GoTo Reload
        End If

    End Sub

    ''' <summary>
    ''' Returns the stored record if it is live, and this instance if the stored one is stale.
    ''' </summary>
    Public Function ckEhome(ByVal DeviceID As String) As C_MachineEHome
        If Mem2.ContainsKey(DeviceID) Then
            Dim m As C_MachineEHome
            m = Mem2(DeviceID)
            If m.m_iUserID >= 0 Then
                Return m
            End If
            Return Me
        End If
    End Function
    Public Function RegisterEhome(ByVal DeviceID As String, ByVal lUserID As Integer, ByVal sn_ As String) As C_MachineEHome
        If Mem2.ContainsKey(DeviceID) Then
            Dim m As C_MachineEHome
            m = Mem2(DeviceID)
            If m.m_iUserID >= 0 Then
                ' The terminal registered again: later requests and its off line go by the new ID.
                m.m_iUserID = lUserID
                Dim dr As connExecute
                dr = New connExecute(0)
                dr.Open()
                Try
                    ' The UPDATE error is swallowed: a failed timestamp does not stop the reused
                    ' record from being returned.
                    dr.sqlStr = "update ZFM_Machine set Last_Time = getdate() Where MachID=" & Val(m.MachID & "") & ""
                    dr.cmdConnection()
                    dr.ExecuteNonQuery()

                Catch ex As Exception
                End Try
                dr.Close()
                Return m
            End If
            ' The stale entry is removed so that the Add below does not fail on a duplicate key.
            Mem2.Remove(DeviceID)
        End If
        m_iUserID = lUserID
        DeviceID_ = DeviceID
        getDataDeviceID(DeviceID, sn_)
        ' A failed load returns this instance without adding it to Mem2, so the next registration
        ' of the device starts over.
        If Val(MachID & "") <= 0 Then
            Main.WriteText_To_Listbox(DeviceID & "--> " & "Connect Fail ")
            Return Me
        End If
        LastTime = Now

        Dim dr1 As connExecute
        dr1 = New connExecute(0)
        dr1.Open()
        Try
            dr1.sqlStr = "update ZFM_Machine set Last_Time = getdate() Where MachID=" & Val(MachID & "") & ""
            dr1.cmdConnection()
            dr1.ExecuteNonQuery()

        Catch ex As Exception
        End Try
        dr1.Close()
        ' Staggers reloads by registration order: with 2 records already in Mem2, the delay is 360
        ' + 3*5 = 375 minutes.
        LastTime_Reload = Now.AddMinutes(360 + (Mem2.Count + 1) * 5)
        LastTime_Relog = Now.AddHours(1)
        Mem2.Add(DeviceID, Me)
        Main.WriteText_To_Listbox(DeviceID & " --> Connect : " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
        Return Me
    End Function
    Public Function UpdateTimetoDatabase(m_iUserID As Integer) As String
        ' Matches every record in Mem2 by user ID, not by device ID.
        Dim matches = From m In Mem2.Values Where m.m_iUserID = m_iUserID Select m
        Dim DeviceID = ""
        ' With no match, or with more than one, nothing is removed and "" is returned.
        If matches.Count = 1 Then
            DeviceID = matches(0).DeviceID_
            Mem2.Remove(matches(0).DeviceID_)
        End If
        Return DeviceID
    End Function
    Public Sub loadMachine(ByVal m_iUserID As String)
        ' The parameter holds a device ID and is compared against DeviceID_.
        Dim matches = From m In Mem2.Values Where m.DeviceID_ = m_iUserID Select m
        If matches.Count = 1 Then
            Dim da As Mydata
            Dim ds As New DataSet

            da = New Mydata(adoConn)
            Try
                ds.Tables("ZFM_Machine").Clear()
            Catch ex As Exception

            End Try
            ' Matching on IPAddress works because getDataDeviceID sets it to the device ID when it
            ' loads the row.
            sqlStr = "SELECT * FROM ZFM_Machine Where IPAddress='" & Replace(m_iUserID, "'", "''") & "' "  'Vi C78 khong co thong tin ว่า
            Call da.GetDataset(ds, sqlStr, "ZFM_Machine", False)
            If ds.Tables("ZFM_Machine").Rows.Count > 0 Then
                Try
                    matches(0).chkCard = ds.Tables("ZFM_Machine").Rows(0)("chkCard")
                Catch ex As Exception

                End Try
                Try
                    matches(0).chkFinger = ds.Tables("ZFM_Machine").Rows(0)("chkFinger")
                Catch ex As Exception
                End Try
                matches(0).IsValidate = GenSN_Code(ds.Tables("ZFM_Machine").Rows(0)("SN") & "", ds.Tables("ZFM_Machine").Rows(0)("SN_Code") & "")
                ' An unregistered terminal gets the prompt and returns early, before the success
                ' message.
                If matches(0).IsValidate = False Then
                    Main.WriteText_To_Listbox(matches(0).DeviceID_ & "--> " & "กรุณาลงทะเบียนเครื่องสแกน !!!")
                    Exit Sub
                End If
                Main.WriteText_To_Listbox(matches(0).DeviceID_ & "--> " & "ลงทะเบียนเครื่องสแกน สำเร็จ")

            End If
        End If
    End Sub

    Public Function GenSN_Code(sn As String, SN_Code As String) As Boolean
        Dim xx As New HexEncrypt
        ' Short serials are left-padded: "AB12" becomes "000000000AB12", which takes the
        ' non-19-character branch.
        sn = sn.PadLeft(13, "0")
        Try
            ' An empty SN_Code always fails validation.
            If sn = "" Or SN_Code = "" Then Return False
            Try
                ' For a 19-character serial, the first 3 characters are dropped and every 0
                ' becomes 1. For example, "ABC1234567890123456" gives "1234567891123456", which
                ' must equal the decrypted code.
                If sn.Length = 19 Then
                    If sn.Substring(3).Replace("0", "1") = xx.Decrypt(SN_Code) Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Dim xg = ""
                    ' Each non-digit becomes "0" and digits are kept. "000000000AB12" gives
                    ' "0000000000012", and then "1111111111112" after the 0-to-1 replacement
                    ' below.
                    For Each s In sn.ToCharArray
                        If IsNumeric(s) = True Then
                            If xg = "" Then
                                xg = s
                            Else
                                xg = xg & s
                            End If
                        Else
                            If xg = "" Then
                                xg = s.ToString.Replace(s, "0")
                            Else
                                xg = xg & s.ToString.Replace(s, "0")
                            End If
                        End If

                    Next
                    If xg.Replace("0", "1") = xx.Decrypt(SN_Code) Then
                        Return True
                    Else
                        Return False
                    End If

                End If
            Catch ex As Exception
                ' A failure in Decrypt, such as a malformed code, counts as not validated instead
                ' of propagating.
                Return False
            End Try

        Catch ex As Exception
            Return False
        End Try
        Return False
    End Function
End Class
