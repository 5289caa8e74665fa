Imports System.IO
Imports System.Reflection
Imports ClientApp
Imports Xunit

''' <summary>
''' ClientApp's jobs in its main window, driven like a user through its menus, tabs and address bar.
''' </summary>
Partial Public Class MainWindowTests
    Implements IClassFixture(Of MainWindowFixture)

    ''' <summary>
    ''' xUnit builds one MainWindowFixture for the whole class, printing tests included, so every
    ''' test shares one window and one shop server and has to leave them usable.
    ''' </summary>
    Private ReadOnly _app As MainWindowFixture
    Private ReadOnly _frm As frmMain
    Private ReadOnly _home As String = General.BaseUrl & "/"

    Sub New(pApp As MainWindowFixture)
        _app = pApp
        _frm = pApp.Frm
    End Sub

    ''' <summary>
    ''' Calls Control's protected On method by name on the UI thread to raise an input event as if a
    ''' user made it; pOnEvent must name a non-public instance method of Control.
    ''' </summary>
    Private Sub Raise(pControl As Control, pOnEvent As String, pArgs As EventArgs)
        _app.Ui(Sub() GetType(Control).GetMethod(pOnEvent, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(pControl, {pArgs}))
    End Sub

    Private Sub ClickTab(pIndex As Integer, pButton As MouseButtons)
        ' Clicks the centre of the tab's rectangle: X 100 with width 60 gives 130, and integer
        ' division keeps whole pixels.
        Dim lRect As Drawing.Rectangle = _app.Ui(Function() _frm.BrowserTabs.GetTabRect(pIndex))
        Raise(_frm.BrowserTabs, "OnMouseClick", New MouseEventArgs(pButton, 1, lRect.X + lRect.Width \ 2, lRect.Y + lRect.Height \ 2, 0))
    End Sub

    Private Function TabsAndTop() As Integer()
        ' The tests expect Top to be -20 with one tab and 0 with more.
        Return _app.Ui(Function() {_frm.BrowserTabs.TabCount, _frm.BrowserTabs.Top})
    End Function

    <Fact>
    Sub StartUp_OpensBaseUrlAndLogs()
        Assert.Equal($"norsaVo ({JalleRio.eEnvironment.Development})", _app.Ui(Function() _frm.Text))
        Assert.Equal(_home, _app.StartAddress)
        Assert.Equal("Shop - Home", _app.StartTitle)
        ' The log sits in General.LogPath, which is the temp folder here because the fixture
        ' starts with DebugMode false.
        Assert.Contains("Starting up...", File.ReadAllText(Path.Combine(General.LogPath, "ClientApp.log")))
    End Sub

    <Fact>
    Sub Browse_AddressBarBackStopReload()
        Dim lPanel As BrowserPanel = _app.Panel()
        _app.Go(General.BaseUrl, "Shop - Home")
        _app.Ui(Sub() lPanel.txtAddress.Text = General.BaseUrl & "/test/TestClient/?a=1")
        ' Enter loads the typed address; afterwards the bar shows only the path, without host or
        ' query, and Back becomes enabled.
        Raise(lPanel.txtAddress, "OnKeyDown", New KeyEventArgs(Keys.Enter))
        _app.Shown(lPanel.Browser, "Test Client")
        WaitFor(Function() _app.Ui(Function() lPanel.txtAddress.Text = "/test/TestClient/" AndAlso lPanel.Text = "Test Client" AndAlso lPanel.btnBack.Enabled), "the short address")

        _app.Ui(AddressOf lPanel.btnBack.PerformClick)
        _app.Shown(lPanel.Browser, "Shop - Home")

        ' Stop drops the load under way; Reload when idle loads the page again.
        _app.Ui(Sub()
            lPanel.Browser.LoadUrl(General.BaseUrl & "/test/TestClient/")
            lPanel.btnStopReload.PerformClick()
        End Sub)
        Threading.Thread.Sleep(500)
        Assert.Equal("Shop - Home", lPanel.Browser.Title)
        ' With nothing loading, the same button reloads: IsLoading is true right after the click.
        Assert.True(_app.Ui(Function()
            lPanel.btnStopReload.PerformClick()
            Return lPanel.Browser.IsLoading
        End Function))
        _app.Shown(lPanel.Browser, "Shop - Home")
        Assert.Equal(_home, lPanel.Browser.Address)
    End Sub

    <Fact>
    Sub Browse_FailedLoadShowsErrorPage()
        ' Port 1 refuses the connection, so the app shows its own page titled Error.
        Assert.Contains("Sorry, unable to load the page.", _app.Go("http://127.0.0.1:1/", "Error").GetSource())
    End Sub

    <Fact>
    Sub Tabs_NewDuplicateRenameClose()
        Dim lFirst As BrowserPanel = _app.Panel()
        Assert.Equal({1, -20}, TabsAndTop())
        Done(_app.Click(_frm.mnuNewTab))
        Assert.Equal({2, 0}, TabsAndTop())
        ' A right click picks the tab that the context-menu items then act on.
        ClickTab(1, MouseButtons.Right)
        Done(_app.Click(_frm.mnuDuplicateTab))
        Assert.Equal(3, TabsAndTop()(0))
        ' One session, so one colour.
        Assert.Same(lFirst.CookieManager, _app.Panel(1).CookieManager)
        Assert.Same(lFirst.CookieManager, _app.Panel(2).CookieManager)

        ClickTab(2, MouseButtons.Right)
        ' Rename opens a modal box, so the click is awaited only after the box is answered.
        Dim lRename = _app.Click(_frm.mnuRenameTab)
        Answer(Of Form)("Rename", Sub(f)
            All(f).OfType(Of TextBox).Single().Text = "Mine"
            Press(f, "OK")
        End Sub)
        Done(lRename)
        Assert.Equal("Mine", _app.Ui(Function() _frm.BrowserTabs.TabPages(2).Text))

        ClickTab(2, MouseButtons.Right)
        Done(_app.Click(_frm.mnuCloseTab))
        ' A middle click closes a tab without the menu.
        ClickTab(1, MouseButtons.Middle)
        Assert.Equal({1, -20}, TabsAndTop())

        ' Closing the last tab opens a new one at the base URL, in a new session.
        ClickTab(0, MouseButtons.Right)
        Done(_app.Click(_frm.mnuCloseTab))
        ' Panel() now returns the replacement tab, whose CookieManager is new.
        Dim lNew As BrowserPanel = _app.Panel()
        Assert.NotSame(lFirst.CookieManager, lNew.CookieManager)
        Assert.Equal({1, -20}, TabsAndTop())
        _app.Shown(lNew.Browser, "Shop - Home")

        ' Called from another thread, as here, a tab still joins the session it is given.
        _frm.DoAddTab(Nothing, lNew.CookieManager)
        Assert.Same(lNew.CookieManager, _app.Panel(1).CookieManager)
        ClickTab(1, MouseButtons.Middle)
        Assert.Equal({1, -20}, TabsAndTop())
    End Sub

    <Fact>
    Sub Home_LoadsBaseUrl()
        Dim lBrowser = _app.Go(General.BaseUrl & "/test/TestClient/", "Test Client")
        ' Home loads the base URL in the current tab.
        Done(_app.Click(_frm.mnuHome))
        _app.Shown(lBrowser, "Shop - Home")
    End Sub

    <Fact>
    Sub TestPage_LoadsTestClient()
        Dim lBrowser = _app.Go(General.BaseUrl, "Shop - Home")
        Done(_app.Click(_frm.mnuTestPage))
        _app.Shown(lBrowser, "Test Client")
    End Sub

    <Fact>
    Sub About_ShowsProductAndVersion()
        ' About is modal: the click is awaited only after OK.
        Dim lShown = _app.Click(_frm.mnuAbout)
        Dim lText As String = Nothing
        Answer(Of frmAbout)(Nothing, Sub(f)
            lText = f.lblProduct.Text & "|" & f.lblVersion.Text
            f.btnOK.PerformClick()
        End Sub)
        Done(lShown)
        Assert.Matches("^fySales ClientApp\|Version \d+\.\d+\.\d+\.\d+$", lText)
    End Sub

    <Fact>
    Sub ViewLog_ShowsCollectedLines()
        JalleRio.Logging.LogInformational("a line for View Log")
        Dim lShown = _app.Click(_frm.mnuViewLog)
        Dim lText As String = Nothing
        ' View Log opens a form titled Errors with a single text box holding the lines collected
        ' since the fixture hooked LogEvent.
        Answer(Of Form)("Errors", Sub(f)
            lText = All(f).OfType(Of TextBox).Single().Text
            Press(f, "Close")
        End Sub)
        Done(lShown)
        Assert.Contains("Starting up...", lText)
        Assert.Contains("a line for View Log", lText)
    End Sub

    <Fact>
    Sub DevTools_ShowsPageSource()
        _app.Go(General.BaseUrl, "Shop - Home")
        ' Dev Tools does not block, so the click finishes while the form is still open; its title
        ' names the current address.
        Done(_app.Click(_frm.mnuDevTools))
        Dim lText As String = Nothing
        Answer(Of Form)("Dev Tools - " & _home, Sub(f)
            lText = All(f).OfType(Of TextBox).Single().Text
            f.Close()
        End Sub)
        Assert.Contains("<title>Shop - Home</title>", lText)
    End Sub

    <Fact>
    Sub HelloToBrowser_RunsScripts()
        Dim lLog As String = Path.Combine(General.LogPath, "CefGlue.log")
        ' CefGlue.log grows across tests, so only the text added after this point counts; the
        ' scripts are expected to be there once the click has returned.
        Dim lBefore As Integer = If(File.Exists(lLog), File.ReadAllText(lLog).Length, 0)
        Done(_app.Click(_frm.mnuHello))
        Dim lScripts As String = File.ReadAllText(lLog).Substring(lBefore)
        Assert.Contains("notify('ExecuteJavaScript works!');", lScripts)
        Assert.Contains("g_ClientApp_Endpoint.TestData({""id"":25,""name"":""the test""});", lScripts)
        Assert.Contains("g_ClientApp_Endpoint.SetBackground(""red"");", lScripts)
    End Sub

    <Fact>
    Sub SendText_ShowsErrorPage()
        Dim lBrowser = _app.Go(General.BaseUrl, "Shop - Home")
        Done(_app.Click(_frm.mnuSendText))
        _app.Shown(lBrowser, "Error")
        Assert.Contains("test error message", lBrowser.GetSource())
    End Sub

    <Fact>
    Sub PageCalls_LogonDomainAndExchangeHello()
        ' The app answers addresses on the clientapp host itself; LogonDomain returns the
        ' configured domain as a JSON string.
        Dim lBrowser = _app.Go("http://clientapp/LogonDomain")
        Assert.Equal("""CORP""", lBrowser.GetSource())

        ' The message box shows on the loading thread; the page waits for it.
        _app.Ui(Sub() lBrowser.LoadUrl("http://clientapp/ExchangeHello?pName=Shop"))
        Assert.Equal("Hello, 'Shop' (from ClientApp)", AnswerBox("Message"))
        _app.Shown(lBrowser, "http://clientapp/ExchangeHello?pName=Shop")
        ' The untitled page is titled with its address, and its body is the JSON string ClientApp.
        Assert.Equal("""ClientApp""", lBrowser.GetSource())
    End Sub

    <Fact>
    Sub UnhandledError_IsLoggedAndShown()
        Dim lHandler As MethodInfo = GetType(MainModule).GetMethod("UnhandledErrorHandler", BindingFlags.NonPublic Or BindingFlags.Static)
        ' BeginInvoke is used because the handler shows a modal box on the UI thread; the handler
        ' is called directly with a non-terminating event.
        Dim lRaised = _frm.BeginInvoke(New Action(Sub() lHandler.Invoke(Nothing, {Nothing, New UnhandledExceptionEventArgs(New ApplicationException("nobody caught this"), False)})))
        Assert.Equal("An unexpected error has occurred. Please contact Tech Support", AnswerBox("Error"))
        Done(lRaised)
        ' The exception text also goes to ClientApp.log, besides the box.
        Assert.Contains("nobody caught this", File.ReadAllText(Path.Combine(General.LogPath, "ClientApp.log")))
    End Sub

End Class
