Imports Xilium.CefGlue
Imports CefGlue
Imports JalleRio
Module MainModule
    Private Const _logMax As Integer = 100

    Private _jsConnector As New JsConnector
    Private _log As New List(Of String)

    <STAThread>
    Public Sub Main()
        Try
            ' Both handlers are attached before any CEF work, so failures during startup are still
            ' logged.
            AddHandler Logging.LogMessageEvent, AddressOf LogEvent
            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledErrorHandler
            ' CEF starts its child processes by relaunching this same executable; in those, the
            ' call below does the child's work and the program stops here without initialising the
            ' application.
            If RunIfCefGlueSecondaryProcess() Then Exit Sub
            General.Init()
            StartupCefGlue()
            Using mainForm As New frmMain()
                mainForm.ShowDialog()
            End Using
            ' CEF is shut down only after the main form closes, and before General.Shutdown.
            ShutdownCefGlue()
            General.Shutdown()
            Environment.Exit(0)
        Catch ex As Exception
            Logging.LogError(ex)
            Environment.Exit(-1)
        End Try
    End Sub

    Private Function RunIfCefGlueSecondaryProcess() As Boolean
        CefRuntime.Load()
        Dim cefMainArgs As New CefMainArgs(New String() {})
        Dim cefApp As New CefCustomApp("ClientApp")
        ' ExecuteProcess returns a non-negative exit code in a child process and -1 in the browser
        ' process, which goes on with full startup.
        If CefRuntime.ExecuteProcess(cefMainArgs, cefApp) >= 0 Then
            ' Child processes should terminate here
            Return True
        End If
        Return False
    End Function

    Private Sub StartupCefGlue()
        Dim cefMainArgs As New CefMainArgs(New String() {})
        Dim cefApp As New CefCustomApp("ClientApp")
        Dim cefSettings As New CefSettings
        cefSettings.SingleProcess = False
        ' With a multi-threaded message loop CEF runs its own UI thread, so the WinForms dialog
        ' loop does not need to pump CEF messages.
        cefSettings.MultiThreadedMessageLoop = True
        cefSettings.CachePath = General.TempPath
        If General.DebugMode Then
            cefSettings.LogSeverity = CefLogSeverity.Verbose
            cefSettings.RemoteDebuggingPort = 9222
        Else
            cefSettings.LogSeverity = CefLogSeverity.[Error]
        End If
        cefSettings.LogFile = IO.Path.Combine(General.LogPath, "CefGlue.log")
        CefRuntime.Initialize(cefMainArgs, cefSettings, cefApp)
        ' Requests using the http scheme with domain "clientapp" are handled by the runner, which
        ' is given the shared JsConnector instance.
        CefRuntime.RegisterSchemeHandlerFactory("http", "clientapp", New CefCustomMethodRunner(_jsConnector))
    End Sub

    Private Sub ShutdownCefGlue()
        CefRuntime.Shutdown()
    End Sub

    Private Sub UnhandledErrorHandler(sender As Object, e As UnhandledExceptionEventArgs)
        Dim ex As Exception = DirectCast(e.ExceptionObject, Exception)
        Logging.LogError(ex)
        General.DisplayError("An unexpected error has occurred. Please contact Tech Support")
    End Sub

    Private Sub LogEvent(ByVal pMessage As String)
        _log.Add(pMessage)
        ' Keeps only the newest _logMax messages: when the 101st arrives, Count - _logMax is 1, so
        ' the oldest entry is dropped.
        If _log.Count > _logMax Then
            _log.RemoveRange(0, _log.Count - _logMax)
        End If
    End Sub

    Public Sub ShowLog()
        Dim options As New WinForms.MessageBoxOptions With {.Height = 400, .Width = 600}
        WinForms.BigMessageBox.Show(String.Join(Environment.NewLine, _log), "", "Errors", options)
    End Sub

End Module
