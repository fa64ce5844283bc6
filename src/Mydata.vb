Imports System.Data.Odbc

''' <summary>
''' Fills DataSet tables over ODBC. A non-empty second connection string (the Bosch database,
''' sqlconBosch) is read instead of the first.
''' </summary>
Public Class Mydata
    Dim connStr As String

    Public Sub New(ByVal xConn As String, Optional ByVal xConn2 As String = "", Optional ByVal xName As String = "")
        connStr = If(xConn2 <> "", xConn2, xConn)
    End Sub

    ''' <summary>
    ''' The rows read are added to the named table of ds.
    ''' </summary>
    Public Sub GetDataset(ByVal ds As DataSet, ByVal sql As String, ByVal tableName As String, ByVal xFlag As Boolean)
        Using conn As New OdbcConnection(connStr), da As New OdbcDataAdapter(sql, conn)
            da.Fill(ds, tableName)
        End Using
    End Sub
End Class
