' Stand-in for SQL Server: a relay in front of MariaDB (started with sql_mode=MSSQL, which takes
' [names]). It passes the MariaDB protocol through both ways and rewrites the text of each query
' the client sends (COM_QUERY, COM_STMT_PREPARE), turning the few T-SQL forms the program's SQL uses
' into MariaDB's. Everything else goes on unchanged and MariaDB does the real work.
Imports System.Text.RegularExpressions

Public Module SqlRelay
    ReadOnly Rules As String(,) = {
        {"getdate\(\)", "now()"},
        {"^(\s*select\s+)top\s+(\d+)\s+(.*?);?\s*$", "$1$3 limit $2"},
        {"DATEDIFF\s*\(\s*(\w+)\s*,", "TIMESTAMPDIFF($1,"},
        {"CONVERT\s*\(\s*VARCHAR\s*\((\d+)\)\s*,\s*([^,()]+?)\s*,\s*2\s*\)", "LEFT(HEX($2),$1)"},
        {"IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)", "AUTO_INCREMENT"},
        {"\[(numeric|smallint|datetime)\]", "$1"},
        {"\s(NON)?CLUSTERED\b|\bON\s+\[PRIMARY\]", ""},
        {"^(\s*alter\s+table\s+\S+\s+add\s+)(?!constraint\b|\()(.*?);?\s*$", "$1($2)"},
        {"\)\s*ALTER\s+TABLE\s+(\S+)\s+ADD\s+CONSTRAINT\s+\S+\s+DEFAULT\s*(\(.*\))\s+FOR\s+(\S+)\s*$", "); ALTER TABLE $1 ALTER $3 SET DEFAULT $2"}}

    Public Function Translate(ByVal sql As String) As String
        For i = 0 To Rules.GetLength(0) - 1
            sql = Regex.Replace(sql, Rules(i, 0), Rules(i, 1), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Next
        Return sql
    End Function

    ''' <summary>
    ''' sql [listen port] [MariaDB port]: relays 127.0.0.1:1433 to MariaDB on 127.0.0.1:3307.
    ''' </summary>
    Public Sub Run(ByVal args() As String)
        Dim listenPort = If(args.Length > 1, CInt(args(1)), 1433)
        Dim dbPort = If(args.Length > 2, CInt(args(2)), 3307)
        Dim listener As New TcpListener(IPAddress.Loopback, listenPort)
        listener.Start()
        Console.WriteLine("sql relay 127.0.0.1:" & listenPort & " -> 127.0.0.1:" & dbPort)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim server As New TcpClient("127.0.0.1", dbPort) With {.NoDelay = True}
            client.NoDelay = True
            Dim clientStream = client.GetStream(), serverStream = server.GetStream()
            Dim t1 As New Thread(Sub() Copy(serverStream, clientStream, False, client))
            Dim t2 As New Thread(Sub() Copy(clientStream, serverStream, True, server))
            t1.IsBackground = True
            t2.IsBackground = True
            t1.Start()
            t2.Start()
        Loop
    End Sub

    ''' <summary>
    ''' Copies packets (3-byte length, sequence number, payload) from one side to the other; on the
    ''' client's side a query that starts a command (sequence 0, COM_QUERY or COM_STMT_PREPARE) is
    ' translated.
    ''' </summary>
    Sub Copy(ByVal source As Stream, ByVal target As Stream, ByVal fromClient As Boolean, ByVal other As TcpClient)
        Try
            Do
                Dim head = ReadFull(source, 4)
                Dim payload = ReadFull(source, head(0) Or (CInt(head(1)) << 8) Or (CInt(head(2)) << 16))
                If fromClient AndAlso head(3) = 0 AndAlso payload.Length > 0 AndAlso (payload(0) = 3 OrElse payload(0) = 22) Then
                    Dim sql = Translate(Encoding.UTF8.GetString(payload, 1, payload.Length - 1))
                    payload = {payload(0)}.Concat(Encoding.UTF8.GetBytes(sql)).ToArray()
                    head = {CByte(payload.Length And 255), CByte((payload.Length >> 8) And 255), CByte(payload.Length >> 16), CByte(0)}
                End If
                Dim packet = head.Concat(payload).ToArray()
                target.Write(packet, 0, packet.Length)
            Loop
        Catch ex As Exception
            other.Close()
        End Try
    End Sub

    Function ReadFull(ByVal s As Stream, ByVal n As Integer) As Byte()
        Dim buf(n - 1) As Byte
        Dim got = 0
        Do While got < n
            Dim r = s.Read(buf, got, n - got)
            If r <= 0 Then Throw New EndOfStreamException()
            got += r
        Loop
        Return buf
    End Function
End Module
