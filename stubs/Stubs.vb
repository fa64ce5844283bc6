' The stand-in programs, one per mode: "sql" (SQL Server relay), "terminal" (a Hikvision terminal)
' and "receiver" (the LINE / event receiver). See README.
Module Stubs
    Sub Main(ByVal args() As String)
        Select Case If(args.Length > 0, args(0), "")
            Case "sql" : SqlRelay.Run(args)
            Case "terminal" : Terminal.Run(args)
            Case "receiver" : Receiver.Run(args)
            Case Else : Console.WriteLine("Stubs.exe sql|terminal|receiver ...")
        End Select
    End Sub
End Module
