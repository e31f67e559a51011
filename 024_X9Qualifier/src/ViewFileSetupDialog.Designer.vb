<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ViewFileSetupDialog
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
        Me.B_ViewerRestoreDefaults = New System.Windows.Forms.Button()
        Me.B_txtViewerBrowse = New System.Windows.Forms.Button()
        Me.B_XMLViewerBrowse = New System.Windows.Forms.Button()
        Me.B_X9ViewerBrowse = New System.Windows.Forms.Button()
        Me.T_txtViewer = New System.Windows.Forms.TextBox()
        Me.T_XMLViewer = New System.Windows.Forms.TextBox()
        Me.T_X9Viewer = New System.Windows.Forms.TextBox()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Cancel_Button = New System.Windows.Forms.Button()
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
        'B_ViewerRestoreDefaults
        '
        Me.B_ViewerRestoreDefaults.BackColor = System.Drawing.Color.FromArgb(CType(CType(117, Byte), Integer), CType(CType(46, Byte), Integer), CType(CType(143, Byte), Integer))
        Me.B_ViewerRestoreDefaults.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.B_ViewerRestoreDefaults.ForeColor = System.Drawing.Color.White
        Me.B_ViewerRestoreDefaults.Location = New System.Drawing.Point(328, 216)
        Me.B_ViewerRestoreDefaults.Name = "B_ViewerRestoreDefaults"
        Me.B_ViewerRestoreDefaults.Size = New System.Drawing.Size(136, 24)
        Me.B_ViewerRestoreDefaults.TabIndex = 16
        Me.B_ViewerRestoreDefaults.Text = "Restore Defaults"
        Me.B_ViewerRestoreDefaults.UseVisualStyleBackColor = False
        '
        'B_txtViewerBrowse
        '
        Me.B_txtViewerBrowse.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.B_txtViewerBrowse.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.B_txtViewerBrowse.Location = New System.Drawing.Point(688, 120)
        Me.B_txtViewerBrowse.Name = "B_txtViewerBrowse"
        Me.B_txtViewerBrowse.Size = New System.Drawing.Size(88, 24)
        Me.B_txtViewerBrowse.TabIndex = 15
        Me.B_txtViewerBrowse.Text = "Browse..."
        Me.B_txtViewerBrowse.UseVisualStyleBackColor = False
        '
        'B_XMLViewerBrowse
        '
        Me.B_XMLViewerBrowse.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.B_XMLViewerBrowse.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.B_XMLViewerBrowse.Location = New System.Drawing.Point(688, 72)
        Me.B_XMLViewerBrowse.Name = "B_XMLViewerBrowse"
        Me.B_XMLViewerBrowse.Size = New System.Drawing.Size(88, 24)
        Me.B_XMLViewerBrowse.TabIndex = 14
        Me.B_XMLViewerBrowse.Text = "Browse..."
        Me.B_XMLViewerBrowse.UseVisualStyleBackColor = False
        '
        'B_X9ViewerBrowse
        '
        Me.B_X9ViewerBrowse.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.B_X9ViewerBrowse.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.B_X9ViewerBrowse.ForeColor = System.Drawing.SystemColors.MenuText
        Me.B_X9ViewerBrowse.Location = New System.Drawing.Point(688, 24)
        Me.B_X9ViewerBrowse.Name = "B_X9ViewerBrowse"
        Me.B_X9ViewerBrowse.Size = New System.Drawing.Size(88, 24)
        Me.B_X9ViewerBrowse.TabIndex = 13
        Me.B_X9ViewerBrowse.Text = "Browse..."
        Me.B_X9ViewerBrowse.UseVisualStyleBackColor = False
        '
        'T_txtViewer
        '
        Me.T_txtViewer.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.T_txtViewer.Location = New System.Drawing.Point(144, 120)
        Me.T_txtViewer.Name = "T_txtViewer"
        Me.T_txtViewer.Size = New System.Drawing.Size(528, 20)
        Me.T_txtViewer.TabIndex = 12
        '
        'T_XMLViewer
        '
        Me.T_XMLViewer.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.T_XMLViewer.Location = New System.Drawing.Point(144, 72)
        Me.T_XMLViewer.Name = "T_XMLViewer"
        Me.T_XMLViewer.Size = New System.Drawing.Size(528, 20)
        Me.T_XMLViewer.TabIndex = 9
        '
        'T_X9Viewer
        '
        Me.T_X9Viewer.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.T_X9Viewer.Location = New System.Drawing.Point(144, 24)
        Me.T_X9Viewer.Name = "T_X9Viewer"
        Me.T_X9Viewer.Size = New System.Drawing.Size(528, 20)
        Me.T_X9Viewer.TabIndex = 7
        '
        'Label20
        '
        Me.Label20.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label20.Location = New System.Drawing.Point(48, 120)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(88, 24)
        Me.Label20.TabIndex = 11
        Me.Label20.Text = "Log Viewer:"
        Me.Label20.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label7
        '
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(48, 72)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(88, 24)
        Me.Label7.TabIndex = 10
        Me.Label7.Text = "XML Viewer:"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(48, 24)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(88, 24)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "X9 Viewer:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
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
        'ViewFileSetupDialog
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(794, 295)
        Me.Controls.Add(Me.Cancel_Button)
        Me.Controls.Add(Me.B_ViewerRestoreDefaults)
        Me.Controls.Add(Me.OK_Button)
        Me.Controls.Add(Me.B_txtViewerBrowse)
        Me.Controls.Add(Me.B_XMLViewerBrowse)
        Me.Controls.Add(Me.B_X9ViewerBrowse)
        Me.Controls.Add(Me.T_txtViewer)
        Me.Controls.Add(Me.T_XMLViewer)
        Me.Controls.Add(Me.T_X9Viewer)
        Me.Controls.Add(Me.Label20)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label3)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ViewFileSetupDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Viewer Applications"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents B_ViewerRestoreDefaults As System.Windows.Forms.Button
    Friend WithEvents B_txtViewerBrowse As System.Windows.Forms.Button
    Friend WithEvents B_XMLViewerBrowse As System.Windows.Forms.Button
    Friend WithEvents B_X9ViewerBrowse As System.Windows.Forms.Button
    Friend WithEvents T_txtViewer As System.Windows.Forms.TextBox
    Friend WithEvents T_XMLViewer As System.Windows.Forms.TextBox
    Friend WithEvents T_X9Viewer As System.Windows.Forms.TextBox
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button

End Class
