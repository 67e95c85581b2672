' Reads and writes the GPIO byte of the MPSSE object in the data context. The combo box is
' prefilled with every byte value as two hex digits. Reading shows the port value in hex, and
' writing parses the combo text back to a byte.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls


Namespace UserControls
Public Class GpioControl

    Public Sub New()
        InitializeComponent()
        For i As Integer = 0 To 255
            gpioWriteVal.Items.Add(i.ToString("X2"))
        Next
        ' Selects the last entry, FF, as the default.
        gpioWriteVal.SelectedIndex = gpioWriteVal.Items.Count - 1
    End Sub

    Private Sub btnGetGpio_Click(sender As Object, e As RoutedEventArgs)
        Dim gb As Ftdi.MpsseBase = TryCast(DataContext, Ftdi.MpsseBase)
        If gb IsNot Nothing Then
            gpioVal.Text = gb.ReadGpio.ToString("X2")
        End If
    End Sub

    Private Sub btnSetGpio_Click(sender As Object, e As RoutedEventArgs)
        Dim val As Byte
        ' Text that is not hex, or is above FF, fails the parse, and nothing is written.
        If Byte.TryParse(gpioWriteVal.Text, NumberStyles.HexNumber, Nothing, val) Then
            Dim gb As Ftdi.MpsseBase = TryCast(DataContext, Ftdi.MpsseBase)
            If gb IsNot Nothing Then
                gb.WriteGpio(&HFF, val)
            End If
        End If
    End Sub
End Class
End Namespace
