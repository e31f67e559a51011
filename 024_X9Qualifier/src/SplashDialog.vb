''' <summary>
''' The start-up window MainForm shows for a few seconds while it starts.
''' </summary>
Public Class SplashDialog

    Private Sub SplashDialog_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        LabelVersion.Text = "Version " & Application.ProductVersion.TrimVersion()
        LabelCopyright.Text = My.Application.Info.Copyright
    End Sub

End Class
