Imports System.Windows
Imports System.Windows.Controls

Namespace UserControls
''' <summary>
''' Interaction logic for NoDevices.xaml
''' </summary>
Public Class NoDevices

    ''' <summary>
    ''' This placeholder is shown when no device is attached.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
End Namespace
