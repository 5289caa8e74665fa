''' <summary>
''' Presents a modal dialog for editing the logon domain, the default and receipt printers, and the
''' receipt printer's open-drawer and cut-paper code strings, all stored through General.Settings.
''' Launch builds the form, shows the optional message and returns the dialog result. On load, both
''' printer lists are filled with the installed printers before the saved names are selected, since
''' selection can only match items already in a list. Save writes the values only after ValidateForm
''' passes, then persists them and sets DialogResult to OK, which closes the modal dialog.
''' </summary>
Public Class frmSettings

    ''' <summary>
    ''' The Using block disposes the form once ShowDialog returns, and passing no message leaves the
    ''' label empty.
    ''' </summary>
    Public Shared Function Launch(Optional pMessage As String = Nothing) As DialogResult
        Using frm As New frmSettings
            frm.lblMessage.Text = pMessage
            Return frm.ShowDialog
        End Using
    End Function

    ''' <summary>
    ''' The private constructor means the form can only be opened through Launch.
    ''' </summary>
    Private Sub New()
        InitializeComponent()
    End Sub

#Region " Form "

    Private Sub frmSettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Get printers
        Me.lstDefaultPrinter.Items.Clear()
        Me.lstReceiptPrinter.Items.Clear()
        For Each sPrinterName As String In General.GetInstalledPrinters
            Me.lstDefaultPrinter.Items.Add(sPrinterName)
            Me.lstReceiptPrinter.Items.Add(sPrinterName)
        Next

        ' Show current settings
        Me.txtLogonDomain.Text = General.Settings.GetString("Misc.LogonDomain", "")
        Me.lstDefaultPrinter.SelectedItem = General.Settings.GetString("Printer.Default", "")
        Me.lstReceiptPrinter.SelectedItem = General.Settings.GetString("Printer.Receipt", "")
        Me.txtOpenDrawerCodes.Text = General.Settings.GetString("Printer.Receipt.OpenDrawer", "")
        Me.txtCutPaperCodes.Text = General.Settings.GetString("Printer.Receipt.CutPaper", "")
    End Sub

#End Region

#Region " Buttons "

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' If validation fails, DialogResult is left unset, so the dialog stays open for the user
        ' to correct the entries.
        If Me.ValidateForm Then
            ' Save settings
            General.Settings.SetValue("Misc.LogonDomain", Me.txtLogonDomain.Text)
            General.Settings.SetValue("Printer.Default", Me.lstDefaultPrinter.Text)
            General.Settings.SetValue("Printer.Receipt", Me.lstReceiptPrinter.Text)
            General.Settings.SetValue("Printer.Receipt.OpenDrawer", Me.txtOpenDrawerCodes.Text)
            General.Settings.SetValue("Printer.Receipt.CutPaper", Me.txtCutPaperCodes.Text)
            ' Save runs once, after all five values have been set, so they are persisted together.
            General.Settings.Save()

            ' Close form
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Close form
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

#End Region

#Region " Validation "

    ''' <summary>
    ''' Every problem is collected before anything is shown, so the user sees all errors in a single
    ''' message box.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        Dim sErrorMessage As New System.Text.StringBuilder

        ' Open Drawer Codes
        If Not String.IsNullOrWhiteSpace(Me.txtOpenDrawerCodes.Text) AndAlso
            General.StringToBytes(Me.txtOpenDrawerCodes.Text) Is Nothing Then

            sErrorMessage.AppendLine("Open Drawer Codes are invalid.")
        End If

        ' Cut Paper Codes
        If Not String.IsNullOrWhiteSpace(Me.txtCutPaperCodes.Text) AndAlso
            General.StringToBytes(Me.txtCutPaperCodes.Text) Is Nothing Then

            sErrorMessage.AppendLine("Cut Paper Codes are invalid.")
        End If

        'Check for errors
        If sErrorMessage.Length > 0 Then
            MessageBox.Show("The form is not valid:" & Environment.NewLine & Environment.NewLine & sErrorMessage.ToString, "Invalid Data")
            Return False
        End If

        Return True
    End Function

#End Region

End Class
