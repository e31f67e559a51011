' Holds state for the form: a shared integer flag that starts at 1 and a presets list whose events
' methods can bind with Handles clauses.
Partial Public Class MainForm
    Inherits Form

    Public Shared g_nTIFFCorrectDirEnable As Integer = 1


    Private WithEvents g_PresetsList As PresetsList


End Class
