' Exercises SQXBox against the in-memory bus of the D2XX_Unit_NET module. Each test builds a bench
' through ConnectedSqx or SqxBench, then checks return codes, properties and the bytes left in the
' expander at address 56 or the module memory at 80. Expander register 1 is the output latch that
' Output reads. Register 0 holds the presence inputs, and after each write it also shows the
' output bits on the pins that register 3 leaves as outputs.
Imports HardwareCommLibrary
Imports Xunit

Public Class SQXBoxTests

    ''' <summary>
    ''' Presence bits are active-low. &amp;H1E, with bits 1 to 4 all set, means nothing is seated,
    ''' and each module kind clears one bit: SFP bit 1 (&amp;H1C), XFP bit 2 (&amp;H1A), QSFP bit 3
    ''' (&amp;H16).
    ''' </summary>
    Private Const SfpSeated As Byte = &H1C
    Private Const XfpSeated As Byte = &H1A
    Private Const QsfpSeated As Byte = &H16
    Private Const NoneSeated As Byte = &H1E

    Private Shared Function Output() As Byte
        Return D2XX_Unit_NET.Memory(56)(1)
    End Function

    <Fact>
    Public Sub ConnectReadsTheSerialAndMarksTheBoxConnected()
        Dim box = ConnectedSqx("SQX-024-0001-CN00000000", SfpSeated)
        Assert.True(box.connected)
        Assert.Equal("SQX-024-0001-CN00000000", box.GetMainBoardSerialNumber())
        ' &H1E in register 3 keeps bits 1 to 4 as inputs and makes bits 0, 5, 6 and 7 outputs,
        ' which the power, laser, low-power and LED tests below drive; bit 7 clear is the green
        ' LED.
        Assert.Equal(&H1E, D2XX_Unit_NET.Memory(56)(3))
        Assert.Equal(0, Output() And 128)
    End Sub

    <Fact>
    Public Sub SecondConnectDoesNoIO()
        Dim box = ConnectedSqx("SQX-024-0001-CN00000000", SfpSeated)
        ' With the device and every memory removed, any bus access would fail. So the 0 and the
        ' connected flag can only hold if a second connect skips I/O.
        D2XX_Unit_NET.AttachedDevice = Nothing
        D2XX_Unit_NET.Memory.Clear()
        Assert.Equal(0, box.connect())
        Assert.True(box.connected)
    End Sub

    <Fact>
    Public Sub ConnectWithoutADeviceReturnsTheStatusAndStaysDisconnected()
        D2XX_Unit_NET.AttachedDevice = Nothing
        Dim box As New SQXBox
        ' 2 is the DeviceNotFound status from Open_USB_Device_By_Description, and connect hands it
        ' straight back.
        Assert.Equal(2, box.connect())
        Assert.False(box.connected)
    End Sub

    <Fact>
    Public Sub ConnectWithLettersInTheFamilyCodeShowsAMessageAndReturnsMinusOne()
        SqxBench("SQX-ABC-0001-CN00000000", SfpSeated)
        Dim box As New SQXBox
        Dim result As Integer
        ' The timer closes the single message box; without it connect would block on the dialog.
        Assert.Equal(1, MessageBoxesClosedDuring(Sub() result = box.connect()))
        Assert.Equal(-1, result)
        Assert.False(box.connected)
    End Sub

    <Fact>
    Public Sub DisconnectTurnsTheLedRedAndClosesTheHandle()
        Dim box = ConnectedSqx("SQX-024-0001-CN00000000", SfpSeated)
        box.Disconnect()
        Assert.False(box.connected)
        Assert.Equal(128, Output() And 128)
        ' Disconnect closed the handle, so a fresh connect with no device reports 2 again, not the
        ' already-connected 0.
        D2XX_Unit_NET.AttachedDevice = Nothing
        Assert.Equal(2, box.connect())
    End Sub

    <Fact>
    Public Sub BoardIdentityComesFromTheSerial()
        Dim box = ConnectedSqx("SQX-024-0001-CN00000000", SfpSeated)
        ' The bench differs only in the serial, so both flags come from the serial text alone.
        Assert.True(box.Post23Board)
        Assert.False(box.SFPOnlyBoard)
        box = ConnectedSqx("ABC-023-0001-CN00000000", SfpSeated)
        Assert.False(box.Post23Board)
        Assert.True(box.SFPOnlyBoard)
    End Sub

    <Fact>
    Public Sub ModuleRegistersAreWrittenAndReadBack()
        Dim box = ConnectedSqx("SQX-024-0001-CN00000000", SfpSeated)
        ' module80 is the live array, so the length byte written by SetQSFPDDLengthByte can be
        ' read at index 132 directly.
        Dim module80 = D2XX_Unit_NET.Memory(80)
        Assert.Equal(0, box.WriteI2C(80, 10, {&H41, &H42}))
        ' ReadI2C returns hex text at two digits per byte, so &H41 and &H42 read back as "4142".
        ' The rdI2CBytes result for the same two-byte read is four bytes long, with the data
        ' followed by two zeros.
        Assert.Equal("4142", box.ReadI2C(80, 10, 2))
        Assert.Equal(New Byte() {&H41, &H42, 0, 0}, box.rdI2CBytes(80, 10, 2, 1, 2))
        box.I2CAddress = 80
        Assert.Equal(0, box.wrI2C(20, {7, 8}))
        Assert.Equal("0708", box.rdI2C(20, 2))
        ' The first byte of wrMultiByte is the register pointer (30) and the rest is data.
        ' wrSingleByte(30) then only moves the pointer, so rdSingleByte reads the 9 back, matching
        ' how FT4222_I2CMaster_Write and Read share the pointer.
        box.wrMultiByte({30, 9})
        box.wrSingleByte(30)
        Assert.Equal(9, box.rdSingleByte())
        ' With an explicit address, the pointer moves to 10 on device 80, which still holds &H41
        ' from the first write.
        box.wrSingleByte(80, 10)
        Assert.Equal(&H41, box.rdSingleByte(80))
        box.SetQSFPDDLengthByte(5)
        Assert.Equal(5, module80(132))
        ' No memory sits at 81, so the DeviceNotFound status comes back as a nonzero result.
        Assert.NotEqual(0, box.WriteI2C(81, 0, {1}))
    End Sub

    <Fact>
    Public Sub AnAddressOverAByteShowsAMessage()
        Dim box = ConnectedSqx("SQX-024-0001-CN00000000", SfpSeated)
        ' 300 exceeds a byte, and exactly one message box is expected.
        Assert.Equal(1, MessageBoxesClosedDuring(Sub() box.I2CAddress = 300))
    End Sub

    <Theory>
    <InlineData(SfpSeated, False, True, True, False)>
    <InlineData(XfpSeated, True, False, True, False)>
    <InlineData(QsfpSeated, True, True, False, False)>
    <InlineData(NoneSeated, True, True, True, True)>
    Public Sub PresenceFollowsTheInputBits(presence As Byte, sfpAbsent As Boolean, xfpAbsent As Boolean, qsfpAbsent As Boolean, noModule As Boolean)
        ' QSFP-DD presence follows the QSFP bit, while OSFP, CFP2 and SFP-DD read absent whatever
        ' the bits.
        Dim box = ConnectedSqx("SQX-024-0001-CN00000000", presence)
        Assert.Equal(sfpAbsent, box.SFPNotInserted)
        Assert.Equal(xfpAbsent, box.XFPNotInserted)
        Assert.Equal(qsfpAbsent, box.QSFPNotInserted)
        Assert.Equal(qsfpAbsent, box.QSFPDDNotInserted)
        Assert.Equal(noModule, box.ModuleNotInserted)
        Assert.True(box.OSFPNotInserted And box.CFP2NotInserted And box.SFPDDNotInserted)
    End Sub

    <Fact>
    Public Sub GponIsAbsentWhenItsByteReadsFF()
        ' GPON presence comes from byte 68 of the module at 80: the bench's zero reads present and
        ' &HFF reads absent.
        Dim box = ConnectedSqx("SQX-024-0001-CN00000000", SfpSeated)
        Assert.False(box.GPONNotInserted)
        D2XX_Unit_NET.Memory(80)(68) = &HFF
        Assert.True(box.GPONNotInserted)
    End Sub

    <Fact>
    Public Sub PowerOnSetsBitZeroAndKeepsItThroughTheBusReset()
        ' Power is output bit 0. Checking input register 0 shows the bit reached the pins and
        ' survived the bus reset inside TurnPowerOn.
        Dim box = ConnectedSqx("SQX-024-0001-CN00000000", SfpSeated)
        Dim powered As Boolean
        box.TurnPowerOn(powered)
        Assert.True(powered)
        Assert.Equal(1, D2XX_Unit_NET.Memory(56)(0) And 1)
        box.TurnPowerOff(powered)
        Assert.False(powered)
        Assert.Equal(0, D2XX_Unit_NET.Memory(56)(0) And 1)
    End Sub

    <Theory>
    <InlineData("SQX-023-0001-CN00000000", SfpSeated, 32)>
    <InlineData("SQX-022-0001-CN00000000", XfpSeated, 32)>
    <InlineData("SQX-023-0001-CN00000000", XfpSeated, 64)>
    Public Sub LaserBitFollowsBoardVersionAndModule(serial As String, presence As Byte, bit As Integer)
        ' The laser bit is 32 except for an XFP on a 023 board, which uses 64; a 022 board uses 32
        ' even with an XFP seated.
        Dim box = ConnectedSqx(serial, presence)
        Dim laserOn As Boolean
        box.TurnLaserOn(laserOn)
        Assert.True(laserOn)
        Assert.Equal(bit, Output() And bit)
        box.TurnLaserOff(laserOn)
        Assert.False(laserOn)
        Assert.Equal(0, Output() And bit)
    End Sub

    <Fact>
    Public Sub LaserOnAQsfpWritesNothing()
        ' A QSFP gets no laser control: the flag stays False and neither bit 32 nor 64 (together
        ' 96) is set.
        Dim box = ConnectedSqx("SQX-022-0001-CN00000000", QsfpSeated)
        Dim laserOn As Boolean
        box.TurnLaserOn(laserOn)
        Assert.False(laserOn)
        Assert.Equal(0, Output() And 96)
    End Sub

    <Fact>
    Public Sub TxEnableSetsAndClearsBit32()
        ' TxEnable reads back the state it set and drives the same bit 32 as the laser.
        Dim box = ConnectedSqx("SQX-024-0001-CN00000000", SfpSeated)
        box.TxEnable = True
        Assert.True(box.TxEnable)
        Assert.Equal(32, Output() And 32)
        box.TxEnable = False
        Assert.False(box.TxEnable)
        Assert.Equal(0, Output() And 32)
    End Sub

    <Fact>
    Public Sub LowPowerModeSetsAndClearsBit64()
        Dim box = ConnectedSqx("SQX-024-0001-CN00000000", QsfpSeated)
        Dim lpMode As Boolean
        box.TurnLPMODEOn(lpMode)
        Assert.True(lpMode)
        Assert.Equal(64, Output() And 64)
        box.TurnLPMODEOff(lpMode)
        Assert.False(lpMode)
        Assert.Equal(0, Output() And 64)
        box.TurnLPMODEOn(lpMode)
        ' TurnOffGPIOQSFPLowPowerMode clears bit 64 even though no flag is passed.
        box.TurnOffGPIOQSFPLowPowerMode()
        Assert.Equal(0, Output() And 64)
    End Sub

    <Fact>
    Public Sub LowPowerModeOnAVer23BoardPowersOffAndThrows()
        ' With a QSFP on a 023 board, both low-power calls throw, and the on call first drops
        ' power bit 0.
        Dim box = ConnectedSqx("SQX-023-0001-CN00000000", QsfpSeated)
        Dim flag As Boolean
        box.TurnPowerOn(flag)
        Assert.Throws(Of Exception)(Sub() box.TurnLPMODEOn(flag))
        Assert.Equal(0, Output() And 1)
        Assert.Throws(Of Exception)(Sub() box.TurnLPMODEOff(flag))
    End Sub

    <Fact>
    Public Sub LedColourIsBit128()
        Dim box = ConnectedSqx("SQX-024-0001-CN00000000", SfpSeated)
        box.ChangeLEDRed()
        Assert.Equal(128, Output() And 128)
        box.ChangeLEDGreen()
        Assert.Equal(0, Output() And 128)
    End Sub

    <Theory>
    <InlineData("SQX-022-0001-CN00000000", True, False, True, False)>
    <InlineData("SQX-024-0001-CN00000000", False, Nothing, False, Nothing)>
    Public Sub LowPowerPolicyFollowsBoardVersion(serial As String, cmisStart As Boolean?, cmisFinish As Boolean?, ddStart As Boolean?, ddFinish As Boolean?)
        ' A 022 board gets True at start and False at finish, a 024 board False at start and
        ' Nothing at finish, and False as the second argument gives Nothing on either.
        Dim box = ConnectedSqx(serial, QsfpSeated)
        Assert.Equal(cmisStart, box.CheckForCMISLowPowerModeOnStart("QSFP-DD", True))
        Assert.Equal(cmisFinish, box.CheckForCMISLowPowerModeOnFinish("QSFP-DD", True))
        Assert.Equal(ddStart, box.CheckForQSFPDDLowPowerModeOnStart("QSFP-DD"))
        Assert.Equal(ddFinish, box.CheckForQSFPDDLowPowerModeOnFinish("QSFP-DD"))
        Assert.Null(box.CheckForCMISLowPowerModeOnStart("QSFP-DD", False))
    End Sub

    <Fact>
    Public Sub WaitsSelectTheirAddressAndStopOnTheExitClause()
        Dim box = ConnectedSqx("SQX-024-0001-CN00000000", SfpSeated)
        ' waitFor leaves the box addressed to its second argument.
        box.waitFor(1, 80)
        Assert.Equal(80US, box.I2CAddress)
        Dim calls As Integer = 0
        Dim watch = Diagnostics.Stopwatch.StartNew()
        ' The clause turns True on its third call, and the two-second bound shows the 5000 ms wait
        ' ended early; the box is then left at address 87.
        box.waitForWithExitClause(5000, Function()
                                             calls += 1
                                             Return calls = 3
                                         End Function, 87)
        Assert.True(watch.ElapsedMilliseconds < 2000)
        Assert.Equal(3, calls)
        Assert.Equal(87US, box.I2CAddress)
    End Sub

End Class
