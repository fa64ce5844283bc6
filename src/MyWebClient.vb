Imports System.Net

Public Class MyWebClient
    Inherits WebClient

    ''' <summary>
    ''' WebClient calls this for every request, so each download or upload made through this client
    ''' gets the longer timeout.
    ''' </summary>
    Protected Overrides Function GetWebRequest(uri As System.Uri) As System.Net.WebRequest
        Dim w As WebRequest = MyBase.GetWebRequest(uri)
        w.Timeout = 1200000 '20 minutes
        Return w
    End Function

End Class
