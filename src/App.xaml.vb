' Sets Turkish culture with a dd.MM.yyyy short date at startup and catches exceptions raised on
' the UI dispatcher. Each such exception is logged and marked handled so the app keeps running,
' but an out-of-memory error instead relaunches the executable and ends this process.
Imports System.Windows
Imports System.Globalization
Imports System.Threading
Imports System.Windows.Markup

Public Class Application

    Private Sub Application_DispatcherUnhandledException(ByVal sender As Object, ByVal e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
         Dim errlog As String = e.Exception.ToString()
        genel.errlogadd(errlog)
        ' Out-of-memory is detected by a text match on the full exception string; the new copy is
        ' started before this process is shut down and killed.
        If errlog.IndexOf("System.OutOfMemoryException:") <> -1 Then
            genel.errlogadd("Application reset starting...")
            System.Diagnostics.Process.Start(Application.ResourceAssembly.Location)
            Application.Current.Shutdown()
            System.Diagnostics.Process.GetCurrentProcess.Kill()
            End
        End If
        e.Handled = True
    End Sub

    Private Sub Application_Startup(ByVal sender As System.Object, ByVal e As System.Windows.StartupEventArgs) Handles Me.Startup
        Dim ci As New CultureInfo("tr-TR")
        ci.DateTimeFormat.ShortDatePattern = "dd.MM.yyyy"
        Thread.CurrentThread.CurrentCulture = ci
        Thread.CurrentThread.CurrentUICulture = ci
        ' Makes WPF bindings format dates and numbers with this culture instead of the default
        ' en-US.
        FrameworkElement.LanguageProperty.OverrideMetadata(GetType(FrameworkElement), _
        New FrameworkPropertyMetadata(XmlLanguage.GetLanguage( _
              CultureInfo.CurrentCulture.IetfLanguageTag)))
        ' A window named on the command line, such as frmNumarator, starts in place of MainWindow.
        If e.Args.Length > 0 Then StartupUri = New Uri(e.Args(0) & ".xaml", UriKind.Relative)
    End Sub
End Class
