Namespace My
    ' The application framework's start: Form1 is the main form, and the program ends when it closes.
    Partial Friend Class MyApplication
        Public Sub New()
            MyBase.New(ApplicationServices.AuthenticationMode.Windows)
            IsSingleInstance = False
            EnableVisualStyles = True
            ShutdownStyle = ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        Protected Overrides Sub OnCreateMainForm()
            MainForm = Global.WindowsApplication1.Form1
        End Sub
    End Class
End Namespace
