' Displays progress for a long operation run by the IX9Lib object given to the constructor, and
' lets the user stop it. The operation calls progressFunc repeatedly with item counts. Each call
' updates the label and bar, then processes pending window messages so a Cancel click can set
' bCancel. It returns Continue or CancelOperation and stores the same status on the library
' object.
Imports MelsaRia.X9Lib
Public Class ProgressDialog
    Private bCancel As Boolean
    Dim x9qobj As IX9Lib

    Public Sub New(x9qobj As IX9Lib)

        Me.x9qobj = x9qobj
        bCancel = False
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Public Function progressFunc(totalItems As Integer, currentItems As Integer, description As String) As X9ProgressStatus
        Try
            Dim percent As Double

            If totalItems = 0 Then
                percent = 0.0
            Else
                ' For 3 of 8 items, percent is 37.5, so the label shows 37.5 and CInt rounds the
                ' bar to 38.
                percent = 100 * currentItems / totalItems
            End If
            If (totalItems = 0) Then
                L_Progress.Text = "Starting..."
            Else
                L_Progress.Text = "Item " & (currentItems) & " of " & totalItems & " - " & percent.ToString("F1") & "% complete"
            End If
            ' The clamp applies only to the bar value; the label above may still show more than
            ' 100%.
            If percent > 100.0 Then percent = 100.0
            ProgressBar1.Value = CInt(percent)
            ' Lets queued clicks, including Cancel, run before bCancel is checked below.
            Application.DoEvents()
            ProgressBar1.Refresh()
            Me.Refresh()
            Application.DoEvents()
            If bCancel Then
                x9qobj.ProgressStatus = X9ProgressStatus.CancelOperation
                Return X9ProgressStatus.CancelOperation
            End If
            x9qobj.ProgressStatus = X9ProgressStatus.Continue
            Return X9ProgressStatus.Continue

        Catch e As Exception
            L_Progress.Text = "Error in progress bar. " & e.Message
        End Try
    End Function

    Private Sub B_Cancel_Click(sender As Object, e As EventArgs) Handles B_Cancel.Click
        ' This only sets a flag, so cancelling takes effect at the next progressFunc call.
        bCancel = True
    End Sub
End Class
