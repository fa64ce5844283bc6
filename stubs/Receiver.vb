' Stand-in for the LINE / event receivers: an HTTP listener at the address the settings give
' (SetURL) that answers OK to every request and keeps what it got, one line a request
' ("METHOD path body", the body URL-decoded), in a file and on its output.
Module Receiver
    ''' <summary>
    ''' receiver [port] [file]
    ''' </summary>
    Sub Run(ByVal args() As String)
        Dim port = If(args.Length > 1, args(1), "8095")
        Dim file = If(args.Length > 2, args(2), "received.txt")
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("receiver on 127.0.0.1:" & port & " -> " & file)
        Do
            Dim ctx = listener.GetContext()
            Dim body = New StreamReader(ctx.Request.InputStream, Encoding.UTF8).ReadToEnd()
            Dim line = ctx.Request.HttpMethod & " " & ctx.Request.RawUrl & " " & WebUtility.UrlDecode(body).Replace(vbCr, " ").Replace(vbLf, " ")
            Console.WriteLine(line)
            IO.File.AppendAllText(file, line & vbLf)
            Dim ok = Encoding.UTF8.GetBytes("{""status"":200,""message"":""ok""}")
            ctx.Response.OutputStream.Write(ok, 0, ok.Length)
            ctx.Response.Close()
        Loop
    End Sub
End Module
