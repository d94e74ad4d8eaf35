' Stand-in for the SUB-20 adapter and its .NET wrapper (Xdimax.Sub20): no USB, no driver. It holds
' the adapter's GPIO state and the memories of the devices behind each daughter-board port, which
' callers fill; Sub20Box does the rest.
Namespace Xdimax

    Public Class Sub20

        ''' <summary>False means no adapter is attached, so Open fails.</summary>
        Public Shared Attached As Boolean = True
        ''' <summary>The adapter's own EEPROM, which holds the main board serial.</summary>
        Public Shared Eeprom(255) As Byte
        Public Shared Gpio As UInteger
        ''' <summary>Daughter-board bus memories (256 bytes) by (port 1 to 5, address).</summary>
        Public Shared Board As New Dictionary(Of (Integer, Integer), Byte())
        ''' <summary>Bit-bang bus memories (256 bytes) of the module seated in each port, by (port, address).</summary>
        Public Shared ModuleMemory As New Dictionary(Of (Integer, Integer), Byte())
        ''' <summary>MDIO registers of the CFP module in each port, by (port, register).</summary>
        Public Shared Mdio As New Dictionary(Of (Integer, Integer), Integer)
        Private Shared mdioRegister As Integer
        Private Shared ReadOnly selectBits As UInteger() = {&H800000UI, &H400000UI, &H200000UI, &H100000UI, &H40UI}
        Private Const Expander As Integer = &H27

        Public Function Open(index As Integer) As Boolean
            Return Attached
        End Function

        Public Function Close() As Boolean
            Return True
        End Function

        Public Function I2C_BB_SetConfig(mode As Integer, frequency As Integer) As Boolean
            Return True
        End Function

        Public Function GPIO_SetConfig(config As UInteger, mask As UInteger) As Boolean
            Return True
        End Function

        Public Function GPIO_Write(value As UInteger, mask As UInteger) As Boolean
            Gpio = (Gpio And Not mask) Or (value And mask)
            Return True
        End Function

        ''' <summary>The port whose select bit is set, 1 to 5, or 0 when none is.</summary>
        Private Shared Function SelectedPort() As Integer
            For i As Integer = 0 To selectBits.Length - 1
                If (Gpio And selectBits(i)) <> 0 Then Return i + 1
            Next
            Return 0
        End Function

        Private Shared Function Transfer(memories As Dictionary(Of (Integer, Integer), Byte()), slave As Integer, memAddr As Integer, buffer As Byte(), write As Boolean) As Boolean
            Dim mem As Byte() = Nothing
            If Not memories.TryGetValue((SelectedPort(), slave), mem) Then Return False
            For i As Integer = 0 To buffer.Length - 1
                If write Then mem((memAddr + i) Mod mem.Length) = buffer(i) Else buffer(i) = mem((memAddr + i) Mod mem.Length)
            Next
            If write AndAlso memories Is Board AndAlso slave = Expander Then
                ' Input registers 0-1 show output registers 2-3 on the pins that registers 6-7 make outputs.
                mem(0) = (mem(2) And Not mem(6)) Or (mem(0) And mem(6))
                mem(1) = (mem(3) And Not mem(7)) Or (mem(1) And mem(7))
            End If
            Return True
        End Function

        Public Function I2C_Read(slave As Integer, memAddr As Integer, memAddrSize As Integer, buffer As Byte()) As Boolean
            Return Transfer(Board, slave, memAddr, buffer, False)
        End Function

        Public Function I2C_Write(slave As Integer, memAddr As Integer, memAddrSize As Integer, buffer As Byte()) As Boolean
            Return Transfer(Board, slave, memAddr, buffer, True)
        End Function

        Public Function I2C_BB_Read(channel As Integer, slave As Integer, memAddr As Integer, memAddrSize As Integer, buffer As Byte()) As Boolean
            Return Transfer(ModuleMemory, slave, memAddr, buffer, False)
        End Function

        Public Function I2C_BB_Write(channel As Integer, slave As Integer, memAddr As Integer, memAddrSize As Integer, buffer As Byte()) As Boolean
            Return Transfer(ModuleMemory, slave, memAddr, buffer, True)
        End Function

        Public Function Mdio45_Address(port As Integer, devAddress As Integer, register As Integer) As Boolean
            mdioRegister = register
            Return True
        End Function

        Public Function Mdio45_Read(port As Integer, devAddress As Integer, ByRef value As Integer) As Boolean
            value = 0
            Mdio.TryGetValue((SelectedPort(), mdioRegister), value)
            Return True
        End Function

        Public Function Mdio45_Write(port As Integer, devAddress As Integer, value As Integer) As Boolean
            Mdio((SelectedPort(), mdioRegister)) = value And &HFFFF
            Return True
        End Function

        Public Function EEP_Read(address As Integer, buffer As Byte()) As Boolean
            Array.Copy(Eeprom, address, buffer, 0, buffer.Length)
            Return True
        End Function

    End Class

End Namespace
