' Forwards UI actions to the I2C notify object in the data context. The scan button starts a bus
' scan, and the combo box sets the target address.
Imports System.Windows
Imports System.Windows.Controls

Namespace UserControls
Public Class I2cScanner

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' This is re-read on each access, so it follows DataContext changes and returns Nothing when
    ''' the context is another type.
    ''' </summary>
    Private ReadOnly Property i2cN As Ftdi.MpsseI2cNotify
        Get
            Return TryCast(DataContext, Ftdi.MpsseI2cNotify)
        End Get
    End Property

    Private Sub btnScan_Click(sender As Object, e As RoutedEventArgs)
        If i2cN IsNot Nothing Then
            i2cN.ScanI2cBus()
        End If
    End Sub

    Private Sub cb_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim cb As ComboBox = sender
        If i2cN IsNot Nothing Then
            ' A null selection converts to 0.
            Dim val As Integer = cb.SelectedValue
            i2cN.Address = val
        End If
    End Sub
End Class
End Namespace
