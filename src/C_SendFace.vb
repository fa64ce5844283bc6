Imports System.IO
Imports Newtonsoft.Json

''' <summary>
''' Sends the faces of persons whose picture (PersonCode.jpg) is in FilePath_Face; the machine
''' fetches each picture from the web photo path FilePath_Facehttp.
''' </summary>
Public Class C_SendFace
    Inherits C_MachineCommand
    Dim withPicture As New List(Of String)

    Public Sub New(ByVal xMain As Mainserver)
        MyBase.New(xMain)
    End Sub

    ''' <summary>
    ''' Keeps the persons that have a picture; the others are listed and left out.
    ''' </summary>
    Public Sub CheckPicture()
        withPicture.Clear()
        For Each r As DataRow In dtZFP_Person.Rows
            If File.Exists(FilePath_Face & "\" & r("PersonCode") & ".jpg") Then
                withPicture.Add(r("PersonCode") & "")
            Else
                Main.WriteText_To_Listbox(MachID & "--> No Picture " & r("PersonCode"))
            End If
        Next
    End Sub

    Public Sub SendFace()
        For Each code In withPicture
            Dim json = JsonConvert.SerializeObject(New With {.faceLibType = "blackFD", .FDID = "1", .FPID = code, .faceURL = FilePath_Facehttp & "/" & code & ".jpg"})
            Send("/ISAPI/Intelligent/FDLib/FDSetUp?format=json", json, "Send Face " & code)
        Next
    End Sub
End Class
