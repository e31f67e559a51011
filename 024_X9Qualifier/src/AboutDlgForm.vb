Public Class AboutDlgForm


    Private Sub LinkLabel1_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles linkLabelMelsaRia.LinkClicked

        Process.Start("https://www.northwind-docs.example")

    End Sub

    Private Sub AboutOK_Click(sender As Object, e As EventArgs) Handles AboutOK.Click

        ' Closes whichever form is currently active, which is this dialog while its OK button is
        ' being clicked.
        ActiveForm.Close()

    End Sub

    Private Sub AboutDlgForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        LabelCopyright.Text = My.Application.Info.Copyright

    End Sub
End Class
