''' <summary>
''' Records a machine's access events of a time window as time records.
''' </summary>
Public Class C_GetLog
    Inherits C_MachineCommand

    Public Sub New(ByVal xMain As Mainserver, ByVal machine As C_Machine)
        MyBase.New(xMain)
    End Sub

    Public Sub get_log(ByVal T1 As Date, ByVal T2 As Date)
        Dim n = RecordEvents(m_lUserID, MachID, T1, T2)
        Main.WriteText_To_Listbox(MachID & "--> Get Log " & T1.ToString("dd-MM-yyyy HH:mm:ss") & " - " & T2.ToString("dd-MM-yyyy HH:mm:ss") & If(n < 0, " Fail", " : " & n))
    End Sub
End Class
