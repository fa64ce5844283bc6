Imports System.Data.Odbc

''' <summary>
''' One ODBC connection to the database named by adoConn and the command run on it. The SQL is
''' SQL Server's, with ? markers whose values are added in marker order with sqlParameter_Value.
''' </summary>
Public Class connExecute
    Public sqlStr As String = ""
    Dim conn As OdbcConnection
    Dim cmd As OdbcCommand
    Dim timeOut As Integer

    ''' <summary>
    ''' xTimeOut is the command timeout in seconds; 0 waits as long as the command takes.
    ''' </summary>
    Public Sub New(ByVal xTimeOut As Integer)
        timeOut = xTimeOut
        conn = New OdbcConnection(adoConn)
    End Sub

    Public Sub Open()
        If conn.State <> ConnectionState.Open Then conn.Open()
    End Sub

    Public Sub Close()
        conn.Close()
    End Sub

    ''' <summary>
    ''' A new command for sqlStr, with no values yet; the connection is opened when it is not.
    ''' </summary>
    Public Sub cmdConnection()
        Open()
        cmd = New OdbcCommand(sqlStr, conn)
        cmd.CommandTimeout = timeOut
    End Sub

    ''' <summary>
    ''' The command takes the current sqlStr and drops the values of the one before.
    ''' </summary>
    Public Sub cmdTxt()
        cmd.CommandText = sqlStr
        cmd.Parameters.Clear()
    End Sub

    ''' <summary>
    ''' xType "NM" adds a number, "NV" a Unicode text.
    ''' </summary>
    Public Sub sqlParameter_Value(ByVal xName As String, ByVal xType As String, ByVal xValue As Object)
        Dim p As New OdbcParameter(xName, If(xType = "NM", OdbcType.Double, OdbcType.NVarChar))
        p.Value = If(xValue, DBNull.Value)
        cmd.Parameters.Add(p)
    End Sub

    Public Function ExecuteNonQuery() As Integer
        Return cmd.ExecuteNonQuery()
    End Function

    ''' <summary>
    ''' An empty sql runs the command as it stands (sqlStr and its values).
    ''' </summary>
    Public Function ExecuteScalar(ByVal sql As String, ByVal params() As OdbcParameter) As Object
        Return Prepare(sql, params).ExecuteScalar()
    End Function

    Public Function ExecuteReader(ByVal sql As String, ByVal params() As OdbcParameter, ByVal behavior As CommandBehavior) As IDataReader
        Return Prepare(sql, params).ExecuteReader(behavior)
    End Function

    Private Function Prepare(ByVal sql As String, ByVal params() As OdbcParameter) As OdbcCommand
        If sql <> "" Then
            sqlStr = sql
            cmdConnection()
        End If
        If params IsNot Nothing Then cmd.Parameters.AddRange(params)
        Return cmd
    End Function
End Class
