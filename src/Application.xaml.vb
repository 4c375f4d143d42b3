Class Application

    ' Eventos a nivel de aplicación, por ejemplo Startup, Exit o DispatcherUnhandledException
    ' se pueden controlar en este archivo.

    Private Sub App_DispatcherUnhandledException(sender As Object, e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException

        MsgBox("error :" & e.Exception.Message & vbCrLf & e.Exception.StackTrace)

    End Sub

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup

        ' The theme name has to be set before UpdateApplicationThemeName applies it. Startup runs
        ' before the start window opens, so that window uses the theme.
        DevExpress.Xpf.Core.ApplicationThemeHelper.ApplicationThemeName = "DXStyle"
        DevExpress.Xpf.Core.ApplicationThemeHelper.UpdateApplicationThemeName()

    End Sub

End Class
