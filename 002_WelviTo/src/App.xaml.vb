' At startup, the UI culture and the message-box styles are set from application resources; on
' exit, a log entry is written. Any UI-thread exception is marked handled and shown in a modal
' error window, unless a debugger is attached.
Imports C1.WPF
Imports C1.WPF.DateTimeEditors
Imports System.Windows.Threading

Class Application

    ' 应用程序级事件(例如 Startup、Exit 和 DispatcherUnhandledException)
    ' 可以在此文件中进行处理。
    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        SysLang = Resources("Sys_Language")
        ' Resources and formatting shown afterwards follow the language named by the Sys_Language
        ' resource.
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(SysLang)
        C1MessageBox.ContentStyle = Resources("stC1MessageBox")
        C1MessageBox.WindowStyle = Resources("C1WindowStyle")
    End Sub

    Private Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit
        UserLog(System.Windows.Application.Current.Resources("S_SYS019"), "")
    End Sub

    '**********全局未处理UI线程异常**************
    Private Sub Application_DispatcherUnhandledException(ByVal sender As Object, ByVal e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        ' With a debugger attached, the exception is left unhandled so that the debugger breaks on
        ' it.
        If Not System.Diagnostics.Debugger.IsAttached Then
            e.Handled = True
            BannerSel(sender, 1)
            Dim win As New C1Window
            Dim page As New ChildError(e.Exception)
            win.Style = Application.Current.Resources("C1WindowStyle")
            win.Header = CStr(Application.Current.Resources("C_Msg_Abnormal"))
            ' Gives the error page its window.
            page.W = win
            win.Content = page
            win.ShowMaximizeButton = False
            win.ShowMinimizeButton = False
            win.IsResizable = False
            win.CenterOnScreen()
            win.ShowModal()
        End If
    End Sub
End Class
