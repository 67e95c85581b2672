Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports Raltarex.Ftdi
Imports Raltarex.UserControls

Namespace UserControls

Public Class TabItemContent

    Public ReadOnly Property FtDevice As MpsseBase

    ''' <summary>
    ''' Only the SPI and I2C types carry a scroll setting, so any other mode returns True and always
    ''' auto-scrolls. Each cast relies on DeviceMode matching the runtime type of FtDevice.
    ''' </summary>
    Public ReadOnly Property LogAutoScroll As Boolean
        Get
            If Me.FtDevice.DeviceMode = MpsseBase.DeviceWorkingMode.Spi Then
                Return CType(Me.FtDevice, MpsseSpiNotify).LogAutoScroll
            ElseIf Me.FtDevice.DeviceMode = MpsseBase.DeviceWorkingMode.I2c Then
                Return CType(Me.FtDevice, MpsseI2cNotify).LogAutoScroll
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' If deviceIndex is out of range, FtDevice stays Nothing and no DataContext is set. The
    ''' handlers other than ClearMenuItemClick dereference FtDevice without checking, so they depend
    ''' on a valid index.
    ''' </summary>
    Public Sub New(deviceIndex As Integer)
        Me.InitializeComponent()

        If MainWindow.DevicesList.Count > deviceIndex Then
            _FtDevice = MainWindow.DevicesList(deviceIndex)
            DataContext = FtDevice
        End If
    End Sub

    Private Sub TabItemContent_Loaded(b As Object, e As RoutedEventArgs)
        ' This subscription is paired with the RemoveHandler in Unloaded. That way the device's
        ' collection no longer references this control once the tab is unloaded.
        AddHandler Me.FtDevice.LogRecords.CollectionChanged, AddressOf LogRecords_CollectionChanged
    End Sub

    Private Sub LogRecords_CollectionChanged(b As Object, e As EventArgs)
        If LogAutoScroll Then
            If lvLog.Items.Count > 0 Then
                Try
                    ' Scrolls to the newest entry, which is the last item. Any failure during
                    ' scrolling is ignored so that logging can continue.
                    lvLog.ScrollIntoView(lvLog.Items(lvLog.Items.Count - 1))
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub

    Private Sub ClearMenuItemClick(b As Object, e As RoutedEventArgs)
        If FtDevice IsNot Nothing Then
            FtDevice.ClearLog()
        End If
    End Sub

    Private Sub TabItemContent_Unloaded(b As Object, e As RoutedEventArgs)
        RemoveHandler Me.FtDevice.LogRecords.CollectionChanged, AddressOf LogRecords_CollectionChanged
    End Sub

    Private Sub ClearFiledeMenuItemClick(b As Object, e As RoutedEventArgs)
        Dim dev As MpsseBase = Me.FtDevice
        Try
            ' Despite the menu wording, the file is deleted rather than truncated. The deletion
            ' happens only when the file exists and the user answers Yes.
            If dev.FileToReadTxt IsNot Nothing AndAlso dev.FileToReadTxt.Exists AndAlso
                MessageBox.Show("Вы действительно хотите очистить файл?", "Очистка файла", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                ' The size is read before Delete, because Length cannot be read once the file is
                ' gone.
                Dim sz As Double = CalcFileSize(dev.FileToReadTxt)
                dev.FileToReadTxt.Delete()
                dev.Log($"Файл {dev.FileToReadTxt.Name} очищен. ({sz} Мб)")
            End If
        Catch ex As Exception
            ' I/O errors such as a locked file go to the device log instead of propagating.
            dev.Log(ex.Message)
        End Try
    End Sub

    Private Sub ClearTmpFiledeMenuItemClick(b As Object, e As RoutedEventArgs)
        Dim dev As MpsseBase = Me.FtDevice
        Try
            If dev.FileToReadBin IsNot Nothing AndAlso dev.FileToReadBin.Exists AndAlso
                MessageBox.Show("Вы действительно хотите очистить файл?", "Очистка файла", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                ' Same flow as the text-file handler, applied to the binary read file.
                Dim sz As Double = CalcFileSize(dev.FileToReadBin)
                dev.FileToReadBin.Delete()
                dev.Log($"Файл {dev.FileToReadBin.Name} очищен. ({sz} Мб)")
            End If
        Catch ex As Exception
            dev.Log(ex.Message)
        End Try
    End Sub

    Private Sub SelectFileClick(b As Object, e As RoutedEventArgs)
        Dim dlgOpenFile As New Microsoft.Win32.OpenFileDialog()
        ' GetValueOrDefault treats a Nothing result as a cancel.
        If dlgOpenFile.ShowDialog().GetValueOrDefault() Then
            Dim file As New FileInfo(dlgOpenFile.FileName)
            ' In any mode other than SPI or I2C, the chosen file is discarded.
            If Me.FtDevice.DeviceMode = MpsseBase.DeviceWorkingMode.Spi Then
                CType(Me.FtDevice, MpsseSpiNotify).FileToWrite = file
            ElseIf Me.FtDevice.DeviceMode = MpsseBase.DeviceWorkingMode.I2c Then
                CType(Me.FtDevice, MpsseI2cNotify).FileToWrite = file
            End If
        End If
    End Sub

    Private Sub ClearFileClick(b As Object, e As RoutedEventArgs)
        If Me.FtDevice.DeviceMode = MpsseBase.DeviceWorkingMode.Spi Then
            CType(Me.FtDevice, MpsseSpiNotify).ClearSelectedFile()
        ElseIf Me.FtDevice.DeviceMode = MpsseBase.DeviceWorkingMode.I2c Then
            CType(Me.FtDevice, MpsseI2cNotify).ClearSelectedFile()
        End If
    End Sub

    Private Function CalcFileSize(fileInfo As FileInfo) As Double
        ' Converts bytes to megabytes with two decimals. For example, 1,572,864 bytes gives
        ' 1572864 / 1024 / 1024 = 1.5.
        Return Math.Round(fileInfo.Length / 1024 / 1024, 2)
    End Function

    Private Sub OpenFileClick(b As Object, e As RoutedEventArgs)
        Dim dev As MpsseBase = Me.FtDevice
        Try
            If dev.FileToReadTxt IsNot Nothing AndAlso dev.FileToReadTxt.Exists Then
                Dim sfd As New Microsoft.Win32.SaveFileDialog() With {
                    .Filter = "Текстовый файл|*.txt",
                    .InitialDirectory = FtDevice.FileToReadTxt.DirectoryName,
                    .Title = "Укажите место сохранения файла"
                }
                If sfd.ShowDialog().GetValueOrDefault() Then
                    ' A separate FileInfo is built from the path, so MoveTo updates only this
                    ' instance. dev.FileToReadTxt keeps the old path, while fileInfo.Name reports
                    ' the new name.
                    Dim fileInfo As New FileInfo(dev.FileToReadTxt.FullName)
                    fileInfo.MoveTo(sfd.FileName)
                    dev.Log($"Файл был перемещен в {fileInfo.Name}.")
                End If
            End If
        Catch ex As Exception
            dev.Log(ex.Message)
        End Try
    End Sub
End Class
End Namespace
