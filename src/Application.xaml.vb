Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Threading

Partial Public Class Application

    ' Last-chance handlers so unexpected errors are reported instead of the
    ' app disappearing without a trace.
    Protected Overrides Sub OnStartup(ByVal e As System.Windows.StartupEventArgs)
        AddHandler DispatcherUnhandledException, AddressOf OnDispatcherUnhandledException
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnDomainUnhandledException
        AddHandler TaskScheduler.UnobservedTaskException, AddressOf OnUnobservedTaskException
        MyBase.OnStartup(e)
    End Sub

    ' UI thread exception: surface it as an error message so the user sees
    ' what happened and can carry on.
    Private Sub OnDispatcherUnhandledException(ByVal sender As Object, ByVal e As DispatcherUnhandledExceptionEventArgs)
        Dim logPath As String = WriteCrashLog("UI thread", e.Exception)
        ShowError(e.Exception, logPath, "The operation was stopped, but the application is still running.")
        ' Marking it handled stops WPF from rethrowing, which would otherwise end the process
        ' after the message is shown.
        e.Handled = True
    End Sub

    ' Non-UI thread exception: the process is going down regardless, so we
    ' can only try to warn the user before it does.
    Private Sub OnDomainUnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        ' ExceptionObject need not be an Exception, so ex can be Nothing here; both helpers
        ' fall back to generic text for that case.
        Dim ex As Exception = TryCast(e.ExceptionObject, Exception)
        Dim logPath As String = WriteCrashLog("background thread", ex)
        ShowError(ex, logPath, "The application has to close.")
    End Sub

    ' A fire-and-forget task threw. Log it and mark it observed.
    Private Sub OnUnobservedTaskException(ByVal sender As Object, ByVal e As UnobservedTaskExceptionEventArgs)
        WriteCrashLog("unobserved task", e.Exception)
        e.SetObserved()
    End Sub

    Private Shared Function WriteCrashLog(ByVal source As String, ByVal ex As Exception) As String
        Dim report As New StringBuilder()
        report.AppendLine(String.Format("==== {0:yyyy-MM-dd HH:mm:ss}  ({1}) ====", DateTime.Now, source))
        report.AppendLine(If(ex?.ToString(), "(no exception details)"))
        report.AppendLine()
        ' The application folder is tried first and the temp folder second; the first append
        ' that succeeds decides the returned path.
        For Each dir As String In New String() {AppContext.BaseDirectory, Path.GetTempPath()}
            Try
                Dim logFile As String = Path.Combine(dir, "crash.log")
                File.AppendAllText(logFile, report.ToString())
                Return logFile
            Catch writeError As Exception
            End Try
        Next
        ' This is reached only when both writes failed; ShowError then leaves out the "saved
        ' to" line.
        Return Nothing
    End Function

    Private Sub ShowError(ByVal ex As Exception, ByVal logPath As String, ByVal outcome As String)
        Dim message As String = If(ex?.Message, "An unexpected error occurred.") _
            & vbCrLf & vbCrLf _
            & If(logPath IsNot Nothing, "Details were saved to: " & logPath & vbCrLf, "") _
            & outcome
        Try
            ' The background-thread handler runs off the UI thread, so the window has to be
            ' reached through the dispatcher; Invoke also blocks until the user dismisses the
            ' message.
            Dispatcher.Invoke(Sub()
                                  ' MainWindow can be Nothing or another type early in startup
                                  ' or late in shutdown, so a plain MessageBox is the
                                  ' fallback.
                                  Dim main = TryCast(MainWindow, PositronPixelFoundry.MainWindow)
                                  If main IsNot Nothing Then
                                      main.ShowGlassMessage(message, "Unexpected error", MessageBoxImage.Error)
                                  Else
                                      MessageBox.Show(message, "Unexpected error", MessageBoxButton.OK, MessageBoxImage.Error)
                                  End If
                              End Sub)
        Catch displayError As Exception
            ' Nothing further can be done from here - just make sure the
            ' failure to warn the user does not itself throw.
        End Try
    End Sub

End Class
