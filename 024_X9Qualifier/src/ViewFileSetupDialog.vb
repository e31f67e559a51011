' A modal dialog edits three viewer program paths kept on a shared vbax9globals object. Display
' copies the stored paths into three text boxes and then blocks until the dialog closes. Only the
' OK handler writes the box contents back, so the browse and restore-defaults buttons change just
' the boxes, and Cancel discards their changes. Restore defaults looks up the open command
' registered for X9.37 image files and falls back to fixed paths.
Imports Microsoft.Win32

Public Class ViewFileSetupDialog

    ''' <summary>
    ''' Set only by Display. The OK handler writes through it, so Display must run before OK can be
    ''' clicked.
    ''' </summary>
    Dim VBG As vbax9globals
    Public Sub Display(ByRef ax9globals As vbax9globals)

        VBG = ax9globals

        T_X9Viewer.Text = VBG.g_strX9Viewer
        T_XMLViewer.Text = VBG.g_strXMLViewer
        T_txtViewer.Text = VBG.g_strTextViewer

        ' ShowDialog is modal, so Display returns only after OK, Cancel or the window is closed.
        Me.ShowDialog()

    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' The three paths are copied back only here, so the shared object changes only when OK is
        ' clicked.
        VBG.g_strX9Viewer = T_X9Viewer.Text
        VBG.g_strXMLViewer = T_XMLViewer.Text
        VBG.g_strTextViewer = T_txtViewer.Text
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub B_ViewerRestoreDefaults_Click(sender As Object, e As EventArgs) Handles B_ViewerRestoreDefaults.Click
        Dim key As Microsoft.Win32.RegistryKey = Nothing
        Dim Key_Value As String = ""
        Dim RegVals() As String

        Try
            ' A missing key returns Nothing, and a thrown error leaves key as Nothing. Both fall
            ' back to the fixed paths.
            key = Registry.ClassesRoot.OpenSubKey("X9.37 Image Files\shell\open\command\", False)
        Catch ex As Exception
            MsgBox("X9Viewer install directory registry access failed.")
        End Try

        If key Is Nothing Then
            ' IntPtr.Size is 8 in a 64-bit process and 4 in a 32-bit one.
            If IntPtr.Size = 8 Then
                'Code to run on a 64 bit machine.
                T_X9Viewer.Text = "c:\Program Files\MelsaRia\x9viewer\x9viewer.exe"
            Else
                'Code to run on a 32 bit machine.
                T_X9Viewer.Text = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\MelsaRia\x9viewer\x9viewer.exe"
            End If
        Else
            Try
                ' The empty name reads the key's default value. If the read throws, Key_Value
                ' stays empty and the box keeps its old text.
                Key_Value = key.GetValue("")
            Catch ex As Exception
                MsgBox("X9Viewer install directory registry key access failed.")
            End Try
            ' The key is closed even if the read failed, since the Try above catches every
            ' exception.
            key.Close()
            ' The path is the text between the first two double quotes. For example, "C:\v\x9.exe"
            ' "%1" splits into "", C:\v\x9.exe, " ", "%1", "". A value with no quote gives only
            ' one element, and the box is left as it is.
            RegVals = Split(Key_Value, Chr(34))
            If RegVals.Length > 1 Then
                T_X9Viewer.Text = RegVals(1)
            End If
        End If
        ' The XML and text viewers are reset to fixed paths on every path through this method.
        T_XMLViewer.Text = "c:\program files\Internet Explorer\iexplore.exe"
        T_txtViewer.Text = "notepad.exe"

    End Sub

    Private Sub B_X9ViewerBrowse_Click(sender As Object, e As EventArgs) Handles B_X9ViewerBrowse.Click
        Dim ofd As OpenFileDialog
        ofd = New OpenFileDialog()
        ofd.Title = "Select X9 Viewer"
        ofd.Filter = "EXE Files|*.EXE|All Files|*.*"
        ' Cancelling the file dialog leaves the box unchanged. The same applies to the other two
        ' browse buttons.
        If (ofd.ShowDialog() = Windows.Forms.DialogResult.OK) Then
            T_X9Viewer.Text = ofd.FileName
        End If
    End Sub

    Private Sub B_XMLViewerBrowse_Click(sender As Object, e As EventArgs) Handles B_XMLViewerBrowse.Click
        Dim ofd As OpenFileDialog
        ofd = New OpenFileDialog()
        ofd.Title = "Select XML Viewer"
        ofd.Filter = "EXE Files|*.EXE|All Files|*.*"
        If (ofd.ShowDialog() = Windows.Forms.DialogResult.OK) Then
            T_XMLViewer.Text = ofd.FileName
        End If
    End Sub

    Private Sub B_txtViewerBrowse_Click(sender As Object, e As EventArgs) Handles B_txtViewerBrowse.Click
        Dim ofd As OpenFileDialog
        ofd = New OpenFileDialog()
        ofd.Title = "Select Log and Text Viewer"
        ofd.Filter = "EXE Files|*.EXE|All Files|*.*"
        If (ofd.ShowDialog() = Windows.Forms.DialogResult.OK) Then
            T_txtViewer.Text = ofd.FileName
        End If
    End Sub

End Class
