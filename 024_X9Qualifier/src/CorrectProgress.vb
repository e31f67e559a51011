''' <summary>
''' The cancel button sets MainForm.g_nTIFFCorrectDirEnable to zero before closing the form with
''' DialogResult.Cancel for its caller.
''' </summary>
Public Class CorrectProgress
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CorrectTIFFCancelButton.Click
        MainForm.g_nTIFFCorrectDirEnable = 0
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
End Class
