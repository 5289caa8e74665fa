Public NotInheritable Class frmSplash

    Public Sub New()
        InitializeComponent()
    End Sub

#Region " Form "

    Private Sub frmSplash_Click(sender As Object, e As EventArgs) Handles Me.Click
        ' Only a click on the form background hides it; clicks on the labels or logo do not.
        Me.Hide()
    End Sub

    Private Sub frmSplash_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.lblProduct.Text = "fySales ClientApp"
        Me.lblVersion.Text = String.Format("Version {0}", My.Application.Info.Version.ToString)
        Me.lblCopyright.Text = My.Application.Info.Copyright
    End Sub

#End Region

End Class
