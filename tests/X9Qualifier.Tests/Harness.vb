Imports System.Reflection
Imports System.Windows.Forms
Imports X9Qualifier

''' <summary>
''' Run as a program (mono X9Qualifier.Tests.dll, no arguments, so MainForm starts its GUI):
''' builds the main form, closes every dialog it opens (noting each), does the job named in
''' X9Q_JOB through the form's own handlers and prints what the form then shows.
''' </summary>
Public Module Harness
    Private ReadOnly Dialogs As New List(Of String)
    Private Form As MainForm

    <STAThread>
    Public Sub Main()
        Dim closer As New Timer With {.Interval = 200}
        AddHandler closer.Tick, Sub()
                                    For Each f As System.Windows.Forms.Form In Application.OpenForms.Cast(Of System.Windows.Forms.Form)().ToList()
                                        If Not TypeOf f Is MainForm AndAlso f.Visible AndAlso f.Modal Then
                                            Dialogs.Add(f.GetType().Name & ":" & f.Text)
                                            For Each box In f.Controls.OfType(Of RichTextBox)()
                                                Console.WriteLine(f.Text & " text=" & box.Text.Replace(vbLf, "|"))
                                            Next
                                            ' Yes to Correct All's question whether to drop the items it can't correct.
                                            If f.Text = "X9.37 Correct All" Then f.DialogResult = DialogResult.Yes Else f.Close()
                                        End If
                                    Next
                                End Sub
        closer.Start()
        Form = New MainForm()
        ' The folders as Setup > Folder and File Defaults sets them.
        Dim vbg = GetType(MainForm).GetField("VBG", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Form)
        vbg.g_ax9workingDir = Environment.GetEnvironmentVariable("X9Q_WORK")
        vbg.g_ax9resultsDir = Environment.GetEnvironmentVariable("X9Q_RESULTS")
        Dim file As String = Environment.GetEnvironmentVariable("X9Q_FILE")
        Select Case Environment.GetEnvironmentVariable("X9Q_JOB")
            Case "preset"
                Handler("MenuPresets_Click", Ctl("MenuPresetBalance"))
            Case "testfile"
                ' X9Q_DEST may give one threshold box its text: T_Name=text.
                Dim box = Environment.GetEnvironmentVariable("X9Q_DEST").Split("="c)
                If box.Length = 2 Then Ctl(box(0)).Text = box(1)
                Ctl("T_Filename").Text = file
                Handler("QualifierGo_Click_1", Nothing)
            Case "correctall", "correctall-overflow"
                ' Behind the licence checks: the form as a licensed run with full imaging sets them.
                Form.g_nActiveLicenseFlag = 1
                Form.g_nAMPLibLicenseFlag = 16
                ' In debug mode (X9Qualifier.exe s), as the form's start sets it.
                vbg.g_DebugMode = 1
                Ctl("T_Filename").Text = file
                Handler("QualifierGo_Click_1", Nothing)
                Ctl("T_CorrectorDest").Text = Environment.GetEnvironmentVariable("X9Q_DEST")
                ' A repair threshold too large for an Integer.
                If Environment.GetEnvironmentVariable("X9Q_JOB") = "correctall-overflow" Then Ctl("T_RepairThresh").Text = "99999999999"
                Handler("CorrectorGoAll_Click", Nothing)
                Console.WriteLine("idle=" & (Form.g_nActiveOperation = 0 AndAlso Ctl("CorrectorGoAll").Enabled AndAlso Ctl("QualifierGo").Enabled))
            Case "tiffcorrect"
                Form.g_nActiveLicenseFlag = 1
                Form.g_nAMPLibLicenseFlag = 16
                Ctl("T_TIFFCorrectorSource").Text = file
                Ctl("T_TIFFCorrectorDest").Text = Environment.GetEnvironmentVariable("X9Q_DEST")
                Handler("TIFFCorrectFiles_Click", Nothing)
            Case "commandline"
                ' The command-line mode as the start runs it, here in a process without arguments.
                vbg.g_GUIMode = 0
                GetType(MainForm).GetField("CLM", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Form).F_RunCommandLineMode()
                Console.WriteLine("gui=" & vbg.g_GUIMode)
            Case "diagnostics"
                Handler("MenuDiagnostics_Click", Nothing)
            Case "license"
                Handler("MenuItemLicAgreement_Click", Nothing)
            Case "analyze"
                ' The external analyzer (x9Cmd.exe beside the viewer named in X9Q_DEST).
                vbg.g_strX9Viewer = Environment.GetEnvironmentVariable("X9Q_DEST")
                Form.g_nUCDAnalysis_UseCommandLine = 1
                Ctl("T_SourceConvertToUCD").Text = file
                Handler("B_AnalyzeSource_Click", Nothing)
                Console.WriteLine("analysis=" & Form.g_nActiveAnalysisResult)
        End Select
        Console.WriteLine("dialogs=" & String.Join("|", Dialogs))
        For Each name In {"MenuPresetIQA", "MenuPresetBalance", "B_OpCompG4", "B_OpBalance", "B_OpDecompression"}
            Console.WriteLine(name & "=" & Ctl(name).Checked)
        Next
        Console.WriteLine("status=" & Ctl("T_QualifierStatus").Text)
        Console.WriteLine("engine=" & Form.x9qobj.LastMessage)
        GC.SuppressFinalize(Form)
        Environment.Exit(0)
    End Sub

    Private Function Ctl(name As String) As Object
        Return GetType(MainForm).GetProperty(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(Form)
    End Function

    Private Sub Handler(name As String, sender As Object)
        GetType(MainForm).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Form, {sender, EventArgs.Empty})
    End Sub
End Module
