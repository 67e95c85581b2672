Imports System.Runtime.InteropServices

Namespace Ftdi
''' <summary>
''' An MPSSE channel as SPI master, through libMPSSE's SPI calls.
''' </summary>
Public MustInherit Class MpsseSpi
    Inherits MpsseBase

    ''' <summary>
    ''' The base clock: GetRealClockFrequency divides it, and no request can come out above it.
    ''' </summary>
    Public Const MAX_SPI_FREQUENCY As Integer = 30000000

    ''' <summary>Bits 0..1 are the mode and bits 2..4 the chip-select line.</summary>
    <Flags>
    Public Enum SPI_CONFIG_OPTION As UInteger
        ''' <summary>
        ''' Bit 5 sits just above the chip-select field (bits 2..4), so it can be Or-ed with a mode
        ''' and a CS line without overlapping them.
        ''' </summary>
        CS_ACTIVELOW = &H20
    End Enum

    <Flags>
    Public Enum SPI_TRANSFER_OPTIONS As UInteger
        ''' <summary>
        ''' ReadWrite uses ENABLE on its write and DISABLE on its read, so the command and the reply
        ''' happen under one chip-select assertion.
        ''' </summary>
        CHIPSELECT_ENABLE = 2
        CHIPSELECT_DISABLE = 4
    End Enum

    ''' <summary>
    ''' Sequential layout: SPI_InitChannel gets the fields by reference in declaration order, so
    ''' reordering or retyping any of them, Pin and Reserved included, changes what the library
    ''' reads.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure SpiConfig
        Public ClockRate As Integer
        Public LatencyTimer As Byte
        Public ConfigOptions As SPI_CONFIG_OPTION
        Public Pin As UInteger
        Public Reserved As UShort
    End Structure

    <DllImport("libMPSSE", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function SPI_GetChannelInfo(index As UInteger, ByRef info As FT_DEVICE_LIST_INFO_NODE) As Integer
    End Function

    <DllImport("libMPSSE", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function SPI_OpenChannel(index As UInteger, ByRef handle As IntPtr) As Integer
    End Function

    <DllImport("libMPSSE", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function SPI_CloseChannel(handle As IntPtr) As Integer
    End Function

    <DllImport("libMPSSE", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function SPI_InitChannel(handle As IntPtr, ByRef config As SpiConfig) As Integer
    End Function

    <DllImport("libMPSSE", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function SPI_Read(handle As IntPtr, buffer As Byte(), size As UInteger, ByRef transferred As UInteger, options As SPI_TRANSFER_OPTIONS) As Integer
    End Function

    <DllImport("libMPSSE", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function SPI_Write(handle As IntPtr, buffer As Byte(), size As UInteger, ByRef transferred As UInteger, options As SPI_TRANSFER_OPTIONS) As Integer
    End Function

    ''' <summary>
    ''' Holds default field values until InitChannel is first called.
    ''' </summary>
    Private _lastConfig As SpiConfig

    Public Sub New(index As Integer, openNow As Boolean)
        MyBase.New(index, openNow)
    End Sub

    Public Overrides ReadOnly Property DeviceMode As DeviceWorkingMode
        Get
            Return DeviceWorkingMode.Spi
        End Get
    End Property

    ''' <summary>
    ''' Shared, so channel info can be read without an instance; ReadChannelInfo delegates here.
    ''' </summary>
    Public Shared Function GetChannelInfo(index As Integer) As FT_DEVICE_LIST_INFO_NODE
        Dim info As New FT_DEVICE_LIST_INFO_NODE()
        Check(SPI_GetChannelInfo(CUInt(index), info), "SPI_GetChannelInfo")
        Return info
    End Function

    ''' <summary>
    ''' An H-series chip divides 30 MHz by a whole number, so the clock asked for is rounded down
    ''' to the next one it can make: 7 MHz gives 30 MHz / 5 = 6 MHz.
    ''' </summary>
    Public Shared Function GetRealClockFrequency(frequency As Integer) As Integer
        ' Ceiling gives the smallest divisor whose rate does not exceed the request, and integer
        ' division gives that rate. For 8 MHz: 30/8 = 3.75, rounded up to 4, and 30 MHz \ 4 =
        ' 7500000. 10 MHz divides exactly (divisor 3). Anything above 30 MHz gets divisor 1. A
        ' frequency of 0 gives Infinity, which CInt rejects with OverflowException.
        Return MAX_SPI_FREQUENCY \ CInt(Math.Ceiling(MAX_SPI_FREQUENCY / frequency))
    End Function

    Protected Overrides Function ReadChannelInfo(index As Integer) As FT_DEVICE_LIST_INFO_NODE
        Return GetChannelInfo(index)
    End Function

    Protected Overrides Function OpenHandle(index As Integer) As IntPtr
        Dim h As IntPtr
        Check(SPI_OpenChannel(CUInt(index), h), "SPI_OpenChannel")
        Return h
    End Function

    Protected Overrides Sub CloseHandle(h As IntPtr)
        Check(SPI_CloseChannel(h), "SPI_CloseChannel")
    End Sub

    ''' <summary>Sends the configuration to an open channel; it is kept for ReInitChannel either way.</summary>
    Public Sub InitChannel(config As SpiConfig)
        ' The config is stored before the call to the library, so it is kept even if
        ' SPI_InitChannel fails.
        _lastConfig = config
        If IsOpened Then Check(SPI_InitChannel(Handle, config), "SPI_InitChannel")
    End Sub

    ''' <summary>
    ''' Replays the stored configuration. While the channel is closed, this leaves the device
    ''' untouched, as InitChannel does.
    ''' </summary>
    Public Sub ReInitChannel()
        InitChannel(_lastConfig)
    End Sub

    Public Function Read(size As Integer, options As SPI_TRANSFER_OPTIONS) As Byte()
        Dim buffer(size - 1) As Byte
        Dim transferred As UInteger
        Check(SPI_Read(Handle, buffer, CUInt(size), transferred, options), "SPI_Read")
        ' The array is trimmed to the bytes actually transferred, as in the I2C read.
        If transferred < size Then Array.Resize(buffer, CInt(transferred))
        Return buffer
    End Function

    Public Sub Write(bytes As Byte(), options As SPI_TRANSFER_OPTIONS)
        Dim transferred As UInteger
        ' Only a non-zero status raises an error; the transferred count is not inspected.
        Check(SPI_Write(Handle, bytes, CUInt(bytes.Length), transferred, options), "SPI_Write")
    End Sub

    ''' <summary>Sends the command, then reads size bytes, with chip select held between them.</summary>
    Public Function ReadWrite(command As Byte(), size As Integer) As Byte()
        ' CHIPSELECT_ENABLE asserts CS at the start of the write and leaves it asserted.
        ' CHIPSELECT_DISABLE releases it after the read. For example, command {&H03, &H00} with
        ' size 4 sends 2 bytes and then reads 4 under one CS.
        Write(command, SPI_TRANSFER_OPTIONS.CHIPSELECT_ENABLE)
        Return Read(size, SPI_TRANSFER_OPTIONS.CHIPSELECT_DISABLE)
    End Function

End Class
End Namespace
