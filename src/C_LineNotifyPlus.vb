Imports System.Collections.Specialized
Imports System.Data.Odbc

''' <summary>
''' The LINE notices. The persons' LINE ids (ZFP_Person.UID, and their department's group id
''' ZFM_Cmb1.UID) and the machines' (ZFM_Machine.UID) are kept in memory; the notice of a recorded
''' event goes to SetURL for the person, the department group and the machine group, as
''' chkLinePerson, chkLineCmb and chkLineMach say, with the picture when Ck_LineNotifyImage is on.
''' </summary>
Public Class C_LineNotifyPlus
    Public MemLine As New Dictionary(Of String, Line_PersonPlus)
    Public MemLineMachine As New Dictionary(Of String, Line_MachinePlus)

    ''' <summary>
    ''' Loads every person, or with a code that person anew.
    ''' </summary>
    Public Sub LoadMemLine(ByVal code As String)
        Dim c As New connExecute(0)
        Dim dt As New DataTable
        dt.Load(c.ExecuteReader("select p.PersonCode,p.FnameT,p.LnameT,p.UID,c.UID as UIDGroup,c.Cmb1Name from ZFP_Person p left join ZFM_Cmb1 c on c.Cmb1ID=p.Cmb1ID where p.PersonCode=? or ?=''", {New OdbcParameter("@p1", code), New OdbcParameter("@p2", code)}, CommandBehavior.Default))
        c.Close()
        For Each r As DataRow In dt.Rows
            MemLine(r("PersonCode") & "") = New Line_PersonPlus With {.UID = r("UID") & "", .UIDGroup = r("UIDGroup") & "", .Name_Surname = Trim(r("FnameT") & " " & r("LnameT")), .DepartmentName = r("Cmb1Name") & ""}
        Next
    End Sub

    Public Sub LoadMemLineMachine()
        Dim c As New connExecute(0)
        Dim dt As New DataTable
        dt.Load(c.ExecuteReader("select MachID,MachName,UID from ZFM_Machine", Nothing, CommandBehavior.Default))
        c.Close()
        For Each r As DataRow In dt.Rows
            MemLineMachine(r("MachID") & "") = New Line_MachinePlus With {.UID = r("UID") & "", .MachName = r("MachName") & ""}
        Next
    End Sub

    ''' <summary>
    ''' Sends the notice of one recorded event; a person or machine not in memory is loaded first.
    ''' </summary>
    Public Sub SendLine(ByVal PersonCode As String, ByVal timeRecord As DateTime, ByVal MachID As String, ByVal temperature As String, ByVal picture As String)
        If Not MemLine.ContainsKey(PersonCode) Then LoadMemLine(PersonCode)
        If Not MemLineMachine.ContainsKey(MachID) Then LoadMemLineMachine()
        Dim p = If(MemLine.ContainsKey(PersonCode), MemLine(PersonCode), New Line_PersonPlus)
        Dim m = If(MemLineMachine.ContainsKey(MachID), MemLineMachine(MachID), New Line_MachinePlus)
        Dim who = LoadPerson(PersonCode)
        Dim text = If(SendLang = "EN",
            "Name : " & who.Name_Surname & vbLf & "Department : " & who.Cm1Name & vbLf & "Section : " & who.Cm2Name & vbLf & "Position : " & who.PositionName & vbLf & "Time : ",
            "ชื่อ : " & who.Name_Surname & vbLf & "แผนก : " & who.Cm1Name & vbLf & "ฝ่าย : " & who.Cm2Name & vbLf & "ตำแหน่ง : " & who.PositionName & vbLf & "เวลา : ") &
            timeRecord.ToString("dd/MM/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & vbLf & m.MachName & If(temperature = "", "", " " & temperature & " °C")
        If chkLinePerson Then Post(p.UID, text, picture)
        If chkLineCmb Then Post(p.UIDGroup, text, picture)
        If chkLineMach Then Post(m.UID, text, picture)
    End Sub

    Private Function LoadPerson(ByVal PersonCode As String) As Line_Person
        Dim c As New connExecute(0)
        Dim dt As New DataTable
        dt.Load(c.ExecuteReader("select p.FnameT,p.LnameT,c1.Cmb1Name,c2.Cmb2Name,ps.PositionName from ZFP_Person p left join ZFM_Cmb1 c1 on c1.Cmb1ID=p.Cmb1ID left join ZFM_Cmb2 c2 on c2.Cmb2ID=p.Cmb2ID left join ZFM_Position ps on ps.PositionID=p.PositionID where p.PersonCode=?", {New OdbcParameter("@p1", PersonCode)}, CommandBehavior.Default))
        c.Close()
        If dt.Rows.Count = 0 Then Return New Line_Person With {.Name_Surname = PersonCode}
        Dim r = dt.Rows(0)
        Return New Line_Person With {.Name_Surname = Trim(r("FnameT") & " " & r("LnameT")), .Cm1Name = r("Cmb1Name") & "", .Cm2Name = r("Cmb2Name") & "", .PositionName = r("PositionName") & ""}
    End Function

    Private Sub Post(ByVal uid As String, ByVal text As String, ByVal picture As String)
        If uid = "" Then Exit Sub
        Dim values As New NameValueCollection From {{"to", uid}, {"message", text}}
        If Ck_LineNotifyImage And picture <> "" Then values.Add("imageFile", Convert.ToBase64String(IO.File.ReadAllBytes(picture)))
        Using w As New MyWebClient
            w.UploadValues(SetURL, values)
        End Using
    End Sub
End Class
