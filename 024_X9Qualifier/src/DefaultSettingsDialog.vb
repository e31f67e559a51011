Option Explicit On
Option Strict On

Imports System
Imports System.Windows.Forms

''' <summary>
''' Shows the default folders and files; they are written back only on OK.
''' </summary>
Public Class DefaultSettingsDialog

#Region " Variables Dimmed at Class Level "
	Dim VBG As vbax9globals
#End Region

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'Add any initialization after the MyBase.New() call
	End Sub

	''' <summary>
	''' Open the dialog through this method. VBG is set only here, and the OK handler writes through
	''' it.
	''' </summary>
	Public Sub ViewDialog(ByRef ax9globals As vbax9globals)

		VBG = ax9globals

		Me.T_WorkingDir.Text = VBG.g_ax9workingDir
		Me.T_ResultsDir.Text = VBG.g_ax9resultsDir
		' These three fields are disabled in the designer, so they change only through their
		' Browse buttons.
		Me.T_ReportFile.Text = VBG.g_ReportFile
		Me.T_PickFile.Text = VBG.g_PickFile
		Me.T_AnalysisFile.Text = VBG.g_AnalysisFile

		Me.ShowDialog()

	End Sub

	''' <summary>
	''' Writes the directories and the report, pick list and analysis files back to VBG.
	''' </summary>
	Private Sub OK_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OK_Button.Click

		VBG.g_ax9workingDir = Me.T_WorkingDir.Text
		VBG.g_ax9resultsDir = Me.T_ResultsDir.Text
		VBG.g_ReportFile = Me.T_ReportFile.Text
		VBG.g_PickFile = Me.T_PickFile.Text
		VBG.g_AnalysisFile = Me.T_AnalysisFile.Text
		Me.DialogResult = DialogResult.OK
		Me.Close()

	End Sub

	''' <summary>
	''' Nothing is written to VBG, so every change made in the dialog is dropped. Esc ends up here
	''' too, because this is the form's CancelButton.
	''' </summary>
	Private Sub Cancel_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click

		Me.DialogResult = DialogResult.Cancel
		Me.Close()

	End Sub

	Private Sub B_ReportFileBrowse_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles B_ReportFileBrowse.Click
		' Browse for Report File with File Open Dialog

		Dim openFileDialog1 As New OpenFileDialog

		openFileDialog1.Title = "Select Report File"
		openFileDialog1.Filter = "XML Files|*.XML|All Files|*.*"

		' Show the dialog and get result.
		If openFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
			' A cancelled file dialog leaves the field as it was.
			Me.T_ReportFile.Text = openFileDialog1.FileName
		End If

	End Sub

	Private Sub B_PickListFileBrowse_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles B_PickListFileBrowse.Click
		' Browse for Pick List File with File Open Dialog

		Dim openFileDialog1 As New OpenFileDialog

		openFileDialog1.Title = "Select Pick List File"
		openFileDialog1.Filter = "Pick List Files|*.LST|All Files|*.*"

		' Show the dialog and get result.
		If openFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
			Me.T_PickFile.Text = openFileDialog1.FileName
		End If

	End Sub

	Private Sub B_AnalysisFileBrowse_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles B_AnalysisFileBrowse.Click
		' Browse for Analysis File with File Open Dialog

		Dim openFileDialog1 As New OpenFileDialog

		openFileDialog1.Title = "Select Analysis File"
		openFileDialog1.Filter = "Analysis Files|*.ANA|All Files|*.*"

		' Show the dialog and get result.
		If openFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
			Me.T_AnalysisFile.Text = openFileDialog1.FileName
		End If

	End Sub

	Private Sub B_WorkingDirectoryBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_WorkingDirectoryBrowse.Click
		' Browse for Working Directory with FolderBrowserDialog

		Dim FolderBrowserDialog1 As New FolderBrowserDialog

		FolderBrowserDialog1.Description = "Select Working Directory"

		' Show the dialog and get result.
		If FolderBrowserDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
			Me.T_WorkingDir.Text = FolderBrowserDialog1.SelectedPath
		End If

	End Sub

	Private Sub B_ResultsDirectoryBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_ResultsDirectoryBrowse.Click
		' Browse for Results Directory with FolderBrowserDialog

		Dim FolderBrowserDialog1 As New FolderBrowserDialog

		FolderBrowserDialog1.Description = "Select Results Directory"

		' Show the dialog and get result.
		If FolderBrowserDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
			Me.T_ResultsDir.Text = FolderBrowserDialog1.SelectedPath
		End If

	End Sub

End Class
