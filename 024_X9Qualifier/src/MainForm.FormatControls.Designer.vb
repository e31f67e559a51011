Partial Class MainForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents T_SourceRec61Version As System.Windows.Forms.TextBox
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents C_TIFFByteOrder As System.Windows.Forms.ComboBox
    Friend WithEvents C_ByteOrder As System.Windows.Forms.ComboBox
    Friend WithEvents C_Encoding As System.Windows.Forms.ComboBox
    Friend WithEvents MenuPresetX9 As System.Windows.Forms.MenuItem
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents B_OpCompSize As System.Windows.Forms.CheckBox
    Friend WithEvents B_OpDimensions As System.Windows.Forms.CheckBox
    Friend WithEvents MenuHelpContents As System.Windows.Forms.MenuItem
    Friend WithEvents MenuHelpIndex As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem8 As System.Windows.Forms.MenuItem
End Class
