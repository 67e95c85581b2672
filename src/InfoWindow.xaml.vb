' Displays one channel's device-list details. The constructor fetches the node by index, copies
' its fields into the text boxes as strings, then derives IsOpened from the flags and announces it
' to bindings.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Public Class InfoWindow
    Inherits Window
    Implements INotifyPropertyChanged

    Public ReadOnly Property IsOpened As Boolean

    Public Sub New(deviceIndex As Integer)
        InitializeComponent()

        Dim node As Ftdi.MpsseBase.FT_DEVICE_LIST_INFO_NODE = Ftdi.MpsseSpi.GetChannelInfo(deviceIndex)
        txtType.Text = node.Type.ToString
        txtDescr.Text = node.Description
        txtSn.Text = node.SerialNumber
        txtId.Text = node.ID.ToString
        txtLocId.Text = node.LocId.ToString
        txtFlags.Text = node.Flags.ToString
        ' The mask keeps only the DEVICE_OPENED bit, so this is true whenever that bit is set,
        ' whatever the other flag bits hold.
        _IsOpened = ((node.Flags And Ftdi.MpsseBase.FlagsEnum.DEVICE_OPENED) = Ftdi.MpsseBase.FlagsEnum.DEVICE_OPENED)
        ' Needed because assigning the backing field directly raises no change notification.
        NotifyPropertyChanged("IsOpened")
    End Sub

#Region "INotifyPropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
#End Region

End Class
