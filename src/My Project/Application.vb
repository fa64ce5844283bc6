Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.Config.Mainserver
            ' Under Mono the window handle is made only after Load, and until then Invoke from the
            ' listener thread runs on that thread; made here, it is the UI thread's as on Windows.
            Dim handle = Me.MainForm.Handle
        End Sub
    End Class
End Namespace
