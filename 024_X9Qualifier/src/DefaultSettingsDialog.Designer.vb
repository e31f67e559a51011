<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DefaultSettingsDialog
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
		Me.OK_Button = New System.Windows.Forms.Button()
		Me.Cancel_Button = New System.Windows.Forms.Button()
		Me.T_AnalysisFile = New System.Windows.Forms.TextBox()
		Me.Label5 = New System.Windows.Forms.Label()
		Me.T_ResultsDir = New System.Windows.Forms.RichTextBox()
		Me.Label4 = New System.Windows.Forms.Label()
		Me.T_ReportFile = New System.Windows.Forms.TextBox()
		Me.T_PickFile = New System.Windows.Forms.RichTextBox()
		Me.T_WorkingDir = New System.Windows.Forms.TextBox()
		Me.Label3 = New System.Windows.Forms.Label()
		Me.Label2 = New System.Windows.Forms.Label()
		Me.Label1 = New System.Windows.Forms.Label()
		Me.B_WorkingDirectoryBrowse = New System.Windows.Forms.Button()
		Me.B_ResultsDirectoryBrowse = New System.Windows.Forms.Button()
		Me.B_ReportFileBrowse = New System.Windows.Forms.Button()
		Me.B_PickListFileBrowse = New System.Windows.Forms.Button()
		Me.B_AnalysisFileBrowse = New System.Windows.Forms.Button()
		Me.SuspendLayout()
		'
		'OK_Button
		'
		Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.Bottom
		Me.OK_Button.BackColor = System.Drawing.SystemColors.ButtonFace
		Me.OK_Button.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.OK_Button.Location = New System.Drawing.Point(320, 256)
		Me.OK_Button.Name = "OK_Button"
		Me.OK_Button.Size = New System.Drawing.Size(72, 24)
		Me.OK_Button.TabIndex = 0
		Me.OK_Button.Text = "OK"
		Me.OK_Button.UseVisualStyleBackColor = False
		'
		'Cancel_Button
		'
		Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.Bottom
		Me.Cancel_Button.BackColor = System.Drawing.SystemColors.ButtonFace
		Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.Cancel_Button.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Cancel_Button.Location = New System.Drawing.Point(400, 256)
		Me.Cancel_Button.Name = "Cancel_Button"
		Me.Cancel_Button.Size = New System.Drawing.Size(72, 24)
		Me.Cancel_Button.TabIndex = 1
		Me.Cancel_Button.Text = "Cancel"
		Me.Cancel_Button.UseVisualStyleBackColor = False
		'
		'T_AnalysisFile
		'
		Me.T_AnalysisFile.Enabled = False
		Me.T_AnalysisFile.Location = New System.Drawing.Point(144, 216)
		Me.T_AnalysisFile.Name = "T_AnalysisFile"
		Me.T_AnalysisFile.Size = New System.Drawing.Size(528, 20)
		Me.T_AnalysisFile.TabIndex = 94
		'
		'Label5
		'
		Me.Label5.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label5.Location = New System.Drawing.Point(40, 216)
		Me.Label5.Name = "Label5"
		Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label5.Size = New System.Drawing.Size(96, 24)
		Me.Label5.TabIndex = 93
		Me.Label5.Text = "Analysis File:"
		Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		'
		'T_ResultsDir
		'
		Me.T_ResultsDir.Location = New System.Drawing.Point(144, 72)
		Me.T_ResultsDir.Name = "T_ResultsDir"
		Me.T_ResultsDir.Size = New System.Drawing.Size(528, 20)
		Me.T_ResultsDir.TabIndex = 92
		Me.T_ResultsDir.Text = ""
		'
		'Label4
		'
		Me.Label4.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label4.Location = New System.Drawing.Point(24, 72)
		Me.Label4.Name = "Label4"
		Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label4.Size = New System.Drawing.Size(112, 24)
		Me.Label4.TabIndex = 91
		Me.Label4.Text = "Results Directory:"
		Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		'
		'T_ReportFile
		'
		Me.T_ReportFile.Enabled = False
		Me.T_ReportFile.Location = New System.Drawing.Point(144, 120)
		Me.T_ReportFile.Name = "T_ReportFile"
		Me.T_ReportFile.Size = New System.Drawing.Size(528, 20)
		Me.T_ReportFile.TabIndex = 90
		'
		'T_PickFile
		'
		Me.T_PickFile.Enabled = False
		Me.T_PickFile.Location = New System.Drawing.Point(144, 168)
		Me.T_PickFile.Name = "T_PickFile"
		Me.T_PickFile.Size = New System.Drawing.Size(528, 20)
		Me.T_PickFile.TabIndex = 89
		Me.T_PickFile.Text = ""
		'
		'T_WorkingDir
		'
		Me.T_WorkingDir.Location = New System.Drawing.Point(144, 24)
		Me.T_WorkingDir.Name = "T_WorkingDir"
		Me.T_WorkingDir.Size = New System.Drawing.Size(528, 20)
		Me.T_WorkingDir.TabIndex = 88
		'
		'Label3
		'
		Me.Label3.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label3.Location = New System.Drawing.Point(40, 120)
		Me.Label3.Name = "Label3"
		Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label3.Size = New System.Drawing.Size(96, 24)
		Me.Label3.TabIndex = 87
		Me.Label3.Text = "Report File:"
		Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		'
		'Label2
		'
		Me.Label2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label2.Location = New System.Drawing.Point(40, 168)
		Me.Label2.Name = "Label2"
		Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label2.Size = New System.Drawing.Size(96, 24)
		Me.Label2.TabIndex = 86
		Me.Label2.Text = "Pick List File:"
		Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		'
		'Label1
		'
		Me.Label1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label1.Location = New System.Drawing.Point(16, 24)
		Me.Label1.Name = "Label1"
		Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label1.Size = New System.Drawing.Size(120, 24)
		Me.Label1.TabIndex = 85
		Me.Label1.Text = "Working Directory:"
		Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		'
		'B_WorkingDirectoryBrowse
		'
		Me.B_WorkingDirectoryBrowse.BackColor = System.Drawing.SystemColors.ButtonFace
		Me.B_WorkingDirectoryBrowse.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.B_WorkingDirectoryBrowse.ForeColor = System.Drawing.SystemColors.MenuText
		Me.B_WorkingDirectoryBrowse.Location = New System.Drawing.Point(688, 24)
		Me.B_WorkingDirectoryBrowse.Name = "B_WorkingDirectoryBrowse"
		Me.B_WorkingDirectoryBrowse.Size = New System.Drawing.Size(88, 24)
		Me.B_WorkingDirectoryBrowse.TabIndex = 95
		Me.B_WorkingDirectoryBrowse.Text = "Browse..."
		Me.B_WorkingDirectoryBrowse.UseVisualStyleBackColor = False
		'
		'B_ResultsDirectoryBrowse
		'
		Me.B_ResultsDirectoryBrowse.BackColor = System.Drawing.SystemColors.ButtonFace
		Me.B_ResultsDirectoryBrowse.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.B_ResultsDirectoryBrowse.ForeColor = System.Drawing.SystemColors.MenuText
		Me.B_ResultsDirectoryBrowse.Location = New System.Drawing.Point(688, 72)
		Me.B_ResultsDirectoryBrowse.Name = "B_ResultsDirectoryBrowse"
		Me.B_ResultsDirectoryBrowse.Size = New System.Drawing.Size(88, 24)
		Me.B_ResultsDirectoryBrowse.TabIndex = 96
		Me.B_ResultsDirectoryBrowse.Text = "Browse..."
		Me.B_ResultsDirectoryBrowse.UseVisualStyleBackColor = False
		'
		'B_ReportFileBrowse
		'
		Me.B_ReportFileBrowse.BackColor = System.Drawing.SystemColors.ButtonFace
		Me.B_ReportFileBrowse.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.B_ReportFileBrowse.ForeColor = System.Drawing.SystemColors.MenuText
		Me.B_ReportFileBrowse.Location = New System.Drawing.Point(688, 120)
		Me.B_ReportFileBrowse.Name = "B_ReportFileBrowse"
		Me.B_ReportFileBrowse.Size = New System.Drawing.Size(88, 24)
		Me.B_ReportFileBrowse.TabIndex = 97
		Me.B_ReportFileBrowse.Text = "Browse..."
		Me.B_ReportFileBrowse.UseVisualStyleBackColor = False
		'
		'B_PickListFileBrowse
		'
		Me.B_PickListFileBrowse.BackColor = System.Drawing.SystemColors.ButtonFace
		Me.B_PickListFileBrowse.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.B_PickListFileBrowse.ForeColor = System.Drawing.SystemColors.MenuText
		Me.B_PickListFileBrowse.Location = New System.Drawing.Point(688, 168)
		Me.B_PickListFileBrowse.Name = "B_PickListFileBrowse"
		Me.B_PickListFileBrowse.Size = New System.Drawing.Size(88, 24)
		Me.B_PickListFileBrowse.TabIndex = 98
		Me.B_PickListFileBrowse.Text = "Browse..."
		Me.B_PickListFileBrowse.UseVisualStyleBackColor = False
		'
		'B_AnalysisFileBrowse
		'
		Me.B_AnalysisFileBrowse.BackColor = System.Drawing.SystemColors.ButtonFace
		Me.B_AnalysisFileBrowse.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.B_AnalysisFileBrowse.ForeColor = System.Drawing.SystemColors.MenuText
		Me.B_AnalysisFileBrowse.Location = New System.Drawing.Point(688, 216)
		Me.B_AnalysisFileBrowse.Name = "B_AnalysisFileBrowse"
		Me.B_AnalysisFileBrowse.Size = New System.Drawing.Size(88, 24)
		Me.B_AnalysisFileBrowse.TabIndex = 99
		Me.B_AnalysisFileBrowse.Text = "Browse..."
		Me.B_AnalysisFileBrowse.UseVisualStyleBackColor = False
		'
		'DefaultSettingsDialog
		'
		Me.AcceptButton = Me.OK_Button
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.CancelButton = Me.Cancel_Button
		Me.ClientSize = New System.Drawing.Size(794, 295)
		Me.Controls.Add(Me.B_AnalysisFileBrowse)
		Me.Controls.Add(Me.B_PickListFileBrowse)
		Me.Controls.Add(Me.B_ReportFileBrowse)
		Me.Controls.Add(Me.B_ResultsDirectoryBrowse)
		Me.Controls.Add(Me.OK_Button)
		Me.Controls.Add(Me.B_WorkingDirectoryBrowse)
		Me.Controls.Add(Me.Cancel_Button)
		Me.Controls.Add(Me.T_AnalysisFile)
		Me.Controls.Add(Me.Label5)
		Me.Controls.Add(Me.T_ResultsDir)
		Me.Controls.Add(Me.Label4)
		Me.Controls.Add(Me.Label1)
		Me.Controls.Add(Me.T_ReportFile)
		Me.Controls.Add(Me.Label2)
		Me.Controls.Add(Me.T_PickFile)
		Me.Controls.Add(Me.Label3)
		Me.Controls.Add(Me.T_WorkingDir)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "DefaultSettingsDialog"
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Text = "Folder and File Defaults"
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents T_WorkingDir As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents T_ReportFile As System.Windows.Forms.TextBox
    Friend WithEvents T_PickFile As System.Windows.Forms.RichTextBox
    Friend WithEvents T_ResultsDir As System.Windows.Forms.RichTextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents T_AnalysisFile As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents B_WorkingDirectoryBrowse As System.Windows.Forms.Button
    Friend WithEvents B_ResultsDirectoryBrowse As System.Windows.Forms.Button
    Friend WithEvents B_ReportFileBrowse As System.Windows.Forms.Button
    Friend WithEvents B_PickListFileBrowse As System.Windows.Forms.Button
    Friend WithEvents B_AnalysisFileBrowse As System.Windows.Forms.Button
End Class
