Imports Newtonsoft.Json.Linq

''' <summary>
''' Reads a machine's users into ZFP_Person where their PersonCode is missing; with case_ "Face"
''' their face pictures are fetched into FilePath_Face too.
''' </summary>
Public Class C_getUserMachineToDB
    Inherits C_MachineCommand
    ''' <summary>
    ''' "Face" also fetches each user's face picture; any other value reads users only.
    ''' </summary>
    Dim case_ As String

    Public Sub New(ByVal xMain As Mainserver, ByVal machine As C_Machine, ByVal xCase As String)
        MyBase.New(xMain)
        case_ = xCase
    End Sub

    Public Sub getData_MachineToDB()
        ' pos counts the users read so far and is the next page's searchResultPosition; added
        ' counts new ZFP_Person rows.
        Dim pos = 0, added = 0
        Dim c As New connExecute(0)
        Do
            ' Pages of 30: with 65 users the requests start at 0, 30 and 60, and the third page of
            ' 5 ends the loop once its status is not MORE.
            Dim answer = C_ServiceHK.PTXML(m_lUserID, "/ISAPI/AccessControl/UserInfo/Search?format=json", "{""UserInfoSearchCond"":{""searchID"":""1"",""searchResultPosition"":" & pos & ",""maxResults"":30}}")
            If answer = "" Then
                Main.WriteText_To_Listbox(MachID & "--> Get User Fail")
                Exit Do
            End If
            Dim search = ParseJson(answer)("UserInfoSearch")
            ' A page without UserInfo is read as empty.
            For Each u In If(search("UserInfo"), New JArray())
                pos += 1
                Dim code = u.Value(Of String)("employeeNo")
                If CInt(c.ExecuteScalar("select count(*) from ZFP_Person where PersonCode=?", {New Odbc.OdbcParameter("@p1", code)})) = 0 Then
                    ' PersonID is max+1 computed in the same statement (1 on an empty table); the
                    ' terminal's name goes whole into FnameT, with the three IDs fixed at 1 and
                    ' privilege 0.
                    c.sqlStr = "insert into ZFP_Person(PersonID,PersonCode,PersonCardID,FnameT,LnameT,Cmb1ID,Cmb2ID,PositionID,privilege_) select coalesce(max(PersonID),0)+1,?,'',?,'',1,1,1,0 from ZFP_Person"
                    c.cmdConnection()
                    c.sqlParameter_Value("@p1", "NV", code)
                    c.sqlParameter_Value("@p2", "NV", u.Value(Of String)("name"))
                    c.ExecuteNonQuery()
                    added += 1
                End If
                ' Runs for every user read, known or new, and overwrites any picture of the same
                ' name.
                If case_ = "Face" Then GetFace(code)
            Next
            If search.Value(Of String)("responseStatusStrg") <> "MORE" Then Exit Do
        Loop
        c.Close()
        Main.WriteText_To_Listbox(MachID & "--> Get User : " & pos & " New : " & added)
    End Sub

    Private Sub GetFace(ByVal code As String)
        Dim answer = C_ServiceHK.PTXML(m_lUserID, "/ISAPI/Intelligent/FDLib/FDSearch?format=json", "{""searchResultPosition"":0,""maxResults"":1,""faceLibType"":""blackFD"",""FDID"":""1"",""FPID"":""" & code & """}")
        Try
            Dim face = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Root)(answer)
            Using w As New MyWebClient
                ' An empty answer, no match or a failed download all land in the Catch and are
                ' listed, and the caller's loop goes on.
                w.DownloadFile(face.MatchList(0).faceURL, FilePath_Face & "\" & code & ".jpg")
            End Using
        Catch ex As Exception
            Main.WriteText_To_Listbox(MachID & "--> Get Face Fail " & code)
        End Try
    End Sub
End Class
