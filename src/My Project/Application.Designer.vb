Namespace My
    ' The VB application framework starts FormMain, so the default instance FormMain is the
    ' running window.
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            MainForm = Global.videotexclient.FormMain
        End Sub
    End Class
End Namespace
