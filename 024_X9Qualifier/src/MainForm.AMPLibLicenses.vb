' This partial MainForm turns the library's license report into a tiered license level and an
' edition label, and guards form disposal so settings are saved and the form is torn down only
' when idle. GetAMPLibLicenses fills the shared license fields from x9qobj through IX9Lib, then
' derives g_strEditionStyle from the license bits and the library's minor version. Dispose checks
' g_nActiveOperation first; for a qualify, correct, convert or analysis operation it shows a
' message and does no disposal.
Imports System
Imports x9.core.X942
Imports System.IO
Imports ibex
Imports MelsaRia.X9Lib
Imports System.Drawing
Imports x9.core.modMain


Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Private Sub GetAMPLibLicenses()
        Dim strLicense As String = ""
        Dim strVersion As String = ""

        Dim g_nAMPSpeed4License As Integer = 0
        Dim g_nAMPSpeed5License As Integer = 0
        Dim nLicenseMajor As Integer
        Dim nLicenseMinor As Integer
        Dim g_nMajorVersion As Integer
        Dim g_nMinorVersion As Integer
        Dim g_nRevision As Integer
        Dim g_nBuildNumber As Integer
        Dim g_nMultiThreadFlag As Integer = 0

        Try
            ' Any exception from the license query sets the library flag to 0, so everything below
            ' treats the library as unlicensed.
            CType(x9qobj, IX9Lib).GetLicenseEx(strLicense, g_nActiveLicenseFlag, g_nAMPLibLicenseFlag, g_nAMPLicenseBits, nLicenseMajor, nLicenseMinor)
        Catch
            g_nAMPLibLicenseFlag = 0
        End Try

        ' Tiers climb only one step at a time, so the flag ends as 0, 1, 2, 4, 8 or 16; for
        ' example, bits with Speed4, TIFF qualifier and image repair but no field parse stop at 8.
        If g_nAMPLibLicenseFlag > 0 Then
            g_nAMPLibLicenseFlag = 1
            Dim g_nAMPSpeed3License As Integer = g_nAMPLicenseBits And Speed3LicenseBit
            g_nAMPSpeed4License = g_nAMPLicenseBits And Speed4LicenseBit
            g_nAMPSpeed5License = g_nAMPLicenseBits And Speed5LicenseBit
            If g_nAMPSpeed3License > 0 Or g_nAMPSpeed4License > 0 Or g_nAMPSpeed5License > 0 Then
                g_nAMPLibLicenseFlag = 2
            End If
            If g_nAMPLibLicenseFlag = 2 Then
                If (g_nAMPLicenseBits And X9TIFFQualifierLicenseBit) > 0 Then
                    g_nAMPLibLicenseFlag = 4
                End If
                If g_nAMPLibLicenseFlag = 4 Then
                    If (g_nAMPLicenseBits And ImageRepairLicenseBit) > 0 Then
                        g_nAMPLibLicenseFlag = 8
                    End If
                    If g_nAMPLibLicenseFlag = 8 Then
                        ' All three of these bits must be set together to reach the top tier of
                        ' 16.
                        If (g_nAMPLicenseBits And MICRVerifyLicenseBit) > 0 And (g_nAMPLicenseBits And E13BLicenseBit) > 0 And (g_nAMPLicenseBits And FieldParseLicenseBit) > 0 Then
                            g_nAMPLibLicenseFlag = 16
                        End If
                    End If
                End If
            End If
        Else
            g_nAMPLibLicenseFlag = 0
        End If

        ' Now setup the version for the user interface.
        g_strEditionStyle = "Basic Edition"
        If g_nAMPLibLicenseFlag > 0 Then
            ' The version is read only when some license level was found, so an unlicensed library
            ' can never be reported as multithread.
            CType(x9qobj, IX9Lib).GetAmpLibVersion(strVersion, g_nMajorVersion, g_nMinorVersion, g_nRevision, g_nBuildNumber)
            ' An even minor version marks the multithread build: minor 4 sets the flag, while
            ' minor 5 leaves it at 0.
            If (g_nMinorVersion And 1) = 0 Then
                g_nMultiThreadFlag = 1
            End If
        End If
        ' The server bit is tested regardless of the license level; server bit set with an even
        ' minor gives "Multithread Server Edition", and neither leaves "Basic Edition".
        If (g_nAMPLicenseBits And ServerLicenseBit) > 0 Then
            If g_nMultiThreadFlag > 0 Then
                g_strEditionStyle = "Multithread Server Edition"
            Else
                g_strEditionStyle = "Server Edition"
            End If
        Else
            If g_nMultiThreadFlag > 0 Then
                g_strEditionStyle = "Multithread Edition"
            End If
        End If
    End Sub


    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        '
        ' if we are in the middle of a qualifier don't let them close the app
        '
        If g_nActiveOperation = ACT_NONE Then
            If VBG.g_GUIMode > 0 Then
                ' Settings are written only in GUI mode and only when marked changed; clearing the
                ' mark stops a second write.
                If g_nSaveINIFlag > 0 Then
                    F_SaveGUISettings()
                    FIO.F_SaveSettings()
                    g_nSaveINIFlag = 0
                End If

            End If
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
            ' Base disposal runs only on the idle path, so while any operation is active the form
            ' and its components stay alive.
            MyBase.Dispose(disposing)
        ElseIf g_nActiveOperation = ACT_QUALIFY Then
            MessageBox.Show("There is a qualify operation in progress. Use Cancel Current Operation under the File menu and then try again.", "X9 Qualifer Exit", MessageBoxButtons.OK, MessageBoxIcon.Question)
        ElseIf g_nActiveOperation = ACT_CORRECT Then
            MessageBox.Show("There is a correction operation in progress. Use Cancel Current Operation under the File menu and then try again.", "X9 Qualifer Exit", MessageBoxButtons.OK, MessageBoxIcon.Question)
        ElseIf g_nActiveOperation = ACT_CONVERT Then
            MessageBox.Show("There is a conversion operation in progress. Use Cancel Current Operation under the File menu and then try again.", "X9 Qualifer Exit", MessageBoxButtons.OK, MessageBoxIcon.Question)
        ElseIf g_nActiveOperation = ACT_ANALYSIS Then
            MessageBox.Show("There is an analysis operation in progress. Use Cancel Current Operation under the File menu and then try again.", "X9 Qualifer Exit", MessageBoxButtons.OK, MessageBoxIcon.Question)
        End If
    End Sub

#End Region

End Class
