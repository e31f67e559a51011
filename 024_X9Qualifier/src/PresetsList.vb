''' <summary>
''' The recently used custom presets files, shown as numbered items at the end of the Presets menu
''' and kept in the application settings (section PresetsList, FileName1 .. FileNameN). Picking an
''' item raises LoadPresetsFile with its file name.
''' </summary>
Public Class PresetsList

    Public Event LoadPresetsFile(ByVal file_name As String)

    Private m_ApplicationName As String
    Private m_INIFileDirectory As String
    Private m_FileMenu As System.Windows.Forms.MenuItem
    Private m_NumEntries As Integer
    Private m_FileNames As New List(Of String)
    Private m_MenuItems As New List(Of System.Windows.Forms.MenuItem)

    Public Sub New(ByVal application_name As String, ByVal ini_directory As String, ByVal file_menu As System.Windows.Forms.MenuItem, ByVal num_entries As Integer)
        m_ApplicationName = application_name
        m_INIFileDirectory = ini_directory
        m_FileMenu = file_menu
        m_NumEntries = num_entries
        LoadPresetsList()
        ShowPresetsList()
    End Sub

    ''' <summary>
    ''' Puts the file at the top of the list; the oldest entry drops out past NumEntries.
    ''' </summary>
    Public Sub Add(ByVal file_name As String)
        m_FileNames.RemoveAll(Function(s) String.Compare(s, file_name, True) = 0)
        m_FileNames.Insert(0, file_name)
        If m_FileNames.Count > m_NumEntries Then m_FileNames.RemoveRange(m_NumEntries, m_FileNames.Count - m_NumEntries)
        SavePresetsList()
        ShowPresetsList()
    End Sub

    Public Sub Remove(ByVal file_name As String)
        m_FileNames.RemoveAll(Function(s) String.Compare(s, file_name, True) = 0)
        SavePresetsList()
        ShowPresetsList()
    End Sub

    Public Sub RemoveAll()
        m_FileNames.Clear()
        SavePresetsList()
        ShowPresetsList()
    End Sub

    Private Sub LoadPresetsList()
        Dim sPreset As String
        For i As Integer = 1 To m_NumEntries
            sPreset = GetSetting(m_ApplicationName, "PresetsList", "FileName" & i, "")
            If sPreset.Length > 0 AndAlso Not m_FileNames.Contains(sPreset) Then
                m_FileNames.Add(sPreset)
            End If
        Next i
    End Sub

    Private Sub SavePresetsList()
        For i As Integer = 1 To m_NumEntries
            If i <= m_FileNames.Count Then
                SaveSetting(m_ApplicationName, "PresetsList", "FileName" & i, m_FileNames(i - 1))
            Else
                SaveSetting(m_ApplicationName, "PresetsList", "FileName" & i, "")
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Replaces the menu items of the list (a separator, then "&amp;1 file" ...).
    ''' </summary>
    Private Sub ShowPresetsList()
        For Each mi As System.Windows.Forms.MenuItem In m_MenuItems
            m_FileMenu.MenuItems.Remove(mi)
        Next
        m_MenuItems.Clear()
        If m_FileNames.Count = 0 Then Return
        m_MenuItems.Add(m_FileMenu.MenuItems.Add("-"))
        For i As Integer = 0 To m_FileNames.Count - 1
            Dim mi As New System.Windows.Forms.MenuItem("&" & (i + 1) & " " & m_FileNames(i), AddressOf PresetItem_Click)
            mi.Tag = m_FileNames(i)
            m_FileMenu.MenuItems.Add(mi)
            m_MenuItems.Add(mi)
        Next
    End Sub

    Private Sub PresetItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent LoadPresetsFile(CStr(DirectCast(sender, System.Windows.Forms.MenuItem).Tag))
    End Sub

End Class
