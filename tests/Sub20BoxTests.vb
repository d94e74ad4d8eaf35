' Exercises Sub20Box against the shared state of Xdimax.Sub20. ConnectedSub20 gives each port a
' serial at &H50, an expander at &H27 with module-absent set, an LED driver at &H68 and an SFP-DD
' expander at &H23. Tests then check port choice, Gpio bits, expander output registers 2-3 and
' direction registers 6-7, and module access over the bit-bang bus or MDIO. A board or module
' access goes to the first port whose select bit is set in Gpio, so it lands on whatever port
' ConnectDaughterBoard last chose.
Imports System.Drawing
Imports System.Windows.Forms
Imports HardwareCommLibrary
Imports Xunit

Public Class Sub20BoxTests

    ''' <summary>
    ''' Returns the live array, so the registers the box writes can be read afterwards.
    ''' </summary>
    Private Shared Function Expander(port As Integer) As Byte()
        Return Xdimax.Sub20.Board((port, &H27))
    End Function

    ''' <summary>
    ''' Pairs alternate pin and value, so Pins("28", "1") gives {28: 1}, and no arguments give an
    ''' empty map.
    ''' </summary>
    Private Shared Function Pins(ParamArray pinsAndValues As String()) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        For i As Integer = 0 To pinsAndValues.Length - 1 Step 2
            result(pinsAndValues(i)) = pinsAndValues(i + 1)
        Next
        Return result
    End Function

    <Fact>
    Public Sub ConnectReadsTheAdapterSerialAndDisconnectCloses()
        ' ConnectedSub20 has already asserted that connect returned -1, the success value for this
        ' box.
        Dim box = ConnectedSub20("DB-SFP")
        Assert.True(box.connected)
        Assert.Equal("SUB20-0001-ADAPTER-0001", box.GetMainBoardSerialNumber())
        box.Disconnect()
        Assert.False(box.connected)
    End Sub

    <Fact>
    Public Sub ConnectWithoutAnAdapterReturnsZero()
        ' When Open fails, connect returns 0, so 0 means failure here, unlike on SQXBox.
        Xdimax.Sub20.Attached = False
        Dim box As New Sub20Box
        Assert.Equal(0, box.connect())
        Assert.False(box.connected)
    End Sub

    <Fact>
    Public Sub DaughterBoardsAreListedAndCountedLeavingEmptyPortsOut()
        ' Port 2 is empty and has no key. DB-UNKNOWN on port 4 counts as SFP, which gives two SFP
        ' boards.
        Dim box = ConnectedSub20("DB-SFP", "", "DB-QSFP-DD", "DB-UNKNOWN")
        Dim boards = box.ReturnDaughterBoards()
        Assert.Equal({"Port1", "Port3", "Port4"}, boards.Keys.ToArray())
        Assert.Equal(BoardSerial("DB-QSFP-DD"), boards("Port3"))
        Dim counts = box.CountDaughterBoardFormFactors()
        Assert.Equal(2, counts(Sub20Box.DaughterFormFactor.SFP))
        Assert.Equal(1, counts(Sub20Box.DaughterFormFactor.QSFPDD))
        Assert.Equal(Sub20Box.DaughterFormFactor.XFP, box.CheckDaughterboardFormFactor(BoardSerial("DB-XFP")))
    End Sub

    <Fact>
    Public Sub CheckMethodFormFactorCountsBoardsAgainstModules()
        Dim box = ConnectedSub20("DB-SFP", "DB-SFP-DD")
        ' An SFP method passes on an SFP and SFP-DD bench. CheckForSkippingRemoval answers True
        ' once, then False, until ResetUsedPorts.
        Assert.True(box.CheckMethodFormFactor("DAC/AOC", "SFP"))
        Assert.True(box.CheckForSkippingRemoval())
        Assert.False(box.CheckForSkippingRemoval())
        box.ResetUsedPorts()
        Assert.True(box.CheckMethodFormFactor("Breakout 1x4", "SFP"))
        Assert.False(box.CheckForSkippingRemoval())
        ' This bench has no XFP or QSFP board, so both checks fail; the next bench adds a QSFP and
        ' Q/SFP breakout passes.
        Assert.False(box.CheckMethodFormFactor("Standard", "XFP"))
        Assert.False(box.CheckMethodFormFactor("Standard", "Q/SFP"))
        box = ConnectedSub20("DB-SFP", "DB-QSFP")
        Assert.True(box.CheckMethodFormFactor("Breakout 1x4", "Q/SFP"))
    End Sub

    <Fact>
    Public Sub ConnectDaughterBoardSearchesForwardOrBackward()
        ' The ports are SFP, QSFP, empty, SFP. Side A searches up from port 1 and Side B down from
        ' port 5, so SFP lands on ports 1 and 4.
        Dim box = ConnectedSub20("DB-SFP", "DB-QSFP", "", "DB-SFP")
        Dim label As New Label
        Assert.True(box.ConnectDaughterBoard("SFP", "Side A", label, Pins()))
        Assert.Equal("Port 1", label.Text)
        Assert.True(box.ConnectDaughterBoard("SFP", "Side B", label, Pins()))
        Assert.Equal("Port 4", label.Text)
        Assert.True(box.ConnectDaughterBoard("Q/SFP", "Side A", label, Pins()))
        Assert.Equal("Port 2", label.Text)
        Assert.Equal("QSFP", box.GetDaughterFormFactor)
        ' Breakout 1 on Q/SFP picks port 1 and reports SFP. A QSFP-DD Breakout 2 still reports
        ' SFP.
        Assert.True(box.ConnectDaughterBoard("Q/SFP", "Breakout 1", label, Pins()))
        Assert.Equal("Port 1", label.Text)
        Assert.Equal("SFP", box.GetDaughterFormFactor)
        Assert.True(box.ConnectDaughterBoard("QSFP-DD", "Breakout 2", label, Pins()))
        Assert.Equal("SFP", box.GetDaughterFormFactor)
        ' Direction 7 leaves bits 0-2 of each register as inputs, bit 0 of register 1 being
        ' module-absent, and output register 2 stays zero.
        Assert.Equal(New Byte() {7, 7}, Expander(1).Skip(6).Take(2).ToArray())
        Assert.Equal(0, Expander(1)(2))
    End Sub

    <Fact>
    Public Sub ConnectDaughterBoardWritesTheRequestedUnlockPins()
        Dim box = ConnectedSub20("DB-QSFP+HW", "DB-SFP-DD")
        Dim label As New Label
        ' Compared with the 7, 7 of a connect without pins, pins 28 and 10 clear bit 2 of
        ' direction register 7 and set register 2 to &HC0, while register 3 holds &H40.
        Assert.True(box.ConnectDaughterBoard("QSFP", "Normal", label, Pins("28", "1", "10", "1")))
        Assert.Equal(New Byte() {7, 3}, Expander(1).Skip(6).Take(2).ToArray())
        Assert.Equal(&HC0, Expander(1)(2))
        Assert.Equal(&H40, Expander(1)(3))
        ' On the SFP-DD board, pins 15 and 35 widen direction register 7 to 31 and write 1 to
        ' register 2 of the expander at &H23.
        Assert.True(box.ConnectDaughterBoard("SFP-DD", "Side A", label, Pins("15", "1", "35", "0")))
        Assert.Equal("Port 2", label.Text)
        Assert.Equal(New Byte() {7, 31}, Expander(2).Skip(6).Take(2).ToArray())
        Assert.Equal(1, Xdimax.Sub20.Board((2, &H23))(2))
    End Sub

    <Fact>
    Public Sub ConnectDaughterBoardFailsOnAMissingBoardOrAnUnsupportedPin()
        Dim box = ConnectedSub20("DB-SFP")
        ' The label starts as "Port 9" so the test can show that a failed search clears it.
        Dim label As New Label With {.Text = "Port 9"}
        Dim result As Boolean = True
        Assert.Equal(1, MessageBoxesClosedDuring(Sub() result = box.ConnectDaughterBoard("XFP", "Side A", label, Pins())))
        Assert.False(result)
        Assert.Equal("", label.Text)
        result = True
        ' Pin 16 is refused on an SFP board with one message box and False.
        Assert.Equal(1, MessageBoxesClosedDuring(Sub() result = box.ConnectDaughterBoard("SFP", "Side A", label, Pins("16", "1"))))
        Assert.False(result)
    End Sub

    <Fact>
    Public Sub UsedPortsAreSkippedUntilReset()
        Dim box = ConnectedSub20("DB-SFP", "DB-SFP")
        Dim label As New Label
        ' After the DAC/AOC check, SkipPort marks the current port used, so the next connect moves
        ' from port 1 to port 2.
        box.CheckMethodFormFactor("DAC/AOC", "SFP")
        box.ConnectDaughterBoard("SFP", "Normal", label, Pins())
        box.SkipPort()
        box.ConnectDaughterBoard("SFP", "Normal", label, Pins())
        Assert.Equal("Port 2", label.Text)
        box.SkipPort()
        ' Port 2 is still current and empty; seating a module there turns the check False, and a
        ' reset returns the search to port 1.
        Assert.True(box.ModuleNotInsertedInCurrentPorts)
        SeatModule(2)
        Assert.False(box.ModuleNotInsertedInCurrentPorts)
        box.ResetUsedPorts()
        box.ConnectDaughterBoard("SFP", "Normal", label, Pins())
        Assert.Equal("Port 1", label.Text)
    End Sub

    <Fact>
    Public Sub ModuleRegistersGoOverTheBitBangBus()
        ' Port 1 is empty, so the SFP board, and with it every module access, is on port 2.
        Dim box = ConnectedSub20("", "DB-SFP")
        Dim memory = SeatModule(2)
        box.ConnectDaughterBoard("SFP", "Normal", New Label, Pins())
        ' -1 is success, and the bytes land at offset 20 of the seated module's memory.
        Assert.Equal(-1, box.WriteI2C(&H50, 20, {&H41, &H42}))
        Assert.Equal(New Byte() {&H41, &H42}, memory.Skip(20).Take(2).ToArray())
        Assert.Equal("4142", box.ReadI2C(&H50, 20, 2))
        ' &H51 has no memory, so Transfer fails before touching the buffer: the write returns 0
        ' and the read returns zeros.
        Assert.Equal(0, box.WriteI2C(&H51, 0, {1}))
        Assert.Equal("0000", box.ReadI2C(&H51, 0, 2))
    End Sub

    <Fact>
    Public Sub ModuleRegistersGoOverMdioOnACfpBoard()
        ' Addresses from &HA000 up go over MDIO on a CFP4 board, one register per byte: &H12 goes
        ' to &HA000 and &H34 to &HA001.
        Dim box = ConnectedSub20("DB-CFP4")
        box.ConnectDaughterBoard("CFP4", "Normal", New Label, Pins())
        box.WriteI2C(&HA000, 0, {&H12, &H34})
        Assert.Equal(&H34, Xdimax.Sub20.Mdio((1, &HA001)))
        Assert.Equal("1234", box.ReadI2C(&HA000, 0, 2))
        Xdimax.Sub20.Mdio((1, &HA000)) = &H1234
        Xdimax.Sub20.Mdio((1, &HA001)) = &H5678
        ' The five-argument read returns each register's full 16 bits, &H1234 then &H5678.
        Assert.Equal("12345678", box.ReadI2C(&HA000, 0, 2, 1, 2))
    End Sub

    <Fact>
    Public Sub PresenceNeedsTheBoardAndTheModule()
        ' An SFP module counts only once the port's module-absent bit is clear. GPON reads absent
        ' while byte &H44 is zero, the reverse of SQXBox, where zero reads present.
        Dim box = ConnectedSub20("DB-SFP", "DB-QSFP-DD")
        Dim label As New Label
        box.ConnectDaughterBoard("SFP", "Normal", label, Pins())
        Assert.True(box.ModuleNotInserted)
        Assert.True(box.SFPNotInserted)
        Dim memory = SeatModule(1)
        Assert.False(box.ModuleNotInserted)
        Assert.False(box.SFPNotInserted)
        Assert.True(box.XFPNotInserted)
        Assert.True(box.GPONNotInserted)
        memory(&H44) = 1
        Assert.False(box.GPONNotInserted)
        box.ConnectDaughterBoard("QSFP-DD", "Normal", label, Pins())
        SeatModule(2)
        ' A QSFP-DD board reports QSFP-DD and QSFP present but SFP and GPON absent.
        Assert.False(box.QSFPDDNotInserted)
        Assert.False(box.QSFPNotInserted)
        Assert.True(box.SFPNotInserted)
        Assert.True(box.GPONNotInserted)
    End Sub

    <Fact>
    Public Sub PowerOnTheCurrentPortAndOffForAll()
        ' The SFP board sits on port 3, and bits 0 and 1 are preset in Gpio.
        Dim box = ConnectedSub20("", "", "DB-SFP")
        box.ConnectDaughterBoard("SFP", "Normal", New Label, Pins())
        Xdimax.Sub20.Gpio = Xdimax.Sub20.Gpio Or &H3UI
        Dim powered As Boolean
        box.TurnPowerOn(powered)
        Assert.True(powered)
        ' Power for port 3 is bit 2, and the preset bits are kept: 3 Or 4 gives 7. TurnPowerOff
        ' clears all five low bits.
        Assert.Equal(&H7UI, Xdimax.Sub20.Gpio And &H1FUI)
        box.TurnPowerOff(powered)
        Assert.False(powered)
        Assert.Equal(0UI, Xdimax.Sub20.Gpio And &H1FUI)
    End Sub

    <Theory>
    <InlineData("DB-SFP", "SFP", &H80)>
    <InlineData("DB-XFP", "XFP", &H40)>
    Public Sub LaserClearsItsDisableBit(kind As String, formFactor As String, bit As Integer)
        ' Expander register 3 holds a laser-disable bit, &H80 on SFP and &H40 on XFP: off sets it
        ' and on clears it.
        Dim box = ConnectedSub20(kind)
        box.ConnectDaughterBoard(formFactor, "Normal", New Label, Pins())
        Dim laserOn As Boolean
        box.TurnLaserOff(laserOn)
        Assert.Equal(bit, Expander(1)(3) And bit)
        box.TurnLaserOn(laserOn)
        Assert.True(laserOn)
        Assert.Equal(0, Expander(1)(3) And bit)
    End Sub

    <Fact>
    Public Sub LaserOnAQsfpBoardWritesNothing()
        Dim box = ConnectedSub20("DB-QSFP")
        box.ConnectDaughterBoard("QSFP", "Normal", New Label, Pins())
        Dim laserOn As Boolean
        box.TurnLaserOn(laserOn)
        Assert.False(laserOn)
        ' The laser call returns False and register 3 keeps the &H40 it had after connect.
        Assert.Equal(&H40, Expander(1)(3))
    End Sub

    <Fact>
    Public Sub LowPowerModeIsBit7OnQsfpBoards()
        Dim box = ConnectedSub20("DB-QSFP-DD")
        box.ConnectDaughterBoard("QSFP-DD", "Normal", New Label, Pins())
        Dim lpMode As Boolean
        ' Low power is bit &H80 of register 3, set by on and cleared by off.
        box.TurnLPMODEOn(lpMode)
        Assert.True(lpMode)
        Assert.Equal(&H80, Expander(1)(3) And &H80)
        box.TurnLPMODEOff(lpMode)
        Assert.False(lpMode)
        Assert.Equal(0, Expander(1)(3) And &H80)
    End Sub

    <Fact>
    Public Sub PortLedTakesColourAndPulseAndTurnsOff()
        Dim box = ConnectedSub20("DB-SFP")
        box.ConnectDaughterBoard("SFP", "Normal", New Label, Pins())
        Dim led = Xdimax.Sub20.Board((1, &H68))
        ' Red with argument 1 writes &H20 to register 2 and &HFF as the middle byte of registers
        ' 4-6. Byte &H2F is preset to 9 so that TurnPortLEDOff's clearing of it shows.
        box.TurnPortLEDOn(Color.Red, 1)
        Assert.Equal(&H20, led(2))
        Assert.Equal(New Byte() {0, &HFF, 0}, led.Skip(4).Take(3).ToArray())
        Assert.Equal(New Byte() {&H84, &H84, &H84}, led.Skip(&H10).Take(3).ToArray())
        Assert.Equal(New Byte() {&H64, &H64, &H64}, led.Skip(&H16).Take(3).ToArray())
        led(&H2F) = 9
        box.TurnPortLEDOff()
        Assert.Equal(0, led(&H2F))
        Assert.Equal(&H20, led(0))
    End Sub

End Class
