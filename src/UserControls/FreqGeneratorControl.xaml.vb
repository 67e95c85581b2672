' Toggles the SPI frequency generator when the button is clicked. It acts only in SPI mode and
' only when the data context is the SPI notify object.
Imports System.Windows
Imports System.Windows.Controls

Namespace UserControls
Public Class FreqGeneratorControl

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub btnGenerate_Click(sender As Object, e As RoutedEventArgs)
        If MainWindow.Mode = Ftdi.MpsseBase.DeviceWorkingMode.Spi Then
            Dim spi As Ftdi.MpsseSpiNotify = TryCast(DataContext, Ftdi.MpsseSpiNotify)
            If spi IsNot Nothing Then
                ' The current generating state decides the action, so each click flips between
                ' start and stop.
                If spi.IsGenerating Then
                    spi.StopGenerator()
                Else
                    spi.StartGenerator()
                End If
            End If
        End If
    End Sub

End Class
End Namespace
