Imports CefGlue
Imports JalleRio
Imports Xilium.CefGlue
Imports System.Web

Public Class BrowserPanel
    ''' <summary>
    ''' Prefix that GetSimpleAddress strips from the current address. It is also the browser's start
    ''' URL.
    ''' </summary>
    Private _baseUrl As String
    Private _restrictUrl As Boolean
    ''' <summary>
    ''' Folder where downloads are saved. ConfigureBrowser also passes it when it creates a new
    ''' cookie manager.
    ''' </summary>
    Private _downloadPath As String
    Public Property Browser As CefCustomWebBrowser
    ''' <summary>
    ''' A caller may pass in a manager so that panels share cookies. When it is Nothing,
    ''' ConfigureBrowser fills it with the browser's newly created manager.
    ''' </summary>
    Public Property CookieManager As CefCookieManager
    ''' <summary>
    ''' The owner must assign this before the tools button is clicked, because btnTools_Click uses
    ''' it without a check.
    ''' </summary>
    Public Property MainMenu As ContextMenuStrip

    ''' <summary>
    ''' The fields must be set before ConfigureBrowser runs, because it reads the start URL, the
    ''' download path and the cookie manager. Back stays disabled until a load state change reports
    ''' history.
    ''' </summary>
    Public Sub New(ByVal pBaseUrl As String, ByVal pRestrictUrl As Boolean, ByVal pDownloadPath As String, ByVal pCookieManager As CefCookieManager)
        InitializeComponent()
        _baseUrl = pBaseUrl
        _restrictUrl = pRestrictUrl
        _downloadPath = pDownloadPath
        CookieManager = pCookieManager
        ConfigureBrowser()
        btnBack.Enabled = False
        ' When restricted, the user cannot type addresses, so navigation happens only through
        ' links inside the pages.
        If _restrictUrl Then txtAddress.Enabled = False
    End Sub

    Public Sub ShowDevTools()
        Browser.ShowDevTools()
    End Sub

    Private Sub BrowserPanel_Load(sender As Object, e As System.EventArgs) Handles Me.Load
    End Sub

    Private Sub BrowserPanel_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
    End Sub

#Region "Browser"
    Private Sub ConfigureBrowser()
        Browser = New CefCustomWebBrowser()

        If CookieManager Is Nothing Then
            Browser.AssignNewCookieManager(_downloadPath, False)
            CookieManager = Browser.CookieManager
        Else
            Browser.AssignCookieManager(CookieManager)
        End If

        Browser.StartUrl = _baseUrl
        Browser.Parent = Me
        Browser.Dock = DockStyle.Fill
        Browser.BringToFront()
        'Must add this before calling CreateControl, Adding after control loads causes an error
        pnlBrowser.Controls.Add(Browser)
        Browser.CreateControl()
        ' Handlers are attached only after CreateControl, once the browser is already placed in
        ' pnlBrowser.
        AddHandler Browser.LoadingStateChanged, AddressOf Browser_LoadingStateChanged
        AddHandler Browser.BeforeRequest, AddressOf Browser_BeforeRequest
        AddHandler Browser.BeforeDownload, AddressOf Browser_BeforeDownload
        AddHandler Browser.DownloadUpdated, AddressOf Browser_DownloadUpdated
        AddHandler Browser.LoadError, AddressOf Browser_LoadError
    End Sub

    Private Function ParentfrmMain() As frmMain
        Return DirectCast(Me.ParentForm, frmMain)
    End Function

    Private Sub Browser_LoadingStateChanged(sender As Object, e As LoadingStateChangedEventArgs)
        DoUpdateDisplayState()
    End Sub

    Private Sub Browser_BeforeRequest(sender As Object, e As BeforeRequestEventArgs)
    End Sub

    Private Sub Browser_BeforeDownload(sender As Object, e As BeforeDownloadEventArgs)
        ' Downloads are saved to the download folder under the suggested name. If that file
        ' already exists, a temp filename is used instead, built from the same base name and
        ' extension (for example "report" and ".pdf"). Skipping the prompt means the user never
        ' picks a location.
        e.FullPath = IO.Path.Combine(_downloadPath, e.SuggestedName)
        If IO.File.Exists(e.FullPath) Then
            e.FullPath = General.TempFiles.GetTempFilename(IO.Path.GetFileNameWithoutExtension(e.FullPath), IO.Path.GetExtension(e.FullPath))
        End If
        e.SkipPrompt = True
    End Sub

    Private Sub Browser_DownloadUpdated(sender As Object, e As DownloadUpdatedEventArgs)
        ' Only finished downloads are acted on, and progress updates are ignored.
        If e.DownloadItem.IsComplete Then
            Try
                Dim uri As Uri = New Uri(e.DownloadItem.Url)
                Dim queryResults As Specialized.NameValueCollection = HttpUtility.ParseQueryString(uri.Query)
                ' The DownloadType query parameter decides the path. "Receipt" is printed
                ' directly, and anything else is opened. The comparison is case-sensitive, and a
                ' missing parameter comes back as Nothing, which takes the open path.
                Dim downloadType As String = queryResults.Get("DownloadType")
                If downloadType = "Receipt" Then
                    ' A receipt that is not a PDF goes to the catch below, which logs the error
                    ' and shows the generic message.
                    If e.DownloadItem.MimeType <> "application/pdf" Then Throw New Exception("Invalid MimeType for download")
                    Dim printer As String = General.GetPrinter("Receipt")
                    ' With no receipt printer configured, the file is left unprinted in the
                    ' download folder.
                    If String.IsNullOrEmpty(printer) Then Exit Sub

                    Using proc As New Diagnostics.Process()
                        proc.StartInfo.FileName = IO.Path.Combine(General.ExePath, "SumatraPDF.exe")
                        ' The printer name and the file path are quoted so that spaces survive.
                        ' The printing program prints unscaled and exits after printing.
                        proc.StartInfo.Arguments = String.Format("-print-to ""{0}"" -print-settings ""noscale"" -exit-on-print ""{1}""", printer, e.DownloadItem.FullPath)
                        proc.Start()
                    End Using

                Else
                    'Note: Some Systems may block certain filetypes. e.g. Excel will block loading if MimeType is not correct
                    Dim isPdf As Boolean = e.DownloadItem.MimeType = "application/pdf" AndAlso String.Equals(IO.Path.GetExtension(e.DownloadItem.FullPath), ".pdf", StringComparison.OrdinalIgnoreCase)
                    ' A file opens without asking only when it is both a PDF by MIME type and has
                    ' a .pdf extension. A .xlsx file, or a PDF saved as .tmp, asks for
                    ' confirmation first.
                    If Not isPdf Then
                        Dim msg As String = String.Format("Are you sure you want to open '{0}'?", IO.Path.GetFileName(e.DownloadItem.FullPath))
                        If MsgBox(msg, MsgBoxStyle.OkCancel, "Confirm") <> MsgBoxResult.Ok Then Exit Sub
                    End If

                    ' Disposing the Process object does not end the program it started, which
                    ' keeps running.
                    Using proc As New Diagnostics.Process()
                        proc.StartInfo.FileName = e.DownloadItem.FullPath
                        proc.Start()
                    End Using
                End If
            Catch ex As Exception
                Logging.LogError(ex, Nothing, Nothing)
                General.DisplayError("Error downloading file. Please try again.")
            End Try
        End If
    End Sub

    Private Sub Browser_LoadError(sender As Object, e As LoadErrorEventArgs)
        ' The error page is shown after a quarter-second delay, not inside the event. The message
        ' joins the text and the code, for example "Failed (5)".
        JalleRio.Threading.DelayDo(Sub() Me.DisplayErrorPage(String.Format("{0} ({1})", e.ErrorText, e.ErrorCode)), TimeSpan.FromSeconds(0.25))
    End Sub

    Public Sub DisplayErrorPage(ByVal pError As String)
        Dim html As New System.Text.StringBuilder

        html.AppendLine("<html><head><title>Error</title></head><body>")
        html.AppendLine("<div style=""border: 1px solid darkgray; padding: 50px; margin: 100px; text-align: left; font-family: arial;"">")
        html.AppendLine("<h2>Sorry, unable to load the page.</h2>")
        html.AppendFormat("<div style=""color:red"">{0}</div>", pError)
        html.AppendLine("<br /><b>Your options are:</b><br />")
        html.AppendLine("<ul><li>Reload the page</li><li>Report error to Support</li></ul>")
        html.AppendLine("</div>")
        html.AppendLine("</body></html>")

        ' The page is loaded under the current address, so the shown address stays the one that
        ' failed.
        Browser.LoadString(html.ToString, Browser.Address)
    End Sub

#End Region

#Region "Browser Functions"
    Private Sub btnBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBack.Click
        Browser.GoBack()
    End Sub

    ''' <summary>
    ''' One button does both jobs: it stops a load that is in progress, and otherwise reloads.
    ''' </summary>
    Private Sub btnStopReload_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnStopReload.Click
        If Browser.IsLoading Then
            Browser.StopLoad()
        Else
            Browser.Reload()
        End If
    End Sub

    Private Sub DoUpdateDisplayState()
        ' Load-state events can arrive off the UI thread. In that case the method re-posts itself
        ' with BeginInvoke and changes the controls on the UI thread.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(AddressOf DoUpdateDisplayState))
        Else
            If Browser.IsLoading Then
                btnStopReload.Text = "Stop"
                picLoading.Visible = True
            Else
                btnStopReload.Text = "Reload"
                ' The address box and the form title are refreshed only after loading finishes.
                txtAddress.Text = GetSimpleAddress()
                Me.Text = Browser.Title
                picLoading.Visible = False
            End If

            btnBack.Enabled = Browser.CanGoBack
        End If
    End Sub

    Private Sub txtAddress_KeyDown(sender As Object, e As KeyEventArgs) Handles txtAddress.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Suppressing the key press keeps Enter from reaching the text box.
            e.SuppressKeyPress = True
            DoGo()
        End If
    End Sub

    Private Sub txtAddress_GotFocus(sender As Object, e As System.EventArgs) Handles txtAddress.GotFocus
        ' While the box has focus it shows the full address for editing. On losing focus it goes
        ' back to the short form.
        txtAddress.Text = Browser.Address
        txtAddress.SelectAll()
    End Sub

    Private Sub txtAddress_LostFocus(sender As Object, e As System.EventArgs) Handles txtAddress.LostFocus
        txtAddress.Text = GetSimpleAddress()
    End Sub

    Private Function GetSimpleAddress() As String
        Dim addr As String = Browser.Address
        If addr.StartsWith(_baseUrl) Then addr = addr.Remove(0, _baseUrl.Length)
        If addr.Contains("?") Then addr = addr.Remove(addr.IndexOf("?"))
        Return addr
    End Function

    Private Sub DoGo()
        Browser.StopLoad()
        ' The typed text is loaded as given, with no scheme or base URL added, so a short form
        ' such as "orders/list" is passed on unchanged.
        Browser.LoadUrl(txtAddress.Text)
    End Sub

    Private Sub btnTools_Click(sender As Object, e As System.EventArgs) Handles btnTools.Click
        If MainMenu.Visible Then
            MainMenu.Hide()
        Else
            ' The menu opens from the button's bottom-left corner and drops below and to the left.
            MainMenu.Show(btnTools, New Point(0, btnTools.Height), ToolStripDropDownDirection.BelowLeft)
        End If
    End Sub
#End Region


    End Class
