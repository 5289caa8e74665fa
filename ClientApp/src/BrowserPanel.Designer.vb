<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BrowserPanel
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.pnlBrowser = New System.Windows.Forms.Panel
        Me.btnBack = New System.Windows.Forms.Button
        Me.btnStopReload = New System.Windows.Forms.Button
        Me.txtAddress = New System.Windows.Forms.TextBox
        Me.picLoading = New System.Windows.Forms.PictureBox
        Me.btnTools = New System.Windows.Forms.Button
        Me.pnlAddress = New System.Windows.Forms.Panel
        CType(Me.picLoading, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlAddress.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlBrowser
        '
        Me.pnlBrowser.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlBrowser.Location = New System.Drawing.Point(0, 30)
        Me.pnlBrowser.Name = "pnlBrowser"
        Me.pnlBrowser.Size = New System.Drawing.Size(800, 470)
        Me.pnlBrowser.TabIndex = 2
        '
        'btnBack
        '
        Me.btnBack.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnBack.Location = New System.Drawing.Point(1, 1)
        Me.btnBack.Name = "btnBack"
        Me.btnBack.Size = New System.Drawing.Size(46, 23)
        Me.btnBack.TabIndex = 3
        Me.btnBack.Text = "Back"
        Me.btnBack.UseVisualStyleBackColor = True
        '
        'btnStopReload
        '
        Me.btnStopReload.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnStopReload.Location = New System.Drawing.Point(53, 1)
        Me.btnStopReload.Name = "btnStopReload"
        Me.btnStopReload.Size = New System.Drawing.Size(53, 23)
        Me.btnStopReload.TabIndex = 4
        Me.btnStopReload.Text = "Reload"
        Me.btnStopReload.UseVisualStyleBackColor = True
        '
        'txtAddress
        '
        Me.txtAddress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtAddress.BackColor = System.Drawing.Color.White
        Me.txtAddress.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtAddress.Location = New System.Drawing.Point(21, 4)
        Me.txtAddress.Name = "txtAddress"
        Me.txtAddress.Size = New System.Drawing.Size(615, 13)
        Me.txtAddress.TabIndex = 5
        '
        'picLoading
        '
        Me.picLoading.BackColor = System.Drawing.Color.White
        Me.picLoading.Image = My.Resources.Resources.loading
        Me.picLoading.Location = New System.Drawing.Point(1, 1)
        Me.picLoading.Name = "picLoading"
        Me.picLoading.Size = New System.Drawing.Size(20, 20)
        Me.picLoading.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picLoading.TabIndex = 8
        Me.picLoading.TabStop = False
        '
        'btnTools
        '
        Me.btnTools.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnTools.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnTools.Image = My.Resources.Resources.gear
        Me.btnTools.Location = New System.Drawing.Point(767, 1)
        Me.btnTools.Name = "btnTools"
        Me.btnTools.Size = New System.Drawing.Size(30, 23)
        Me.btnTools.TabIndex = 7
        Me.btnTools.UseVisualStyleBackColor = True
        '
        'pnlAddress
        '
        Me.pnlAddress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlAddress.BackColor = System.Drawing.Color.White
        Me.pnlAddress.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlAddress.Controls.Add(Me.picLoading)
        Me.pnlAddress.Controls.Add(Me.txtAddress)
        Me.pnlAddress.Location = New System.Drawing.Point(112, 2)
        Me.pnlAddress.Name = "pnlAddress"
        Me.pnlAddress.Size = New System.Drawing.Size(649, 23)
        Me.pnlAddress.TabIndex = 0
        '
        'BrowserPanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.Controls.Add(Me.pnlAddress)
        Me.Controls.Add(Me.btnTools)
        Me.Controls.Add(Me.btnStopReload)
        Me.Controls.Add(Me.btnBack)
        Me.Controls.Add(Me.pnlBrowser)
        Me.Margin = New System.Windows.Forms.Padding(0)
        Me.Name = "BrowserPanel"
        Me.Size = New System.Drawing.Size(800, 500)
        CType(Me.picLoading, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlAddress.ResumeLayout(False)
        Me.pnlAddress.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlBrowser As System.Windows.Forms.Panel
    Friend WithEvents btnBack As System.Windows.Forms.Button
    Friend WithEvents btnStopReload As System.Windows.Forms.Button
    Friend WithEvents txtAddress As System.Windows.Forms.TextBox
    Friend WithEvents btnTools As System.Windows.Forms.Button
    Friend WithEvents picLoading As System.Windows.Forms.PictureBox
    Friend WithEvents pnlAddress As System.Windows.Forms.Panel

End Class
