''' <summary>
''' String fields start as empty strings rather than Nothing, and LastTime holds the instance's
''' creation time until assigned.
''' </summary>
Public Class Line_PersonPlus
    Public LastTime As DateTime = DateTime.Now
    Public UID As String = ""

    Public Name_Surname As String = ""
    Public UIDGroup As String = ""
    Public DatabaseName As String = ""
    Public DepartmentName As String = ""
End Class

Public Class Line_MachinePlus
    Public LastTime As DateTime = DateTime.Now
    Public UID As String = ""
    Public UIDGroup As String = ""
    Public MachName As String = ""
    Public DatabaseName As String = ""
    Public DepartmentName As String = ""
    ''' <summary>
    ''' Each instance gets its own empty dictionary, so rows can be added without a null check.
    ''' </summary>
    Public TimeTable As New Dictionary(Of String, TimeRow)
    Public LastTime_Clr As DateTime = DateTime.Now
End Class


''' <summary>
''' Unlike the other classes' strings, these fields start as Nothing.
''' </summary>
Public Class TimeRow
    Public Temp As String
    Public PersonCode As String
End Class

Public Class Line_Person
    Public Name_Surname As String = ""
    Public Cm1Name As String = ""
    Public Cm2Name As String = ""
    Public PositionName As String = ""

End Class
