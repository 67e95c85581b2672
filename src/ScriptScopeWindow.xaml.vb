' Lets the user view and edit one stored script, found by its title and device working mode. The
' constructor looks the script up and binds it as the DataContext. Menu items rename the script or
' move or remove the selected command through the repository. While the window is loaded, the
' repository's ScriptChanged event reloads the command list.
Imports System.Windows

Public Class ScriptScopeWindow
    Private CurrentScript As Ftdi.FtScript
    Private ScriptFileTitle As String
    Private WorkingMode As Ftdi.MpsseBase.DeviceWorkingMode
    Private Repository As New AppSettings.ScriptRepository

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Me.New() runs InitializeComponent first, so tbTitle exists before its text is set.
    ''' </summary>
    Public Sub New(title As String, mode As Ftdi.MpsseBase.DeviceWorkingMode)
        Me.New()

        ' The title and mode are kept because every later repository call identifies the script by
        ' this pair.
        Me.ScriptFileTitle = title
        Me.tbTitle.Text = title
        Me.CurrentScript = AppSettings.ScriptRepository.FindScript(title, mode)
        Me.DataContext = Me.CurrentScript
        Me.WorkingMode = mode

    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        ' The handler is removed again in Window_Unloaded, so the repository does not keep calling
        ' this window after it closes.
        AddHandler Repository.ScriptChanged, AddressOf Me.OnReloadState
    End Sub

    Private Sub Window_Unloaded(sender As Object, e As RoutedEventArgs)
        RemoveHandler Repository.ScriptChanged, AddressOf Me.OnReloadState
    End Sub

    Private Sub OnReloadState(mode As Ftdi.MpsseBase.DeviceWorkingMode, title As String)
        ' Clearing ItemsSource first makes the ListView rebuild its rows even when FindScript
        ' returns the same Configs collection.
        Me.lvConfigs.ItemsSource = Nothing
        Me.CurrentScript = AppSettings.ScriptRepository.FindScript(title, mode)
        Me.lvConfigs.ItemsSource = Me.CurrentScript.Configs
    End Sub

    Private Sub MenuItem_Click_1(sender As Object, e As RoutedEventArgs)
        ' InputBox returns an empty string when the user cancels, so the check below leaves the
        ' title unchanged.
        Dim newTitle = InputBox("Renaming your script to", Title:="Input title", DefaultResponse:=Me.ScriptFileTitle)
        If Not String.IsNullOrEmpty(newTitle) Then
            AppSettings.ScriptRepository.RenameScript(Me.ScriptFileTitle, newTitle, Me.WorkingMode)
            Me.tbTitle.Text = newTitle
            ' The stored title is updated only after RenameScript, which needs the old title to
            ' find the script.
            Me.ScriptFileTitle = newTitle
        End If
    End Sub

    Private Sub MenuItem_Click_2(sender As Object, e As RoutedEventArgs)
        ' SelectedIndex is -1 when no row is selected, so no command is moved without a selection.
        If lvConfigs.SelectedIndex <> -1 Then
            Repository.MoveCommandUp(Me.ScriptFileTitle, Me.WorkingMode, Me.lvConfigs.SelectedIndex)
        End If
    End Sub

    Private Sub MenuItem_Click_3(sender As Object, e As RoutedEventArgs)
        If lvConfigs.SelectedIndex <> -1 Then
            Repository.MoveCommandDown(Me.ScriptFileTitle, Me.WorkingMode, Me.lvConfigs.SelectedIndex)
        End If
    End Sub

    Private Sub MenuItem_Click_4(sender As Object, e As RoutedEventArgs)
        If lvConfigs.SelectedIndex <> -1 Then
            Repository.RemoveCommand(Me.ScriptFileTitle, Me.WorkingMode, Me.lvConfigs.SelectedIndex)
        End If
    End Sub
End Class
