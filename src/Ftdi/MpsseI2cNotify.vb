Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Threading

Namespace Ftdi
''' <summary>
''' I2C implementation with VB events that notify UI when some properties were changed.
''' </summary>
''' <remarks></remarks>
Public Class MpsseI2cNotify
    Inherits MpsseI2c
    Implements INotifyPropertyChanged

    Private Shared _showI2cScanner As Boolean = False
    Private Shared _latencyValues As Integer() = New Integer(255) {}
    Private Shared _addresses As Integer() = New Integer(254) {}

    ''' <summary> All possible latency timer values. </summary>
    Public Shared ReadOnly Property LatencyValues As Integer()
        Get
            Return _latencyValues
        End Get
    End Property

    ''' <summary> Address values to choose from. </summary>
    Public Shared ReadOnly Property Addresses As Integer()
        Get
            Return _addresses
        End Get
    End Property

    ''' <summary>
    ''' Fills LatencyValues with 0 to 255 (256 entries) and Addresses with 0 to 254 (255 entries).
    ''' Scripts are loaded once per process here, not per channel.
    ''' </summary>
    Shared Sub New()
        For i As Integer = 0 To 255
            LatencyValues(i) = i
            If i < 255 Then Addresses(i) = i
        Next
        Scripts = New List(Of FtScript)(AppSettings.ScriptRepository.GetScripts(MpsseBase.DeviceWorkingMode.I2c, False))
    End Sub

    ''' <summary>
    ''' Initialize a new instance.
    ''' </summary>
    ''' <param name="index">The <see cref="Device.FtDeviceInfoNode.Index"></see> property of a device info retrieved earlier by ListDevicesBulk() or ListDevicesShort() method.</param>
    ''' <param name="openNow">True if channel should be opened immediately.</param>
    ''' <exception cref="Ftd2xxException"></exception>
    ''' <seealso cref="Device.FtDeviceInfoNode.Index"></seealso>
    ''' <seealso cref="Device.FT_DEVICE_INFO"></seealso>
    ''' <seealso cref="FtdiDeviceList.ListDevicesBulk"></seealso>
    ''' <seealso cref="FtdiDeviceList.ListDevicesShort"></seealso>
    Public Sub New(ByVal index As Integer, Optional ByVal openNow As Boolean = False)
        MyBase.New(index, openNow)
        ' If I2cSpeeds is empty, this yields 0. The setter ignores 0, so Speed stays at
        ' STANDARD_MODE from _config.
        Speed = I2cSpeeds.Values.ElementAtOrDefault(0)
        Address = 119
        ' Needed because the field defaults (start bit, stop bit, both fast modes on) bypass the
        ' setters. Without this call both option sets would stay 0 until some flag changed.
        UpdateTransferOptions()
    End Sub

    Private _logAutoScroll As Boolean = True
    ''' <summary> Get or set whether log text box should be automatically scrolled to the end (as the new line added). </summary>
    ''' <return> True or false. </return>
    Public Property LogAutoScroll As Boolean
        Get
            Return _logAutoScroll
        End Get
        Set(ByVal value As Boolean)
            If _logAutoScroll <> value Then
                _logAutoScroll = value
                NotifyPropertyChanged("LogAutoScroll")
            End If
        End Set
    End Property

    Private _config As I2cConfig = New I2cConfig With {
        .ClockRate = I2cSpeed.STANDARD_MODE,
            .LatencyTimer = 2,
            .ConfigOptions = I2C_CONFIG_OPTIONS.NONE
        }

    Private _readOptions As I2C_TRANSFER_OPTIONS = 0
    Private _writeOptions As I2C_TRANSFER_OPTIONS = 0

    ''' <summary>
    ''' Rebuilds both option sets from zero, so a flag that was switched off is dropped.
    ''' BREAK_ON_NACK applies only to writes and NACK_LAST_BYTE only to reads.
    ''' </summary>
    Private Sub UpdateTransferOptions()
        _readOptions = 0
        _writeOptions = 0
        If StartBit Then
            _readOptions = _readOptions Or I2C_TRANSFER_OPTIONS.START_BIT
            _writeOptions = _writeOptions Or I2C_TRANSFER_OPTIONS.START_BIT
        End If
        If StopBit Then
            _readOptions = _readOptions Or I2C_TRANSFER_OPTIONS.STOP_BIT
            _writeOptions = _writeOptions Or I2C_TRANSFER_OPTIONS.STOP_BIT
        End If
        If BreakOnNac Then
            _writeOptions = _writeOptions Or I2C_TRANSFER_OPTIONS.BREAK_ON_NACK
        End If
        If NacLastByte Then
            _readOptions = _readOptions Or I2C_TRANSFER_OPTIONS.NACK_LAST_BYTE
        End If
        If FastByteTransfer Then
            _readOptions = _readOptions Or I2C_TRANSFER_OPTIONS.FAST_TRANSFER_BYTES
            _writeOptions = _writeOptions Or I2C_TRANSFER_OPTIONS.FAST_TRANSFER_BYTES
        End If
        If FastBitTransfer Then
            _readOptions = _readOptions Or I2C_TRANSFER_OPTIONS.FAST_TRANSFER_BITS
            _writeOptions = _writeOptions Or I2C_TRANSFER_OPTIONS.FAST_TRANSFER_BITS
        End If
        ' NO_ADDRESS is applied only when a fast transfer mode is on. Otherwise NoAddress has no
        ' effect on the transfer options.
        If NoAddress Then
            If FastBitTransfer OrElse FastByteTransfer Then
                _readOptions = _readOptions Or I2C_TRANSFER_OPTIONS.NO_ADDRESS
                _writeOptions = _writeOptions Or I2C_TRANSFER_OPTIONS.NO_ADDRESS
            End If
        End If
    End Sub

    ''' <summary> I2C speed. See I2C specifcation for details. </summary>
    ''' <return> I2C speed. </return>
    ''' <remarks>Remeber to notify UI after all properties are changed.</remarks>
    Public Property Speed As Integer
        Get
            Return CInt(_config.ClockRate)
        End Get
        Set(ByVal value As Integer)
            If _config.ClockRate <> value Then
                ' Values outside 1 to MAX_I2C_SPEED are ignored without notice. An accepted value
                ' reinitialises the channel immediately.
                If value > 0 AndAlso value <= MAX_I2C_SPEED Then
                    _config.ClockRate = value
                    NotifyPropertyChanged("Speed")
                    InitChannel(_config)
                    If VerboseLog Then Log(String.Format("Setting I2C speed to {0}...", value))
                End If
            End If
        End Set
    End Property

    ''' <summary> Set or get latency timer value. See MPSSE documentation. </summary>
    ''' <return> Latency timer value. </return>
    ''' <communication> Doesn't access the channel immediately, so it must be opened. Device must be initialized with Init() prior to sending bytes.</communication>
    ''' <remarks>Remeber to notify UI after all properties are changed.</remarks>
    ''' <exception cref="MpsseException"></exception>
    ''' <seealso cref="MpsseBase.Init"/>
    Public Property Latency As Integer
        Get
            Return _config.LatencyTimer
        End Get
        Set(ByVal value As Integer)
            If _config.LatencyTimer <> value Then
                ' Values outside 0 to 255 are ignored without notice. The log line is written
                ' before the channel is reinitialised.
                If value >= 0 AndAlso value <= 255 Then
                    _config.LatencyTimer = value
                    NotifyPropertyChanged("Latency")
                    If VerboseLog Then Log(String.Format("Setting latency to {0}...", value))
                    InitChannel(_config)
                End If
            End If
        End Set
    End Property

    Private _disableThreePhaseClocking As Boolean = False

    ''' <summary> Disable adaptive clocking compatibility mode with multi aster devices. Often used where the slave
    ''' device requires the I2C CLK line to be low before to read the data.
    ''' Only some FTDI devices support this option. Please refer to the device's datasheet for 
    ''' further information.</summary>
    ''' <return> True or false. </return>
    ''' <remarks>Remeber to notify UI after all properties are changed.</remarks>
    Public Property DisableThreePhaseClocking As Boolean
        Get
            Return _disableThreePhaseClocking
        End Get
        Set(ByVal value As Boolean)
            If _disableThreePhaseClocking <> value Then
                _disableThreePhaseClocking = value
                NotifyPropertyChanged("DisableThreePhaseClocking")
                UpdateConfigOptions()
                If VerboseLog Then Log(String.Format("Setting DisableAdaptiveClocking to {0}...", value))
                InitChannel(_config)
            End If
        End Set
    End Property

    Private _disableDriveOnlyZero As Boolean = False

    ''' <summary> Disable I2C pin drive-on-zero mode: use tristating and a pull-up to achieve a '1'. </summary>
    ''' <return> True or false. </return>
    ''' <remarks>Remeber to notify UI after all properties are changed.</remarks>
    Public Property DisableDriveOnlyZero As Boolean
        Get
            Return _disableDriveOnlyZero
        End Get
        Set(ByVal value As Boolean)
            If _disableDriveOnlyZero <> value Then
                _disableDriveOnlyZero = value
                NotifyPropertyChanged("DisableDriveOnlyZero")
                UpdateConfigOptions()
                If VerboseLog Then Log(String.Format("Setting DisableDriveOnlyZero to {0}...", value))
                InitChannel(_config)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Rebuilt from NONE on every call, so clearing either flag removes its option. Both flag
    ''' setters call this before InitChannel, so the channel always gets the combined options.
    ''' </summary>
    Private Sub UpdateConfigOptions()
        _config.ConfigOptions = I2C_CONFIG_OPTIONS.NONE
        If DisableThreePhaseClocking Then _config.ConfigOptions = _config.ConfigOptions Or I2C_CONFIG_OPTIONS.DISABLE_3_PHASE_CLOCKING
        If DisableDriveOnlyZero Then _config.ConfigOptions = _config.ConfigOptions Or I2C_CONFIG_OPTIONS.ENABLE_DRIVE_ONLY_ZERO
    End Sub

    Private _address As Integer = 0

    ''' <summary> I2C bus address. </summary>
    ''' <return> I2C bus address. </return>
    ''' <remarks>Remeber to notify UI after all properties are changed.</remarks>
    Public Property Address As Integer
        Get
            Return _address
        End Get
        Set(ByVal value As Integer)
            If _address <> value Then
                ' Only 7-bit addresses (0 to 127) are accepted; anything else leaves the address
                ' unchanged.
                If value >= 0 AndAlso value < 128 Then
                    _address = value
                    NotifyPropertyChanged("Address")
                End If
            End If
        End Set
    End Property

    Private _startBit As Boolean = True

    ''' <summary> Whether device should send the start bit. </summary>
    ''' <return> True or false. </return>
    ''' <remarks>Remeber to notify UI after all properties are changed.</remarks>
    Public Property StartBit As Boolean
        Get
            Return _startBit
        End Get
        Set(ByVal value As Boolean)
            If _startBit <> value Then
                _startBit = value
                NotifyPropertyChanged("StartBit")
                UpdateTransferOptions()
            End If
        End Set
    End Property
    Private _stopBit As Boolean = True

    ''' <summary> Whether device should send the stop bit. </summary>
    ''' <return>True or false. </return>
    ''' <remarks>Remeber to notify UI after all properties are changed.</remarks>
    Public Property StopBit As Boolean
        Get
            Return _stopBit
        End Get
        Set(ByVal value As Boolean)
            If _stopBit <> value Then
                _stopBit = value
                NotifyPropertyChanged("StopBit")
                UpdateTransferOptions()
            End If
        End Set
    End Property

    Private _breakOnNac As Boolean = False

    ''' <summary> If device receives NAC line from its side it will halt the operation immediately. User will be notified about the last written byte.
    ''' </summary>
    ''' <return> True or false. </return>
    ''' <remarks>Remeber to notify UI after all properties are changed.
    ''' Only the FTx232H devices support this option. Please refer to the device's datasheet for 
    ''' further information.</remarks>
    Public Property BreakOnNac As Boolean
        Get
            Return _breakOnNac
        End Get
        Set(ByVal value As Boolean)
            If _breakOnNac <> value Then
                _breakOnNac = value
                NotifyPropertyChanged("BreakOnNac")
                UpdateTransferOptions()
            End If
        End Set
    End Property

    Private _nacLastByte As Boolean = False

    ''' <summary> Device will assert NAC line when sending the last byte.</summary>
    ''' <remarks>Remeber to notify UI after all properties are changed.</remarks>
    Public Property NacLastByte As Boolean
        Get
            Return _nacLastByte
        End Get
        Set(ByVal value As Boolean)
            If _nacLastByte <> value Then
                _nacLastByte = value
                NotifyPropertyChanged("NacLastByte")
                UpdateTransferOptions()
            End If
        End Set
    End Property

    Private _fastByteTransfer As Boolean = True

    ''' <summary> If multiple bytes of data are to be transferred some options of the device may be disabled to transfer the data
    ''' more efficiently. This setting can be changed only if FastBitTransfer is set to false. </summary>
    ''' <remarks>Remeber to notify UI after all properties are changed.</remarks>
    Public Property FastByteTransfer As Boolean
        Get
            Return _fastByteTransfer
        End Get
        Set(ByVal value As Boolean)
            If _fastByteTransfer <> value Then
                _fastByteTransfer = value
                NotifyPropertyChanged("FastByteTransfer")
                If VerboseLog Then Log(String.Format("Setting FastByteTransfer to {0}...", value))
                UpdateTransferOptions()
            End If
        End Set
    End Property

    Private _fastBitTransfer As Boolean = True

    ''' <summary> Write Ack bit, set application data bits or read data bits during acknowledge bit cycle. Very fast option for
    ''' simple applications. Not all options for transfer will be supported.</summary>
    ''' <remarks>Remeber to notify UI after all properties are changed.</remarks>
    Public Property FastBitTransfer As Boolean
        Get
            Return _fastBitTransfer
        End Get
        Set(ByVal value As Boolean)
            If _fastBitTransfer <> value Then
                _fastBitTransfer = value
                NotifyPropertyChanged("FastBitTransfer")
                If VerboseLog Then Log(String.Format("Setting FastBitTransfer to {0}...", value))
                UpdateTransferOptions()
            End If
        End Set
    End Property

    Private _noAddress As Boolean = False

    ''' <remarks>Remeber to notify UI after all properties are changed.</remarks>
    Public Property NoAddress As Boolean
        Get
            Return _noAddress
        End Get
        Set(ByVal value As Boolean)
            If _noAddress <> value Then
                _noAddress = value
                NotifyPropertyChanged("NoAddress")
                UpdateTransferOptions()
            End If
        End Set
    End Property

    Private _status As String

    ''' <summary> Current status of the channel. </summary>
    Public Overrides Property Status As String
        Get
            Return _status
        End Get
        Set(ByVal value As String)
            ' String.Compare accepts Nothing on either side, so going from no status to a first
            ' status still notifies.
            If String.Compare(_status, value) <> 0 Then
                _status = value
                NotifyPropertyChanged("Status")
            End If
        End Set
    End Property

    Private _command As List(Of Byte) = New List(Of Byte)

    ''' <summary> Add additional command to each read command. </summary>
    ''' <remarks>Remeber to notify UI after all propeties changes.</remarks>
    Public Property Command As List(Of Byte)
        Get
            Return _command
        End Get
        Set(ByVal value As List(Of Byte))
            ' Compares references only. Editing the current list in place raises no notification.
            If _command IsNot value Then
                _command = value
                NotifyPropertyChanged("Command")
            End If
        End Set
    End Property

    Private _addCommand As Boolean = False

    ''' <summary> Add command to each write cycle. </summary>
    ''' <remarks>Remeber to notify UI after all propeties changes.</remarks>
    Public Property AddCommand As Boolean
        Get
            Return _addCommand
        End Get
        Set(ByVal value As Boolean)
            If _addCommand <> value Then
                _addCommand = value
                NotifyPropertyChanged("AddCommand")
            End If
        End Set
    End Property

    ''' <summary> Show or hide the I2C scanner tab. </summary>
    ''' <remarks>Remeber to notify UI after all propeties changes.</remarks>
    Public Shared Property ShowI2cScanner As Boolean
        Get
            Return _showI2cScanner
        End Get
        Set(ByVal value As Boolean)
            ' Shared and raises no change notification, so bindings are not told when this
            ' changes.
            _showI2cScanner = value
        End Set
    End Property

#Region " Reading "

    Private _readBufferSize As Integer = I2C_MAX_READ_DATA_BYTES_BUFFER

    ''' <summary> The size how many bytes will be received from the device in one read cycle. Can be from 1 to 2^16. </summary>
    ''' <remarks>Remeber to notify UI after all propeties changes.</remarks>
    Public Property ReadBufferSize As Integer
        Get
            Return _readBufferSize
        End Get
        Set(ByVal value As Integer)
            If _readBufferSize <> value Then
                _readBufferSize = value
                NotifyPropertyChanged("ReadBufferSize")
            End If
        End Set
    End Property

    Private _bytesPerLine As Integer = 16

    ''' <summary> Maximum number of bytes for each line of the saved text log. </summary>
    ''' <remarks>Remeber to notify UI after all propeties changes.</remarks>
    Public Property BytesPerLine As Integer
        Get
            Return _bytesPerLine
        End Get
        Set(ByVal value As Integer)
            If _bytesPerLine <> value Then
                _bytesPerLine = value
                NotifyPropertyChanged("BytesPerLine")
            End If
        End Set
    End Property

    ''' <remarks>Only one backgorund worker for all reading operations in this channel.</remarks>
    Private WithEvents ReadWorker As BackgroundWorker

    Dim _totalBytesRead As Long = 0
    Dim _readStreams As List(Of MemoryStream) = New List(Of MemoryStream)
    Dim _currentStreamIndex As Integer = -1
    Dim _channelLock As Object = New Object

    Private _progress As Double = 0

    ''' <summary>Will be notified every 5 percent.</summary>
    ''' <remarks>Remeber to notify UI after all propeties changes.</remarks>
    Public Property Progress As Double
        Get
            Return _progress
        End Get
        Set(ByVal value As Double)
            If _progress <> value Then
                _progress = value
                ' Notifies only when the remainder modulo 5 is at most 1. For example, 25 and 5.5
                ' notify, while 7 and 33.3 do not.
                If _progress Mod 5 <= 1 Then NotifyPropertyChanged("Progress")
            End If
        End Set
    End Property

    Private _isReading As Boolean = False

    Public Property IsReading As Boolean
        Get
            Return _isReading
        End Get
        Private Set(ByVal value As Boolean)
            If _isReading <> value Then
                _isReading = value
                NotifyPropertyChanged("IsReading")
            End If
        End Set
    End Property

    Private _readCyclesCount As Integer = 1

    ''' <summary>Number of reading cycles. If zero, it is infinite.</summary>
    Public Property ReadCyclesCount As Integer
        Get
            Return _readCyclesCount
        End Get
        Set(ByVal value As Integer)
            If _readCyclesCount <> value Then
                _readCyclesCount = value
                NotifyPropertyChanged("ReadCyclesCount")
            End If
        End Set
    End Property

    ''' <summary> Begin asynchronous read operation. RegisterBytesReceived() will be called on each iteration. </summary>
    ''' <communication>Channel must be opened and output endpoint buffer must not be full. </communication>
    ''' <exception cref="MpsseException">Channel must be opened</exception>
    Public Overrides Sub BeginRead()
        If Not IsReading Then
            ' A second call while reading cancels the running read instead of starting another.
            CheckSavedDirectoryExists()
            ' A new worker is created for every run, and WithEvents moves the handlers to it.
            ReadWorker = New BackgroundWorker With {.WorkerSupportsCancellation = True, .WorkerReportsProgress = True}
            ReadWorker.RunWorkerAsync(ReadCyclesCount)
            Status = "Reading..."
            Log("Reading...")
        Else
            ReadWorker.CancelAsync()
        End If
    End Sub

    Private Sub ReadWorker_DoWork(ByVal sender As Object, e As DoWorkEventArgs) Handles ReadWorker.DoWork
        ' Shares _channelLock with the write paths, so a background read, a background write and
        ' WriteOnce never use the channel at the same time.
        SyncLock _channelLock
            Progress = 0
            IsReading = True
            _totalBytesRead = 0
            Status = "Reading..."

            Dim reads As Integer = CInt(e.Argument)
            Dim count As Integer = 0
            ' With zero cycles, count starts at -1 and is never incremented (only positive reads
            ' increment it). The test count < reads therefore stays true, and reading continues
            ' until cancelled or the channel closes.
            If reads = 0 Then count = -1

            ' The inner loop exits on the same test as this outer loop, so the outer loop only
            ' goes round again after an exception. Each pass starts a new MemoryStream, and the
            ' Finally block reports that stream's index so it can be saved.
            Do
                Try
                    _readStreams.Add(New System.IO.MemoryStream)
                    ' Publishes the index of the new stream. The save worker, started from
                    ' ProgressChanged, receives this same index.
                    Interlocked.Exchange(_currentStreamIndex, _readStreams.Count - 1)
                    Do
                        Dim data As Byte()

                        If AddCommand AndAlso Command.Count > 0 Then
                            Me.Write(Address, Command.ToArray, _writeOptions)
                            data = Read(Address, ReadBufferSize, _readOptions)
                        Else
                            data = Read(Address, ReadBufferSize, _readOptions)
                        End If
                        _readStreams(_currentStreamIndex).Write(data, 0, data.Length)

                        SetReceivedBytes(data)
                        If reads > 0 Then
                            count += 1
                            ' For example, with 4 cycles the reported progress is 25, 50, 75, then
                            ' 100. Infinite reading reports 100 on every cycle.
                            Progress = count * 100.0 / reads
                        Else
                            Progress = 100
                        End If

                        _totalBytesRead += data.Length
                    Loop While IsOpened AndAlso count < reads AndAlso Not ReadWorker.CancellationPending
                Catch ex As Exception
                    Status = ex.Message
                    ReadWorker.ReportProgress(-1, ex)
                Finally
                    ReadWorker.ReportProgress(100, _currentStreamIndex)
                End Try
            Loop While IsOpened AndAlso count < reads AndAlso Not ReadWorker.CancellationPending
        End SyncLock
    End Sub

    Private Sub ReadWorker_ProgressChanged(ByVal sender As Object, e As ProgressChangedEventArgs) Handles ReadWorker.ProgressChanged
        Try
            ' -1 carries an exception and 100 carries a stream index to save. No other values are
            ' sent by the DoWork handler.
            Select Case e.ProgressPercentage
                Case -1
                    Dim ex As Exception = e.UserState
                    Log(ex.Message)

                Case 100
                    If SaveReadToText OrElse SaveReadToBin Then
                        Log("Saving to disk...")
                        Dim index As Integer = e.UserState
                        ' Each save gets its own worker. A field that is replaced does not stop a
                        ' save already running.
                        SaveLogsWorker = New BackgroundWorker
                        SaveLogsWorker.RunWorkerAsync(index)
                    End If

            End Select
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ReadWorker_RunWorkerCompleted(ByVal sender As Object, e As RunWorkerCompletedEventArgs) Handles ReadWorker.RunWorkerCompleted
        IsReading = False
        Status = "Ready."
        Log(String.Format("Total bytes read: {0}.", _totalBytesRead.ToString("N0")))
    End Sub

    Public Overrides Sub ReadOnce()
        Try
            Progress = 0
            IsReading = True
            _totalBytesRead = 0
            Status = "Reading..."

            Dim data() As Byte

            If AddCommand AndAlso Command.Count > 0 Then
                Me.Write(Address, Command.ToArray, _writeOptions)
                data = Read(Address, ReadBufferSize, _readOptions)
            Else
                data = Read(Address, ReadBufferSize, _readOptions)
            End If

            ' Writes into whichever stream _currentStreamIndex points at, so a stream must exist
            ' from an earlier BeginRead or RunScript. Otherwise the write throws and the catch
            ' below reports it.
            _readStreams(_currentStreamIndex).Write(data, 0, data.Length)
            SetReceivedBytes(data)

            _totalBytesRead += data.Length

            If SaveReadToText OrElse SaveReadToBin Then
                Log("Saving to disk...")
                SaveLogsWorker = New BackgroundWorker
                SaveLogsWorker.RunWorkerAsync(_currentStreamIndex)
                ' The save closes that stream, so the next read goes to a new one.
                _readStreams.Add(New System.IO.MemoryStream())
                _currentStreamIndex = _readStreams.Count - 1
            End If

            Status = "Ready."
            Log(String.Format("Total bytes read: {0}.", _totalBytesRead.ToString("N0")))
            ' Pauses for ConfigDelay milliseconds before returning, which spaces the steps of a
            ' script.
            Thread.Sleep(ConfigDelay)
        Catch ex As Exception
            Status = ex.Message
            Log(ex.Message)
        Finally
            IsReading = False
        End Try
    End Sub

#End Region

#Region " Saving logs "

    Private _saveReadToText As Boolean = False
    Private _saveReadToBin As Boolean = False

    ''' <summary> Whether read or write data should be saved to text file. </summary>
    Public Property SaveReadToText As Boolean
        Get
            Return _saveReadToText
        End Get
        Set(ByVal value As Boolean)
            If _saveReadToText <> value Then
                _saveReadToText = value
                NotifyPropertyChanged("SaveReadToText")
            End If
        End Set
    End Property

    Public Property SaveReadToBin As Boolean
        Get
            Return _saveReadToBin
        End Get
        Set(ByVal value As Boolean)
            If _saveReadToBin <> value Then
                _saveReadToBin = value
                NotifyPropertyChanged("SaveReadToBin")
            End If
        End Set
    End Property

    Public ReadOnly Property IsSaving As Boolean
        Get
            If SaveReadToText Or SaveReadToBin Then
                For Each stream As MemoryStream In _readStreams
                    ' A saved stream is closed; only an open one holding data waits for a save.
                    If stream IsNot Nothing AndAlso stream.CanRead AndAlso stream.Length > 0 Then Return True
                Next
            End If
            Return False
        End Get
    End Property

    Private WithEvents SaveLogsWorker As BackgroundWorker

    Private Sub SaveLogsWorker_DoWork(ByVal sender As Object, e As DoWorkEventArgs) Handles SaveLogsWorker.DoWork
        Dim index As Integer = CInt(e.Argument)
        SaveLogs(index)
    End Sub

    Private Sub SaveLogsWorker_RunWorkerCompleted(ByVal sender As Object, e As RunWorkerCompletedEventArgs) Handles SaveLogsWorker.RunWorkerCompleted
        Log("Saving to disk done.")
        If IsReading Then Log("Reading...")
    End Sub

    Private Sub SaveLogs(ByVal index As Integer)
        If SaveReadToText Then SaveLogsToText(index)
        If SaveReadToBin Then SaveLogsToBinary(index)
        ' Closes the stream after both files are written. Text is saved before binary because both
        ' seek the same stream back to the start.
        If _readStreams IsNot Nothing Then _readStreams(index).Close()
        Status = "Ready."
    End Sub

    Private ReadOnly _saveLock As Object = New Object

    Private Sub SaveLogsToText(ByVal index As Integer)
        Try
            ' Serialises save workers, so two saves never interleave in the same log file.
            SyncLock _saveLock
                With _readStreams(index)
                    .Seek(0, SeekOrigin.Begin)
                    ' Append mode keeps adding to the same file across reads.
                    Using file As New FileStream(FileToReadTxt.FullName, FileMode.Append, FileAccess.Write)
                        Using streamWriter As New StreamWriter(file, New System.Text.UTF8Encoding)
                            Dim column As Integer = 0
                            Do While .Position < .Length
                                ' A new line is written before every BytesPerLine bytes, including
                                ' the first. For example, 20 bytes at 16 per line give a blank
                                ' line, then 16 bytes, then 4. BytesPerLine must be positive; with
                                ' 0 the modulo throws and the catch only sets Status.
                                If column Mod BytesPerLine = 0 Then
                                    streamWriter.WriteLine()
                                    column = 0
                                End If
                                ' ReadByte returns an Integer, and the mask keeps it within 0 to
                                ' 255 so CByte cannot overflow.
                                Dim b As Byte = CByte(.ReadByte() And &HFF)
                                streamWriter.Write(b.ToString("X2") & " ")
                                column += 1
                            Loop
                        End Using
                    End Using
                End With
            End SyncLock
        Catch ex As Exception
            Status = ex.Message
        End Try
    End Sub

    Private Sub SaveLogsToBinary(ByVal index As Integer)
        Try
            SyncLock _saveLock
                With _readStreams(index)
                    .Seek(0, SeekOrigin.Begin)
                    Using fileStream As New FileStream(FileToReadBin.FullName, FileMode.Append, FileAccess.Write)
                        Using binaryWriter As New BinaryWriter(fileStream)
                            Do While .Position < .Length
                                Dim b As Byte = CByte(.ReadByte() And &HFF)
                                binaryWriter.Write(b)
                            Loop
                        End Using
                    End Using
                End With
            End SyncLock
        Catch ex As Exception
            Status = ex.Message
        End Try
    End Sub

#End Region

#Region " Writing "

    Private _isWriting As Boolean = False

    Public Property IsWriting As Boolean
        Get
            Return _isWriting
        End Get
        Private Set(ByVal value As Boolean)
            If _isWriting <> value Then
                _isWriting = value
                NotifyPropertyChanged("IsWriting")
            End If
        End Set
    End Property

    Private _addPreamble As Boolean = False

    Public Property AddPreamble As Boolean
        Get
            Return _addPreamble
        End Get
        Set(ByVal value As Boolean)
            If _addPreamble <> value Then
                _addPreamble = value
                NotifyPropertyChanged("AddPreamble")
            End If
        End Set
    End Property

    Private _preamble As List(Of Byte) = New List(Of Byte)(New Byte() {&H7E})

    ''' <summary>This command will be added to each outputed frame.</summary>
    Public Property Preamble As List(Of Byte)
        Get
            Return _preamble
        End Get
        Set(ByVal value As List(Of Byte))
            _preamble = value
            NotifyPropertyChanged("Preamble")
        End Set
    End Property

    Private _writeCyclesCount As Integer = 1

    ''' <summary>How many times the write operation of WriteBufferSize bytes will be performed. If zero, it is infinite.</summary>
    Public Property WriteCyclesCount As Integer
        Get
            Return _writeCyclesCount
        End Get
        Set(ByVal value As Integer)
            If _writeCyclesCount <> value Then
                _writeCyclesCount = value
                NotifyPropertyChanged("WriteCyclesCount")
            End If
        End Set
    End Property

    Private _writeBufferSize As Integer = I2C_MAX_READ_DATA_BYTES_BUFFER

    ''' <summary>Maximum size to write at the time.</summary>
    Public Property WriteBufferSize As Integer
        Get
            Return _writeBufferSize
        End Get
        Set(ByVal value As Integer)
            _writeBufferSize = value
        End Set
    End Property

    ''' <remarks>Only one background worker for all writing operations in this channel.</remarks>
    Private WithEvents WriteWorker As BackgroundWorker

    Public Overrides Sub BeginWrite()
        If Not IsWriting Then
            WriteWorker = New BackgroundWorker With {.WorkerSupportsCancellation = True, .WorkerReportsProgress = True}
            WriteWorker.RunWorkerAsync(WriteCyclesCount)
            Status = "Writing..."
        Else
            WriteWorker.CancelAsync()
        End If
    End Sub

    Private Sub WriteWorker_DoWork(ByVal sender As Object, e As DoWorkEventArgs) Handles WriteWorker.DoWork
        SyncLock _channelLock
            Progress = 0
            IsWriting = True
            Dim totalNumber As Long = 0
            Status = "Writing..."
            Dim writes As Integer = CInt(e.Argument)
            Dim count As Integer = 0
            ' Same infinite-cycle rule as reading: zero writes starts count at -1, and
            ' ReportWriteProgress never increments it.
            If writes = 0 Then count = -1
            Do
                Dim numberWritten As Long = 0
                Try
                    Dim buffer As ByteChunk = WritePreamble(numberWritten)
                    numberWritten += WriteData(buffer)
                    count = ReportWriteProgress(writes, numberWritten, count)
                    totalNumber += numberWritten
                Catch ex As Exception
                    WriteWorker.ReportProgress(-1, ex)
                    ' An error stops the whole background write after the current cycle, not just
                    ' the failed cycle.
                    WriteWorker.CancelAsync()
                End Try
            Loop While count < writes AndAlso Not WriteWorker.CancellationPending AndAlso IsOpened
            e.Result = totalNumber
        End SyncLock
    End Sub

    Private Sub WriteWorker_RunWorkerCompleted(ByVal sender As Object, e As RunWorkerCompletedEventArgs) Handles WriteWorker.RunWorkerCompleted
        IsWriting = False
        Status = "Ready."
        Dim totalNumber As Long = e.Result
        Log(String.Format("Total bytes written: {0}.", totalNumber))
    End Sub

    Private Sub WriteWorker_ProgressChanged(ByVal sender As Object, e As ProgressChangedEventArgs) Handles WriteWorker.ProgressChanged
        Select Case e.ProgressPercentage
            Case -1
                Dim ex As Exception = e.UserState
                Log(ex.Message)
                Exit Sub
        End Select
        ' Every value except -1 carries the "Data written" text from ReportWriteProgress.
        Log(e.UserState.ToString)
    End Sub

    Private Function WriteChunk(ByVal chunk As ByteChunk) As Integer
        ' Empty chunks are never sent to the device, but their zero count is still returned.
        If chunk.Count > 0 Then Write(Address, chunk.ToArray, _writeOptions)
        Return chunk.Count
    End Function

    Private Function WritePreamble(ByRef numberWritten As Long) As ByteChunk
        ' Splits the preamble into WriteBufferSize pieces and writes every piece except the last.
        ' A short last piece is returned so the first file bytes can fill it up. For example, a
        ' 10-byte preamble with WriteBufferSize 4 writes 4 and 4, then returns a 2-byte chunk that
        ' WriteData tops up with 2 file bytes.
        If AddPreamble AndAlso Preamble.Count > 0 Then
            Dim queue As Queue(Of ByteChunk) = New Queue(Of ByteChunk)(GetPreambleChunks())
            Do While queue.Count > 1
                Dim value As ByteChunk = queue.Dequeue()
                WriteChunk(value)
                numberWritten += value.Count
            Loop
            Dim last As ByteChunk = queue.Dequeue()
            If last.Count < WriteBufferSize Then
                Return last
            Else
                WriteChunk(last)
                numberWritten += last.Count
            End If
        End If
        ' Returned when there is no preamble, or when its last piece was full and already written.
        ' WriteData then starts from an empty chunk.
        Return New ByteChunk(WriteBufferSize, New Byte(-1) {})
    End Function

    ''' <summary>
    ''' A byte list that also carries the chunk size it was built for; the Count can be smaller than
    ''' that size.
    ''' </summary>
    Private Class ByteChunk
        Inherits List(Of Byte)
        Private _chunkSize As Integer

        Public Function GetChunkSize() As Integer
            Return _chunkSize
        End Function

        Public Sub New(ByVal chunkSize As Integer, ByVal bytes As IEnumerable(Of Byte))
            _chunkSize = chunkSize
            Me.AddRange(bytes)
        End Sub
    End Class

    Private Function GetPreambleChunks() As IEnumerable(Of ByteChunk)
        Dim buffers As List(Of ByteChunk) = New List(Of ByteChunk)()
        If AddPreamble AndAlso Preamble.Count > 0 Then
            ' WriteBufferSize must be positive. The piece count is the ceiling of Preamble.Count /
            ' WriteBufferSize; for example, 10 / 4 gives 3 pieces.
            For i As Integer = 0 To CInt(Math.Ceiling(Preamble.Count / WriteBufferSize)) - 1
                Dim data As IEnumerable(Of Byte) = Preamble.Skip(WriteBufferSize * i).Take(WriteBufferSize)
                buffers.Add(New ByteChunk(WriteBufferSize, data))
            Next
        End If
        Return buffers
    End Function

    ''' <summary>
    ''' Returns count plus one for finite runs and count unchanged for infinite runs. This keeps the
    ''' -1 start of an infinite run below zero forever. The percentage uses the count before the
    ''' increment; for example, with 4 writes it reports 0, 25, 50, 75.
    ''' </summary>
    Private Function ReportWriteProgress(ByVal writes As Integer, ByVal numberWritten As Long, ByVal count As Integer) As Integer
        Dim percent As Double
        Dim nextCount As Integer = count
        If writes > 0 Then
            nextCount += 1
            percent = count * 100.0 / writes
        Else
            percent = 100
        End If
        ' Progress is only reported through a running WriteWorker. When called from WriteOnce with
        ' no background write running, nothing is reported here.
        If WriteWorker IsNot Nothing AndAlso WriteWorker.IsBusy Then
            WriteWorker.ReportProgress(CInt(percent), String.Format("Data written: {0}", numberWritten))
        End If
        Return nextCount
    End Function

    Private Function WriteData(ByVal chunk As ByteChunk) As Long
        Dim count As Long = 0
        If FileToWrite IsNot Nothing Then
            ' The file is reopened and read from the start on every write cycle, so each cycle
            ' sends the whole file again.
            Using fileStream As New FileStream(FileToWrite.FullName, FileMode.Open)
                Using binaryReader As New BinaryReader(fileStream)
                    ' The first chunk is the leftover preamble plus file bytes, up to
                    ' WriteBufferSize in total. For example, a 2-byte leftover with a size of 4
                    ' takes 2 file bytes.
                    chunk.AddRange(binaryReader.ReadBytes(WriteBufferSize - chunk.Count))
                    count += chunk.Count
                    WriteChunk(chunk)
                    ' Runs at least once even when the file is already exhausted. ReadBytes then
                    ' returns an empty array, and WriteChunk skips empty chunks.
                    Do
                        Dim buffer As ByteChunk = New ByteChunk(WriteBufferSize, binaryReader.ReadBytes(WriteBufferSize))
                        WriteChunk(buffer)
                        count += buffer.Count
                    Loop While fileStream.Position < fileStream.Length AndAlso (WriteWorker Is Nothing OrElse Not WriteWorker.CancellationPending) AndAlso IsOpened
                End Using
            End Using
        Else
            ' Without a file, only the pending preamble remainder is written. If it is empty,
            ' nothing goes to the bus and 0 is counted.
            count = WriteChunk(chunk)
        End If
        Return count
    End Function

    ''' <summary> Writes one time buffer of WriteBufferSize size. </summary>
    ''' <communication>Channel must be opened and output endpoint buffer must not be full.</communication>
    Public Overrides Sub WriteOnce()
        ' Holds the channel lock for the whole operation, so it waits for any running background
        ' read or write to finish.
        SyncLock _channelLock
            IsWriting = True
            Progress = 0
            Status = "Writing..."

            Dim length As Long = 0

            Try
                Dim buffer As ByteChunk = WritePreamble(length)
                length += WriteData(buffer)
                ReportWriteProgress(1, length, 0)
            Catch ex As Exception
                Log(ex.Message)
            Finally
                IsWriting = False
                Progress = 100
            End Try

            ' After a failure, which the catch logs, the total shows what was counted before the
            ' error.
            Status = "Ready."
            Log(String.Format("Total bytes written: {0}.", length))
            Thread.Sleep(ConfigDelay)
        End SyncLock
    End Sub

#End Region

    Private _foundI2cAddresses As ObservableCollection(Of String) = New ObservableCollection(Of String)

    ''' <summary> Addresses of the devices found by the last bus scan. </summary>
    Public Property FoundI2cAddresses As ObservableCollection(Of String)
        Get
            Return _foundI2cAddresses
        End Get
        Set(ByVal value As ObservableCollection(Of String))
            _foundI2cAddresses = value
        End Set
    End Property

    Private _scanRunning As Boolean = False

    ''' <summary> True if scan is running. </summary>
    Public Property ScanRunning As Boolean
        Get
            Return _scanRunning
        End Get
        Set(ByVal value As Boolean)
            If _scanRunning <> value Then
                _scanRunning = value
                NotifyPropertyChanged("ScanRunning")
            End If
        End Set
    End Property

    Private WithEvents ScanWorker As BackgroundWorker

    ''' <summary> Scan I2C bus and look for available addresses. </summary>
    Public Sub ScanI2cBus()
        ' Clears the list and sets ScanRunning even when a scan is already running. In that case
        ' no new scan starts, and the running one keeps adding to the cleared list.
        FoundI2cAddresses.Clear()
        ScanRunning = True
        ' One scan worker is created per channel and reused for later scans.
        If ScanWorker Is Nothing Then ScanWorker = New BackgroundWorker With {.WorkerReportsProgress = True}
        If Not ScanWorker.IsBusy Then ScanWorker.RunWorkerAsync()
    End Sub

    Private Sub ScanWorker_DoWork(ByVal sender As Object, e As DoWorkEventArgs) Handles ScanWorker.DoWork
        ' Probes every 7-bit address, 0 to 127. An address counts as found when a one-byte read
        ' succeeds. If the read throws MpsseException (no device acknowledged), a one-byte write
        ' is tried instead. Any other exception from the read ends the scan, and any other
        ' exception from the write is rethrown out of DoWork.
        For addr As Integer = 0 To 127
            Try
                Me.Read(addr, 1, I2C_TRANSFER_OPTIONS.START_BIT Or I2C_TRANSFER_OPTIONS.STOP_BIT)
                ScanWorker.ReportProgress(addr)
            Catch ex As MpsseException
                Try
                    Me.Write(addr, New Byte(0) {}, I2C_TRANSFER_OPTIONS.START_BIT Or I2C_TRANSFER_OPTIONS.STOP_BIT)
                    ScanWorker.ReportProgress(addr)
                Catch ex2 As MpsseException
                Catch ex2 As Exception
                    Throw
                End Try
            Catch ex As Exception
                Exit For
            End Try
        Next
    End Sub

    Private Sub ScanWorker_ProgressChanged(ByVal sender As Object, e As ProgressChangedEventArgs) Handles ScanWorker.ProgressChanged
        ' The address arrives as the progress percentage, so it is always 0 to 127. It is stored
        ' in decimal and logged in hex; for example, 80 is stored as "80" and logged as 0x50.
        FoundI2cAddresses.Add(e.ProgressPercentage.ToString)
        If VerboseLog Then Log(String.Format("Found I2C device with address 0x{0:X2}.", e.ProgressPercentage))
    End Sub

    Private Sub ScanWorker_RunWorkerCompleted(ByVal sender As Object, e As RunWorkerCompletedEventArgs) Handles ScanWorker.RunWorkerCompleted
        ScanRunning = False
        Log(String.Format("Done scanning bus, found {0} devices.", FoundI2cAddresses.Count))
    End Sub

    ''' <summary> Open and initialize channel in I2C mode using configuration 
    ''' provided by the object properties. </summary>
    ''' <exception cref="MpsseException">Type: <see cref="MpsseException"/></exception>
    Public Sub OpenChannel()
        Try
            ' Failures are logged and not rethrown, so callers cannot tell from an exception that
            ' opening failed.
            MyBase.OpenChannel()
            Log(String.Format("Opening channel #{0} in I2C mode xmpp...", NameReadable))
            NotifyPropertyChanged("IsOpened")
            ' Applies the current configuration once the channel is open.
            InitChannel(_config)
        Catch ex As Exception
            Log("Exception registered:" & ex.Message)
        End Try
    End Sub

    ''' <summary> Close the channel. </summary>
    Public Sub CloseChannel()
        Try
            MyBase.CloseChannel()
            NotifyPropertyChanged("IsOpened")
            Log("Channel has been closed.")
        Catch ex As Exception
            Log("Exception registered:" & ex.Message)
        End Try
    End Sub

    Private _fileToWrite As System.IO.FileInfo

    ''' <summary> File that will be writen to device in write cycle. </summary>
    Public Property FileToWrite As System.IO.FileInfo
        Get
            Return _fileToWrite
        End Get
        Set(ByVal value As System.IO.FileInfo)
            _fileToWrite = value
            NotifyPropertyChanged("FileToWrite")
        End Set
    End Property

    ''' <summary> Remove selected file. </summary>
    Public Sub ClearSelectedFile()
        If FileToWrite IsNot Nothing Then
            FileToWrite = Nothing
            Log("File selection has been removed.")
        End If
    End Sub

    ''' <summary> Save current configuration. </summary>
    Public Overrides Sub SaveConfiguration(title As String)
        AppSettings.ScriptRepository.AddI2cScript(title, New MpsseI2cNotify() {Me})
        Log(String.Format("Channel configuration has been saved to the {0} script.", title))
        Status = "Ready."
    End Sub

    ''' <summary> Load configuration settings. </summary>
    Public Overrides Sub LoadConfiguration(ByVal title As String, ByVal index As Integer)
        ' Throws if the title is unknown or index is out of range; the Nothing check only covers a
        ' stored entry that is not an MpsseI2cNotify.
        Dim config As MpsseI2cNotify = CType(AppSettings.ScriptRepository.FindScript(title, MpsseBase.DeviceWorkingMode.I2c).Configs(index), MpsseI2cNotify)
        If config IsNot Nothing Then
            ' Each setter may reinitialise the channel or rebuild the options. Because
            ' UpdateTransferOptions recomputes everything from all flags, the final transfer
            ' options do not depend on this order.
            With config
                Speed = .Speed
                Latency = .Latency
                DisableThreePhaseClocking = .DisableThreePhaseClocking
                DisableDriveOnlyZero = .DisableDriveOnlyZero
                StartBit = .StartBit
                StopBit = .StopBit
                BreakOnNac = .BreakOnNac
                NacLastByte = .NacLastByte
                FastBitTransfer = .FastBitTransfer
                FastByteTransfer = .FastByteTransfer
                NoAddress = .NoAddress
                Address = .Address
                AddCommand = .AddCommand
                AddPreamble = .AddPreamble
                Preamble = .Preamble
                Command = .Command
                WriteCyclesCount = .WriteCyclesCount
                ReadCyclesCount = .ReadCyclesCount
                ReadBufferSize = .ReadBufferSize
                SaveReadToBin = .SaveReadToBin
                SaveReadToText = .SaveReadToText
                BytesPerLine = .BytesPerLine
                FileToWrite = .FileToWrite
                ConfigAction = .ConfigAction
                ConfigDelay = .ConfigDelay
                ConfigComment = .ConfigComment
            End With
            ' ConfigComment must not be Nothing here.
            If ConfigComment.Length > 0 Then
                Log(String.Format("#{0} configuration ({1}) has been loaded [{2}].", index, title, ConfigComment))
            Else
                Log(String.Format("#{0} configuration ({1}) has been loaded.", index, title))
            End If
            ' Initialises with the loaded object's own configuration rather than this channel's
            ' _config.
            InitChannel(config._config)
            Status = String.Format("#{0} configuration ({1}) has been loaded.", index, title)
        End If
    End Sub

    Private Shared _scripts As List(Of FtScript)

    ''' <summary> List of available scripts. </summary>
    Public Shared Property Scripts As List(Of FtScript)
        Get
            Return _scripts
        End Get
        Set(value As List(Of FtScript))
            _scripts = value
        End Set
    End Property

    Friend Overrides Sub CreateNewScript(ByVal title As String)
        If Not String.IsNullOrEmpty(title) Then
            AppSettings.ScriptRepository.AddScript(title, MpsseBase.DeviceWorkingMode.I2c)
            Status = String.Format("New script ({0}) has been added.", title)
            Log(Status)
        End If
    End Sub

    Friend Overrides Sub DeleteScript(ByVal title As String)
        If Not String.IsNullOrEmpty(title) Then
            AppSettings.ScriptRepository.RemoveScript(title, MpsseBase.DeviceWorkingMode.I2c)
            Status = String.Format("Script ({0}) has been deleted.", title)
            Log(Status)
        End If
    End Sub

    Friend Overrides Sub AddCurrentConfigurationToScript()
        If CurrentScript IsNot Nothing Then
            Dim configwin As New ScriptParamsWindow
            configwin.ShowDialog()

            If configwin.DialogResult Then
                ConfigAction = configwin.ConfigAction
                ConfigDelay = configwin.ConfigDelay
                ConfigComment = configwin.ConfigComment.Trim

                ' Adds this channel's current settings, with the dialog's action, delay and
                ' trimmed comment, to the current script.
                Dim repository As AppSettings.ScriptRepository = New AppSettings.ScriptRepository
                repository.AddI2cToScript(CurrentScript.Title, Me)
                Status = String.Format("Current configuration has been added to the ({0}) script.", CurrentScript.Title)
                Log(Status)
            End If
        End If
    End Sub

    Public Overrides Sub RunScript()
        If CurrentScript IsNot Nothing Then
            Log(String.Format("Running {0} script...", CurrentScript.Title))

            'Create one memorystream for the script (channel); a read that saves starts the next.
            _readStreams.Add(New System.IO.MemoryStream())
            ' The configurations write into this stream, in list order, until a save takes it.
            _currentStreamIndex = _readStreams.Count - 1
            For i As Integer = 0 To CurrentScript.Configs.Count - 1
                RunScriptConfiguration(i)
            Next
        End If
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

End Class

End Namespace
