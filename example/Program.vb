' Fills the stand-ins in stubs/ with a small bench, then runs both coding boxes through
' intCodingBoxDll as a transceiver test program would.
Imports System.Windows.Forms
Imports HardwareCommLibrary

Module Program

    ''' <summary>A 256-byte device memory holding text at the given offset.</summary>
    Function Memory(text As String, Optional offset As Integer = 0) As Byte()
        Dim bytes(255) As Byte
        System.Text.Encoding.ASCII.GetBytes(text).CopyTo(bytes, offset)
        Return bytes
    End Function

    ''' <summary>A daughter board's expander: all pins inputs, bit 0 of register 1 set while no module is seated.</summary>
    Function Expander(moduleAbsent As Byte) As Byte()
        Dim registers(255) As Byte
        registers(1) = moduleAbsent
        registers(6) = &HFF
        registers(7) = &HFF
        Return registers
    End Function

    Sub Main()
        ' FT4222: expander at 56 with an SFP seated (the XFP and QSFP presence bits set), main board
        ' serial at 87, SFP module at 80 with its vendor name at byte 20.
        D2XX_Unit_NET.Memory(56) = New Byte(255) {}
        D2XX_Unit_NET.Memory(56)(0) = &H1C
        D2XX_Unit_NET.Memory(87) = Memory("SQX-024-0001-CN00000001")
        D2XX_Unit_NET.Memory(80) = Memory("FIRST VENDOR    ", 20)
        ' SUB-20: adapter serial, an SFP board on port 1 with a module seated, a QSFP-DD board on port 2.
        Xdimax.Sub20.Eeprom = Memory("SUB20-0001-ADAPTER-0001")
        Xdimax.Sub20.Board((1, &H50)) = Memory("SN00000000001DB-SFP    ")
        Xdimax.Sub20.Board((1, &H27)) = Expander(0)
        Xdimax.Sub20.Board((2, &H50)) = Memory("SN00000000002DB-QSFP-DD")
        Xdimax.Sub20.Board((2, &H27)) = Expander(1)
        Xdimax.Sub20.ModuleMemory((1, &H50)) = Memory("SECOND VENDOR   ", 20)

        Run(New SQXBox, Nothing)
        Run(New Sub20Box, "SFP")
    End Sub

    Sub Run(box As intCodingBoxDll, daughterFormFactor As String)
        Console.WriteLine(box.GetType().Name & " connect returned " & box.connect())
        Console.WriteLine("Main board serial: " & box.GetMainBoardSerialNumber())
        If daughterFormFactor IsNot Nothing Then
            For Each board In box.ReturnDaughterBoards()
                Console.WriteLine(board.Key & ": " & board.Value)
            Next
            Dim portLabel As New Label
            box.ConnectDaughterBoard(daughterFormFactor, "Normal", portLabel, New Dictionary(Of String, String))
            Console.WriteLine(daughterFormFactor & " board on " & portLabel.Text)
        End If
        Dim powerOn As Boolean
        box.TurnPowerOn(powerOn)
        Console.WriteLine("Module inserted: " & Not box.ModuleNotInserted)
        Console.WriteLine("Vendor name: " & CommonLogic.HexToASCII(box.ReadI2C(80, 20, 16)).TrimEnd())
        box.TurnPowerOff(powerOn)
        box.Disconnect()
    End Sub

End Module
