Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Ftdi
''' <summary>
''' One MPSSE channel reached through FTDI's libMPSSE: channel info, open and close, GPIO, the
''' channel log, the last received bytes, the files read data is saved to and the script steps.
''' </summary>
Public MustInherit Class MpsseBase

#Region "Types"

    ''' <summary>The numbers are written to the settings file.</summary>
    Public Enum DeviceWorkingMode
        ''' <summary>
        ''' None is 0, the enum's default value, so a DeviceWorkingMode that was never set reads as
        ''' None.
        ''' </summary>
        None = 0
        Spi = 1
        I2c = 2
    End Enum

    ''' <summary>
    ''' Each script step keeps one of these as ConfigAction.
    ''' </summary>
    Public Enum ConfigActions
        Read
        Write
        WriteRead
    End Enum

    ''' <summary>
    ''' These are bits of the channel info node's Flags field. IsOpened does not read them; it
    ''' tracks the handle instead.
    ''' </summary>
    <Flags>
    Public Enum FlagsEnum As UInteger
        DEVICE_OPENED = 1
        DEVICE_HIGHSPEED = 2
    End Enum

    ''' <summary>
    ''' Sequential layout passes the fields to libMPSSE in declaration order. The two strings are
    ''' inline ANSI character arrays of 16 and 64 bytes, so the marshaller cuts a longer serial
    ''' number or description to fit.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
    Public Structure FT_DEVICE_LIST_INFO_NODE
        Public Flags As FlagsEnum
        Public Type As UInteger
        Public ID As UInteger
        Public LocId As UInteger
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)>
        Public SerialNumber As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)>
        Public Description As String
        Public ftHandle As IntPtr
    End Structure

    ''' <summary>
    ''' Log builds one of these for each log line.
    ''' </summary>
    Public Class LogRecord
        Public Property TextRecord As String
        ''' <summary>Colour name that the log's Ellipse fills with.</summary>
        Public Property StatusSource As String
    End Class

#End Region

#Region "libMPSSE"

    <DllImport("libMPSSE", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub Init_libMPSSE()
    End Sub

    <DllImport("libMPSSE", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub Cleanup_libMPSSE()
    End Sub

    <DllImport("libMPSSE", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function SPI_GetNumChannels(ByRef count As UInteger) As Integer
    End Function

    <DllImport("libMPSSE", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function I2C_GetNumChannels(ByRef count As UInteger) As Integer
    End Function

    <DllImport("libMPSSE", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function FT_WriteGPIO(handle As IntPtr, direction As Byte, value As Byte) As Integer
    End Function

    <DllImport("libMPSSE", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function FT_ReadGPIO(handle As IntPtr, ByRef value As Byte) As Integer
    End Function

    ''' <summary>
    ''' This runs once, before the first use of any shared member or the first construction of any
    ''' subclass instance, so the library is initialised before any channel call. Because it never
    ''' runs again, Init_libMPSSE is not repeated after CleanupLibrary.
    ''' </summary>
    Shared Sub New()
        Init_libMPSSE()
    End Sub

    ''' <summary>Throws MpsseException for any status other than FT_OK (0).</summary>
    Protected Shared Sub Check(status As Integer, functionName As String)
        ' Every libMPSSE call in these classes sends its status through here. A failed call
        ' therefore becomes an MpsseException whose message starts with the function name, for
        ' example "SPI_Write failed with FT_STATUS 1."
        If status <> 0 Then Throw New MpsseException(status, functionName)
    End Sub

    ''' <summary>
    ''' The library fills count by reference. On a non-zero status Check throws before count is
    ''' returned.
    ''' </summary>
    Public Shared Function GetNumSpiChannels() As Integer
        Dim count As UInteger
        Check(SPI_GetNumChannels(count), "SPI_GetNumChannels")
        Return CInt(count)
    End Function

    Public Shared Function GetNumI2cChannels() As Integer
        Dim count As UInteger
        Check(I2C_GetNumChannels(count), "I2C_GetNumChannels")
        Return CInt(count)
    End Function

    ''' <summary>
    ''' This is the counterpart of the shared constructor; nothing here calls Init_libMPSSE again.
    ''' </summary>
    Public Shared Sub CleanupLibrary()
        Cleanup_libMPSSE()
    End Sub

    ''' <summary>
    ''' The SPI and I2C subclasses map these three to their own libMPSSE channel calls. The
    ''' constructor, OpenChannel and CloseChannel use them, so the handle logic in this class stays
    ''' the same for both protocols.
    ''' </summary>
    Protected MustOverride Function ReadChannelInfo(index As Integer) As FT_DEVICE_LIST_INFO_NODE
    Protected MustOverride Function OpenHandle(index As Integer) As IntPtr
    Protected MustOverride Sub CloseHandle(handle As IntPtr)

#End Region

#Region "Channel"

    ''' <summary>
    ''' Negative for a holder of settings only; such an instance never reads channel info.
    ''' </summary>
    Private ReadOnly _index As Integer
    ''' <summary>
    ''' IntPtr.Zero means closed. IsOpened, OpenChannel and CloseChannel all decide by this value.
    ''' </summary>
    Private _handle As IntPtr = IntPtr.Zero

    ''' <param name="index">Channel index; -1 makes a holder of a configuration that touches no device.</param>
    Public Sub New(index As Integer, openNow As Boolean)
        _index = index
        ' With a negative index, NameReadable, SerialNumber and DeviceType keep their defaults and
        ' no library call is made.
        If index < 0 Then Return
        ' This overridable call runs inside the base constructor, before the subclass constructor
        ' body, so an override must not depend on subclass fields being set.
        Dim info As FT_DEVICE_LIST_INFO_NODE = ReadChannelInfo(index)
        _NameReadable = info.Description
        _SerialNumber = info.SerialNumber
        _DeviceType = info.Type
        ' When openNow is False, the caller opens the channel later through OpenChannel.
        If openNow Then OpenChannel()
    End Sub

    Public MustOverride ReadOnly Property DeviceMode As DeviceWorkingMode
    Public ReadOnly Property NameReadable As String = ""
    Public ReadOnly Property SerialNumber As String = ""
    Public ReadOnly Property DeviceType As UInteger

    Protected ReadOnly Property Handle As IntPtr
        Get
            Return _handle
        End Get
    End Property

    Public ReadOnly Property IsOpened As Boolean
        Get
            Return _handle <> IntPtr.Zero
        End Get
    End Property

    Public Sub OpenChannel()
        ' A second call does nothing. If OpenHandle throws, _handle stays zero and the channel
        ' still reads as closed.
        If Not IsOpened Then _handle = OpenHandle(_index)
    End Sub

    ''' <summary>Does nothing for a channel that is not open.</summary>
    Public Sub CloseChannel()
        If IsOpened Then
            ' _handle is cleared only after CloseHandle returns. If that call throws, IsOpened
            ' stays True.
            CloseHandle(_handle)
            _handle = IntPtr.Zero
        End If
    End Sub

    Public Function ReadGpio() As Byte
        Dim value As Byte
        ' There is no IsOpened check: a closed channel passes IntPtr.Zero to the library, and its
        ' status then goes through Check.
        Check(FT_ReadGPIO(_handle, value), "FT_ReadGPIO")
        Return value
    End Function

    Public Sub WriteGpio(direction As Byte, value As Byte)
        Check(FT_WriteGPIO(_handle, direction, value), "FT_WriteGPIO")
    End Sub

#End Region

#Region "Log and status"

    Protected Const intRead As String = "Reading..."
    Protected Const intReaded As String = "Reading finished."
    Protected Const intWrite As String = "Writing..."
    Protected Const intWrited As String = "Writing finished."
    ''' <summary>
    ''' N0 prints a count with group separators and no decimals. X2 prints a byte as two upper-case
    ''' hex digits, so 10 becomes "0A".
    ''' </summary>
    Protected Const DigitFormat As String = "N0"
    Protected Const ByteFormat As String = "X2"
    Protected Const NewSect As String = " "

    ''' <summary>Most records a channel log keeps; the oldest go first.</summary>
    Public Shared Property LogMaxSize As Integer = 1000
    Public Property VerboseLog As Boolean
    ''' <summary>
    ''' Views bound to this collection see its change events. The collection itself is the lock
    ''' object for Log and ClearLog.
    ''' </summary>
    Public ReadOnly Property LogRecords As New ObservableCollection(Of LogRecord)
    Public MustOverride Property Status As String

    ''' <summary>Workers log too, so the records are changed under a lock.</summary>
    Public Sub Log(text As String)
        SyncLock LogRecords
            ' Each line gets an HH:mm:ss time prefix. Its colour shows whether the channel was
            ' open when the line was logged: LimeGreen if open, Gray if not.
            LogRecords.Add(New LogRecord With {.TextRecord = $"{Now:HH:mm:ss} {text}", .StatusSource = If(IsOpened, "LimeGreen", "Gray")})
            ' A loop rather than a single removal, so a LogMaxSize lowered at run time trims the
            ' whole backlog on the next line. With 1000, the 1001st line drops only the oldest
            ' one.
            Do While LogRecords.Count > LogMaxSize
                LogRecords.RemoveAt(0)
            Loop
        End SyncLock
    End Sub

    Public Sub ClearLog()
        SyncLock LogRecords
            LogRecords.Clear()
        End SyncLock
    End Sub

#End Region

#Region "Received data and saved files"

    ''' <summary>
    ''' Starts as an empty array, not Nothing, so readers can use Length before anything has been
    ''' received.
    ''' </summary>
    Private _receivedBytes As Byte() = {}

    Public Event BytesReceived As EventHandler

    Public Overridable ReadOnly Property ReceivedBytes As Byte()
        Get
            Return _receivedBytes
        End Get
    End Property

    Protected Sub SetReceivedBytes(data As Byte())
        ' The array reference is replaced, not copied. RaiseEvent then runs the handlers on the
        ' calling thread before this method returns.
        _receivedBytes = data
        RaiseEvent BytesReceived(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Shared and built once: the folder "Saved" under the user's application data. It may not
    ''' exist yet; CheckSavedDirectoryExists creates it.
    ''' </summary>
    Public Shared ReadOnly Property SavedDirectory As New DirectoryInfo(Path.Combine(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData, "Saved"))

    ''' <summary>
    ''' Each get returns a new FileInfo named after the serial number, so channels with different
    ''' serial numbers save to different files.
    ''' </summary>
    Public ReadOnly Property FileToReadTxt As FileInfo
        Get
            Return New FileInfo(Path.Combine(SavedDirectory.FullName, SerialNumber & ".txt"))
        End Get
    End Property

    Public ReadOnly Property FileToReadBin As FileInfo
        Get
            Return New FileInfo(Path.Combine(SavedDirectory.FullName, SerialNumber & ".bin"))
        End Get
    End Property

    Public Sub CheckSavedDirectoryExists()
        ' DirectoryInfo.Create does nothing if the folder already exists.
        SavedDirectory.Create()
    End Sub

    Public Shared Function GetReversedByte(value As Byte) As Byte
        Dim reversed As Integer = 0
        For i = 0 To 7
            ' Each pass shifts the result left and appends bit i of the input, lowest bit first,
            ' so bit i ends up at bit 7-i. For example, &H01 gives &H80, and &H0D (00001101) gives
            ' &HB0 (10110000).
            reversed = (reversed << 1) Or ((value >> i) And 1)
        Next
        Return CByte(reversed)
    End Function

#End Region

#Region "Reading, writing and scripts"

    Public MustOverride Sub BeginRead()
    Public MustOverride Sub BeginWrite()
    Public MustOverride Sub ReadOnce()
    Public MustOverride Sub WriteOnce()
    Public MustOverride Sub SaveConfiguration(title As String)
    Public MustOverride Sub LoadConfiguration(title As String, index As Integer)
    Friend MustOverride Sub CreateNewScript(title As String)
    Friend MustOverride Sub DeleteScript(title As String)
    Friend MustOverride Sub AddCurrentConfigurationToScript()
    Public MustOverride Sub RunScript()

    ''' <summary>
    ''' These three are the current step's settings. The test helper AddStep sets them before the
    ''' configuration is added to a script, and each stored step keeps its own ConfigComment.
    ''' </summary>
    Public Property ConfigAction As ConfigActions = ConfigActions.Read
    ''' <summary>Milliseconds to wait after the step's read or write.</summary>
    Public Property ConfigDelay As Integer
    Public Property ConfigComment As String = ""
    ''' <summary>
    ''' RunScriptConfiguration reads Title from this, so it must be set first; Nothing here raises
    ''' NullReferenceException.
    ''' </summary>
    Public Property CurrentScript As FtScript

    ''' <summary>Loads step i of CurrentScript, then writes and/or reads as its action says.</summary>
    Public Sub RunScriptConfiguration(i As Integer)
        ' Step i is loaded into this instance first, replacing its current settings, so the write
        ' and read below use that step's settings.
        LoadConfiguration(CurrentScript.Title, i)
        ' WriteRead passes both tests, so it writes and then reads. Read skips the write, and
        ' Write skips the read.
        If ConfigAction <> ConfigActions.Read Then WriteOnce()
        If ConfigAction <> ConfigActions.Write Then ReadOnce()
    End Sub

#End Region

End Class
End Namespace
