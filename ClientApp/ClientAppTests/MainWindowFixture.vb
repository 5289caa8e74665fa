Imports System.IO
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports CefGlue
Imports ClientApp

''' <summary>
''' The shop stand-in on 127.0.0.1:8035 and ClientApp started as MainModule.Main does, up to its main
''' window, which runs on its own STA thread; ended as Main ends it.
''' </summary>
Public Class MainWindowFixture
    Implements IDisposable

    Private Const _flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Static
    Private ReadOnly _shop As Process
    Private ReadOnly _logEvent As [Delegate]
    Private ReadOnly _thread As Thread
    Public Frm As frmMain
    Public ReadOnly ShopDir As String
    Public ReadOnly StartTitle As String
    Public ReadOnly StartAddress As String

    Public Sub New()
        ' Climbs one parent per pass until a stubs/shop folder appears; TrimEnd drops the trailing
        ' separator so that GetDirectoryName gives the parent, e.g. /a/b/bin/ becomes /a/b.
        Dim lDir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(lDir, "stubs", "shop"))
            lDir = Path.GetDirectoryName(lDir.TrimEnd("/"c))
        Loop
        ShopDir = Path.Combine(lDir, "stubs", "shop")
        ' A Python static server on the port that Development's BaseUrl uses, serving the stub
        ' pages; standard error is redirected and read asynchronously so a full pipe does not
        ' stall it.
        _shop = New Process With {.StartInfo = New ProcessStartInfo("python3", $"-m http.server 8035 --bind 127.0.0.1 --directory ""{ShopDir}""") With {.UseShellExecute = False, .RedirectStandardError = True}}
        _shop.Start()
        _shop.BeginErrorReadLine()
        ' Polls until a TCP connection to 8035 succeeds; WaitFor fails the fixture after 15
        ' seconds.
        WaitFor(Function()
            Try
                Using lClient As New TcpClient("127.0.0.1", 8035)
                    Return True
                End Using
            Catch ex As SocketException
                Return False
            End Try
        End Function, "the shop")

        ' LogEvent is hooked before FreshInit so that the startup lines reach it as well; View Log
        ' later shows them.
        _logEvent = [Delegate].CreateDelegate(GetType(JalleRio.Logging.LogMessageEventEventHandler), GetType(MainModule).GetMethod("LogEvent", _flags))
        GetType(JalleRio.Logging).GetEvent("LogMessageEvent").AddEventHandler(Nothing, _logEvent)
        ' Removes an older log so that the startup test reads only this run's lines; because
        ' FreshInit sets DebugMode false, the Development log lands in the temp folder.
        File.Delete(Path.Combine(Path.GetTempPath(), "ClientApp.log"))
        ' CORP is what the LogonDomain page call is expected to return, and Receipt is the receipt
        ' printer the printing tests spool to.
        FreshInit("App.Environment", "Development", "RestrictUrl", "false", "Printer.Receipt", "Receipt", "Misc.LogonDomain", "CORP")
        GetType(MainModule).GetMethod("StartupCefGlue", _flags).Invoke(Nothing, Nothing)
        ' Application.Run keeps this thread in the window's message loop until the form closes,
        ' which Dispose waits for.
        _thread = RunSta(Sub()
            Volatile.Write(Frm, New frmMain())
            Application.Run(Frm)
        End Sub)
        WaitFor(Function() Volatile.Read(Frm) IsNot Nothing AndAlso Frm.IsHandleCreated AndAlso Frm.Visible, "the main window")
        Dim lPanel As BrowserPanel = Panel()
        ' The tab text stays empty until the first page gives it a title; that title and the
        ' address are kept for the startup test.
        WaitFor(Function() Ui(Function() lPanel.Text) <> "", "the first page")
        StartTitle = lPanel.Text
        StartAddress = lPanel.Browser.Address
    End Sub

    Public Function Ui(Of T)(pFunc As Func(Of T)) As T
        Return DirectCast(Frm.Invoke(pFunc), T)
    End Function

    Public Sub Ui(pAction As Action)
        Frm.Invoke(pAction)
    End Sub

    ''' <summary>
    ''' Clicks pItem on the UI thread without waiting for a modal dialog it opens.
    ''' </summary>
    Public Function Click(pItem As ToolStripItem) As IAsyncResult
        Return Frm.BeginInvoke(New Action(AddressOf pItem.PerformClick))
    End Function

    ''' <summary>
    ''' -1 means the selected tab; each tab page's first control is taken as its BrowserPanel, read
    ''' on the UI thread.
    ''' </summary>
    Public Function Panel(Optional pIndex As Integer = -1) As BrowserPanel
        Return Ui(Function() DirectCast(If(pIndex < 0, Frm.BrowserTabs.SelectedTab, Frm.BrowserTabs.TabPages(pIndex)).Controls(0), BrowserPanel))
    End Function

    ''' <summary>
    ''' Loads pUrl in the selected tab and waits for the page titled pTitle (untitled: its address).
    ''' </summary>
    Public Function Go(pUrl As String, Optional pTitle As String = Nothing) As CefCustomWebBrowser
        Dim lBrowser As CefCustomWebBrowser = Panel().Browser
        Ui(Sub() lBrowser.LoadUrl(pUrl))
        Shown(lBrowser, If(pTitle, New Uri(pUrl).ToString()))
        Return lBrowser
    End Function

    Public Sub Shown(pBrowser As CefCustomWebBrowser, pTitle As String)
        WaitFor(Function() Not pBrowser.IsLoading AndAlso pBrowser.Title = pTitle, "the page " & pTitle)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A failed test may leave a dialog open.
        For Each lForm As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f IsNot Frm).ToArray()
            lForm.Invoke(New Action(AddressOf lForm.Close))
        Next
        ' The window closes and its thread ends before CefGlue shuts down; after that General
        ' removes its temp folder, the log handler is unhooked and the server is stopped.
        Ui(AddressOf Frm.Close)
        Done(_thread)
        GetType(MainModule).GetMethod("ShutdownCefGlue", _flags).Invoke(Nothing, Nothing)
        General.Shutdown()
        GetType(JalleRio.Logging).GetEvent("LogMessageEvent").RemoveEventHandler(Nothing, _logEvent)
        _shop.Kill()
        _shop.Dispose()
    End Sub

End Class
