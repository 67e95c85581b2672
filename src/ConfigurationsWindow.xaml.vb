' A WPF dialog that lists the stored script titles for one device working mode and lets the user
' pick, delete, rename, export or import them. On load the titles are fetched into ConfigTitleList
' and shown numbered in lvConfigs. SelectedIndex follows the list's selection and indexes
' ConfigTitleList in every action. Each repository change is followed by a reload, and the caller
' reads SelectedProfileName or GetConfigTitle after the dialog closes.
Option Explicit On
Option Strict On
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Interaction logic for ConfigurationsWindow.xaml
''' </summary>
Partial Public Class ConfigurationsWindow
    Dim ReadOnly Mode As Ftdi.MpsseBase.DeviceWorkingMode
    ''' <summary>
    ''' A value of -1 means nothing is selected. It matches ConfigTitleList positions because the
    ''' list items are added in the same order as the titles.
    ''' </summary>
    Dim SelectedIndex As Integer = -1
    Dim ConfigTitleList() As String

    Private Sub ConfigurationsWindow_Loaded(sender As Object, e As RoutedEventArgs)
        mssQueryConfigs()
    End Sub

    Public ReadOnly Property SelectedProfileName As String
        Get
            Dim titleString = String.Empty
            ' When nothing is selected, the result is an empty string rather than an index error.
            If SelectedIndex > -1 Then titleString = ConfigTitleList(SelectedIndex)
            Return titleString
        End Get
    End Property

    Public Sub New(m As Ftdi.MpsseBase.DeviceWorkingMode)
        InitializeComponent()
        Mode = m
    End Sub

    Private Sub lvConfigs_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        SelectedIndex = lvConfigs.SelectedIndex
    End Sub

    Private Sub lbConfig_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
        ' DialogResult becomes True only when a row is selected, and setting it closes a window
        ' shown with ShowDialog.
        DialogResult = SelectedIndex <> -1
    End Sub

    Private Sub btnLoad_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = SelectedIndex <> -1
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
    End Sub

    Public Function GetConfigTitle() As String
        If SelectedIndex <> -1 Then
            Return ConfigTitleList(SelectedIndex)
        Else
            Return String.Empty
        End If
    End Function

    Private Sub mssQueryConfigs()
        ConfigTitleList = AppSettings.ScriptRepository.GetScriptTitles(Mode, True)
        lvConfigs.Items.Clear()
        For i = 0 To ConfigTitleList.Count - 1
            ' The displayed text is numbered from 1, so the title "Main" at index 0 shows as "(1)
            ' Main". The selection properties return the raw title, not this text.
            lvConfigs.Items.Add($"({i + 1}) {ConfigTitleList(i)}")
        Next
    End Sub

    Private Sub miLoadFromList_Click(sender As Object, e As RoutedEventArgs)
        If SelectedIndex = -1 Then Exit Sub

        Try
            ' Removes the selected script for this mode, then reloads the list so that the
            ' displayed rows and ConfigTitleList stay aligned.
            AppSettings.ScriptRepository.RemoveScript(ConfigTitleList(SelectedIndex), Mode)
            mssQueryConfigs()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub miRename_Click(sender As Object, e As RoutedEventArgs)
        If SelectedIndex = -1 Then Exit Sub
        Try
            Dim selectedConfigTitle As String = ConfigTitleList(SelectedIndex)
            Dim newConfigTitle As String
            newConfigTitle = InputBox("Enter new name for the config", "Rename Config", selectedConfigTitle)
            ' InputBox returns an empty string on cancel, so a cancelled, blank or whitespace-only
            ' entry leaves the name unchanged.
            If newConfigTitle.Trim.Length > 0 Then
                AppSettings.ScriptRepository.RenameScript(selectedConfigTitle, newConfigTitle, Mode)
                mssQueryConfigs()
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub miSaveToGERFILE_Click(sender As Object, e As RoutedEventArgs)
        If SelectedIndex = -1 Then Exit Sub
        Try
            Dim selectedConfigTitle As String = ConfigTitleList(SelectedIndex)
            Dim dlgSaveFile = New Microsoft.Win32.SaveFileDialog With {
                    .DefaultExt = ".json",
                    .FileName = selectedConfigTitle,
                    .Filter = "Raltarex MSS (.json)|*.json"
                }
            If dlgSaveFile.ShowDialog = True Then
                AppSettings.ScriptRepository.ExportScript(selectedConfigTitle, dlgSaveFile.FileName)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub miLoadFromFile_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim dlgOpenFile As New Microsoft.Win32.OpenFileDialog With {
                .DefaultExt = ".json",
                .Filter = "Raltarex MSS (.json)|*.json"
            }
            If dlgOpenFile.ShowDialog = True Then
                ' After the import, the reload shows only the titles the repository returns for
                ' the current mode.
                AppSettings.ScriptRepository.ImportScripts(dlgOpenFile.FileName)
                mssQueryConfigs()
            End If
        Catch ex As Exception
        End Try
    End Sub


End Class
