Public NotInheritable Class frmAbout

#Region " Form "

    Private Sub frmAbout_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.lblProduct.Text = "fySales ClientApp"
        ' The full four-part assembly version is shown, after the word "Version".
        Me.lblVersion.Text = String.Format("Version {0}", My.Application.Info.Version.ToString)
        Me.lblCopyright.Text = My.Application.Info.Copyright
    End Sub

#End Region

End Class
