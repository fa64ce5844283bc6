Imports System.Data.Odbc

''' <summary>
''' With the Bosch database on, the persons' card codes (ZFP_Person.CODEDATA, as the sync stores
''' them) are kept in memory, so that an event that carries a card number is recorded for the
''' person of that card.
''' </summary>
Public Class C_APIEventLog
    ''' <summary>
    ''' PersonCode by card code.
    ''' </summary>
    Public Shared MemLine As New Dictionary(Of String, String)

    Public Sub LoadMemLine()
        Dim c As New connExecute(0)
        Dim dt As New DataTable
        dt.Load(c.ExecuteReader("select PersonCode,CODEDATA from ZFP_Person where CODEDATA<>''", Nothing, CommandBehavior.Default))
        c.Close()
        SyncLock MemLine
            MemLine.Clear()
            For Each r As DataRow In dt.Rows
                MemLine(r("CODEDATA") & "") = r("PersonCode") & ""
            Next
        End SyncLock
    End Sub
End Class
