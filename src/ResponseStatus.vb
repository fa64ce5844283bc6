''' <summary>
''' The JSON answers of a terminal's ISAPI requests, with the members the program reads.
''' </summary>
Public Class ResponseStatus
    Public statusCode As Integer
    Public statusString As String
End Class

''' <summary>
''' The answer of a face search (FDSearch).
''' </summary>
Public Class Root
    Public statusCode As Integer
    Public totalMatches As Integer
    Public MatchList As List(Of MatchListItem)
End Class

Public Class MatchListItem
    Public faceURL As String
End Class
