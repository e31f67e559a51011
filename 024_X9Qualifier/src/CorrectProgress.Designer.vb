<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CorrectProgress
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
        Me.CorrectTIFFCancelButton = New System.Windows.Forms.Button()
        Me.CorrectTIFFProgressBar = New System.Windows.Forms.ProgressBar()
        Me.CorrectTIFFProgressCount = New System.Windows.Forms.Label()
        Me.CorrectTIFFSourceLabel = New System.Windows.Forms.Label()
        Me.CorrectTIFFFilename = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'CorrectTIFFCancelButton
        '
        Me.CorrectTIFFCancelButton.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.CorrectTIFFCancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CorrectTIFFCancelButton.Location = New System.Drawing.Point(184, 139)
        Me.CorrectTIFFCancelButton.Name = "CorrectTIFFCancelButton"
        Me.CorrectTIFFCancelButton.Size = New System.Drawing.Size(67, 23)
        Me.CorrectTIFFCancelButton.TabIndex = 1
        Me.CorrectTIFFCancelButton.Text = "Cancel"
        '
        'CorrectTIFFProgressBar
        '
        Me.CorrectTIFFProgressBar.Location = New System.Drawing.Point(43, 28)
        Me.CorrectTIFFProgressBar.Name = "CorrectTIFFProgressBar"
        Me.CorrectTIFFProgressBar.Size = New System.Drawing.Size(352, 23)
        Me.CorrectTIFFProgressBar.TabIndex = 1
        '
        'CorrectTIFFProgressCount
        '
        Me.CorrectTIFFProgressCount.AutoSize = True
        Me.CorrectTIFFProgressCount.Location = New System.Drawing.Point(40, 109)
        Me.CorrectTIFFProgressCount.Name = "CorrectTIFFProgressCount"
        Me.CorrectTIFFProgressCount.Size = New System.Drawing.Size(169, 13)
        Me.CorrectTIFFProgressCount.TabIndex = 2
        Me.CorrectTIFFProgressCount.Text = "Image Number: 0                           "
        '
        'CorrectTIFFSourceLabel
        '
        Me.CorrectTIFFSourceLabel.AutoSize = True
        Me.CorrectTIFFSourceLabel.Location = New System.Drawing.Point(40, 63)
        Me.CorrectTIFFSourceLabel.Name = "CorrectTIFFSourceLabel"
        Me.CorrectTIFFSourceLabel.Size = New System.Drawing.Size(63, 13)
        Me.CorrectTIFFSourceLabel.TabIndex = 3
        Me.CorrectTIFFSourceLabel.Text = "Source File:"
        '
        'CorrectTIFFFilename
        '
        Me.CorrectTIFFFilename.AutoSize = True
        Me.CorrectTIFFFilename.Location = New System.Drawing.Point(40, 84)
        Me.CorrectTIFFFilename.Name = "CorrectTIFFFilename"
        Me.CorrectTIFFFilename.Size = New System.Drawing.Size(367, 13)
        Me.CorrectTIFFFilename.TabIndex = 4
        Me.CorrectTIFFFilename.Text = "c:\xxxxxxxxxxxx\xxxxxxxxx\xxxxxxxxxx\xxxxxxxx\xxxxxxxxxxxxxxxxx\xxxxxx.tif"
        '
        'CorrectProgress
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.CorrectTIFFCancelButton
        Me.ClientSize = New System.Drawing.Size(435, 182)
        Me.Controls.Add(Me.CorrectTIFFFilename)
        Me.Controls.Add(Me.CorrectTIFFSourceLabel)
        Me.Controls.Add(Me.CorrectTIFFProgressCount)
        Me.Controls.Add(Me.CorrectTIFFCancelButton)
        Me.Controls.Add(Me.CorrectTIFFProgressBar)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "CorrectProgress"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Correct Image File Progress Dialog"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents CorrectTIFFCancelButton As System.Windows.Forms.Button
    Friend WithEvents CorrectTIFFProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents CorrectTIFFProgressCount As System.Windows.Forms.Label
    Friend WithEvents CorrectTIFFSourceLabel As System.Windows.Forms.Label
    Friend WithEvents CorrectTIFFFilename As System.Windows.Forms.Label
End Class
