' Lets the user choose a script for the channel bound as DataContext, and passes the panel's
' buttons on to a parent as events. The list is rebuilt from AppSettings.ScriptRepository when the
' repository mode changes or the DataContext changes. The rebuilt list is stored in the shared
' Scripts list of the matching notify type, and its last entry is selected. The selection handler
' then writes the chosen script into the channel's CurrentScript.
Imports System.Windows
Imports Raltarex.Ftdi

Namespace UserControls
Partial Public Class Scripts

#Region "EVENTS"

    Public Event CreateNewScriptEvent(sender As Object, e As RoutedEventArgs)
    Public Event AddToScriptEvent(sender As Object, e As RoutedEventArgs)
    Public Event DeleteScriptEvent(sender As Object, e As RoutedEventArgs)
    Public Event RunCurrentScriptPending()
    Public Event ScopeScriptEvent()

#End Region

#Region "CTOR"

    Public Sub New()
        InitializeComponent()
    End Sub

#End Region

#Region "LOADED / UNLOADED"

    Private Sub Scripts_Loaded(sender As Object,
                              e As RoutedEventArgs)
        ' The subscription is paired with the RemoveHandler in Scripts_Unloaded, so a panel that
        ' has left the tree stops rebuilding its list.
        AddHandler AppSettings.ScriptRepository.ModeChanged, AddressOf ScriptRepository_ModeChanged
        ' Fills the list at once for the current mode instead of waiting for the first mode
        ' change.
        ScriptRepository_ModeChanged(MainWindow.Mode)
    End Sub

    ''' <summary>
    ''' The panel works on the selected channel: the list is filled again for it, and the script
    ''' chosen becomes its CurrentScript.
    ''' </summary>
    Private Sub Scripts_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        ScriptRepository_ModeChanged(MainWindow.Mode)
    End Sub

    Private Sub ScriptSelector_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        ' When the DataContext is not an MpsseBase channel, the selection is not stored anywhere,
        ' and an empty selection sets CurrentScript to Nothing.
        Dim dev As MpsseBase = TryCast(DataContext, MpsseBase)
        If dev IsNot Nothing Then dev.CurrentScript = TryCast(ScriptSelector.SelectedItem, Ftdi.FtScript)
    End Sub

    Private Sub Scripts_Unloaded(sender As Object,
                                e As RoutedEventArgs)
        RemoveHandler AppSettings.ScriptRepository.ModeChanged, AddressOf ScriptRepository_ModeChanged
    End Sub

#End Region


    Private Sub ScriptRepository_ModeChanged(type As MpsseBase.DeviceWorkingMode)
        ' The source is cleared first, so a mode other than Spi or I2c leaves an empty list rather
        ' than the previous mode's scripts.
        ScriptSelector.ItemsSource = Nothing
        Select Case type
            Case MpsseBase.DeviceWorkingMode.Spi
                ' A fresh list copied from the repository replaces the shared one, so every panel
                ' in SPI mode binds to the same list.
                Ftdi.MpsseSpiNotify.Scripts = New List(Of Ftdi.FtScript)(AppSettings.ScriptRepository.GetScripts(MpsseBase.DeviceWorkingMode.Spi, False))
                ScriptSelector.ItemsSource = Ftdi.MpsseSpiNotify.Scripts
            Case MpsseBase.DeviceWorkingMode.I2c
                Ftdi.MpsseI2cNotify.Scripts = New List(Of Ftdi.FtScript)(AppSettings.ScriptRepository.GetScripts(MpsseBase.DeviceWorkingMode.I2c, False))
                ScriptSelector.ItemsSource = Ftdi.MpsseI2cNotify.Scripts
        End Select
        ' Selects the last script. For example, 3 scripts give index 2, while an empty list gives
        ' -1, meaning no selection. Setting the index raises SelectionChanged, which updates
        ' CurrentScript.
        ScriptSelector.SelectedIndex = ScriptSelector.Items.Count - 1
    End Sub

    Private Sub CbRun_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent RunCurrentScriptPending()
    End Sub

    Private Sub CbNew_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent CreateNewScriptEvent(sender, e)
    End Sub

    Private Sub SeeInEditor_Click(sender As Object,
                                 e As RoutedEventArgs)
        RaiseEvent AddToScriptEvent(sender, e)
    End Sub

    Private Sub CbDel_Click(sender As Object,
                           e As RoutedEventArgs)
        ' Does nothing without a selected script. The event does not carry the script, only the
        ' click's sender and args.
        Dim script As Ftdi.FtScript = TryCast(ScriptSelector.SelectedValue, Ftdi.FtScript)
        If script IsNot Nothing Then
            If MessageBox.Show(
                             $"Delete the '{script.Title}' script?",
                             "Warning",
                             MessageBoxButton.OKCancel,
                             MessageBoxImage.Exclamation) = MessageBoxResult.OK Then
                RaiseEvent DeleteScriptEvent(sender, e)
            End If
        End If
    End Sub

    Private Sub cbScope_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent ScopeScriptEvent()
    End Sub

End Class
End Namespace
