Namespace My
    ' The VB application framework starts FormMain, so the default instance FormMain is the
    ' running window.
    Partial Friend Class MyApplication
        Public Sub New()
            MyBase.New(ApplicationServices.AuthenticationMode.Windows)
            IsSingleInstance = False
            ShutdownStyle = ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        Protected Overrides Sub OnCreateMainForm()
            MainForm = Global.videotexclient.FormMain
        End Sub
    End Class
End Namespace
