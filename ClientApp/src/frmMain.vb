' Hosts a set of embedded browser panels as tabs in the main window and wires the main menu and
' the tab context menu to them. Each tab page holds one BrowserPanel as its first control. Tab
' headers are painted by hand in a color tied to the panel's cookie manager, so tabs that share
' cookies share a color. DoAddTab is the only path that creates tabs: form load, new tab,
' duplicate and closing the last tab all go through it. A right-click stores the clicked tab in
' _rightClickTab for the context-menu handlers, which clear it afterwards. With a single tab, the
' tab strip is pushed out of view.
Imports JalleRio
Imports JalleRio.WinForms
Imports Xilium.CefGlue


Public Class frmMain
    ''' <summary>
    ''' Number for the next default tab caption. It only grows, so captions are not reused after a
    ''' tab closes.
    ''' </summary>
    Private _tabcounter As Integer = 1

    ''' <summary>
    ''' Palette handed out in order, one color per newly seen cookie manager. The first entry is the
    ''' normal button face color.
    ''' </summary>
    Private _colorList As List(Of Color) = New List(Of Color)({SystemColors.ButtonFace, Color.LightBlue, Color.LightYellow, Color.LightGreen, Color.DarkSalmon})
    ''' <summary>
    ''' Keys are cookie manager objects. Entries are only added, never removed, so a manager keeps
    ''' its color for the life of the form.
    ''' </summary>
    Private _cookieManagerToColor As Dictionary(Of Object, Color) = New Dictionary(Of Object, Color)

    ''' <summary>
    ''' Tab under the last right-click, read by the duplicate, rename and close menu handlers.
    ''' </summary>
    Private _rightClickTab As TabPage = Nothing

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
#If Not DEBUG Then
        ' The splash is shown only in non-debug builds; tmrLoading hides it once nothing is
        ' loading.
        frmSplash.Show(Me)
#End If

        Me.Text = "norsaVo"
        If (AppEnvironment <> eEnvironment.Production) Then
            Me.Text = $"norsaVo ({AppEnvironment})"
        End If

#If Not DEBUG Then
        ' In release builds the testing menu is hidden unless DebugMode is set; debug builds
        ' always show it.
        If (Not DebugMode) Then
            mnuTesting.Visible = False
        End If
#End If
        If (Not AllowOpenCashDrawer) Then
            mnuOpenCashDrawer.Visible = False
        End If

        ' Designer-time pages are removed so the first tab comes from DoAddTab with a panel in it.
        ' OwnerDrawFixed makes BrowserTabs_DrawItem paint every header.
        BrowserTabs.TabPages.Clear()
        BrowserTabs.DrawMode = TabDrawMode.OwnerDrawFixed
        DoAddTab()

        tmrLoading.Enabled = True
    End Sub

    ''' <summary>
    ''' Counts tabs whose browser is still loading and hides the splash once none is. The timer
    ''' stays enabled, so this check repeats on every tick.
    ''' </summary>
    Private Sub tmrLoading_Tick(sender As Object, e As EventArgs) Handles tmrLoading.Tick
        Dim busyTabs = 0
        For Each iTab As TabPage In BrowserTabs.TabPages
            Dim iBrowser As BrowserPanel = GetBrowserPanel(iTab)
            If (iBrowser.Browser.IsLoading) Then
                busyTabs += 1
            End If
        Next
        If (busyTabs = 0 AndAlso frmSplash.Visible) Then
            frmSplash.Hide()
        End If
    End Sub

    ''' <summary>
    ''' Creates a browser panel in a new selected tab, colored by its cookie manager. It defaults to
    ''' BaseUrl when no URL is given.
    ''' </summary>
    Public Sub DoAddTab(Optional pUrl As String = Nothing, Optional pCookieManager As CefCookieManager = Nothing)
        If (pUrl Is Nothing) Then
            pUrl = BaseUrl
        End If

        ' Callers on other threads are marshaled to the UI thread. Invoke blocks until the tab is
        ' built, and the URL default is already resolved by then.
        If (Me.InvokeRequired) Then
            Me.Invoke(Sub() DoAddTab(pUrl, pCookieManager))
        Else
            Try
                ' The color map is keyed on the panel's CookieManager rather than the argument, so
                ' a tab created without a manager still gets an entry for the one the panel holds.
                Dim iBrowser As New BrowserPanel(pUrl, RestrictUrl, TempPath, pCookieManager)

                'Set color for cookie manager
                If (Not _cookieManagerToColor.ContainsKey(iBrowser.CookieManager)) Then
                    Dim iNewColor As Color
                    ' The color index is the count of managers already seen. For example, with two
                    ' known (count 2) the new one gets LightYellow; the sixth and every later
                    ' manager get Red.
                    If (_cookieManagerToColor.Count < _colorList.Count) Then
                        iNewColor = _colorList(_cookieManagerToColor.Count)
                    Else
                        iNewColor = Color.Red
                    End If

                    _cookieManagerToColor.Add(iBrowser.CookieManager, iNewColor)
                End If

                'Apply settings to browser
                iBrowser.Browser.ZoomLevel = Settings.GetDouble("ZoomLevel", 1)

                'Set the main menu to the browser's main menu
                iBrowser.MainMenu = mnuMain

                'Set Parent
                iBrowser.Parent = Me
                iBrowser.Dock = DockStyle.Fill

                Dim iTab As New TabPage
                iTab.Text = $"Tab {_tabcounter}"
                ' Zero margin and padding let the docked panel fill the whole page.
                iTab.Margin = New Padding(0)
                iTab.Padding = New Padding(0)
                iTab.Controls.Add(iBrowser)

                ' The tab is added before ShowOrHideTabs runs, because that method decides from
                ' the updated tab count.
                BrowserTabs.TabPages.Add(iTab)
                BrowserTabs.SelectTab(iTab)

                ShowOrHideTabs()

                ' Incremented only after success, so a failed launch does not use up a caption
                ' number.
                _tabcounter += 1
            Catch ex As Exception
                ' On any failure no tab is added and the user sees the message.
                DisplayError("Error launching browser: " + ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' MouseClick gives no tab index, so the header rectangles are hit-tested below. Left clicks
    ''' are ignored.
    ''' </summary>
    Private Sub BrowserTabs_MouseClick(sender As Object, e As MouseEventArgs) Handles BrowserTabs.MouseClick
        If (e.Button <> MouseButtons.Middle AndAlso e.Button <> MouseButtons.Right) Then
            Exit Sub
        End If

        Dim iTab As TabPage = Nothing
        For iIdx As Integer = 0 To BrowserTabs.TabCount - 1
            Dim iRect As Rectangle = BrowserTabs.GetTabRect(iIdx)
            If (iRect.Contains(e.Location)) Then
                iTab = BrowserTabs.TabPages(iIdx)
                Exit For
            End If
        Next

        If (iTab Is Nothing) Then
            Exit Sub
        ElseIf (e.Button = MouseButtons.Right) Then
            ' Remembered here because the context-menu handlers run later, after the menu item is
            ' chosen.
            _rightClickTab = iTab
            mnuTabContext.Show(BrowserTabs, e.Location)
        ElseIf (e.Button = MouseButtons.Middle) Then
            CloseTab(iTab)
        End If
    End Sub

    Private Sub BrowserTabs_DrawItem(sender As Object, e As DrawItemEventArgs) Handles BrowserTabs.DrawItem
        ' Relies on each tab holding a panel whose manager is already in the color map. DoAddTab
        ' adds the color before inserting the tab; without that the lookup would throw.
        Dim iTab As TabPage = BrowserTabs.TabPages(e.Index)
        Dim iBrowser As BrowserPanel = GetBrowserPanel(iTab)

        Dim iColor As Color = _cookieManagerToColor(iBrowser.CookieManager)
        Using iBrush As New SolidBrush(iColor)
            e.Graphics.FillRectangle(iBrush, e.Bounds)
        End Using
        Dim iTextBounds As Rectangle = e.Bounds
        ' Shrinks the text box by 2 pixels on every side.
        iTextBounds.Inflate(-2, -2)
        TextRenderer.DrawText(e.Graphics, iTab.Text, Me.Font, iTextBounds, iTab.ForeColor)
    End Sub

    ''' <summary>
    ''' With one tab, the control moves up 20 pixels and grows 20 taller so the header strip sits
    ''' above the client area. Its Region is also clipped to the page rectangle. With more tabs,
    ''' position and region are restored.
    ''' </summary>
    Private Sub ShowOrHideTabs()
        If (BrowserTabs.TabPages.Count = 1) Then
            BrowserTabs.Top = -20
            BrowserTabs.Height = Me.ClientRectangle.Height + 20

            Dim iTab As TabPage = BrowserTabs.TabPages(0)
            BrowserTabs.Region = New Region(New RectangleF(iTab.Left, iTab.Top, iTab.Width, iTab.Height))
        Else
            BrowserTabs.Top = 0
            BrowserTabs.Height = Me.ClientRectangle.Height
            BrowserTabs.Region = New Region(New RectangleF(0, 0, BrowserTabs.Width, BrowserTabs.Height))
        End If
    End Sub

    Private Sub CloseTab(pTab As TabPage)
        ' The page is removed before it is disposed; disposing it also disposes the panel inside.
        BrowserTabs.TabPages.Remove(pTab)
        pTab.Dispose()
        ' Always leaves at least one tab open.
        If (BrowserTabs.TabPages.Count = 0) Then
            DoAddTab()
        End If
        ShowOrHideTabs()
    End Sub

    ''' <summary>
    ''' Both resize events recompute the layout, since the hidden-header offset depends on the
    ''' client height.
    ''' </summary>
    Private Sub frmMain_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ShowOrHideTabs()
    End Sub

    Private Sub frmMain_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        ShowOrHideTabs()
    End Sub

    ''' <summary>
    ''' Uses the selected tab when none is given. Requires the panel to be the tab's first control.
    ''' </summary>
    Private Function GetBrowserPanel(Optional pTab As TabPage = Nothing) As BrowserPanel
        If (pTab Is Nothing) Then
            pTab = BrowserTabs.SelectedTab
        End If

        Return pTab.Controls(0)
    End Function

    Private Sub mnuDuplicateTab_Click(sender As Object, e As EventArgs) Handles mnuDuplicateTab.Click
        ' Checked again because the tab may have been closed between opening the menu and choosing
        ' the item, for example by a middle-click.
        If (_rightClickTab IsNot Nothing AndAlso BrowserTabs.TabPages.Contains(_rightClickTab)) Then
            Dim iBrowser As BrowserPanel = GetBrowserPanel(_rightClickTab)
            ' Passing the same cookie manager makes the copy share cookies and header color.
            DoAddTab(iBrowser.Browser.Address, iBrowser.CookieManager)
        End If
        _rightClickTab = Nothing
    End Sub

    Private Sub mnuRenameTab_Click(sender As Object, e As EventArgs) Handles mnuRenameTab.Click
        If (_rightClickTab IsNot Nothing AndAlso BrowserTabs.TabPages.Contains(_rightClickTab)) Then
            Dim iNewName As String = _rightClickTab.Text

            ' Any result but OK keeps the old caption.
            If (PromptForm.PromptForSingleLineString(iNewName, "Enter a new name for the tab", "Rename") <> DialogResult.OK) Then
                Exit Sub
            End If

            _rightClickTab.Text = iNewName
        End If
        _rightClickTab = Nothing
    End Sub

    Private Sub mnuCloseTab_Click(sender As Object, e As EventArgs) Handles mnuCloseTab.Click
        If (_rightClickTab IsNot Nothing AndAlso BrowserTabs.TabPages.Contains(_rightClickTab)) Then
            CloseTab(_rightClickTab)
        End If
        _rightClickTab = Nothing

    End Sub

    Private Sub mnuHome_Click(sender As Object, e As EventArgs) Handles mnuHome.Click
        ' Acts on the selected tab, not the right-clicked one.
        Dim iBrowser As BrowserPanel = GetBrowserPanel()
        iBrowser.Browser.LoadUrl(BaseUrl)
    End Sub

    Private Sub mnuNewTab_Click(sender As Object, e As EventArgs) Handles mnuNewTab.Click
        Dim iBrowser As BrowserPanel = GetBrowserPanel()
        ' Opens the selected tab's current address with its cookie manager, not the home page.
        DoAddTab(iBrowser.Browser.Address, iBrowser.CookieManager)
    End Sub

    Private Sub mnuSettings_Click(sender As Object, e As EventArgs) Handles mnuSettings.Click
        frmSettings.Launch()
    End Sub

    Private Sub mnuViewLog_Click(sender As Object, e As EventArgs) Handles mnuViewLog.Click
        ShowLog()
    End Sub

    Private Sub mnuDevTools_Click(sender As Object, e As EventArgs) Handles mnuDevTools.Click
        Dim iBrowser As BrowserPanel = GetBrowserPanel()
        iBrowser.ShowDevTools()
    End Sub

    Private Sub mnuAbout_Click(sender As Object, e As EventArgs) Handles mnuAbout.Click
        frmAbout.ShowDialog()
    End Sub

    Private Sub mnuOpenCashDrawer_Click(sender As Object, e As EventArgs) Handles mnuOpenCashDrawer.Click
        Try
            ' The printer is looked up by the "Receipt" role. ReceiptPrinter builds the raw drawer
            ' command, which is sent unchanged.
            Dim iPrinterName As String = General.GetPrinter("Receipt")
            Dim iPrinter As New ReceiptPrinter()
            iPrinter.AddOpenDrawer()
            RawPrinterHelper.SendStringToPrinter(iPrinterName, iPrinter.GetRawText())
        Catch ex As Exception
            ' The full exception is logged; the user only sees a generic message.
            JalleRio.Logging.LogError(ex)
            General.DisplayError("Error opening Cash Drawer. Please try again.")
        End Try
    End Sub

    Private Sub mnuTestPage_Click(sender As Object, e As EventArgs) Handles mnuTestPage.Click
        Dim iBrowser As BrowserPanel = GetBrowserPanel()
        iBrowser.Browser.LoadUrl("http://localhost:8035/test/TestClient")
    End Sub

    Private Sub mnuHello_Click(sender As Object, e As EventArgs) Handles mnuHello.Click
        Dim iBrowser As BrowserPanel = GetBrowserPanel()
        iBrowser.Browser.ExecuteJavaScript("notify('ExecuteJavaScript works!');")
        ' Sends a string, an integer, a date and an anonymous object to the same page function,
        ' exercising how each argument type is passed.
        iBrowser.Browser.ExecuteJavaScriptFunction("g_ClientApp_Endpoint.ExchangeHello", "ClientApp")
        iBrowser.Browser.ExecuteJavaScriptFunction("g_ClientApp_Endpoint.TestData", "junk")
        iBrowser.Browser.ExecuteJavaScriptFunction("g_ClientApp_Endpoint.TestData", 15)
        iBrowser.Browser.ExecuteJavaScriptFunction("g_ClientApp_Endpoint.TestData", Date.Now)
        iBrowser.Browser.ExecuteJavaScriptFunction("g_ClientApp_Endpoint.TestData", New With {.id = 25, .name = "the test"})
        iBrowser.Browser.ExecuteJavaScriptFunction("g_ClientApp_Endpoint.SetBackground", "red")
    End Sub

    Private Sub mnuSendText_Click(sender As Object, e As EventArgs) Handles mnuSendText.Click
        Dim iBrowser As BrowserPanel = GetBrowserPanel()
        ' Shows the panel's error page with fixed text in the selected tab.
        iBrowser.DisplayErrorPage("test error message")
    End Sub

    Private Sub mnuTestPrinter_Click(sender As Object, e As EventArgs) Handles mnuTestPrinter.Click
        Dim iPrinterName As String = General.GetPrinter("Receipt")
        Dim iPrinter As New ReceiptPrinter()
        ' Sample lines, a 42-character ruler line, a blank line, then a paper cut.
        iPrinter.AddLine("Custom Lense                99.00")
        iPrinter.AddLine("Custom Frame               199.00")
        iPrinter.AddLine("Tinting                      8.50")
        iPrinter.AddLine("1234567890123456789012345678901234567890xx")
        iPrinter.AddLine("")
        iPrinter.AddCutPaper()
        RawPrinterHelper.SendStringToPrinter(iPrinterName, iPrinter.GetRawText())
    End Sub

    Private Sub mnuPrint_Click(sender As Object, e As EventArgs) Handles mnuPrint.Click
        Try
            ' The page source is saved to a temporary .htm file and printed through MSHTML's
            ' PrintHTML entry point, outside the embedded browser.
            Dim iPrintHtmlFile As String = General.TempFiles.GetTempFilename("PrintHtml", "htm")
            Dim iBrowser As BrowserPanel = GetBrowserPanel()
            IO.File.WriteAllText(iPrintHtmlFile, iBrowser.Browser.GetSource())

            ' Using disposes only the Process object. The started printing process keeps running,
            ' and this handler does not wait for it.
            Using iBrowserPrinting As New Process
                iBrowserPrinting.StartInfo.FileName = "RUNDLL32.EXE"
                ' The path is quoted so spaces in it survive argument parsing.
                iBrowserPrinting.StartInfo.Arguments = $" MSHTML.DLL,PrintHTML ""{iPrintHtmlFile}"""
                iBrowserPrinting.StartInfo.UseShellExecute = False
                iBrowserPrinting.StartInfo.CreateNoWindow = True
                iBrowserPrinting.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                iBrowserPrinting.Start()
            End Using
        Catch ex As Exception
            JalleRio.Logging.LogError(ex)
            General.DisplayError("Error printing page. Please try again.")
        End Try
    End Sub
End Class
