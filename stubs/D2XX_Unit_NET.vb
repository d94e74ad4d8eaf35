' Stand-in for the FT4222 USB-to-I2C bridge and its D2XX/LibFT4222 wrapper module: no USB, no
' driver. It holds the memories of the I2C devices on the bus, which callers fill; SQXBox does the rest.
Imports System.Runtime.CompilerServices

Public Module D2XX_Unit_NET

    ''' <summary>Description of the attached bridge; Nothing or "" means no device is attached.</summary>
    Public AttachedDevice As String = "FT4222 A"
    ''' <summary>256-byte memories by 7-bit address. Address 56 is the board's I/O expander.</summary>
    Public Memory As New Dictionary(Of Integer, Byte())
    Private ReadOnly pointers As New Dictionary(Of Integer, Integer)
    Private Const DeviceNotFound As Integer = 2
    Private Const ExpanderAddress As Integer = 56

    Public Function Open_USB_Device_By_Description(description As String, ByRef handle As Integer) As Integer
        If String.IsNullOrEmpty(AttachedDevice) OrElse description <> AttachedDevice Then Return DeviceNotFound
        handle = 1
        Return 0
    End Function

    Public Function FT4222_I2CMaster_Init(handle As Integer, kbps As UInteger) As Integer
        Return 0
    End Function

    Public Function FT4222_I2CMaster_Reset(handle As Integer) As Integer
        Return 0
    End Function

    Public Function FT4222_I2CMaster_ResetBus(handle As Integer) As Integer
        Return 0
    End Function

    Public Function FT4222_UnInitialize(handle As Integer) As Integer
        Return 0
    End Function

    Public Function FT_Close(handle As Integer) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' buffer is the first of size bytes. The first byte sets the device's register pointer and the
    ''' rest are stored from there on.
    ''' </summary>
    Public Function FT4222_I2CMaster_Write(handle As Integer, slaveAddress As UShort, ByRef buffer As Byte, size As UShort, ByRef sizeTransferred As UShort) As Integer
        If Not Memory.ContainsKey(slaveAddress) Then Return DeviceNotFound
        Dim data(size - 1) As Byte
        Unsafe.CopyBlock(data(0), buffer, size)
        Dim mem As Byte() = Memory(slaveAddress)
        For i As Integer = 1 To size - 1
            mem((data(0) + i - 1) Mod mem.Length) = data(i)
        Next
        pointers(slaveAddress) = (data(0) + size - 1) Mod mem.Length
        If slaveAddress = ExpanderAddress Then
            ' Input register 0 shows output register 1 on the pins that register 3 makes outputs.
            mem(0) = (mem(1) And Not mem(3)) Or (mem(0) And mem(3))
        End If
        sizeTransferred = size
        Return 0
    End Function

    ''' <summary>Copies size bytes from the register pointer into the caller's buffer.</summary>
    Public Function FT4222_I2CMaster_Read(handle As Integer, slaveAddress As UShort, ByRef buffer As Byte, size As UShort, ByRef sizeTransferred As UShort) As Integer
        If Not Memory.ContainsKey(slaveAddress) Then Return DeviceNotFound
        Dim mem As Byte() = Memory(slaveAddress)
        Dim pointer As Integer = 0
        pointers.TryGetValue(slaveAddress, pointer)
        Dim data(size - 1) As Byte
        For i As Integer = 0 To size - 1
            data(i) = mem((pointer + i) Mod mem.Length)
        Next
        Unsafe.CopyBlock(buffer, data(0), size)
        pointers(slaveAddress) = (pointer + size) Mod mem.Length
        sizeTransferred = size
        Return 0
    End Function

End Module
