' Shows bytes received from a device as a hex dump of 4096 rows of 16 cells, covering addresses
' 0000 to ffff. On load it queues one redraw for the selected device and subscribes to
' BytesReceived on every device in MainWindow.DevicesList. Closing removes those handlers. Each
' event, unless paused, queues UpdateWindow on the dispatcher. UpdateWindow throttles by
' UpdateInterval, writes the bytes into the prebuilt rows and refreshes the list. The interval is
' held in a Shared field, so all instances of this window share it.
Imports System.ComponentModel
Imports System.Windows
Imports Raltarex.Ftdi
Imports System.Windows.Threading

Public Class WindowData
    Implements INotifyPropertyChanged

    Public Property ByteLines As List(Of ReceivedByteLine)

    ''' <summary>
    ''' One dump row: a fixed address label and 16 hex cells that UpdateWindow and ClearByteLines
    ''' overwrite in place.
    ''' </summary>
    Public Class ReceivedByteLine
        Private _Address As String
        Private _HexBytes(15) As String

        Public ReadOnly Property Address As String
            Get
                Address = Me._Address
            End Get
        End Property

        Public Property HexBytes() As String()
            Get
                HexBytes = Me._HexBytes
            End Get

            Set(value As String())
                Me._HexBytes = value
            End Set
        End Property

        Public Sub New(addr As Integer)
            ' Lowercase four-digit hex, so address 32 becomes "0020".
            Me._Address = addr.ToString("x4")
        End Sub

    End Class

    Public Property UpdateEnabled As Boolean = True

    ''' <summary>
    ''' Shared, so setting UpdateInterval on any window changes the throttle for every window.
    ''' </summary>
    Private Shared _UpdateInterval As Integer = 200

    Public Property UpdateInterval As Integer
        Get
            UpdateInterval = _UpdateInterval
        End Get

        Set(value As Integer)
            ' Notifies only on a real change.
            If _UpdateInterval <> value Then
                _UpdateInterval = value
                NotifyPropertyChanged(NameOf(UpdateInterval))
            End If
        End Set
    End Property

    Private lastUpdate As Date = Now

    Public Sub New()
        MyBase.New()
        ByteLines = New List(Of ReceivedByteLine)(65536)
        InitializeComponent()
        Me.PrefillByteLines()
    End Sub

    Private Sub PrefillByteLines()
        Dim addr As Integer
        ' Steps 0 through 65520 by 16, giving 4096 rows; the last is "fff0".
        For addr = 0 To (65536 - 16) Step 16
            ByteLines.Add(New ReceivedByteLine(addr))
        Next
    End Sub

    Private Sub WindowData_Loaded(sender As Object, e As RoutedEventArgs)
        ' With no device selected, nothing is drawn and no handler is attached.
        If MainWindow.SelectedDeviceNdx = -1 Then Exit Sub
        Me.Dispatcher.BeginInvoke(DispatcherPriority.Normal, New DispatchHandler(AddressOf UpdateWindow), MainWindow.DevicesList(MainWindow.SelectedDeviceNdx))
        For Each mp In MainWindow.DevicesList
            AddHandler mp.BytesReceived, AddressOf UpdateWindowWithEvent
        Next
    End Sub

    Private Sub WindowData_Closing(sender As Object, e As CancelEventArgs)
        Try
            For Each mp In MainWindow.DevicesList
                RemoveHandler mp.BytesReceived, AddressOf UpdateWindowWithEvent
            Next
        Catch ex As Exception

        End Try
    End Sub

    Public ReadOnly Property Paused As Boolean
        Get
            Paused = Not Me.UpdateEnabled
        End Get
    End Property

    ''' <summary>
    ''' Hands the update to the window's dispatcher; events that arrive while paused are dropped
    ''' rather than queued.
    ''' </summary>
    Private Sub UpdateWindowWithEvent(ByVal b As Object, ByVal e As EventArgs)
        If Me.UpdateEnabled Then _
            Me.Dispatcher.BeginInvoke(DispatcherPriority.Normal, New DispatchHandler(AddressOf UpdateWindow), b)
    End Sub

    Dim lastByteCount As Integer = 0

    Private Sub UpdateWindow(ByVal b As Object)
        ' Skips the whole update, without deferring it, when the last refresh is too recent; at
        ' 200 ms, an event 150 ms after the last refresh is ignored.
        If Now.Subtract(Me.lastUpdate).TotalMilliseconds < Me.UpdateInterval Then Exit Sub

        Try
            Dim caller As MpsseBase = CType(b, MpsseBase)
            Me.Title = $"SPI via FTDI - Reading {caller.NameReadable}"

            If caller.ReceivedBytes Is Nothing Then GoTo NoBytes
            ' A change in byte count blanks every cell first, so bytes from an earlier, longer
            ' buffer don't remain on screen.
            If Me.lastByteCount <> caller.ReceivedBytes.Count Then Me.ClearByteLines()

            Dim ln As Integer = 0
            Dim bt As Integer = 0
            ' Byte i lands in row i \ 16 and column i Mod 16; byte 17 goes to row 1, column 1.
            For Each rb In caller.ReceivedBytes
                Me.ByteLines(ln).HexBytes(bt) = rb.ToString("x2")
                If bt >= 15 Then
                    bt = 0
                    ln += 1
                Else
                    bt += 1
                End If
            Next

            Me.lastByteCount = caller.ReceivedBytes.Count
' Also reached when there are no bytes, so the list still refreshes and the throttle clock resets.
NoBytes:
            ' The rows raise no change notifications, so the list must be refreshed to show the
            ' new cell values.
            Me.lbReadBuffer.Items.Refresh()
            Me.lastUpdate = Now
        Catch ex As Exception
            ' stopped reading
        End Try
    End Sub


    Private Sub ClearByteLines()
        Dim ln As Integer = 0
        Dim bt As Integer = 0
        ' Uses the same row and column stepping as UpdateWindow across all 65536 cells.
        For i As Integer = 0 To 65535
            Me.ByteLines(ln).HexBytes(bt) = ""
            If bt >= 15 Then
                bt = 0
                ln += 1
            Else
                bt += 1
            End If
        Next

    End Sub

    Private Sub PauseResumeClicked(sender As Object, e As RoutedEventArgs)
        Me.UpdateEnabled = Not Me.UpdateEnabled
    End Sub

    Private Sub ChangeIntervalClicked(sender As Object, e As RoutedEventArgs)
        Dim interval As Integer
        Dim s As String = InputBox("Enter the new refresh interval in milliseconds (1000ms = 1 second)",
                             "Refresh Interval", Me.UpdateInterval.ToString)
        If Integer.TryParse(s, interval) Then
            ' Text that isn't a number, and values of zero or less, leave the interval unchanged.
            If interval > 0 Then Me.UpdateInterval = interval
        End If
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler _
        Implements INotifyPropertyChanged.PropertyChanged

    Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Matches UpdateWindow's signature so it can be passed to Dispatcher.BeginInvoke along with
    ''' the device argument.
    ''' </summary>
    Private Delegate Sub DispatchHandler(_params As Object)

End Class
