' Enumerates MPSSE channels in either SPI or I2C working mode and routes menu commands to the
' channel whose tab is selected. The device list, the selected index and the working mode are
' Shared fields, so every instance and the Shared Mode, DevicesList and SelectedDeviceNdx
' accessors see the same state. Changing DeviceMode or asking for a refresh starts a
' BackgroundWorker scan that builds a new list off the UI thread. Its completion handler copies
' that list into the shared one and rebuilds the tab control. Command handlers fetch
' SelectedFtdiDevice, cast it by the current mode and log failures to that channel or, with none
' selected, to CommonLog.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Raltarex.Ftdi
Imports Raltarex.UserControls

Partial Public Class MainWindow : Inherits Window : Implements INotifyPropertyChanged
    ''' <summary>
    ''' Shared, so the selection is the same for every instance and is readable through
    ''' SelectedDeviceNdx; -1 means no channel is selected.
    ''' </summary>
    Private Shared SelectedDevNdx As Integer = -1
    ''' <summary>
    ''' The scan's completion handler clears and refills this list in place, so references taken
    ''' from Devices or DevicesList keep pointing at the current devices.
    ''' </summary>
    Private Shared DevicesArr As New List(Of MpsseBase)
    ''' <summary>
    ''' Starts at None, so the first DeviceMode assignment in Window_Loaded counts as a change and
    ''' starts a scan.
    ''' </summary>
    Private Shared _DeviceMode As MpsseBase.DeviceWorkingMode = MpsseBase.DeviceWorkingMode.None

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        Try
            ' Reflects the variant the application started with, not the setting that
            ' UseStandardLibrary_Click saves later.
            UseStandardLibrary = (Application.[Variant] = AppSettings.ScriptRepository.StartupMode.Standard)
            ' Assigning the mode here starts the first scan through the setter. The explicit
            ' ScanAndFillDevices call below does nothing while that worker is busy, so it only
            ' matters when the mode did not change, for example when WorkingMode is None.
            DeviceMode = Application.WorkingMode
            ' Each panel setter also sets its control's Visibility. ShowScripts = False also
            ' detaches the script handlers, and RemoveHandler accepts handlers that were never
            ' attached.
            ShowGpioControl = False
            ShowFrequencyGenerator = False
            ShowScripts = False
            ScanAndFillDevices()
        Catch ex As Exception
            LOGException(ex)
            ' A 30-character underscore rule separates the startup error from later log text.
            CommonLog &= New String("_"c, 30) & LineBreak
        End Try
    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        ' Only the SPI and I2C wrappers are asked about read, write or save activity. In any other
        ' mode busy stays False and the window closes without asking.
        If SelectedFtdiDevice IsNot Nothing Then
            Dim busy As Boolean = False
            Select Case MainWindow.Mode
                Case MpsseBase.DeviceWorkingMode.Spi
                    Dim dev As MpsseSpiNotify = SelectedFtdiDevice
                    busy = dev.IsReading OrElse dev.IsWriting OrElse dev.IsSaving
                Case MpsseBase.DeviceWorkingMode.I2c
                    Dim dev As MpsseI2cNotify = SelectedFtdiDevice
                    busy = dev.IsReading OrElse dev.IsWriting OrElse dev.IsSaving
            End Select
            ' Answering No cancels the close and leaves every channel open. Yes falls through to
            ' the cleanup below even while a transfer is running.
            If busy AndAlso MessageBox.Show(My.Resources.CloseWhileBusyQuestion, My.Resources.CloseWhileBusyQuestionTitle, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.No Then
                e.Cancel = True
                Exit Sub
            End If
        End If
        ' Cleanup errors are swallowed so that a failing channel or a locked temp file does not
        ' stop the window from closing.
        Try
            CloseAllDevices()
            CleanupScript()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Every channel is closed before the list is cleared, because the cleared list no longer gives
    ''' access to them. The MPSSE library is released last.
    ''' </summary>
    Private Sub CloseAllDevices()
        For Each device In Me.Devices
            device.CloseChannel()
        Next
        MainWindow.DevicesArr.Clear()
        MpsseBase.CleanupLibrary()
    End Sub

    ''' <summary>
    ''' Removes the file written by ExtractHelpResFile and also the .tmp file with the same base
    ''' name. Path.GetTempFileName creates that .tmp file, and the extraction only changes the
    ''' extension, so the .tmp file is left behind.
    ''' </summary>
    Private Sub CleanupScript()
        If scriptFileInfo IsNot Nothing Then
            If scriptFileInfo.Exists Then
                scriptFileInfo.Delete()
            End If
            Dim tempPath As String = Path.ChangeExtension(scriptFileInfo.FullName, ".tmp")
            Dim tempFile As New FileInfo(tempPath)
            If tempFile.Exists Then
                tempFile.Delete()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shared read-only view of the selection for code that holds no reference to the window.
    ''' </summary>
    Public Shared ReadOnly Property SelectedDeviceNdx As Integer
        Get
            Return MainWindow.SelectedDevNdx
        End Get
    End Property
    ''' <summary>
    ''' Typed as the base class. Handlers cast it to MpsseSpiNotify or MpsseI2cNotify according to
    ''' Mode, because the scan builds only the wrapper type of the mode it ran in.
    ''' </summary>
    Public ReadOnly Property SelectedFtdiDevice As MpsseBase
        Get
            ' Returns Nothing while nothing is selected (index -1) or the index is past the end of
            ' the list, which every handler checks before acting.
            If SelectedDeviceIndex >= 0 AndAlso SelectedDeviceIndex < Devices.Count Then
                Return Devices(SelectedDeviceIndex)
            End If
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' The current script of the selected channel, or Nothing when no channel is selected. The
    ''' script handlers check this before they use SelectedFtdiDevice.
    ''' </summary>
    Private ReadOnly Property CurrentScript As FtScript
        Get
            If SelectedFtdiDevice IsNot Nothing Then Return SelectedFtdiDevice.CurrentScript
            Return Nothing
        End Get
    End Property
    Public Property DeviceMode As MpsseBase.DeviceWorkingMode
        Get
            Return MainWindow._DeviceMode
        End Get
        Set(value As MpsseBase.DeviceWorkingMode)
            ' The shared field is updated before the scan starts because the worker reads
            ' DeviceMode to choose which channel type to enumerate. Assigning the same value again
            ' neither rescans nor calls the settings repository.
            If MainWindow._DeviceMode <> value Then
                MainWindow._DeviceMode = value
                NotifyPropertyChanged("DeviceMode")
                ScanAndFillDevices()
                AppSettings.ScriptRepository.SetDefaultWorkingMode(value)
            End If

        End Set
    End Property
    ''' <summary>
    ''' Shared alias of DeviceMode's getter, used by Window_Closing, the command handlers and the
    ''' dialogs this window opens.
    ''' </summary>
    Public Shared ReadOnly Property Mode As MpsseBase.DeviceWorkingMode
        Get
            Return MainWindow._DeviceMode
        End Get
    End Property
    Public Shared ReadOnly Property DevicesList As List(Of MpsseBase)
        Get
            Return MainWindow.DevicesArr
        End Get
    End Property
    ''' <summary>
    ''' Returns the same shared list object as DevicesList.
    ''' </summary>
    Public ReadOnly Property Devices As List(Of MpsseBase)
        Get
            Return MainWindow.DevicesArr
        End Get
    End Property

    ''' <summary>
    ''' The setter raises change notifications for the instance name and for the Shared alias
    ''' SelectedDeviceNdx, so bindings on either one refresh. No range check is made here;
    ''' SelectedFtdiDevice makes it.
    ''' </summary>
    Public Property SelectedDeviceIndex As Integer
        Get
            Return MainWindow.SelectedDevNdx
        End Get
        Set(value As Integer)
            If MainWindow.SelectedDevNdx <> value Then
                MainWindow.SelectedDevNdx = value
                NotifyPropertyChanged("SelectedDeviceIndex")
                NotifyPropertyChanged("SelectedDeviceNdx")
            End If
        End Set
    End Property

    ''' <summary>
    ''' General message text. Each append reassigns the whole string through the setter, so every
    ''' append raises a CommonLog notification.
    ''' </summary>
    Private _CommonLog As String = String.Empty
    Public Property CommonLog As String
        Get
            Return Me._CommonLog
        End Get
        Set(value As String)
            ' Notifies even when the value is unchanged, unlike the guarded setters in this class.
            Me._CommonLog = value
            Me.NotifyPropertyChanged("CommonLog")
        End Set
    End Property
    ''' <summary>
    ''' Forwards to the Shared MpsseBase.LogMaxSize, so the limit is common to all channels, and
    ''' raises no change notification.
    ''' </summary>
    Public Property LogMaxSize As Integer
        Get
            Return MpsseBase.LogMaxSize
        End Get
        Set(value As Integer)
            If MpsseBase.LogMaxSize <> value Then
                MpsseBase.LogMaxSize = value
            End If
        End Set
    End Property
    Private _DevicesFound As Boolean = False
    ''' <summary>
    ''' Each scan sets this to False when it starts and to whether any channel was counted when it
    ''' ends. An exception during the scan leaves it False.
    ''' </summary>
    Public Property DevicesFound As Boolean
        Get
            Return Me._DevicesFound
        End Get
        Set(value As Boolean)
            If Me._DevicesFound <> value Then
                Me._DevicesFound = value
                Me.NotifyPropertyChanged("DevicesFound")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Nothing until Window_Loaded assigns it from the startup variant.
    ''' </summary>
    Private _UseStandardLibrary As Boolean? = Nothing
    Public Property UseStandardLibrary As Boolean?
        Get
            Return Me._UseStandardLibrary
        End Get
        Set(value As Boolean?)
            Me._UseStandardLibrary = value

            Me.NotifyPropertyChanged("UseStandardLibrary")
        End Set
    End Property
    Private _ShowGpioControl As Boolean = False
    Public Property ShowGpioControl As Boolean
        Get
            Return Me._ShowGpioControl
        End Get
        Set(value As Boolean)
            ' Sets the control's Visibility directly instead of through a binding. Collapsed also
            ' gives up the control's layout space.
            Me._ShowGpioControl = value
            If value Then
                Me.gpioCtrlUC.Visibility = Windows.Visibility.Visible
            Else
                Me.gpioCtrlUC.Visibility = Windows.Visibility.Collapsed
            End If
            Me.NotifyPropertyChanged("ShowGpioControl")
        End Set
    End Property
    Private _ShowFrequencyGenerator As Boolean = False

    Public Property ShowFrequencyGenerator As Boolean
        Get
            Return Me._ShowFrequencyGenerator
        End Get
        Set(value As Boolean)
            Me._ShowFrequencyGenerator = value
            If value Then
                Me.feqGenUC.Visibility = Windows.Visibility.Visible
            Else
                Me.feqGenUC.Visibility = Windows.Visibility.Collapsed
            End If
            Me.NotifyPropertyChanged("ShowFrequencyGenerator")
        End Set
    End Property

    ''' <summary>
    ''' Assigning True adds the five handlers again each time, and assigning False removes one
    ''' subscription of each.
    ''' </summary>
    Private _ShowScripts As Boolean
    Public Property ShowScripts As Boolean
        Get
            Return Me._ShowScripts
        End Get
        Set(value As Boolean)
            Me._ShowScripts = value
            If value Then
                Me.scripsUC.Visibility = Windows.Visibility.Visible
                AddHandler Me.scripsUC.RunCurrentScriptPending, AddressOf RunCurrentScriptPending
                AddHandler Me.scripsUC.CreateNewScriptEvent, AddressOf CreateNewScriptEvent
                AddHandler Me.scripsUC.DeleteScriptEvent, AddressOf DeleteScriptEvent
                AddHandler Me.scripsUC.AddToScriptEvent, AddressOf AddToScriptEvent

                AddHandler Me.scripsUC.ScopeScriptEvent, AddressOf ScriptScope
            Else
                Me.scripsUC.Visibility = Windows.Visibility.Collapsed
                RemoveHandler Me.scripsUC.RunCurrentScriptPending, AddressOf RunCurrentScriptPending
                RemoveHandler Me.scripsUC.CreateNewScriptEvent, AddressOf CreateNewScriptEvent
                RemoveHandler Me.scripsUC.DeleteScriptEvent, AddressOf DeleteScriptEvent
                RemoveHandler Me.scripsUC.AddToScriptEvent, AddressOf AddToScriptEvent
                RemoveHandler Me.scripsUC.ScopeScriptEvent, AddressOf ScriptScope

            End If
            Me.NotifyPropertyChanged("ShowScripts")
        End Set
    End Property


    ''' <summary>
    ''' Opens a modal window built from the current script's title and the current mode. Does
    ''' nothing when no channel or script is selected.
    ''' </summary>
    Private Sub ScriptScope()
        If CurrentScript Is Nothing Then Exit Sub
        Dim scopeWindow As New ScriptScopeWindow(CurrentScript.Title, MainWindow.Mode)
        scopeWindow.ShowDialog()
    End Sub

    ''' <summary>
    ''' Two-byte line ending appended after log entries in this window.
    ''' </summary>
    Private ReadOnly LineBreak As String = System.Text.Encoding.ASCII.GetString(New Byte() {&HD, &HA})

    ''' <summary>
    ''' WithEvents ties the Handles clauses to the field itself, so a new worker assigned in
    ''' ScanAndFillDevices gets the DoWork and RunWorkerCompleted handlers automatically.
    ''' </summary>
    Private WithEvents BwScanDevices As New BackgroundWorker

    Private Sub RefreshDevices_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        ScanAndFillDevices()
    End Sub

    Private Sub ScanAndFillDevices()
        ' A refresh requested while a scan is running is dropped, not queued.
        If Not Me.BwScanDevices.IsBusy Then
            ' A fresh worker is used for each scan, and the WithEvents field moves the handlers
            ' from the old worker to the new one.
            Me.BwScanDevices = New BackgroundWorker
            Me.BwScanDevices.RunWorkerAsync()
        End If
    End Sub



    ''' <summary>
    ''' Runs on the worker thread, so it only fills a new list and the log text. The list replaces
    ''' the shared one and the tabs are rebuilt in RunWorkerCompleted, which BackgroundWorker raises
    ''' on the thread that started it, so the UI thread never reads a list that is being filled.
    ''' </summary>
    Private Sub BwScanDevices_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BwScanDevices.DoWork
        Dim found As New List(Of MpsseBase)
        ' Result is set before anything can throw, so even a failed scan hands back its possibly
        ' partial list, and the completion handler replaces the old devices with it.
        e.Result = found
        Try
            ' Channels are closed before the list is replaced; once replaced, the old device
            ' objects can no longer be reached to close them.
            For Each device In Me.Devices
                device.CloseChannel()
            Next
            ' Stays 0 in any mode other than SPI or I2C, so such a scan yields an empty list and
            ' the NoDevices placeholder.
            Dim channelscount As Integer = 0
            Me.DevicesFound = False

            Select Case Me.DeviceMode
                Case MpsseBase.DeviceWorkingMode.Spi
                    channelscount = MpsseBase.GetNumSpiChannels()
                    Me.CommonLog &= String.Format("Found {0} SPI devices.{1}", channelscount, LineBreak)
                    ' Channels are numbered from 0 for the constructor and from 1 in the log: a
                    ' count of 2 creates indices 0 and 1 and logs entries 1 and 2.
                    For ndx As Integer = 0 To channelscount - 1
                        Dim newdev As New MpsseSpiNotify(ndx, False)
                        found.Add(newdev)
                        Me.CommonLog &= String.Format("SPI:{0}: {1}:{2}:{3}{4}", ndx + 1, newdev.NameReadable, newdev.SerialNumber, newdev.DeviceType, LineBreak)
                    Next
                Case MpsseBase.DeviceWorkingMode.I2c
                    channelscount = MpsseBase.GetNumI2cChannels()
                    Me.CommonLog &= String.Format("Found {0} SPI devices.{1}", channelscount, LineBreak)
                    For ndx As Integer = 0 To channelscount - 1
                        Dim newdev As New MpsseI2cNotify(ndx, False)
                        found.Add(newdev)
                        Me.CommonLog &= String.Format("SPI:{0}: {1}:{2}:{3}{4}", ndx + 1, newdev.NameReadable, newdev.SerialNumber, newdev.DeviceType, LineBreak)
                    Next
            End Select
            Me.DevicesFound = channelscount > 0
        Catch ex As Exception
            LOGException(ex)
        Finally
            ' The closing rule is appended without a line ending; RunWorkerCompleted adds one
            ' afterwards.
            Me.CommonLog &= New String("="c, 30)
        End Try


    End Sub

    Private Sub BwScanDevices_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BwScanDevices.RunWorkerCompleted
        ' Runs on the UI thread, after the worker has filled the new device list.
        MainWindow.DevicesArr.Clear()
        ' The cast succeeds because DoWork stores a List(Of MpsseBase) in Result before its Try.
        ' Clearing and refilling keeps the same object that Devices and DevicesList return.
        MainWindow.DevicesArr.AddRange(CType(e.Result, List(Of MpsseBase)))
        ShowDevices()
        Me.CommonLog &= LineBreak
    End Sub

    Private Sub ShowDevices()
        ' Rebuilds the tabs from scratch. Each tab's header and content receive the channel's
        ' position in the shared list, not the device object.
        tc1.Items.Clear()
        If Devices.Count > 0 Then
            For ndx As Integer = 0 To Devices.Count - 1
                Dim ti As New TabItem
                ti.Header = New TabItemHeader(ndx)
                ti.Content = New TabItemContent(ndx)

                tc1.Items.Add(ti)
            Next
            ' Raised without changing the index, so bindings read it again against the new tabs.
            NotifyPropertyChanged("SelectedDeviceNdx")
        Else
            ' With no channels, a single NoDevices control is added directly instead of a TabItem.
            tc1.Items.Add(New UserControls.NoDevices)
        End If

    End Sub


    ''' <summary>
    ''' Toggles the selected channel: closes it when open, otherwise opens it, and writes the
    ''' outcome to the channel's Status. The SPI and I2C branches use the same resource messages.
    ''' </summary>
    Private Sub tbSpiBegin_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        If SelectedFtdiDevice Is Nothing Then Exit Sub
        Select Case MainWindow.Mode
            Case MpsseBase.DeviceWorkingMode.Spi
                Dim dev As MpsseSpiNotify = SelectedFtdiDevice
                Try
                    If dev.IsOpened Then
                        dev.CloseChannel()
                        dev.Status = String.Format(My.Resources.SpiChannelClosed, dev.NameReadable)
                    Else
                        dev.OpenChannel()
                        dev.Status = String.Format(My.Resources.SpiChannelOpened, dev.NameReadable)
                    End If
                Catch ex As Exception
                    LOGException(ex, My.Resources.CantOpenCloseFtdiChannel)
                End Try
            Case MpsseBase.DeviceWorkingMode.I2c
                Dim dev As MpsseI2cNotify = SelectedFtdiDevice
                Try
                    If dev.IsOpened Then
                        dev.CloseChannel()
                        dev.Status = String.Format(My.Resources.SpiChannelClosed, dev.NameReadable)
                    Else
                        dev.OpenChannel()
                        dev.Status = String.Format(My.Resources.SpiChannelOpened, dev.NameReadable)
                    End If
                Catch ex As Exception
                    LOGException(ex, My.Resources.CantOpenCloseFtdiChannel)
                End Try
        End Select
    End Sub

    ''' <summary>
    ''' Starts a read only on an opened channel. Otherwise it only sets the not-opened status, so
    ''' the channel has to be toggled open first.
    ''' </summary>
    Private Sub tbSpiStartReading_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        If SelectedFtdiDevice Is Nothing Then Exit Sub
        Select Case MainWindow.Mode
            Case MpsseBase.DeviceWorkingMode.Spi
                Dim dev As MpsseSpiNotify = SelectedFtdiDevice
                Try
                    If dev.IsOpened Then dev.BeginRead() Else dev.Status = String.Format(My.Resources.SpiChannelNotOpened, dev.NameReadable)
                Catch ex As Exception
                    LOGException(ex)
                End Try
            Case MpsseBase.DeviceWorkingMode.I2c
                Dim dev As MpsseI2cNotify = SelectedFtdiDevice
                Try
                    If dev.IsOpened Then dev.BeginRead() Else dev.Status = String.Format(My.Resources.SpiChannelNotOpened, dev.NameReadable)
                Catch ex As Exception
                    LOGException(ex)
                End Try
        End Select
    End Sub
    ''' <summary>
    ''' Same open-channel precondition as reading, but starts BeginWrite.
    ''' </summary>
    Private Sub tbSpiStartWriting_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        If SelectedFtdiDevice Is Nothing Then Exit Sub
        Select Case MainWindow.Mode
            Case MpsseBase.DeviceWorkingMode.Spi
                Dim dev As MpsseSpiNotify = SelectedFtdiDevice
                Try
                    If dev.IsOpened Then dev.BeginWrite() Else dev.Status = String.Format(My.Resources.SpiChannelNotOpened, dev.NameReadable)
                Catch ex As Exception
                    LOGException(ex)
                End Try
            Case MpsseBase.DeviceWorkingMode.I2c
                Dim dev As MpsseI2cNotify = SelectedFtdiDevice
                Try
                    If dev.IsOpened Then dev.BeginWrite() Else dev.Status = String.Format(My.Resources.SpiChannelNotOpened, dev.NameReadable)
                Catch ex As Exception
                    LOGException(ex)
                End Try
        End Select
    End Sub

    ''' <summary>
    ''' Clears only the selected channel's log, not CommonLog.
    ''' </summary>
    Private Sub ClearSpiLog_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        If SelectedFtdiDevice Is Nothing Then Exit Sub
        Try
            SelectedFtdiDevice.ClearLog()
        Catch ex As Exception
            LOGException(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Joins the prefix and the exception message with no separator: prefix "Error: " and message
    ''' "Timeout" give "Error: Timeout". The text goes to the selected channel's log when there is
    ''' one, otherwise as a new line in CommonLog.
    ''' </summary>
    Private Sub LOGException(ex As Exception, Optional prefix As String = "")
        Dim msg As String = ""
        If Not String.IsNullOrEmpty(prefix) Then
            msg &= prefix
        End If
        If ex IsNot Nothing Then
            msg &= ex.Message
        End If
        If SelectedFtdiDevice IsNot Nothing Then
            SelectedFtdiDevice.Log(msg)
        Else
            CommonLog &= msg & LineBreak
        End If
    End Sub
    ''' <summary>
    ''' Shown modelessly, so each invocation opens another About window.
    ''' </summary>
    Private Sub ShowAboutWindow_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Try
            Dim about As New AboutWindow
            about.Show()
        Catch ex As Exception
            LOGException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The most recently extracted help file, kept so that CleanupScript can delete it before the
    ''' next extraction and on closing.
    ''' </summary>
    Private scriptFileInfo As FileInfo

    Private Sub ShowWindowData_Click(sender As Object, e As RoutedEventArgs)
        ' The owner keeps the data window above this one, and it closes when this window closes.
        Dim wd As New WindowData With {.Owner = Me}
        wd.Show()
    End Sub




    Private Sub ShowHelp_Executed(sender As Object, e As Windows.RoutedEventArgs)
        Dim bin As Byte() = My.Resources.dbFile1().ToArray
        ExtractHelpResFile(bin)
    End Sub
    Private Sub ShowHowTo_Executed(sender As Object, e As Windows.RoutedEventArgs)
        Dim bin As Byte() = My.Resources.dbFile0().ToArray
        ExtractHelpResFile(bin)
    End Sub

    ''' <summary>
    ''' Only one extracted file is kept. The previous one is removed first, then the bytes are
    ''' written under a fresh temp name with a .txt extension and opened through the shell's file
    ''' association.
    ''' </summary>
    Private Sub ExtractHelpResFile(bin As Byte())
        Try

            CleanupScript()
            scriptFileInfo = New FileInfo(Path.ChangeExtension(Path.GetTempFileName, ".txt"))

            ' CreateNew throws if the file already exists; that error is caught below and logged.
            Using fstream As New FileStream(scriptFileInfo.FullName, FileMode.CreateNew)
                For Each bt In bin
                    fstream.WriteByte(bt)
                Next
            End Using
            Process.Start(scriptFileInfo.FullName)
        Catch ex As Exception
            LOGException(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The command's Name, compared case-sensitively, selects the channel's text file or binary
    ''' file.
    ''' </summary>
    Private Sub ShowSpiInfoFile_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        If SelectedFtdiDevice Is Nothing Then Exit Sub
        Dim com As RoutedUICommand = e.Command
        Dim dev As MpsseBase = SelectedFtdiDevice
        Dim fi As System.IO.FileInfo = Nothing
        Select Case True
            Case String.Compare(com.Name, "OpenAsciiInfoCmd") = 0
                fi = dev.FileToReadTxt
            Case String.Compare(com.Name, "OpenBinaryInfoCmd") = 0
                fi = dev.FileToReadBin
        End Select

        ' An existing file is opened with its associated program; otherwise the not-found message
        ' goes to the channel log.
        If fi.Exists Then
            Process.Start(fi.FullName)
        Else
            dev.Log(My.Resources.FileNotFound)
        End If

    End Sub

    Private Sub OpenSavedDir_Executed(sender As Object, e As Windows.RoutedEventArgs)
        ' Opens the Shared MpsseBase.SavedDirectory with the program named in the Explorer
        ' resource; no selected channel is needed.
        Process.Start(My.Resources.Explorer, MpsseBase.SavedDirectory.FullName)
    End Sub

    Private Sub DeleteFileComd_Executed(sender As Object, e As Windows.RoutedEventArgs)
        If SelectedFtdiDevice Is Nothing Then Exit Sub
        Dim dev As MpsseBase = SelectedFtdiDevice
        Try
            Dim mi As MenuItem = sender
            ' The Tag is lower-cased before matching, so "TXT" and "txt" both select the text
            ' file.
            Dim ti As String = mi.Tag.ToString.ToLower
            Dim fi As System.IO.FileInfo = Nothing

            Select Case ti
                Case "txt"
                    fi = dev.FileToReadTxt
                Case "bin"
                    fi = dev.FileToReadBin
            End Select
            ' DeleteFile returns 0 when nothing was deleted, so this log line is written only
            ' after a deletion. A confirmed deletion of a zero-byte file also returns 0 and logs
            ' nothing.
            Dim fs As Double = DeleteFile(fi)
            If fs > 0 Then
                dev.Log(String.Format(My.Resources.DeletedNMb, fi.Name, fs.ToString(My.Resources.numFormat0_000)))
            End If
        Catch ex As Exception
            LOGException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The size is read before deletion, while the file still exists. Returns 0 for Nothing, for a
    ''' missing file or when the user answers No.
    ''' </summary>
    Private Function DeleteFile(fi As System.IO.FileInfo) As Double
        If fi IsNot Nothing AndAlso fi.Exists Then
            Dim fs As Double = GetFileSizeMb(fi)
            If MessageBox.Show(My.Resources.DelTxtFileQuestion, My.Resources.DelTxtFileQuestionTitle, MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                fi.Delete()
                Return fs
            End If
        End If
        Return 0.0
    End Function
    Private Function GetFileSizeMb(fi As System.IO.FileInfo) As Double
        ' Binary megabytes with floating-point division: 3,145,728 bytes / 1024 / 1024 = 3.0.
        Return fi.Length / 1024 / 1024
    End Function

    Private Sub SaveConfiguration_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        ' InputBox returns an empty string when cancelled, which skips the save. The selection is
        ' checked only after the prompt, so the dialog appears even when no channel is selected.
        Dim title As String = InputBox(My.Resources.ConfNameInputBox, My.Resources.ConfNameInputBoxTitle, "", -1, -1)
        If Not String.IsNullOrEmpty(title) Then
            If SelectedFtdiDevice Is Nothing Then Exit Sub
            Try
                SelectedFtdiDevice.SaveConfiguration(title)
            Catch ex As Exception
                LOGException(ex)
            End Try
        End If
    End Sub

    Private Sub OpenConfiguration_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        ' The dialog is built for the current Mode.
        Dim frm As New ConfigurationsWindow(MainWindow.Mode)

        frm.Owner = Me
        Dim r As Boolean? = frm.ShowDialog

        ' Only True loads the configuration. A Nothing result compared with True gives Nothing,
        ' which If treats as False.
        If r = True Then
            If SelectedFtdiDevice Is Nothing Then Exit Sub
            Try
                Dim title As String = frm.GetConfigTitle
                SelectedFtdiDevice.LoadConfiguration(title, 0)
            Catch ex As Exception
                LOGException(ex)
            End Try
        End If

    End Sub


    ''' <summary>
    ''' Saves the startup mode named by the menu item's Tag and asks the user to restart. The
    ''' running window keeps its library setting, and an unknown Tag saves nothing but still shows
    ''' the message.
    ''' </summary>
    Private Sub UseStandardLibrary_Click(sender As Object, e As Windows.RoutedEventArgs)
        Dim dev As String = CType(sender, MenuItem).Tag.ToString
        Select Case dev
            Case "STD"
                AppSettings.ScriptRepository.SetStartupMode(AppSettings.ScriptRepository.StartupMode.Standard)
            Case "CUSTOM"
                AppSettings.ScriptRepository.SetStartupMode(AppSettings.ScriptRepository.StartupMode.Custom)
        End Select
        Try
            System.Windows.MessageBox.Show(My.Resources.RestartPrg, My.Resources.RestartPrgTitle, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, My.Resources.RestartPrgErroTitle, MessageBoxButton.OK, MessageBoxImage.Information)
        End Try

    End Sub

    ''' <summary>
    ''' Run request from the scripts control, attached only while ShowScripts is True.
    ''' </summary>
    Private Sub RunCurrentScriptPending()
        If SelectedFtdiDevice IsNot Nothing Then
            Try
                SelectedFtdiDevice.RunScript()
            Catch ex As Exception
                LOGException(ex)
            End Try
        End If
    End Sub

    Private Sub CreateNewScriptEvent(sender As Object, e As RoutedEventArgs)
        If SelectedFtdiDevice Is Nothing Then Exit Sub
        ' The default title is pre-filled. A cancelled prompt yields an empty string, which is
        ' still passed to CreateNewScript.
        Dim title As String = InputBox(My.Resources.NewScriptTitleQuestion, My.Resources.NewScriptTitleQuestionTitle, My.Resources.DefaultNewScriptTitle, -1, -1)
        Try
            SelectedFtdiDevice.CreateNewScript(title)
        Catch ex As Exception
            LOGException(ex)
        End Try

    End Sub

    Private Sub DeleteScriptEvent(sender As Object, e As RoutedEventArgs)
        ' The CurrentScript check also guarantees that a channel is selected before
        ' SelectedFtdiDevice is used.
        If CurrentScript Is Nothing Then Exit Sub
        Dim title As String = CurrentScript.Title
        Try
            SelectedFtdiDevice.DeleteScript(title)
        Catch ex As Exception
            LOGException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the selected channel's current configuration to that channel's script.
    ''' </summary>
    Private Sub AddToScriptEvent(sender As Object, e As RoutedEventArgs)
        If SelectedFtdiDevice IsNot Nothing Then
            Try
                SelectedFtdiDevice.AddCurrentConfigurationToScript()
            Catch ex As Exception
                LOGException(ex)
            End Try
        End If
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raised for whatever name is given, so callers have to pass names that exactly match the
    ''' bound properties.
    ''' </summary>
    Private Sub NotifyPropertyChanged(prop As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(prop))
    End Sub

End Class
