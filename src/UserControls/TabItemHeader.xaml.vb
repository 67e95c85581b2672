' The header of a device tab, bound to the channel found at a given index in
' MainWindow.DevicesList. It opens or closes that channel and shows its info dialog. The cast used
' for each channel follows the global MainWindow.Mode.
Imports System.Windows
Imports Raltarex.Ftdi
Imports Raltarex.Ftdi.MpsseBase

Namespace UserControls
Partial Public Class TabItemHeader

    ''' <summary>
    ''' Stays -1 only until the constructor stores the given index. The info dialog uses this index
    ''' even if it found no device.
    ''' </summary>
    Private ReadOnly _devIndex As Integer = -1

    Private _ftDevice As MpsseBase
    Public ReadOnly Property FtDevice As MpsseBase
        Get
            Return Me._ftDevice
        End Get
    End Property

    Public Sub New(devIndex As Integer)
        InitializeComponent()
        Me._devIndex = devIndex
        ' An index past the end of the list leaves FtDevice Nothing and the DataContext unset.
        If MainWindow.DevicesList.Count > Me._devIndex Then
            Me._ftDevice = MainWindow.DevicesList(Me._devIndex)
            DataContext = FtDevice
        End If
    End Sub

    Private Sub OpenCloseDevice_Click(sender As Object,
                                    e As RoutedEventArgs)
        ' DirectCast throws if the device is not the notify type that matches the current mode.
        ' Status is written after the open or close call returns.
        Select Case MainWindow.Mode
            Case DeviceWorkingMode.Spi
                With DirectCast(FtDevice, Ftdi.MpsseSpiNotify)
                    If .IsOpened Then
                        .CloseChannel()
                        .Status = $"{ .NameReadable} closed."
                    Else
                        .OpenChannel()
                        .Status = $"{.NameReadable} opened."
                    End If
                End With
            Case DeviceWorkingMode.I2c
                With DirectCast(FtDevice, Ftdi.MpsseI2cNotify)
                    If .IsOpened Then
                        .CloseChannel()
                        .Status = $"{ .NameReadable} closed."
                    Else
                        .OpenChannel()
                        .Status = $"{.NameReadable} opened."
                    End If
                End With
        End Select
    End Sub

    Private Sub DeviceInfo_Click(sender As Object,
                                e As RoutedEventArgs)
        ' Owned by the main window and shown modally, so the header waits until the dialog closes.
        Dim infoDialog As New InfoWindow(Me._devIndex) With {.Owner = Application.Current.MainWindow}
        infoDialog.ShowDialog()
    End Sub

End Class
End Namespace
