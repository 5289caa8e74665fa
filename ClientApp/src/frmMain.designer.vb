<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.BrowserTabs = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.mnuMain = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuHome = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNewTab = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOpenCashDrawer = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTesting = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuViewLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDevTools = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuTestPage = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHello = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPrint = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSendText = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTestPrinter = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTabContext = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuDuplicateTab = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRenameTab = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCloseTab = New System.Windows.Forms.ToolStripMenuItem()
        Me.tmrLoading = New System.Windows.Forms.Timer(Me.components)
        Me.BrowserTabs.SuspendLayout()
        Me.mnuMain.SuspendLayout()
        Me.mnuTabContext.SuspendLayout()
        Me.SuspendLayout()
        '
        'BrowserTabs
        '
        Me.BrowserTabs.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BrowserTabs.Appearance = System.Windows.Forms.TabAppearance.FlatButtons
        Me.BrowserTabs.Controls.Add(Me.TabPage1)
        Me.BrowserTabs.Location = New System.Drawing.Point(0, 0)
        Me.BrowserTabs.Margin = New System.Windows.Forms.Padding(0)
        Me.BrowserTabs.Name = "BrowserTabs"
        Me.BrowserTabs.Padding = New System.Drawing.Point(0, 0)
        Me.BrowserTabs.SelectedIndex = 0
        Me.BrowserTabs.Size = New System.Drawing.Size(1030, 743)
        Me.BrowserTabs.TabIndex = 3
        '
        'TabPage1
        '
        Me.TabPage1.Location = New System.Drawing.Point(4, 25)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Size = New System.Drawing.Size(1022, 714)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "TabPage1"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'mnuMain
        '
        Me.mnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuHome, Me.mnuNewTab, Me.mnuOpenCashDrawer, Me.ToolStripSeparator2, Me.mnuSettings, Me.mnuAbout, Me.mnuTesting})
        Me.mnuMain.Name = "mnuMain"
        Me.mnuMain.Size = New System.Drawing.Size(166, 142)
        '
        'mnuHome
        '
        Me.mnuHome.Name = "mnuHome"
        Me.mnuHome.Size = New System.Drawing.Size(165, 22)
        Me.mnuHome.Text = "Home"
        '
        'mnuNewTab
        '
        Me.mnuNewTab.Name = "mnuNewTab"
        Me.mnuNewTab.Size = New System.Drawing.Size(165, 22)
        Me.mnuNewTab.Text = "New Tab"
        '
        'mnuOpenCashDrawer
        '
        Me.mnuOpenCashDrawer.Name = "mnuOpenCashDrawer"
        Me.mnuOpenCashDrawer.Size = New System.Drawing.Size(165, 22)
        Me.mnuOpenCashDrawer.Text = "Open Cash Drawer"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(162, 6)
        '
        'mnuSettings
        '
        Me.mnuSettings.Name = "mnuSettings"
        Me.mnuSettings.Size = New System.Drawing.Size(165, 22)
        Me.mnuSettings.Text = "Settings"
        '
        'mnuAbout
        '
        Me.mnuAbout.Name = "mnuAbout"
        Me.mnuAbout.Size = New System.Drawing.Size(165, 22)
        Me.mnuAbout.Text = "About"
        '
        'mnuTesting
        '
        Me.mnuTesting.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuViewLog, Me.mnuDevTools, Me.ToolStripSeparator1, Me.mnuTestPage, Me.mnuHello, Me.mnuPrint, Me.mnuSendText, Me.mnuTestPrinter})
        Me.mnuTesting.Name = "mnuTesting"
        Me.mnuTesting.Size = New System.Drawing.Size(165, 22)
        Me.mnuTesting.Text = "Testing"
        '
        'mnuViewLog
        '
        Me.mnuViewLog.Name = "mnuViewLog"
        Me.mnuViewLog.Size = New System.Drawing.Size(152, 22)
        Me.mnuViewLog.Text = "View Log"
        '
        'mnuDevTools
        '
        Me.mnuDevTools.Name = "mnuDevTools"
        Me.mnuDevTools.Size = New System.Drawing.Size(152, 22)
        Me.mnuDevTools.Text = "Dev Tools"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(149, 6)
        '
        'mnuTestPage
        '
        Me.mnuTestPage.Name = "mnuTestPage"
        Me.mnuTestPage.Size = New System.Drawing.Size(152, 22)
        Me.mnuTestPage.Text = "Test Page"
        '
        'mnuHello
        '
        Me.mnuHello.Name = "mnuHello"
        Me.mnuHello.Size = New System.Drawing.Size(152, 22)
        Me.mnuHello.Text = "Hello to browser"
        '
        'mnuPrint
        '
        Me.mnuPrint.Name = "mnuPrint"
        Me.mnuPrint.Size = New System.Drawing.Size(152, 22)
        Me.mnuPrint.Text = "Print"
        '
        'mnuSendText
        '
        Me.mnuSendText.Name = "mnuSendText"
        Me.mnuSendText.Size = New System.Drawing.Size(152, 22)
        Me.mnuSendText.Text = "Send text"
        '
        'mnuTestPrinter
        '
        Me.mnuTestPrinter.Name = "mnuTestPrinter"
        Me.mnuTestPrinter.Size = New System.Drawing.Size(152, 22)
        Me.mnuTestPrinter.Text = "Test printer"
        '
        'mnuTabContext
        '
        Me.mnuTabContext.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuDuplicateTab, Me.mnuRenameTab, Me.mnuCloseTab})
        Me.mnuTabContext.Name = "mnuTabContext"
        Me.mnuTabContext.Size = New System.Drawing.Size(140, 70)
        '
        'mnuDuplicateTab
        '
        Me.mnuDuplicateTab.Name = "mnuDuplicateTab"
        Me.mnuDuplicateTab.Size = New System.Drawing.Size(139, 22)
        Me.mnuDuplicateTab.Text = "Duplicate Tab"
        '
        'mnuRenameTab
        '
        Me.mnuRenameTab.Name = "mnuRenameTab"
        Me.mnuRenameTab.Size = New System.Drawing.Size(139, 22)
        Me.mnuRenameTab.Text = "Rename Tab"
        '
        'mnuCloseTab
        '
        Me.mnuCloseTab.Name = "mnuCloseTab"
        Me.mnuCloseTab.Size = New System.Drawing.Size(139, 22)
        Me.mnuCloseTab.Text = "Close Tab"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1030, 742)
        Me.Controls.Add(Me.BrowserTabs)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.Text = "norsaVo"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.BrowserTabs.ResumeLayout(False)
        Me.mnuMain.ResumeLayout(False)
        Me.mnuTabContext.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents BrowserTabs As TabControl
    Friend WithEvents TabPage1 As TabPage
    Friend WithEvents mnuMain As ContextMenuStrip
    Friend WithEvents mnuNewTab As ToolStripMenuItem
    Friend WithEvents mnuSettings As ToolStripMenuItem
    Friend WithEvents mnuTesting As ToolStripMenuItem
    Friend WithEvents mnuViewLog As ToolStripMenuItem
    Friend WithEvents mnuDevTools As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents mnuTestPage As ToolStripMenuItem
    Friend WithEvents mnuHello As ToolStripMenuItem
    Friend WithEvents mnuSendText As ToolStripMenuItem
    Friend WithEvents mnuTestPrinter As ToolStripMenuItem
    Friend WithEvents mnuTabContext As ContextMenuStrip
    Friend WithEvents mnuDuplicateTab As ToolStripMenuItem
    Friend WithEvents mnuRenameTab As ToolStripMenuItem
    Friend WithEvents mnuCloseTab As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents mnuAbout As ToolStripMenuItem
    Friend WithEvents mnuHome As ToolStripMenuItem
    Friend WithEvents mnuPrint As ToolStripMenuItem
    Friend WithEvents tmrLoading As Timer
    Friend WithEvents mnuOpenCashDrawer As ToolStripMenuItem

End Class
