<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class AboutDlgForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents AboutOK As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AboutDlgForm))
        Me.AboutOK = New System.Windows.Forms.Button()
        Me.AboutAx9LibVersion = New System.Windows.Forms.Label()
        Me.AboutAx9LibLicense = New System.Windows.Forms.Label()
        Me.AboutAMPLibLicense = New System.Windows.Forms.Label()
        Me.AboutAMPLibLicenseDetails = New System.Windows.Forms.Label()
        Me.gbLogo = New System.Windows.Forms.GroupBox()
        Me.pictureBox1 = New System.Windows.Forms.PictureBox()
        Me.labelCompany = New System.Windows.Forms.Label()
        Me.LabelCopyright = New System.Windows.Forms.Label()
        Me.linkLabelMelsaRia = New System.Windows.Forms.LinkLabel()
        Me.AboutX9QVersion = New System.Windows.Forms.Label()
        CType(Me.pictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'AboutOK
        '
        Me.AboutOK.Location = New System.Drawing.Point(220, 342)
        Me.AboutOK.Name = "AboutOK"
        Me.AboutOK.Size = New System.Drawing.Size(75, 23)
        Me.AboutOK.TabIndex = 0
        Me.AboutOK.Text = "OK"
        '
        'AboutAx9LibVersion
        '
        Me.AboutAx9LibVersion.BackColor = System.Drawing.Color.Transparent
        Me.AboutAx9LibVersion.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AboutAx9LibVersion.Location = New System.Drawing.Point(183, 271)
        Me.AboutAx9LibVersion.Name = "AboutAx9LibVersion"
        Me.AboutAx9LibVersion.Size = New System.Drawing.Size(240, 17)
        Me.AboutAx9LibVersion.TabIndex = 168
        Me.AboutAx9LibVersion.Text = "Ax9Lib Version 5.2.0.0"
        '
        'AboutAx9LibLicense
        '
        Me.AboutAx9LibLicense.BackColor = System.Drawing.Color.Transparent
        Me.AboutAx9LibLicense.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AboutAx9LibLicense.Location = New System.Drawing.Point(183, 227)
        Me.AboutAx9LibLicense.Name = "AboutAx9LibLicense"
        Me.AboutAx9LibLicense.Size = New System.Drawing.Size(239, 19)
        Me.AboutAx9LibLicense.TabIndex = 171
        Me.AboutAx9LibLicense.Text = "License: Free Version"
        '
        'AboutAMPLibLicense
        '
        Me.AboutAMPLibLicense.BackColor = System.Drawing.Color.Transparent
        Me.AboutAMPLibLicense.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AboutAMPLibLicense.Location = New System.Drawing.Point(183, 288)
        Me.AboutAMPLibLicense.Name = "AboutAMPLibLicense"
        Me.AboutAMPLibLicense.Size = New System.Drawing.Size(239, 18)
        Me.AboutAMPLibLicense.TabIndex = 172
        Me.AboutAMPLibLicense.Text = "AmpLib Functions Not Available"
        '
        'AboutAMPLibLicenseDetails
        '
        Me.AboutAMPLibLicenseDetails.BackColor = System.Drawing.Color.Transparent
        Me.AboutAMPLibLicenseDetails.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AboutAMPLibLicenseDetails.Location = New System.Drawing.Point(501, 416)
        Me.AboutAMPLibLicenseDetails.Name = "AboutAMPLibLicenseDetails"
        Me.AboutAMPLibLicenseDetails.Size = New System.Drawing.Size(239, 42)
        Me.AboutAMPLibLicenseDetails.TabIndex = 174
        '
        'gbLogo
        '
        Me.gbLogo.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.gbLogo.Location = New System.Drawing.Point(9, 159)
        Me.gbLogo.Name = "gbLogo"
        Me.gbLogo.Size = New System.Drawing.Size(493, 10)
        Me.gbLogo.TabIndex = 178
        Me.gbLogo.TabStop = False
        '
        'pictureBox1
        '
        Me.pictureBox1.Image = CType(resources.GetObject("pictureBox1.Image"), System.Drawing.Image)
        Me.pictureBox1.Location = New System.Drawing.Point(23, 12)
        Me.pictureBox1.Name = "pictureBox1"
        Me.pictureBox1.Size = New System.Drawing.Size(271, 157)
        Me.pictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pictureBox1.TabIndex = 176
        Me.pictureBox1.TabStop = False
        '
        'labelCompany
        '
        Me.labelCompany.Location = New System.Drawing.Point(300, 41)
        Me.labelCompany.Name = "labelCompany"
        Me.labelCompany.Size = New System.Drawing.Size(225, 16)
        Me.labelCompany.TabIndex = 179
        Me.labelCompany.Text = "Northwind Docs"
        '
        'LabelCopyright
        '
        Me.LabelCopyright.Location = New System.Drawing.Point(300, 57)
        Me.LabelCopyright.Name = "LabelCopyright"
        Me.LabelCopyright.Size = New System.Drawing.Size(241, 16)
        Me.LabelCopyright.TabIndex = 180
        Me.LabelCopyright.Text = "Copyright © (from version.targets)"
        '
        'linkLabelMelsaRia
        '
        Me.linkLabelMelsaRia.AutoSize = True
        Me.linkLabelMelsaRia.Location = New System.Drawing.Point(300, 73)
        Me.linkLabelMelsaRia.Name = "linkLabelMelsaRia"
        Me.linkLabelMelsaRia.Size = New System.Drawing.Size(148, 13)
        Me.linkLabelMelsaRia.TabIndex = 181
        Me.linkLabelMelsaRia.TabStop = True
        Me.linkLabelMelsaRia.Text = "https://www.northwind-docs.example"
        '
        'AboutX9QVersion
        '
        Me.AboutX9QVersion.BackColor = System.Drawing.Color.Transparent
        Me.AboutX9QVersion.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AboutX9QVersion.Location = New System.Drawing.Point(183, 210)
        Me.AboutX9QVersion.Name = "AboutX9QVersion"
        Me.AboutX9QVersion.Size = New System.Drawing.Size(240, 17)
        Me.AboutX9QVersion.TabIndex = 182
        Me.AboutX9QVersion.Text = "X9 Qualifier Verison"
        '
        'AboutDlgForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ClientSize = New System.Drawing.Size(513, 394)
        Me.Controls.Add(Me.AboutX9QVersion)
        Me.Controls.Add(Me.labelCompany)
        Me.Controls.Add(Me.LabelCopyright)
        Me.Controls.Add(Me.linkLabelMelsaRia)
        Me.Controls.Add(Me.gbLogo)
        Me.Controls.Add(Me.pictureBox1)
        Me.Controls.Add(Me.AboutAMPLibLicenseDetails)
        Me.Controls.Add(Me.AboutAMPLibLicense)
        Me.Controls.Add(Me.AboutAx9LibLicense)
        Me.Controls.Add(Me.AboutAx9LibVersion)
        Me.Controls.Add(Me.AboutOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AboutDlgForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "About X9 Qualifier"
        CType(Me.pictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents AboutAx9LibVersion As Label
    Friend WithEvents AboutAMPLibLicense As System.Windows.Forms.Label
    Friend WithEvents AboutAMPLibLicenseDetails As System.Windows.Forms.Label
    Private WithEvents gbLogo As GroupBox
    Private WithEvents pictureBox1 As PictureBox
    Private WithEvents labelCompany As Label
    Private WithEvents LabelCopyright As Label
    Private WithEvents linkLabelMelsaRia As LinkLabel
    Friend WithEvents AboutX9QVersion As Label
    Friend WithEvents AboutAx9LibLicense As Label
End Class
