' Drives an SPI channel through its base class with three background workers. Reads collect
' received bytes into in-memory packets that are later appended to text or binary files. Writes
' send an optional preamble followed by a file in fixed-size packets. A generator repeats a pulse
' pattern at a clock derived from a target frequency. Every channel setting edits the shared
' s_Config and pushes it with InitChannel, and bit order is applied in software to commands,
' written packets, received bytes and saved files. Read and write passes take ChannelLock; each
' read pass adds a MemoryStream to Contents and queues its index, and DoQueue saves the queued
' packets one at a time.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Threading

Namespace Ftdi
''' <summary>
''' Extended SPI interface module with background reading, writing and generator workers.
''' </summary>
''' <seealso cref="MpsseSpi" />
''' <seealso cref="System.ComponentModel.INotifyPropertyChanged" />
Public Class MpsseSpiNotify
    Inherits MpsseSpi
    Implements INotifyPropertyChanged

#Region "Scripts cache worker"

    ''' <summary>
    ''' Per-instance repository, kept for its ScriptChanged event (subscribed in the constructor)
    ''' and for AddSpiToScript; the other repository calls in this class use shared members.
    ''' </summary>
    Private scriptsCacheMonitor As New AppSettings.ScriptRepository
    Private _logAutoScroll As Boolean = True

    Public Property LogAutoScroll As Boolean
        Get
            Return _logAutoScroll
        End Get
        Set(value As Boolean)
            ' Setting the same value again raises no change notification.
            If _logAutoScroll = value Then Exit Property
            _logAutoScroll = value
            NotifyPropertyChanged("LogAutoScroll")
        End Set
    End Property

#End Region

#Region "Type Lists"

    ''' <summary>
    ''' Filled once by the shared constructor with 0 through 255, the same range the Latency setter
    ''' accepts.
    ''' </summary>
    Public Shared ReadOnly Property LatencyValues As Integer()

    Public Shared ReadOnly Property DataBusNames As String()
        Get
            Return New String() {"", "", "", "", ""}
        End Get
    End Property

    Public Shared ReadOnly Property Modes As String()
        Get
            Return New String() {"", "", "", ""}
        End Get
    End Property

    ''' <summary>
    ''' Runs once before the type is first used. It fills LatencyValues and copies the current SPI
    ''' scripts from the repository into a new list for Scripts, so later repository changes do not
    ''' reach that list by themselves.
    ''' </summary>
    Shared Sub New()
        _LatencyValues = New Integer(255) {}
        For i = 0 To 255
            _LatencyValues(i) = i
        Next
        _Scripts = New List(Of FtScript)(AppSettings.ScriptRepository.GetScripts(MpsseBase.DeviceWorkingMode.Spi, False))
    End Sub

#End Region

#Region "SPI fields"

    ''' <summary>
    ''' Settings for normal SPI transfers: clock and latency, pin states packed in Pin, and mode,
    ''' chip-select and data-bus bits packed in ConfigOptions. The properties below edit it in place
    ''' and push the whole config with InitChannel after every accepted change.
    ''' </summary>
    Private s_Config As SpiConfig

    ''' <summary>
    ''' Fills s_Config with a 1 MHz clock, latency 2, every Pin bit set, and active-low chip select
    ''' combined with the mode bits read back from the new config. Nothing is sent to the device
    ''' here; this class's OpenChannel pushes s_Config once the channel is open.
    ''' </summary>
    Public Sub New(index As Integer, Optional openNow As Boolean = False)
        MyBase.New(index, openNow)
        s_Config = New SpiConfig
        s_Config.ClockRate = 1000000
        s_Config.LatencyTimer = 2
        s_Config.Pin = &HFFFFFFFF&
        s_Config.ConfigOptions = SPI_CONFIG_OPTION.CS_ACTIVELOW Or CType(Me.SpiMode, SPI_CONFIG_OPTION)
        ' Hooks the per-instance repository so that a changed script reloads CurrentScript.
        AddHandler scriptsCacheMonitor.ScriptChanged, AddressOf ScriptsCacheMonitor_ScriptChanged
    End Sub

#Region "SPI Properties"

    Public Property ClockFrequency As Integer
        Get
            Return s_Config.ClockRate
        End Get
        Set(value As Integer)
            If s_Config.ClockRate = value Then Return
            ' Values of zero or less, or above MAX_SPI_FREQUENCY, are dropped without an error;
            ' the old rate stays and nothing is announced.
            If value <= 0 OrElse MAX_SPI_FREQUENCY < value Then Exit Property
            s_Config.ClockRate = value
            NotifyPropertyChanged("ClockFrequency")
            ' RealFrequency is computed from ClockFrequency, so bound views are told to fetch it
            ' again too.
            NotifyPropertyChanged("RealFrequency")
            If VerboseLog Then
                Log($"SPI Clock Frequency set to: {value}")
            End If
            ' Every accepted change reprograms the channel with the whole config, which also
            ' clears the generator flag.
            InitChannel(s_Config)
        End Set
    End Property

    ''' <summary>
    ''' Holds no state of its own; it asks the base class what rate it gives for the requested
    ''' ClockFrequency.
    ''' </summary>
    Public ReadOnly Property RealFrequency As Integer
        Get
            Return GetRealClockFrequency(ClockFrequency)
        End Get
    End Property

    Public Property Latency As Integer
        Get
            Return s_Config.LatencyTimer
        End Get
        Set(value As Integer)
            If s_Config.LatencyTimer = value Then Return
            ' Only 0 to 255 is accepted, matching LatencyValues, and the value is stored as a
            ' byte; anything else is ignored silently.
            If value < 0 OrElse 255 < value Then Exit Property
            s_Config.LatencyTimer = CByte(value)
            NotifyPropertyChanged("Latency")
            If VerboseLog Then
                Log($"Latency set to: {value}")
            End If
            InitChannel(s_Config)
        End Set
    End Property

    Public Property CsActiveLow As Boolean
        Get
            ' True when the CS_ACTIVELOW flag is set in ConfigOptions.
            Return (s_Config.ConfigOptions And SPI_CONFIG_OPTION.CS_ACTIVELOW) = SPI_CONFIG_OPTION.CS_ACTIVELOW
        End Get
        Set(value As Boolean)
            If ((s_Config.ConfigOptions And SPI_CONFIG_OPTION.CS_ACTIVELOW) = SPI_CONFIG_OPTION.CS_ACTIVELOW) = value Then Exit Property
            Dim v = Convert.ToByte(value)
            ' Clears bit 5 of ConfigOptions, then ORs in the converted value shifted by 5: True
            ' converts to 1 and gives &H20, while False leaves the bit clear.
            s_Config.ConfigOptions = (s_Config.ConfigOptions And &HFFFFFFDF&) Or (v << 5)
            NotifyPropertyChanged("CsActiveLow")
            If VerboseLog Then
                Log($"Cs Active Low set to: {value}")
            End If
            InitChannel(s_Config)
        End Set
    End Property

    Public Property InitPinStates As Integer
        Get
            ' Reads byte 1 of the 32-bit Pin word, bits 8 to 15.
            Return CInt((s_Config.Pin >> 8) And &HFF)
        End Get
        Set(value As Integer)
            If CInt((s_Config.Pin >> 8) And &HFF) = value Then Exit Property
            ' Example: with Pin at &HFFFFFFFF and a value of &H12, the mask keeps &HFFFF00FF and
            ' the shift adds &H1200. That gives &HFFFF12FF, which the getter reads back as &H12.
            s_Config.Pin = CUInt((s_Config.Pin And &HFFFF00FFUI) Or (value << 8))
            NotifyPropertyChanged("InitPinStates")
            If VerboseLog Then
                Log($"Initial Direction/Values set to: {value}")
            End If
            InitChannel(s_Config)
        End Set
    End Property

    Public Property ClosedPinStates As Integer
        Get
            ' Reads the top byte of Pin, bits 24 to 31.
            Return CInt((s_Config.Pin >> 24) And &HFF)
        End Get
        Set(value As Integer)
            If CInt((s_Config.Pin >> 24) And &HFF) = value Then Exit Property
            ' Keeps the low three bytes and places value in the top byte. Example: a value of &H0F
            ' on &HFFFFFFFF gives &H0FFFFFFF.
            s_Config.Pin = (s_Config.Pin And &HFFFFFFUI) Or (CUInt(value) << 24)
            NotifyPropertyChanged("ClosedPinStates")
            If VerboseLog Then
                Log($"Closed Direction/Values set to: {value}")
            End If
            InitChannel(s_Config)
        End Set
    End Property

    Public Property xDBUS As Integer
        Get
            ' Three-bit field held in bits 2 to 4 of ConfigOptions.
            Return CInt(s_Config.ConfigOptions >> 2) And &H7
        End Get
        Set(value As Integer)
            If (CInt(s_Config.ConfigOptions >> 2) And &H7) = value Then Exit Property
            ' &HFFFFFFE3 clears bits 2 to 4 before the new value is shifted in. Example: a value
            ' of 3 becomes &H0C.
            s_Config.ConfigOptions = (s_Config.ConfigOptions And &HFFFFFFE3&) Or (value << 2)
            NotifyPropertyChanged("xDBUS")
            If VerboseLog Then
                Log($"CS active low pin set to xDBUS{value}")
            End If
            InitChannel(s_Config)
        End Set
    End Property

    Public Property SpiMode As Integer
        Get
            ' Clock polarity and phase mode, held in the two lowest bits of ConfigOptions.
            Return CType(s_Config.ConfigOptions, Integer) And &H3
        End Get
        Set(value As Integer)
            ' Only 0 to 3 is accepted; other values and an unchanged mode return without a
            ' notification or reprogramming.
            If value < 0 OrElse 4 <= value OrElse (CType(s_Config.ConfigOptions, Integer) And &H3) = value Then Exit Property
            ' &HFFFFFFFC clears bits 0 and 1 so the new mode replaces the old one rather than
            ' being ORed with it.
            s_Config.ConfigOptions = (s_Config.ConfigOptions And &HFFFFFFFC&) Or value
            NotifyPropertyChanged("SpiMode")
            If VerboseLog Then
                Log($"CPOL and CPHA set to mode {value}")
            End If
            InitChannel(s_Config)
        End Set
    End Property

#End Region

#End Region

    Private _msbFirst As Boolean = True

    ''' <summary>
    ''' Bit order applied in software. When False, GetReversedBytes and GetReversedByte flip each
    ''' byte of commands, written packets, ReceivedBytes and saved files. Changing it never
    ''' reprograms the channel.
    ''' </summary>
    Public Property MsbFirst As Boolean
        Get
            Return _msbFirst
        End Get
        Set(ByVal value As Boolean)
            If _msbFirst <> value Then
                _msbFirst = value
                NotifyPropertyChanged("MsbFirst")
                If VerboseLog Then
                    Log($"Most significant bit selected: {value}")
                End If
            End If
        End Set
    End Property

    Private _bytesPerLine As Integer = 16

    ''' <summary>
    ''' Number of bytes written on each line of the text file by SaveRecycledText.
    ''' </summary>
    Public Property BytesPerLine As Integer
        Get
            Return _bytesPerLine
        End Get
        Set(ByVal value As Integer)
            If _bytesPerLine <> value Then
                _bytesPerLine = value
                If VerboseLog Then
                    Log($"Bytes per line: {value}")
                End If
                NotifyPropertyChanged("BytesPerLine")
            End If
        End Set
    End Property

    Private _saveReadToTxt As Boolean = False

    ''' <summary>
    ''' Checked when a queued packet is saved. With both save flags False the packet stream is still
    ''' released, but no file is written.
    ''' </summary>
    Public Property SaveReadToText As Boolean
        Get
            Return _saveReadToTxt
        End Get
        Set(ByVal value As Boolean)
            If _saveReadToTxt <> value Then
                _saveReadToTxt = value
                NotifyPropertyChanged("SaveReadToText")
            End If
        End Set
    End Property

    Private _saveReadToBin As Boolean = False

    ''' <summary>
    ''' When True, each saved packet is appended byte for byte to FileToReadBin, reversed when LSB
    ''' first.
    ''' </summary>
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

    Private _progress As Double = 0.0R

    ''' <summary>
    ''' Percent from 0 to 100 of the running read or write pass.
    ''' </summary>
    Public Property Progress As Double
        Get
            Return _progress
        End Get
        Set(ByVal value As Double)
            ' Values within 1.0 of the stored one are ignored entirely; of the accepted values,
            ' only those less than 1.0 above a multiple of 5 notify. Example: from 0, setting 10.4
            ' stores and notifies, since 10.4 Mod 5 is 0.4. A later 13 is stored but stays silent,
            ' since 13 Mod 5 is 3.
            If Math.Abs(_progress - value) > 1.0R Then
                _progress = value
                If _progress Mod 5.0R <= 1.0R Then NotifyPropertyChanged("Progress")
            End If
        End Set
    End Property

    Private _isReading As Boolean = False

    ''' <summary>
    ''' Set by the read paths while they run. BeginRead uses it to choose between starting a pass
    ''' and cancelling the running one.
    ''' </summary>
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

    ''' <summary>
    ''' Cycles per read pass, handed to the worker when it starts; 0 means read until cancelled, an
    ''' error occurs or the channel closes.
    ''' </summary>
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

    ''' <summary>
    ''' Bytes sent before each read when AddCommand is set; they pass through GetReversedBytes like
    ''' any other outgoing data.
    ''' </summary>
    Private _command As New List(Of Byte) From {&H99, &HF5, 0, 0, 0, 0, &H78}

    Public Property Command As List(Of Byte)
        Get
            Return _command
        End Get
        Set(ByVal value As List(Of Byte))
            ' The comparison is by reference, so editing the list in place raises no notification.
            If _command IsNot value Then
                _command = value
                NotifyPropertyChanged("Command")
            End If
        End Set
    End Property

    Private Function GetReversedBytes(bytes As IEnumerable(Of Byte)) As Byte()
        ' With MsbFirst set, the bytes are only copied into a new array. Otherwise each byte is
        ' bit-reversed by GetReversedByte, and an empty input gives an empty array.
        If MsbFirst Then Return bytes.ToArray
        Dim arr(bytes.Count - 1) As Byte
        For i = 0 To bytes.Count - 1
            arr(i) = GetReversedByte(bytes(i))
        Next
        Return arr
    End Function

    Private _addCommand As Boolean = False

    ''' <summary>
    ''' When True and Command is not empty, each read becomes one ReadWrite exchange that sends
    ''' Command first.
    ''' </summary>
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

    Private _receiveBufferSize As Integer = &H10000

    ''' <summary>
    ''' Number of bytes requested from the channel in each read transfer.
    ''' </summary>
    Public Property ReadBufferSize As Integer
        Get
            Return _receiveBufferSize
        End Get
        Set(ByVal value As Integer)
            If _receiveBufferSize <> value Then
                _receiveBufferSize = value
                NotifyPropertyChanged("ReadBufferSize")
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property ReceivedBytes As Byte()
        Get
            ' The reversal is applied each time this getter runs, on whatever the base class
            ' holds.
            Return GetReversedBytes(MyBase.ReceivedBytes)
        End Get
    End Property

#Region "Reading of data methods and events"

    ''' <summary>
    ''' Replaced by a new worker on every BeginRead; WithEvents binds the handlers below to
    ''' whichever worker is current.
    ''' </summary>
    Private WithEvents ReadWorker As BackgroundWorker

    ''' <summary>
    ''' Starts the reading cycles.
    ''' </summary>
    Public Overrides Sub BeginRead()
        ' Acts as a toggle: a call while a pass runs only requests cancellation, which the read
        ' loop checks after each transfer.
        If Not IsReading Then
            CheckSavedDirectoryExists()
            ReadWorker = New BackgroundWorker
            ReadWorker.WorkerSupportsCancellation = True
            ReadWorker.WorkerReportsProgress = True
            ' ReadCyclesCount is passed by value, so changing it later does not affect this pass.
            ReadWorker.RunWorkerAsync(ReadCyclesCount)
            Status = intRead
            Log(intRead)
        Else
            ReadWorker.CancelAsync()
        End If
    End Sub

    ''' <summary>
    ''' Held by both read and write passes and by ReadOnce and WriteOnce, so their transfers never
    ''' interleave on the channel; a pass started during another waits for it to finish.
    ''' </summary>
    Private ChannelLock As New Object
    ''' <summary>
    ''' One MemoryStream per read packet. Saved packets are set to Nothing rather than removed, so
    ''' the indexes queued in ReadQueue keep pointing at the right stream.
    ''' </summary>
    Private Contents As New List(Of MemoryStream)
    ''' <summary>
    ''' Idle workers that only carry a packet index in their Site name; DoQueue attaches the save
    ''' handlers and runs them one by one.
    ''' </summary>
    Private ReadQueue As New Queue(Of BackgroundWorker)
    ''' <summary>
    ''' Serializes the text and binary saves, which can run on more than one save worker at once and
    ''' seek the same streams.
    ''' </summary>
    Private ReadOnly contentsLock As New Object

    Private Sub ReadWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles ReadWorker.DoWork
        SyncLock ChannelLock
            IsReading = True
            Status = intRead
            Progress = 0.0R
            Dim count As Long = 0
            Dim maxCycles As Integer = CInt(e.Argument)
            Dim i As Integer = 0
            ' With 0 cycles, i starts at -1 and is never incremented, so i < maxCycles stays true.
            ' Only cancellation, an error or a closed channel then ends the pass.
            If maxCycles = 0 Then i = -1
            Do
                Try
                    ' Each outer iteration starts a fresh packet, and the inner loop normally puts
                    ' every cycle into it; 3 cycles give one stream holding 3 transfers. The outer
                    ' loop repeats only when an exception leaves i below maxCycles without
                    ' cancelling, as running out of memory does.
                    Contents.Add(New MemoryStream)
                    Do
                        Dim data As Byte()
                        ' Sends Command and reads ReadBufferSize bytes in one exchange; otherwise
                        ' a plain read framed by chip select is done.
                        If AddCommand AndAlso Command.Count > 0 Then
                            data = ReadWrite(GetReversedBytes(Command), ReadBufferSize)
                        Else
                            data = Read(ReadBufferSize, SPI_TRANSFER_OPTIONS.CHIPSELECT_ENABLE Or SPI_TRANSFER_OPTIONS.CHIPSELECT_DISABLE)
                        End If
                        Contents(Contents.Count - 1).Write(data, 0, data.Length)
                        ' Raw bytes go both to the packet and to the base class; the reversal for
                        ' LSB first happens later, when they are read out or saved.
                        SetReceivedBytes(data)
                        If maxCycles > 0 Then
                            i += 1
                            ' Example: 4 cycles report 25, 50, 75 and 100. With 0 cycles, progress
                            ' goes straight to 100.
                            Progress = i * 100.0R / maxCycles
                        Else
                            Progress = 100.0R
                        End If
                        count += data.Length
                    Loop While i < maxCycles AndAlso Not ReadWorker.CancellationPending AndAlso IsOpened
                Catch ex As OutOfMemoryException
                    ' Running out of memory does not cancel the pass: the current packet is queued
                    ' below and the outer loop continues with a new stream.
                    Status = $"Out of memory with {Contents.Count} packets."
                Catch ex As Exception
                    Status = ex.Message
                    ' Any other error cancels the pass, so the outer loop ends after this packet
                    ' is queued.
                    ReadWorker.CancelAsync()
                Finally
                    ' Here, we will place a queue to handle the data storages
                    Dim site As New WorkerSite With {.Name = (Contents.Count - 1).ToString}
                    ReadQueue.Enqueue(New BackgroundWorker With {.Site = site})
                    ' ReportProgress raises ProgressChanged on the context the worker was started
                    ' from, and that handler calls DoQueue to start saving this packet while
                    ' reading goes on.
                    ReadWorker.ReportProgress(0)
                End Try
            Loop While i < maxCycles AndAlso Not ReadWorker.CancellationPending AndAlso IsOpened
            ' Total bytes read across all packets; RunWorkerCompleted logs it.
            e.Result = count
        End SyncLock
    End Sub

    ''' <summary>
    ''' Reads byte from the channel once.
    ''' </summary>
    Public Overrides Sub ReadOnce()
        ' Does one transfer and appends it to the stream added to Contents most recently. It adds
        ' no stream of its own and queues no save.
        SyncLock ChannelLock
            Try
                Progress = 0.0R
                IsReading = True
                Dim count As Long = 0
                Status = intRead
                Dim data As Byte()
                If AddCommand AndAlso Command.Count > 0 Then
                    data = ReadWrite(GetReversedBytes(Command), ReadBufferSize)
                Else
                    data = Read(ReadBufferSize, SPI_TRANSFER_OPTIONS.CHIPSELECT_ENABLE Or SPI_TRANSFER_OPTIONS.CHIPSELECT_DISABLE)
                End If
                Contents(Contents.Count - 1).Write(data, 0, data.Length)
                SetReceivedBytes(data)
                count += data.Length
                Status = $"{count} bytes were read."
                Log($"{count.ToString(DigitFormat)} bytes were read.")
                Progress = 100.0R
                ' Waits ConfigDelay milliseconds while still holding ChannelLock, so the next
                ' transfer starts that much later.
                Thread.Sleep(ConfigDelay)
            Catch ex As Exception
                Status = ex.Message
                Log(ex.Message)
            Finally
                ' Cleared even after an error; the Finally runs inside the lock.
                IsReading = False
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Each report from the read loop starts saving one queued packet.
    ''' </summary>
    Private Sub ReadWorker_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles ReadWorker.ProgressChanged
        DoQueue()
    End Sub

    ''' <summary>
    ''' Runs after the worker ends, including after cancellation; e.Result holds the byte total set
    ''' by DoWork.
    ''' </summary>
    Private Sub ReadWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles ReadWorker.RunWorkerCompleted
        IsReading = False
        Status = intReaded
        Dim count As Long = CLng(e.Result)
        Log($"{count.ToString(DigitFormat)} bytes were read.")
    End Sub

#End Region

#Region "Data saving to file"

    ''' <summary>
    ''' Gets whether read packets are still waiting to be saved.
    ''' </summary>
    Public ReadOnly Property IsSaving As Boolean
        Get
            ' True while saving is on and any stream in Contents is still held. It turns False
            ' once every stream has been released, and is always False with both save flags off.
            If SaveReadToText Or SaveReadToBin Then
                For Each mss In Contents
                    If mss Is Nothing Then Continue For
                    Return True
                Next
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Saves the data to file.
    ''' </summary>
    Private Sub DoQueue()
        ' Here, we will place a queue to handle the data storages
        ' The aim is to prevent overloading the system!
        If ReadQueue.Count > 0 Then
            ' Handles one packet per call. The chain continues from SaveFileCompleted and from the
            ' read loop's progress reports.
            Dim worker = ReadQueue.Dequeue
            ' The packet index travels as the Site name that was set when the worker was queued.
            Dim i As Integer = CInt(worker.Site.Name)
            AddHandler worker.DoWork, AddressOf SaveFile
            AddHandler worker.RunWorkerCompleted, AddressOf SaveFileCompleted
            worker.RunWorkerAsync(i)
            If SaveReadToText OrElse SaveReadToBin Then Log($"Saving read data from packet {i}...")
        End If
    End Sub

    ''' <summary>
    ''' Runs on the queued worker. The text count is kept unless the binary count is larger, so the
    ''' result holds the most bytes either save wrote.
    ''' </summary>
    Private Sub SaveFile(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Dim i As Integer = CInt(e.Argument)
        Dim count As Long = 0
        If SaveReadToText Then count = SaveRecycledText(i)
        If SaveReadToBin Then count = Math.Max(count, SaveRecycledBin(i))
        ' Length is read before DisposeReadCycle runs, since a disposed MemoryStream no longer
        ' reports it.
        e.Result = New SaveResult With {.Index = i, .StreamLength = Contents(i).Length, .TextBytes = count}
        ' The stream is released even when neither save flag is set, so every queued packet is
        ' freed once its turn comes.
        DisposeReadCycle(i)
    End Sub

    ''' <summary>
    ''' Compares the bytes written with the packet length to log a full or partial save. It then
    ''' detaches both handlers from this worker and starts the next queued packet.
    ''' </summary>
    Private Sub SaveFileCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If SaveReadToText OrElse SaveReadToBin Then
            Dim info = CType(e.Result, SaveResult)
            If info.TextBytes = info.StreamLength Then
                Log($"Data saved from {info.Index} to file: {info.TextBytes.ToString(DigitFormat)} bytes.")
            Else
                Log($"Data saved from {info.Index} to file: {info.TextBytes.ToString(DigitFormat)} out of {info.StreamLength.ToString(DigitFormat)} bytes were readen.")
            End If
            ' While a pass still runs, shows the reading message again after the save message.
            If IsReading Then Log(intRead)
        End If
        Dim w = CType(sender, BackgroundWorker)
        RemoveHandler w.DoWork, AddressOf SaveFile
        RemoveHandler w.RunWorkerCompleted, AddressOf SaveFileCompleted
        DoQueue()
    End Sub

    ''' <summary>
    ''' Keeps the list slot but sets it to Nothing. Any failure, such as a slot that was already
    ''' released, is swallowed.
    ''' </summary>
    Private Sub DisposeReadCycle(i As Integer)
        If Contents Is Nothing Then Return
        Try
            Contents(i).Close()
            Contents(i).Dispose()
            Contents(i) = Nothing
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Saves the recycled text.
    ''' </summary>
    ''' <param name="i">Index of the IO.MemoryStream.</param>
    Private Function SaveRecycledText(i As Integer) As Long
        ' Returns the number of bytes taken from the stream. On an error the message goes to
        ' Status, and the count reached so far is returned.
        Dim count As Long = 0
        Try
            SyncLock contentsLock
                With Me.Contents(i)
                    ' Rewinds, because writing the packet left the position at its end.
                    .Seek(0, SeekOrigin.Begin)
                    ' Opens in append mode, so every packet lands in the same text file.
                    Using fs As New FileStream(FileToReadTxt.FullName, FileMode.Append, FileAccess.Write)
                        Using sw As New StreamWriter(fs, New UTF8Encoding)
                            ' Do...Loop While runs once even for an empty stream, which then
                            ' writes one blank line.
                            Do
                                ' Each line prints the bytes read for it. Example: 20 bytes at 16
                                ' per line give a second line of 4 bytes, while count is 20.
                                Dim bytes(BytesPerLine - 1) As Byte
                                Dim readCount As Integer = .Read(bytes, 0, BytesPerLine)
                                count += readCount
                                ' Trims the array to what was read: a short last line keeps only
                                ' its own bytes, and a read of 0 leaves an empty array.
                                ReDim Preserve bytes(readCount - 1)
                                If MsbFirst Then
                                    For Each q In bytes
                                        sw.Write(q.ToString(ByteFormat) & NewSect)
                                    Next
                                Else
                                    For Each q In bytes
                                        sw.Write(GetReversedByte(q).ToString(ByteFormat) & NewSect)
                                    Next
                                End If
                                sw.WriteLine()
                            Loop While .Position < .Length
                        End Using
                    End Using
                End With
            End SyncLock
        Catch ex As Exception
            Status = ex.Message
        End Try
        Return count
    End Function

    ''' <summary>
    ''' Saves the recycled binary.
    ''' </summary>
    ''' <param name="i">Index of the IO.MemoryStream.</param>
    Private Function SaveRecycledBin(i As Integer) As Long
        ' Copies the packet byte by byte, reversed when LSB first, and returns how many bytes went
        ' out; an error goes to Status.
        Dim count As Long = 0
        Try
            SyncLock contentsLock
                With Me.Contents(i)
                    .Seek(0, SeekOrigin.Begin)
                    Using fs As New FileStream(FileToReadBin.FullName, FileMode.Append, FileAccess.Write)
                        Using bw As New BinaryWriter(fs)
                            Do While .Position < .Length
                                ' The loop condition keeps ReadByte from returning -1, and the
                                ' mask makes the result fit a Byte.
                                Dim value As Byte = (.ReadByte() And &HFF)
                                If MsbFirst Then
                                    bw.Write(value)
                                Else
                                    bw.Write(GetReversedByte(value))
                                End If
                                count += 1
                            Loop
                        End Using
                    End Using
                End With
            End SyncLock
        Catch ex As Exception
            Status = ex.Message
        End Try
        Return count
    End Function

#End Region

#Region "Data writing methods and events"

    ''' <summary>
    ''' Packet size for writes: the preamble and the file are cut into chunks of this many bytes,
    ''' each sent as its own transfer.
    ''' </summary>
    Private _writeBufferSize As Integer = &H10000

    Public Property WriteBufferSize As Integer
        Get
            Return _writeBufferSize
        End Get
        Set(ByVal value As Integer)
            If _writeBufferSize <> value Then
                _writeBufferSize = value
                NotifyPropertyChanged("WriteBufferSize")
            End If
        End Set
    End Property

    Private _FileToWrite As FileInfo

    ''' <summary>
    ''' File sent after the preamble in each write cycle; Nothing means only the preamble goes out.
    ''' Setting it always notifies, even with the same value.
    ''' </summary>
    Public Property FileToWrite As FileInfo
        Get
            Return _FileToWrite
        End Get
        Set(ByVal value As FileInfo)
            _FileToWrite = value
            NotifyPropertyChanged("FileToWrite")
        End Set
    End Property

    Private _isWriting As Boolean = False

    ''' <summary>
    ''' Set by the write paths while they run. BeginWrite uses it to choose between starting a pass
    ''' and cancelling the running one.
    ''' </summary>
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

    ''' <summary>
    ''' When True and Preamble is not empty, GetPreamble sends it ahead of the file in each write
    ''' cycle.
    ''' </summary>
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

    Private _preamble As New List(Of Byte)(New Byte() {&H7E})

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

    ''' <summary>
    ''' Cycles per write pass; 0 repeats until cancelled, an error occurs or the channel closes.
    ''' </summary>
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

    Private WithEvents WriteWorker As BackgroundWorker

    Public Overrides Sub BeginWrite()
        ' Works as a toggle like BeginRead: a call while writing only cancels, which is checked
        ' after each cycle and between file packets.
        If Not IsWriting Then
            WriteWorker = New BackgroundWorker
            WriteWorker.WorkerSupportsCancellation = True
            WriteWorker.WorkerReportsProgress = True
            WriteWorker.RunWorkerAsync(WriteCyclesCount)
            Status = intWrite
            ' Only the endless mode logs at the start; counted passes log their total when they
            ' finish.
            If WriteCyclesCount = 0 Then
                Log(intWrite)
            End If
        Else
            WriteWorker.CancelAsync()
        End If
    End Sub

    ''' <summary>
    ''' Each cycle sends the preamble and then the whole file, adding the bytes sent to totalCount.
    ''' </summary>
    Private Sub WriteWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles WriteWorker.DoWork
        SyncLock ChannelLock
            IsWriting = True
            Progress = 0.0R
            Status = intWrite
            Dim maxCycles As Integer = CInt(e.Argument)
            Dim i As Integer = 0
            ' As in reading, -1 against 0 cycles keeps the loop going, because UpdateCounter
            ' returns i unchanged when maxCycles is 0.
            If maxCycles = 0 Then i = -1
            Dim totalCount As Long = 0
            Do
                Try
                    Dim currentCount = 0L
                    ' GetPreamble adds what it has already sent to currentCount and returns the
                    ' tail that is still to be filled with file bytes.
                    Dim preamble = GetPreamble(currentCount)
                    currentCount += WriteFromBuffer(preamble)
                    i = UpdateCounter(maxCycles, currentCount, i)
                    totalCount += currentCount
                Catch ex As Exception
                    ' The error message is carried by the progress report; cancelling ends the
                    ' loop after this cycle.
                    WriteWorker.ReportProgress(100, ex.Message)
                    WriteWorker.CancelAsync()
                End Try
            Loop While i < maxCycles AndAlso Not WriteWorker.CancellationPending AndAlso IsOpened
            e.Result = totalCount
        End SyncLock
    End Sub

    Private Function WritePacket(packet As WriteBuffer) As Integer
        ' Sends one packet as a single transfer framed by chip select, reversed when LSB first. An
        ' empty packet sends nothing, and its count of 0 is returned.
        If packet.Count > 0 Then
            Write(GetReversedBytes(packet), SPI_TRANSFER_OPTIONS.CHIPSELECT_DISABLE Or SPI_TRANSFER_OPTIONS.CHIPSELECT_ENABLE)
        End If
        Return packet.Count
    End Function

    Private Function GetPreamble(ByRef count As Long) As WriteBuffer
        ' Sends every full preamble chunk and returns the last chunk if it is shorter than
        ' WriteBufferSize, so WriteFromBuffer can top it up with file bytes. A full last chunk is
        ' sent here and an empty buffer is returned. Example: 5 preamble bytes with a buffer of 4
        ' send one 4-byte chunk, add 4 to count, and return a 1-byte buffer that WriteFromBuffer
        ' counts.
        If AddPreamble AndAlso Preamble.Count > 0 Then
            Dim preamble = New Queue(Of WriteBuffer)(GetPreamblePackets)
            ' Leaves exactly one chunk in the queue; a non-empty preamble with a positive buffer
            ' size always yields at least one.
            Do While preamble.Count > 1
                Dim p = preamble.Dequeue
                WritePacket(p)
                count += p.Count
            Loop
            Dim loc = preamble.Dequeue
            If loc.Count < WriteBufferSize Then
                Return loc
            Else
                WritePacket(loc)
                count += loc.Count
            End If
        End If
        Return New WriteBuffer(WriteBufferSize, New Byte() {})
    End Function

    Private Function GetPreamblePackets() As IEnumerable(Of WriteBuffer)
        ' Cuts Preamble into Ceiling(Count / WriteBufferSize) chunks with Skip and Take; 5 bytes
        ' with a size of 4 give a 4-byte and a 1-byte chunk. The list is empty when the preamble
        ' is off or empty.
        Dim packets As New List(Of WriteBuffer)
        If AddPreamble AndAlso Preamble.Count > 0 Then
            For i = 0 To CInt(Math.Ceiling((Preamble.Count) / WriteBufferSize)) - 1
                Dim bytes As IEnumerable(Of Byte) = Preamble.Skip(WriteBufferSize * i).Take(WriteBufferSize)
                packets.Add(New WriteBuffer(WriteBufferSize, bytes))
            Next
        End If
        Return packets
    End Function

    ''' <summary>
    ''' Writes a byte to the channel from a buffer.
    ''' </summary>
    ''' <returns>Bytes written</returns>
    Private Function WriteFromBuffer(preamble As WriteBuffer) As Long
        ' With a file, the preamble tail is filled up to WriteBufferSize from the file and sent.
        ' The rest of the file then goes out in WriteBufferSize chunks until the end of the file,
        ' cancellation or a closed channel. Example: preamble 5, buffer 4, file of 10 bytes.
        ' GetPreamble counted 4; this sends 1+3, then 4, then 3 and returns 11, so the cycle
        ' totals 15.
        Dim count As Long = 0
        If FileToWrite IsNot Nothing Then
            ' FileMode.Open throws if the file does not exist; the exception reaches the caller's
            ' Catch.
            Using reader As New FileStream(FileToWrite.FullName, FileMode.Open)
                Using br = New BinaryReader(reader)
                    preamble.AddRange(br.ReadBytes(WriteBufferSize - preamble.Count))
                    count += preamble.Count
                    WritePacket(preamble)
                    Do
                        ' The body runs once even when the file is already used up; ReadBytes then
                        ' returns an empty array and WritePacket sends nothing.
                        Dim bytes As Byte() = br.ReadBytes(WriteBufferSize)
                        Dim pl As New WriteBuffer(WriteBufferSize, bytes)
                        WritePacket(pl)
                        count += pl.Count
                    Loop While reader.Position < reader.Length AndAlso (WriteWorker Is Nothing OrElse Not WriteWorker.CancellationPending) AndAlso IsOpened
                End Using
            End Using
            Return count
        Else
            Return WritePacket(preamble)
        End If
    End Function

    ''' <summary>
    ''' Returns the next cycle index, and reports progress only while the write worker is busy. With
    ''' maxCycles 0 the index comes back unchanged, which keeps an endless pass going. The reported
    ''' percent uses the index from before the increment.
    ''' </summary>
    Private Function UpdateCounter(maxCycles As Integer, count As Long, i As Integer) As Integer
        Dim pro As Double
        Dim r As Integer = i
        If maxCycles > 0 Then
            r = i + 1
            pro = i * 100.0R / maxCycles
        Else
            pro = 100.0R
        End If
        ' WriteOnce also calls this method; outside a running pass, nothing is reported.
        If WriteWorker IsNot Nothing AndAlso WriteWorker.IsBusy Then
            WriteWorker.ReportProgress(CInt(pro), $"{count} bytes were written.")
        End If
        Return r
    End Function

    ''' <summary>
    ''' Runs after the pass ends or is cancelled; e.Result holds the total set by DoWork.
    ''' </summary>
    Private Sub WriteWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles WriteWorker.RunWorkerCompleted
        IsWriting = False
        Dim count As Long = CLng(e.Result)
        Log($"{count} bytes were written.")
        Status = intWrited
    End Sub

    ''' <summary>
    ''' Writes byte to the channel once.
    ''' </summary>
    Public Overrides Sub WriteOnce()
        ' Runs one cycle of preamble and file under ChannelLock and logs its byte count; errors
        ' are logged instead of thrown.
        SyncLock ChannelLock
            Progress = 0.0R
            IsWriting = True
            Status = intWrite
            Try
                Dim totalCount As Long = 0
                Dim preamble = GetPreamble(totalCount)
                totalCount += WriteFromBuffer(preamble)
                UpdateCounter(1, totalCount, 0)
                Status = $"{totalCount} bytes were written."
                Log($"{totalCount} bytes were written.")
            Catch ex As Exception
                Status = ex.Message
                Log(ex.Message)
            Finally
                IsWriting = False
                ' The delay runs inside the lock, so a waiting pass starts ConfigDelay
                ' milliseconds later.
                Thread.Sleep(ConfigDelay)
            End Try
        End SyncLock
    End Sub

#End Region

#Region "Device Initialization and disposing methods"

    ''' <summary>
    ''' Calls the base version, then announces IsOpened and sends s_Config so the channel starts
    ''' with this object's settings. Errors are logged, not thrown.
    ''' </summary>
    Public Sub OpenChannel()
        Try
            MyBase.OpenChannel()
            Log($"Opened {NameReadable}")
            NotifyPropertyChanged("IsOpened")
            InitChannel(s_Config)
        Catch ex As Exception
            Log($"Opening channel failed: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Closes through the base class and announces IsOpened; errors are logged, not thrown.
    ''' </summary>
    Public Sub CloseChannel()
        Try
            MyBase.CloseChannel()
            NotifyPropertyChanged("IsOpened")
            Log("Closed.")
        Catch ex As Exception
            Log($"Opening channel failed: {ex.Message}")
        End Try
    End Sub

#End Region

#Region "Switches"

#Region "Generator Properties"

    Private _generatorFreq As Integer = 1000

    ''' <summary>
    ''' Target pulse rate in Hz. A change reprograms the channel with the generator clock at once,
    ''' whether or not the generator runs.
    ''' </summary>
    Public Property GeneratorFreq As Integer
        Get
            Return _generatorFreq
        End Get
        Set(ByVal value As Integer)
            If value <> _generatorFreq Then
                _generatorFreq = value
                InitGeneratorChannel(DefaultPulseLength)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Number of bytes in one generated pulse; both the clock and the wave are computed from it.
    ''' </summary>
    Private ReadOnly DefaultPulseLength As Integer = 10
    Private _dutyCycle As Double = 0.5

    ''' <summary>
    ''' Fraction from 0.0 to 1.0 of each pulse's bits that are set to 1. A change reprograms the
    ''' channel like GeneratorFreq does, but a running loop keeps the wave it built at its start.
    ''' </summary>
    Public Property GeneratorDutyCycle As Double
        Get
            Return _dutyCycle
        End Get
        Set(ByVal value As Double)
            If _dutyCycle = value Then Exit Property
            _dutyCycle = value
            InitGeneratorChannel(DefaultPulseLength)
        End Set
    End Property

    Private _pulsesCount As Integer = 0

    ''' <summary>
    ''' Number of pulse writes before the generator stops itself; 0 or less means it runs until
    ''' stopped. No change notification is raised.
    ''' </summary>
    Public Property GeneratorPulsesCount As Integer
        Get
            Return _pulsesCount
        End Get
        Set(value As Integer)
            ' No limitation yet
            _pulsesCount = value
        End Set
    End Property

#End Region

#End Region

#Region "Generator Methods and Events"

    Private _isGenerating As Boolean = False
    ''' <summary>
    ''' True while the channel holds the generator configuration. The shadowing InitChannel clears
    ''' it and InitGeneratorChannel sets it.
    ''' </summary>
    Private _reInitialized As Boolean = False

    Public Property IsGenerating As Boolean
        Get
            ' Reads False whenever the channel is closed, which also ends the generator loop.
            If Not IsOpened Then Return False
            Return _isGenerating
        End Get
        Private Set(value As Boolean)
            If _isGenerating <> value Then
                _isGenerating = value
                NotifyPropertyChanged("IsGenerating")
            End If
        End Set
    End Property

    Private WithEvents GeneratorWorker As BackgroundWorker

    Public Sub StartGenerator()
        ' Reprograms the channel with the generator clock unless that is what it runs now: any
        ' other InitChannel clears the flag. s_Config keeps its values, and the channel gets them
        ' back when the generator stops.
        If Not _reInitialized Then InitGeneratorChannel(DefaultPulseLength)
        ' The worker is created once and reused; starting it again while it is still busy makes
        ' RunWorkerAsync throw InvalidOperationException.
        If GeneratorWorker Is Nothing Then
            GeneratorWorker = New BackgroundWorker
            GeneratorWorker.WorkerSupportsCancellation = True
        End If
        GeneratorWorker.RunWorkerAsync()
        Log($"Generating magnetic field of {GeneratorFreq} Hz with duty cycle ({GeneratorDutyCycle}).")
    End Sub

    Public Sub StopGenerator()
        ' Cancels the worker and clears IsGenerating. The loop checks both after each write, so
        ' only the write in progress completes.
        If GeneratorWorker IsNot Nothing Then
            GeneratorWorker.CancelAsync()
        End If
        IsGenerating = False
    End Sub

    Private Sub InitGeneratorChannel(pulseLength As Integer)
        ' Builds a separate config with the generator clock, active-low chip select and all Pin
        ' bits clear, then sends it; s_Config is not touched.
        Dim generatorConfig As New SpiConfig
        With generatorConfig
            .ClockRate = GetClockTicks(GeneratorFreq, pulseLength)
            .ConfigOptions = SPI_CONFIG_OPTION.CS_ACTIVELOW
            .Pin = 0
            InitChannel(generatorConfig)
        End With
        ' Set after InitChannel, because that call has just cleared it.
        _reInitialized = True
    End Sub

    ''' <summary>
    ''' Sends a configuration to the channel. Any but the generator's replaces the generator clock.
    ''' </summary>
    Private Shadows Sub InitChannel(config As SpiConfig)
        MyBase.InitChannel(config)
        _reInitialized = False
    End Sub

    ''' <summary>
    ''' Builds the wave once, then writes it again and again, counting the writes when a pulse limit
    ''' is set.
    ''' </summary>
    Private Sub GeneratorWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles GeneratorWorker.DoWork
        IsGenerating = True
        Try
            Dim counter As UInt32 = 0UI
            Dim pulseData As Byte() = GetPwmWave(GeneratorDutyCycle, DefaultPulseLength)
            Do
                Write(pulseData, SPI_TRANSFER_OPTIONS.CHIPSELECT_DISABLE Or SPI_TRANSFER_OPTIONS.CHIPSELECT_ENABLE)
                If GeneratorPulsesCount > 0 Then
                    counter += 1UI
                    ' With GeneratorPulsesCount at 3, the third write sets IsGenerating to False
                    ' and the loop ends.
                    If counter >= GeneratorPulsesCount Then
                        IsGenerating = False
                    End If
                End If
            Loop While IsGenerating AndAlso Not GeneratorWorker.CancellationPending
        Catch ex As OverflowException
            ' An overflow restarts this handler from the beginning, with the counter back at zero
            ' and the wave rebuilt.
            GeneratorWorker_DoWork(sender, e)
        End Try
        IsGenerating = False
    End Sub

    ''' <summary>
    ''' Runs on completion or cancellation. It sends s_Config back to the channel, which also clears
    ''' the generator flag.
    ''' </summary>
    Private Sub GeneratorWorker_RunWorkerCompleted() Handles GeneratorWorker.RunWorkerCompleted
        IsGenerating = False
        Try
            ' Later transfers run with the channel's own settings again.
            InitChannel(s_Config)
        Catch ex As Exception
            Log(ex.Message)
        End Try
        Log("Magnetic field generating was stopped.")
    End Sub

    ''' <summary>
    ''' Gets clock ticks for frequency with specific length of one pulse/.
    ''' </summary>
    ''' <param name="f">Generated frequency in Hz. 1 Hz means 1 pulse per 1 second. 1000 Hz means 1 pulse per 1 millisecond.</param>
    ''' <param name="pulseLength">A digit, larger than zero. Default is '10'.</param>
    Private Function GetClockTicks(f As Integer, Optional pulseLength As Integer = 10) As Integer
        'We assume that the pulse is written with 100% length of byte.
        Dim clock As Integer = 8 * pulseLength * f
        ' Eight bits per byte, times pulseLength bytes per pulse, times f pulses per second.
        ' Example: 1000 Hz with 10 bytes gives 80000, so one 80-bit pulse lasts a millisecond.
        Return clock
    End Function

    ''' <summary>
    ''' Gets array of bytes completed the duty cycle filling.
    ''' </summary>
    ''' <param name="d">Duty cycle from 0.0, where the amount of '1' bits is zero, to 1.0, where the count of ones is maximum.</param>
    ''' <param name="pulseLength">A legnth of a pulse in bytes. Default is '10'.</param>
    ''' <returns>Array of bytes contained the wave.</returns>
    Private Function GetPwmWave(d As Double, Optional pulseLength As Integer = 10) As Byte()
        ' Sets the first bitLen * d bits; with 10 bytes and d 0.5, bits 0 to 39 are set.
        ' BitArray.CopyTo packs bit i into byte i \ 8, lowest bit first, so whole bytes become
        ' &HFF or 0 and at most one byte is partly filled.
        Dim arr(pulseLength - 1) As Byte
        Dim bitLen = 8 * pulseLength
        Dim fill As New BitArray(bitLen)
        For i = 0 To bitLen - 1
            fill(i) = (i < bitLen * d)
        Next
        fill.CopyTo(arr, 0)
        For c = 0 To arr.Length - 1
            ' Only a partly filled byte is changed by this step; bytes of all zeros or all ones
            ' are left as they are.
            If arr(c) > 0 AndAlso arr(c) < &HFF Then
                arr(c) = (arr(c) * &H202020202UL And &H10884422010UL) Mod 1023
            End If
        Next
        Return arr
    End Function

#End Region

#Region "Notes and Comments"

    ''' <summary>
    ''' Builds a text summary of the settings. SpiMode is printed one higher, so mode 0 shows as 1,
    ''' and the preamble and command appear only when enabled.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder
        sb.Append($"Comment: {ConfigComment}{vbLf}")
        sb.Append($"Action:  {ConfigAction}{vbLf}")
        sb.Append($"Spi Mode: {SpiMode + 1}{vbLf}")
        sb.Append($"MSB First: {MsbFirst}{vbLf}")
        sb.Append($"Clock Frequency: {ClockFrequency}{vbLf}")
        sb.Append($"CS Active Low: {CsActiveLow}{vbLf}")
        sb.Append($"Latency: {Latency}{vbLf}")
        sb.Append($"Pin Direction and Values while closed: {ClosedPinStates}{vbLf}")
        sb.Append($"Pin Direction and Values while initialized: {InitPinStates}{vbLf}")
        If AddPreamble Then
            sb.Append($"Preamble: {AppSettings.ScriptRepository.BytesToHex(Preamble)}{vbLf}")
        End If
        If AddCommand Then
            sb.Append($"Command: {AppSettings.ScriptRepository.BytesToHex(Command)}{vbLf}")
        End If
        Return sb.ToString
    End Function

#End Region

#Region "Save configuration to scripts cache"

#Region "Input and output"

    Private _status As String

    Public Overrides Property Status As String
        Get
            Return _status
        End Get
        Set(value As String)
            ' Equal strings, including two Nothing values, raise no notification.
            If String.Compare(_status, value) = 0 Then Exit Property
            _status = value
            NotifyPropertyChanged("Status")
        End Set
    End Property

    ''' <summary>
    ''' Clears FileToWrite so that writes send only the preamble; it logs only when a file was set.
    ''' </summary>
    Public Sub ClearSelectedFile()
        If FileToWrite IsNot Nothing Then
            FileToWrite = Nothing
            Log("Selected file to write reseted.")
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Saves the specified title with configuration.
    ''' </summary>
    ''' <param name="title">New or existent script name.</param>
    Public Overrides Sub SaveConfiguration(title As String)
        ' Passes this object in a one-element array to the repository under the given title.
        AppSettings.ScriptRepository.AddSpiScript(title, New MpsseSpiNotify() {Me})
        Log($"Saved configuration to Cache: {title}")
        Status = "Configuraton was saved."
    End Sub

#Region "Recreate device from scripts cache"

    ''' <summary>
    ''' Copies the stored configuration at index into this object through the public setters. Each
    ''' changed channel setting therefore reprograms the channel on its own and raises its
    ''' notification, and a value a setter rejects leaves this object's old value. Afterwards the
    ''' source's s_Config is sent once more.
    ''' </summary>
    Public Overrides Sub LoadConfiguration(title As String, index As Integer)
        Dim dev = CType(AppSettings.ScriptRepository.FindScript(title, MpsseBase.DeviceWorkingMode.Spi).Configs(index), MpsseSpiNotify)
        If dev IsNot Nothing Then
            With dev
                SpiMode = .SpiMode
                ClockFrequency = .ClockFrequency
                Latency = .Latency
                CsActiveLow = .CsActiveLow
                ClosedPinStates = .ClosedPinStates
                InitPinStates = .InitPinStates
                xDBUS = .xDBUS
                MsbFirst = .MsbFirst
                AddCommand = .AddCommand
                AddPreamble = .AddPreamble
                WriteBufferSize = .WriteBufferSize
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
                If .ConfigComment.Length > 0 Then
                    Log($"Configuraton #{index} of {title} is: {.ConfigComment}")
                Else
                    Log($"Configuraton #{index} of {title} was loaded.")
                End If
            End With
            InitChannel(dev.s_Config)
            Status = $"Configuraton #{index} of {title} was loaded."
        End If
    End Sub

    ''' <summary>
    ''' Copies the transfer and file settings of another instance and leaves ConfigAction,
    ''' ConfigDelay and ConfigComment as they are; ReInitChannel is called afterwards.
    ''' </summary>
    Public Overloads Sub LoadConfiguration(dev As MpsseSpiNotify)
        If dev IsNot Nothing Then
            With dev
                SpiMode = .SpiMode
                ClockFrequency = .ClockFrequency
                Latency = .Latency
                CsActiveLow = .CsActiveLow
                ClosedPinStates = .ClosedPinStates
                InitPinStates = .InitPinStates
                xDBUS = .xDBUS
                MsbFirst = .MsbFirst
                AddCommand = .AddCommand
                AddPreamble = .AddPreamble
                WriteBufferSize = .WriteBufferSize
                Preamble = .Preamble
                Command = .Command
                WriteCyclesCount = .WriteCyclesCount
                ReadCyclesCount = .ReadCyclesCount
                ReadBufferSize = .ReadBufferSize
                SaveReadToBin = .SaveReadToBin
                SaveReadToText = .SaveReadToText
                BytesPerLine = .BytesPerLine
                FileToWrite = .FileToWrite
            End With
            ReInitChannel()
            Log("Configuration was loaded from existent.")
        End If
    End Sub

#End Region

#End Region

#Region "Scripts"

    ''' <summary>
    ''' Gets the inner collection of scripts.
    ''' </summary>
    Public Shared Property Scripts As List(Of FtScript)

    ''' <summary>
    ''' Looks the title up among the SPI scripts, whatever mode the event reports, and makes the
    ''' result CurrentScript.
    ''' </summary>
    Private Sub ScriptsCacheMonitor_ScriptChanged(mode As MpsseBase.DeviceWorkingMode, title As String)
        CurrentScript = AppSettings.ScriptRepository.FindScript(title, MpsseBase.DeviceWorkingMode.Spi)
        Status = "Script was changed."
        Log(Status)
    End Sub

    Friend Overrides Sub CreateNewScript(title As String)
        ' An empty or Nothing title is ignored.
        If String.IsNullOrEmpty(title) Then Exit Sub
        AppSettings.ScriptRepository.AddScript(title, MpsseBase.DeviceWorkingMode.Spi)
        Status = $"Script added to cache: {title}"
        Log(Status)
    End Sub

    Friend Overrides Sub DeleteScript(title As String)
        ' An empty or Nothing title is ignored, as in CreateNewScript.
        If String.IsNullOrEmpty(title) Then Exit Sub
        AppSettings.ScriptRepository.RemoveScript(title, MpsseBase.DeviceWorkingMode.Spi)
        Status = $"Script removed from cache: {title}"
        Log(Status)
    End Sub

    Friend Overrides Sub AddCurrentConfigurationToScript()
        ' Needs a CurrentScript. Only when the dialog is confirmed are its action, delay and
        ' trimmed comment stored here before this object is added to the script.
        If CurrentScript Is Nothing Then Exit Sub
        Dim scriptbox As New ScriptParamsWindow
        scriptbox.ShowDialog()
        If scriptbox.DialogResult Then
            ConfigAction = CType(scriptbox.ConfigAction, MpsseBase.ConfigActions)
            ConfigDelay = scriptbox.ConfigDelay
            ConfigComment = scriptbox.ConfigComment.Trim
            scriptsCacheMonitor.AddSpiToScript(CurrentScript.Title, Me)
            Status = $"Script was updated: {CurrentScript.Title}"
            Log(Status)
        End If
    End Sub

    Public Overrides Sub RunScript()
        If CurrentScript Is Nothing Then Exit Sub
        Log($"Started runnng of script '{CurrentScript.Title}'.")
        ' Adds one stream before the configurations run; ReadOnce writes into the newest stream,
        ' so any ReadOnce during this run lands here.
        Contents.Add(New MemoryStream)
        ' Configurations run in order on the calling thread.
        For i = 0 To CurrentScript.Configs.Count - 1
            RunScriptConfiguration(i)
        Next
        ' The stream is then saved and released as a read pass's is.
        ReadQueue.Enqueue(New BackgroundWorker With {.Site = New WorkerSite With {.Name = (Contents.Count - 1).ToString}})
        DoQueue()
    End Sub

#End Region

#Region "PropertyChanged Event"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raised synchronously on whichever thread sets a property, worker threads included.
    ''' </summary>
    Public Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region

#Region "Helper types"

    ''' <summary>
    ''' Minimal ISite, used only to carry a packet index in Name through ReadQueue; its other
    ''' members return Nothing or False.
    ''' </summary>
    Private Class WorkerSite
        Implements ISite

        Private _designMode As Boolean = False
        Private _name As String

        Public Sub New()
            Name = ""
        End Sub

        Public ReadOnly Property Component As IComponent Implements ISite.Component
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Container As IContainer Implements ISite.Container
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property DesignMode As Boolean Implements ISite.DesignMode
            Get
                Return _designMode
            End Get
        End Property

        Public Property Name As String Implements ISite.Name
            Get
                Return _name
            End Get
            Set(value As String)
                _name = value
            End Set
        End Property

        Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Byte list that also records the buffer size it was created for; the bytes are added in the
    ''' constructor.
    ''' </summary>
    Private Class WriteBuffer
        Inherits List(Of Byte)

        Private _bufferSize As Integer

        Public Function GetBufferSize() As Integer
            Return _bufferSize
        End Function

        Public Sub New(bufferSize As Integer, bytes As IEnumerable(Of Byte))
            _bufferSize = bufferSize
            AddRange(bytes)
        End Sub
    End Class

    ''' <summary>
    ''' Result of one packet save: the packet index, the stream length, and the larger of the text
    ''' and binary byte counts.
    ''' </summary>
    Private Structure SaveResult
        Public StreamLength As Long
        Public TextBytes As Long
        Public Index As Integer
    End Structure

#End Region

End Class
End Namespace
