Imports System.Windows.Forms
Imports HardwareCommLibrary
Imports Xunit

''' <summary>Fills the stand-ins with a bench, and closes the message boxes a path shows.</summary>
Module Bench

    ''' <summary>A 256-byte device memory holding text from offset 0.</summary>
    Function Filled(text As String) As Byte()
        Dim memory(255) As Byte
        System.Text.Encoding.ASCII.GetBytes(text).CopyTo(memory, 0)
        Return memory
    End Function

    ''' <summary>Expander at 56 with the module presence bits, serial EEPROM at 87, a module at 80.</summary>
    Sub SqxBench(serial As String, presence As Byte)
        D2XX_Unit_NET.AttachedDevice = "FT4222 A"
        D2XX_Unit_NET.Memory.Clear()
        D2XX_Unit_NET.Memory(56) = New Byte(255) {}
        D2XX_Unit_NET.Memory(56)(0) = presence
        D2XX_Unit_NET.Memory(87) = Filled(serial)
        D2XX_Unit_NET.Memory(80) = New Byte(255) {}
    End Sub

    Function ConnectedSqx(serial As String, presence As Byte) As SQXBox
        SqxBench(serial, presence)
        Dim box As New SQXBox
        Assert.Equal(0, box.connect())
        Return box
    End Function

    ''' <summary>Runs action, closing each form it opens; returns how many were closed.</summary>
    Function MessageBoxesClosedDuring(action As Action) As Integer
        Dim closed As Integer = 0
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       For Each form As Form In Application.OpenForms.Cast(Of Form).ToList()
                                           form.Close()
                                           closed += 1
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        Return closed
    End Function


    ''' <summary>A 23-character daughter-board serial for a board kind such as "DB-SFP".</summary>
    Function BoardSerial(kind As String) As String
        Return "SN00000000001" & kind.PadRight(10)
    End Function

    ''' <summary>
    ''' A SUB-20 with its serial in the EEPROM and a board on each port whose kind is given ("" for
    ''' an empty port): serial EEPROM, expander (all inputs, module absent), LED driver, SFP-DD
    ''' expander.
    ''' </summary>
    Function ConnectedSub20(ParamArray kinds As String()) As Sub20Box
        Xdimax.Sub20.Attached = True
        Xdimax.Sub20.Gpio = 0
        Xdimax.Sub20.Board.Clear()
        Xdimax.Sub20.ModuleMemory.Clear()
        Xdimax.Sub20.Mdio.Clear()
        Xdimax.Sub20.Eeprom = Filled("SUB20-0001-ADAPTER-0001")
        For port As Integer = 1 To kinds.Length
            If kinds(port - 1) = "" Then Continue For
            Xdimax.Sub20.Board((port, &H50)) = Filled(BoardSerial(kinds(port - 1)))
            Dim expander = New Byte(255) {}
            expander(1) = 1
            expander(6) = &HFF
            expander(7) = &HFF
            Xdimax.Sub20.Board((port, &H27)) = expander
            Xdimax.Sub20.Board((port, &H68)) = New Byte(255) {}
            Xdimax.Sub20.Board((port, &H23)) = New Byte(255) {}
        Next
        Dim box As New Sub20Box
        Assert.Equal(-1, box.connect())
        Return box
    End Function

    ''' <summary>Seats a module in the port: clears the module-absent bit, gives it a memory at &amp;H50.</summary>
    Function SeatModule(port As Integer) As Byte()
        Xdimax.Sub20.Board((port, &H27))(1) = Xdimax.Sub20.Board((port, &H27))(1) And &HFE
        Xdimax.Sub20.ModuleMemory((port, &H50)) = New Byte(255) {}
        Return Xdimax.Sub20.ModuleMemory((port, &H50))
    End Function

End Module
