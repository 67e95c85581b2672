Imports System.Runtime.InteropServices

Namespace Ftdi
''' <summary>
''' An MPSSE channel as I2C master, through libMPSSE's I2C calls.
''' </summary>
Public MustInherit Class MpsseI2c
    Inherits MpsseBase

    ''' <summary>
    ''' Declared as Integer from the enum value, 3400000 Hz.
    ''' </summary>
    Public Const MAX_I2C_SPEED As Integer = I2cSpeed.HIGH_SPEED_MODE
    Public Const I2C_MAX_READ_DATA_BYTES_BUFFER As Integer = 256

    ''' <summary>
    ''' Each value is the bus clock in Hz, so a speed converts straight to a rate; the tests expect
    ''' FAST_MODE to equal 400000.
    ''' </summary>
    Public Enum I2cSpeed
        STANDARD_MODE = 100000
        FAST_MODE = 400000
        FAST_MODE_PLUS = 1000000
        HIGH_SPEED_MODE = 3400000
    End Enum

    ''' <summary>Speed names and their clock rates, standard mode first.</summary>
    Public Shared ReadOnly Property I2cSpeeds As New Dictionary(Of String, Integer) From {
        {"Standard mode", I2cSpeed.STANDARD_MODE},
        {"Fast mode", I2cSpeed.FAST_MODE},
        {"Fast mode plus", I2cSpeed.FAST_MODE_PLUS},
        {"High speed mode", I2cSpeed.HIGH_SPEED_MODE}
    }

    <Flags>
    Public Enum I2C_CONFIG_OPTIONS As UInteger
        NONE = 0
        DISABLE_3_PHASE_CLOCKING = 1
        ENABLE_DRIVE_ONLY_ZERO = 2
    End Enum

    ''' <summary>
    ''' These flags are combined with Or for each transfer. For example, START_BIT Or STOP_BIT is 3.
    ''' </summary>
    <Flags>
    Public Enum I2C_TRANSFER_OPTIONS As UInteger
        START_BIT = 1
        STOP_BIT = 2
        BREAK_ON_NACK = 4
        NACK_LAST_BYTE = 8
        FAST_TRANSFER_BYTES = 16
        FAST_TRANSFER_BITS = 32
        NO_ADDRESS = 64
    End Enum

    ''' <summary>
    ''' Sequential layout: I2C_InitChannel gets the fields by reference in declaration order, so
    ''' reordering or retyping them changes what the library reads.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure I2cConfig
        Public ClockRate As Integer
        Public LatencyTimer As Byte
        Public ConfigOptions As I2C_CONFIG_OPTIONS
    End Structure

    <DllImport("libMPSSE", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function I2C_GetChannelInfo(index As UInteger, ByRef info As FT_DEVICE_LIST_INFO_NODE) As Integer
    End Function

    <DllImport("libMPSSE", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function I2C_OpenChannel(index As UInteger, ByRef handle As IntPtr) As Integer
    End Function

    <DllImport("libMPSSE", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function I2C_CloseChannel(handle As IntPtr) As Integer
    End Function

    <DllImport("libMPSSE", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function I2C_InitChannel(handle As IntPtr, ByRef config As I2cConfig) As Integer
    End Function

    <DllImport("libMPSSE", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function I2C_DeviceRead(handle As IntPtr, address As UInteger, size As UInteger, buffer As Byte(), ByRef transferred As UInteger, options As I2C_TRANSFER_OPTIONS) As Integer
    End Function

    <DllImport("libMPSSE", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function I2C_DeviceWrite(handle As IntPtr, address As UInteger, size As UInteger, buffer As Byte(), ByRef transferred As UInteger, options As I2C_TRANSFER_OPTIONS) As Integer
    End Function

    Public Sub New(index As Integer, openNow As Boolean)
        MyBase.New(index, openNow)
    End Sub

    Public Overrides ReadOnly Property DeviceMode As DeviceWorkingMode
        Get
            Return DeviceWorkingMode.I2c
        End Get
    End Property

    Protected Overrides Function ReadChannelInfo(index As Integer) As FT_DEVICE_LIST_INFO_NODE
        Dim info As New FT_DEVICE_LIST_INFO_NODE()
        ' info is passed by reference and filled by the library. On failure Check throws and the
        ' node is discarded.
        Check(I2C_GetChannelInfo(CUInt(index), info), "I2C_GetChannelInfo")
        Return info
    End Function

    Protected Overrides Function OpenHandle(index As Integer) As IntPtr
        Dim h As IntPtr
        ' On failure Check throws before a handle is returned, so MpsseBase._handle stays zero.
        Check(I2C_OpenChannel(CUInt(index), h), "I2C_OpenChannel")
        Return h
    End Function

    Protected Overrides Sub CloseHandle(h As IntPtr)
        Check(I2C_CloseChannel(h), "I2C_CloseChannel")
    End Sub

    ''' <summary>Does nothing while the channel is closed; opening sends the configuration.</summary>
    Public Sub InitChannel(config As I2cConfig)
        ' Unlike MpsseSpi.InitChannel, this method keeps no copy of the configuration.
        If IsOpened Then Check(I2C_InitChannel(Handle, config), "I2C_InitChannel")
    End Sub

    ''' <summary>An address that no device acknowledges throws MpsseException (FT_DEVICE_NOT_FOUND).</summary>
    Public Function Read(address As Integer, size As Integer, options As I2C_TRANSFER_OPTIONS) As Byte()
        ' Dim buffer(size - 1) makes exactly size bytes; a size of 0 gives an empty array.
        Dim buffer(size - 1) As Byte
        Dim transferred As UInteger
        Check(I2C_DeviceRead(Handle, CUInt(address), CUInt(size), buffer, transferred, options), "I2C_DeviceRead")
        ' A short transfer trims the array to the bytes actually received: asking for 4 bytes and
        ' getting 2 returns a 2-byte array. The UInteger and Integer in the comparison are both
        ' widened to Long.
        If transferred < size Then Array.Resize(buffer, CInt(transferred))
        Return buffer
    End Function

    ''' <summary>
    ''' Only a non-zero status raises an error; the transferred count is not checked against
    ''' bytes.Length.
    ''' </summary>
    Public Sub Write(address As Integer, bytes As Byte(), options As I2C_TRANSFER_OPTIONS)
        Dim transferred As UInteger
        Check(I2C_DeviceWrite(Handle, CUInt(address), CUInt(bytes.Length), bytes, transferred, options), "I2C_DeviceWrite")
    End Sub

End Class
End Namespace
