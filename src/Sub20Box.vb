Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms

Public Class Sub20Box
    Implements HardwareCommLibrary.intCodingBoxDll

    ''' <summary>
    ''' Backing store for the connected property; connect sets it through that property only after
    ''' the GPIO direction setup succeeds, and Disconnect clears it.
    ''' </summary>
    Private boxConnected As Boolean = False ' is computer connected to box   
    ''' <summary>
    ''' Set by CheckPort from the serial of each board it probes. GetCorrectPort stops at the first
    ''' matching port, so after a successful search this flag describes the chosen board. While it
    ''' is False, DetermineGPIOForHardwareUnlocking rejects every non-empty pin request.
    ''' </summary>
    Private hardwareLockingSupport As Boolean = False

    ''' <summary>
    ''' ConnectDaughterBoard maps the caller's form factor text onto one of these members, and
    ''' CheckDaughterboardFormFactor maps a board serial onto one. SFP is the first member, with
    ''' value 0, so a variable of this type that is never assigned reads as SFP.
    ''' </summary>
    Public Enum DaughterFormFactor
        SFP
        SFPDD
        XFP
        QSFP
        QSFPDD
        GBIC
        X2
        XENPAK
        CFP1
        CFP2
        CFP4
        CFP8
        OSFP
        OSFPRHS
    End Enum

    ''' <summary>
    ''' Pin numbers that callers name, as decimal strings, in the pinsToUnlock dictionaries. CStr of
    ''' a member gives its number, for example "15", and that is the text each dictionary key is
    ''' compared with.
    ''' </summary>
    Public Enum HardwareUnlockingPins
        Ten = 10
        Fifteen = 15
        Sixteen = 16
        TwentyEight = 28
        ThirtyFive = 35
    End Enum

    ''' <summary>
    ''' Adapter handle created by connect. Every hardware call in the class goes through it, so none
    ''' of them may run before connect has succeeded.
    ''' </summary>
    Private Sub2 As Xdimax.Sub20 ' handle for Sub20 device

    ''' <summary>
    ''' Chosen by ConnectDaughterBoard. The unlocking, laser, low-power-mode and read/write code
    ''' reads it to pick bit masks and to decide whether to use the CFP MDIO path.
    ''' </summary>
    Private currentDaughterFormFactor As DaughterFormFactor 'Reps type of board type for daughter coder
    ''' <summary>
    ''' Port found by the last successful GetCorrectPort. TurnPowerOn, SkipPort and
    ''' CheckForSkippingRemoval act on it.
    ''' </summary>
    Private currentDaughterPort As BoardPort ' Depicts what port is currently being used

    ''' <summary>
    ''' Ports already used in the current run. CheckPort refuses them, so successive
    ''' ConnectDaughterBoard calls move on to the next matching board. ResetUsedPorts empties the
    ''' list.
    ''' </summary>
    Private currentPortsInUse As List(Of BoardPort) = New List(Of BoardPort) ' Which ports are currently being used
    ''' <summary>
    ''' Set by CheckMethodFormFactor when there are fewer matching boards than modules. While it is
    ''' True, every ConnectDaughterBoard call clears the used list so the same board can be found
    ''' again, and CheckForSkippingRemoval always returns False.
    ''' </summary>
    Private reusePort As Boolean = False        ' need to work around port for multiple modules
    ''' <summary>
    ''' Starts at 1. CheckMethodFormFactor raises it to the number of matching boards when there are
    ''' two or more. ConnectDaughterBoard compares usedPortCount against it to decide when to start
    ''' the port search over.
    ''' </summary>
    Private maxModuleCount As Object = 1 ' Max number of modules allowed at once
    ''' <summary>
    ''' Ports marked as used since the last reset. SkipPort and CheckForSkippingRemoval each add
    ''' one, and ResetUsedPorts sets it back to 0.
    ''' </summary>
    Private usedPortCount As Object = 0

    ' Port definition
    Public Enum BoardPort
        ''' <summary>
        ''' One has value 0, so the number shown to the operator is the value plus 1. ConnectPortX
        ''' has no select bit for All or None, while PowerOnPortX and PowerOffPortX treat them
        ''' specially.
        ''' </summary>
        One
        Two
        Three
        Four
        Five
        All
        None
    End Enum

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Returns the enum member's name, for example "CFP4". rdI2CBytes and WriteI2C test this text
    ''' for "CFP" to choose MDIO access, and only the four CFP members contain that text.
    ''' </summary>
    Public ReadOnly Property GetDaughterFormFactor As String Implements intCodingBoxDll.GetDaughterFormFactor
        Get
            Return currentDaughterFormFactor.ToString
        End Get
    End Property


    ' Check Gpio status
    Public ReadOnly Property ModuleNotInserted As Boolean Implements intCodingBoxDll.ModuleNotInserted
        Get
            ' GetDaughterGPIO reads two status bytes from the selected port. Bit 0 of the second
            ' byte set means no module is seated. This property reports that bit without checking
            ' what type of board is fitted.
            Dim GPIO As Byte() = GetDaughterGPIO()
            Dim ModuleStatus As Byte = GPIO(1)
            ModuleStatus = ModuleStatus And &H1

            If ModuleStatus = 1 Then
                Return True
            End If

            Return False
        End Get
    End Property

    ''' <summary>
    ''' Sets or clears unlock-pin bits in byte 0 of the given array and returns that same array;
    ''' arrays are references, so the caller's array is changed as well. A pin whose value equals 1
    ''' gets its bit set and any other value clears it. Bit positions follow
    ''' currentDaughterFormFactor: SFP-DD pins 15 and 35 use bits 0 and 1, SFP pins 16 and 15 use
    ''' bits 6 and 7, QSFP pins 28 and 10 use bits 6 and 7, and QSFP-DD pin 10 uses bit 7.
    ''' </summary>
    Private Function DetermineGPIOForHardwareUnlocking(GPIO As Byte(), pinsToUnlock As Dictionary(Of String, String)) As Byte()
        Dim modifiedGPIO As Byte() = GPIO
        ' A pin request on a board whose serial did not enable hardware locking is rejected before
        ' any bit changes. An empty dictionary always passes and leaves byte 0 as it was given.
        If pinsToUnlock.Count > 0 And Not hardwareLockingSupport Then
            Throw New Exception("Pin command not supported (Contact Engineering)")
        End If
        Select Case currentDaughterFormFactor
            Case DaughterFormFactor.SFPDD
                ' See GPIO pins
                ' 15 and 35
                For Each pinToUnlock As KeyValuePair(Of String, String) In pinsToUnlock
                    Dim currentCont As String = pinToUnlock.Key
                    ' Keys must match the pin number text exactly. Example on SFP-DD: key "15"
                    ' with value "1" turns byte 0 from 0x00 into 0x01.
                    If currentCont = CStr(HardwareUnlockingPins.Fifteen) Then
                        If pinToUnlock.Value = 1 Then
                            modifiedGPIO(0) = modifiedGPIO(0) Or &H1
                        Else
                            ' And &HFE clears only bit 0; for example 0x03 becomes 0x02, and pin
                            ' 35's bit is kept.
                            modifiedGPIO(0) = modifiedGPIO(0) And &HFE 'Complement
                        End If
                    ElseIf currentCont = CStr(HardwareUnlockingPins.ThirtyFive) Then
                        If pinToUnlock.Value = 1 Then
                            modifiedGPIO(0) = modifiedGPIO(0) Or &H2
                        Else
                            modifiedGPIO(0) = modifiedGPIO(0) And &HFD 'Complement
                        End If
                    Else
                        ' A key naming a pin that this form factor does not route throws. Pins
                        ' handled earlier in the same dictionary are already applied to the array
                        ' by then.
                        Throw New Exception("Pin command not supported (Contact Engineering)")
                    End If
                Next
            Case DaughterFormFactor.SFP
                ' See GPIO pins
                ' 15 and 16
                For Each pinToUnlock As KeyValuePair(Of String, String) In pinsToUnlock
                    Dim currentCont As String = pinToUnlock.Key
                    If currentCont = CStr(HardwareUnlockingPins.Sixteen) Then
                        If pinToUnlock.Value = 1 Then
                            ' Example: starting from 0x00, pin 16 on and pin 15 on leave byte 0 at
                            ' 0xC0.
                            modifiedGPIO(0) = modifiedGPIO(0) Or &H40
                        Else
                            modifiedGPIO(0) = modifiedGPIO(0) And &HBF 'Complement
                        End If
                    ElseIf currentCont = CStr(HardwareUnlockingPins.Fifteen) Then
                        If pinToUnlock.Value = 1 Then
                            modifiedGPIO(0) = modifiedGPIO(0) Or &H80
                        Else
                            modifiedGPIO(0) = modifiedGPIO(0) And &H7F 'Complement
                        End If
                    Else
                        Throw New Exception("Pin command not supported (Contact Engineering)")
                    End If
                Next
            Case DaughterFormFactor.QSFP
                ' See GPIO pins
                ' 28 and 10
                For Each pinToUnlock As KeyValuePair(Of String, String) In pinsToUnlock
                    Dim currentCont As String = pinToUnlock.Key
                    ' QSFP uses the same two bit positions as SFP, but for pins 28 and 10.
                    If currentCont = CStr(HardwareUnlockingPins.TwentyEight) Then
                        If pinToUnlock.Value = 1 Then
                            modifiedGPIO(0) = modifiedGPIO(0) Or &H40
                        Else
                            modifiedGPIO(0) = modifiedGPIO(0) And &HBF 'Complement
                        End If
                    ElseIf currentCont = CStr(HardwareUnlockingPins.Ten) Then
                        If pinToUnlock.Value = 1 Then
                            modifiedGPIO(0) = modifiedGPIO(0) Or &H80
                        Else
                            modifiedGPIO(0) = modifiedGPIO(0) And &H7F 'Complement
                        End If
                    Else
                        Throw New Exception("Pin command not supported (Contact Engineering)")
                    End If
                Next
            Case DaughterFormFactor.QSFPDD
                ' See GPIO pins
                ' 10
                For Each pinToUnlock As KeyValuePair(Of String, String) In pinsToUnlock
                    Dim currentCont As String = pinToUnlock.Key
                    ' Only pin 10 is routed on QSFP-DD, so a request for pin 28 here throws.
                    If currentCont = CStr(HardwareUnlockingPins.Ten) Then
                        If pinToUnlock.Value = 1 Then
                            modifiedGPIO(0) = modifiedGPIO(0) Or &H80
                        Else
                            modifiedGPIO(0) = modifiedGPIO(0) And &H7F 'Complement
                        End If
                    Else
                        Throw New Exception("Pin command not supported (Contact Engineering)")
                    End If
                Next
        End Select
        ' OSFP and OSFPRHS boards are also passed here by ConfigureDaughterBoard, but no case
        ' matches them, so their bits come back exactly as given.
        Return modifiedGPIO
    End Function

    ''' <summary>
    ''' Checks every port marked as used. Each one is selected and powered, given 200 ms, read for
    ''' the module-absent bit, then powered off. Returns False at the first port that holds a
    ''' module, and True when all are empty, including when no port is marked. Afterwards the last
    ''' port checked stays selected, which need not be currentDaughterPort.
    ''' </summary>
    Public ReadOnly Property ModuleNotInsertedInCurrentPorts As Boolean
        Get
            For Each port As BoardPort In currentPortsInUse
                ConnectPortX(port)
                PowerOnPortX(port)
                waitFor(200)
                Dim GPIO As Byte() = GetDaughterGPIO()
                Dim ModuleStatus As Byte = GPIO(1)
                ModuleStatus = ModuleStatus And &H1
                PowerOffPortX(port)
                If ModuleStatus <> 1 Then
                    Return False
                End If
            Next
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns False only when the selected board's serial contains "DB-SFP" followed by three
    ''' spaces and a module is seated; every other board gives True. The space padding keeps
    ''' DB-SFP-DD boards from matching.
    ''' </summary>
    Public ReadOnly Property SFPNotInserted As Boolean Implements intCodingBoxDll.SFPNotInserted
        Get
            Dim GPIO As Byte() = GetDaughterGPIO()
            Dim ModuleStatus As Byte = GPIO(1)
            ModuleStatus = ModuleStatus And &H1
            If GetDaughterBoardSerialNumber.Contains("DB-SFP   ") And Not ModuleStatus = 1 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same rule as the SFP check, matched against the SFP-DD board text.
    ''' </summary>
    Public ReadOnly Property SFPDDNotInserted As Boolean Implements intCodingBoxDll.SFPDDNotInserted
        Get
            Dim GPIO As Byte() = GetDaughterGPIO()
            Dim ModuleStatus As Byte = GPIO(1)
            ModuleStatus = ModuleStatus And &H1
            If GetDaughterBoardSerialNumber.Contains("DB-SFP-DD") And Not ModuleStatus = 1 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property
    Public ReadOnly Property XFPNotInserted As Boolean Implements intCodingBoxDll.XFPNotInserted
        Get
            Dim GPIO As Byte() = GetDaughterGPIO()
            Dim ModuleStatus As Byte = GPIO(1)
            ModuleStatus = ModuleStatus And &H1
            ' Padded like the SFP text, so only XFP boards whose serial carries those trailing
            ' spaces match.
            If GetDaughterBoardSerialNumber.Contains("DB-XFP   ") And Not ModuleStatus = 1 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property
    Public ReadOnly Property QSFPNotInserted As Boolean Implements intCodingBoxDll.QSFPNotInserted
        Get
            Dim GPIO As Byte() = GetDaughterGPIO()
            Dim ModuleStatus As Byte = GPIO(1)
            ModuleStatus = ModuleStatus And &H1
            ' "DB-QSFP" is also the start of "DB-QSFP-DD", so a seated module on either board type
            ' returns False here.
            If GetDaughterBoardSerialNumber.Contains("DB-QSFP") And Not ModuleStatus = 1 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property QSFPDDNotInserted As Boolean Implements intCodingBoxDll.QSFPDDNotInserted
        Get
            Dim GPIO As Byte() = GetDaughterGPIO()
            Dim ModuleStatus As Byte = GPIO(1)
            ModuleStatus = ModuleStatus And &H1
            ' Only QSFP-DD boards match this longer text, so a plain QSFP board gives True.
            If GetDaughterBoardSerialNumber.Contains("DB-QSFP-DD") And Not ModuleStatus = 1 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property
    Public ReadOnly Property GBICNotInserted As Boolean Implements intCodingBoxDll.GBICNotInserted
        Get
            Dim GPIO As Byte() = GetDaughterGPIO()
            Dim ModuleStatus As Byte = GPIO(1)
            ModuleStatus = ModuleStatus And &H1

            ' Same module-absent rule; any board other than a GBIC board returns True, whatever
            ' the status bit says.
            If GetDaughterBoardSerialNumber.Contains("DB-GBIC") And Not ModuleStatus = 1 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property X2NotInserted As Boolean Implements intCodingBoxDll.X2NotInserted
        Get
            Dim GPIO As Byte() = GetDaughterGPIO()
            Dim ModuleStatus As Byte = GPIO(1)
            ModuleStatus = ModuleStatus And &H1

            ' Same rule for X2 boards; the status bit is only consulted when the serial matches.
            If GetDaughterBoardSerialNumber.Contains("DB-X2") And Not ModuleStatus = 1 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property XenpakNotInserted As Boolean Implements intCodingBoxDll.XenpakNotInserted
        Get
            Dim GPIO As Byte() = GetDaughterGPIO()
            Dim ModuleStatus As Byte = GPIO(1)
            ModuleStatus = ModuleStatus And &H1

            ' Same rule for XENPAK boards.
            If GetDaughterBoardSerialNumber.Contains("DB-XENPAK") And Not ModuleStatus = 1 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property
    Public ReadOnly Property CFP1NotInserted As Boolean Implements intCodingBoxDll.CFP1NotInserted
        Get
            Dim GPIO As Byte() = GetDaughterGPIO()
            Dim ModuleStatus As Byte = GPIO(1)
            ModuleStatus = ModuleStatus And &H1

            ' Same rule for CFP1 boards; the other CFP boards do not contain this text, so they
            ' return True.
            If GetDaughterBoardSerialNumber.Contains("DB-CFP1") And Not ModuleStatus = 1 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property CFP2NotInserted As Boolean Implements intCodingBoxDll.CFP2NotInserted
        Get
            Dim GPIO As Byte() = GetDaughterGPIO()
            Dim ModuleStatus As Byte = GPIO(1)
            ModuleStatus = ModuleStatus And &H1

            ' Same rule for CFP2 boards.
            If GetDaughterBoardSerialNumber.Contains("DB-CFP2") And Not ModuleStatus = 1 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property CFP4NotInserted As Boolean Implements intCodingBoxDll.CFP4NotInserted
        Get
            Dim GPIO As Byte() = GetDaughterGPIO()
            Dim ModuleStatus As Byte = GPIO(1)
            ModuleStatus = ModuleStatus And &H1

            ' Same rule for CFP4 boards.
            If GetDaughterBoardSerialNumber.Contains("DB-CFP4") And Not ModuleStatus = 1 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property CFP8NotInserted As Boolean Implements intCodingBoxDll.CFP8NotInserted
        Get
            Dim GPIO As Byte() = GetDaughterGPIO()
            Dim ModuleStatus As Byte = GPIO(1)
            ModuleStatus = ModuleStatus And &H1

            ' Same rule for CFP8 boards.
            If GetDaughterBoardSerialNumber.Contains("DB-CFP8") And Not ModuleStatus = 1 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Ignores the module-absent bit. On an SFP board it reads one byte at offset &amp;H44 of
    ''' device &amp;H50 instead: "00" reports not inserted and any other value reports inserted. Any
    ''' other board always returns True.
    ''' </summary>
    Public ReadOnly Property GPONNotInserted As Boolean Implements intCodingBoxDll.GPONNotInserted
        Get
            Dim GPIO As Byte() = GetDaughterGPIO()
            Dim ModuleStatus As Byte = GPIO(1)
            ModuleStatus = ModuleStatus And &H1

            ' GPON does not have GPIO but on EQC board we use an SFP inserted only to read memory locations that we need
            If GetDaughterBoardSerialNumber.Contains("DB-SFP   ") Then
                Dim newLBC As String = ReadI2C(&H50, &H44, 1)
                ' ReadI2C returns two uppercase hex digits per byte, so a single zero byte reads
                ' as "00".
                Return IIf(newLBC.Equals("00"), True, False)
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property OSFPNotInserted As Boolean Implements intCodingBoxDll.OSFPNotInserted
        Get
            Dim GPIO As Byte() = GetDaughterGPIO()
            Dim ModuleStatus As Byte = GPIO(1)
            ModuleStatus = ModuleStatus And &H1

            ' "DB-OSFP" is also the start of "DB-OSFPRHS", so a seated module in an OSFPRHS board
            ' makes this return False as well.
            If GetDaughterBoardSerialNumber.Contains("DB-OSFP") And Not ModuleStatus = 1 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property OSFPRHSNotInserted As Boolean Implements intCodingBoxDll.OSFPRHSNotInserted
        Get
            Dim GPIO As Byte() = GetDaughterGPIO()
            Dim ModuleStatus As Byte = GPIO(1)
            ModuleStatus = ModuleStatus And &H1

            If GetDaughterBoardSerialNumber.Contains("DB-OSFPRHS") And Not ModuleStatus = 1 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public Property connected() As Boolean Implements intCodingBoxDll.connected
        Get
            Return boxConnected
        End Get
        Set(value As Boolean)
            boxConnected = value
        End Set
    End Property

    ''' <summary>
    ''' Opens adapter index 0, applies the bit-bang I2C configuration, sets the GPIO directions,
    ''' then drives bit 11 high (2048 is &amp;H800, used as both value and mask). The function
    ''' returns Integer, so the Boolean results convert: False becomes 0 and True becomes -1.
    ''' </summary>
    Public Function connect() As Integer Implements intCodingBoxDll.connect
        Try
            Dim device As Integer = 0

            'Sub20
            Sub2 = New Xdimax.Sub20
            ' Try to open and initialize Sub20 device
            If (Sub2.Open(device) = True) Then
                ' Connect to device at address device.
                Console.WriteLine("Connected to Sub20Box")
            Else
                ' Connection error
                ' Use GetLastError() function to get details.
                Console.WriteLine("Failed to connect to Sub20Box")
                Return False
            End If

            ' ConnectPortX applies this same bit-bang configuration again after every port switch.
            Sub2.I2C_BB_SetConfig(3, 300)

            ' If the direction setup fails, the function returns before connected is set, so the
            ' box stays reported as disconnected and the adapter is closed again.
            If Sub2.GPIO_SetConfig(&H4F02C7F, UInt32.MaxValue) = True Then
                ' Direction config succeeded
                Console.WriteLine("Set input and output for Sub20Box")
            Else
                ' Direction config failed
                ' Use GetLastError() function to get details.
                Console.WriteLine("Failed to set input and output for Sub20Box")
                Sub2.Close()
                Return False
            End If

            'Set Direction Based on .ini file
            Sub2.GPIO_Write(2048, 2048)
            ' Set through the property, so the backing field and the value returned below agree.
            connected = True

        Catch ex As Exception
            MsgBox(ex.Message)
            Console.Write(ex.StackTrace)
            Return False
        End Try
        Return connected
    End Function


    ' Empty the list keeping track of used ports
    ' To be used prior to starting test again
    Public Sub ResetUsedPorts() Implements intCodingBoxDll.ResetUsedPorts
        ' After clearing, CheckPort may choose any port again, and ConnectDaughterBoard's
        ' max-count test counts up from zero.
        currentPortsInUse.Clear()
        usedPortCount = 0
    End Sub

    ' Do not test port
    Public Sub SkipPort() Implements intCodingBoxDll.SkipPort
        ' Marks currentDaughterPort as used without testing it, so the next search passes over it.
        ' Calling it twice for the same port adds a second entry and counts twice.
        currentPortsInUse.Add(Me.currentDaughterPort)
        usedPortCount += 1
    End Sub

    ''' <summary>
    ''' Finds a board of the requested form factor on a free port, shows its number in portLabel and
    ''' configures it with pinsToUnlock. The steps are: possibly reset the used ports, map
    ''' formFactor to a serial fragment and an enum member, search the ports forward or in reverse,
    ''' then call ConfigureDaughterBoard. Returns False when no free board matches or configuration
    ''' fails.
    ''' </summary>
    Public Function ConnectDaughterBoard(formFactor As String, configType As String, portLabel As Label, pinsToUnlock As Dictionary(Of String, String)) As Boolean Implements intCodingBoxDll.ConnectDaughterBoard
        ' If new DUT or breakout test or formfactor at max usage do not reuse port
        ' Or different sides
        ' Skipped Port
        ' Otherwise MessageBox
        If reusePort Or (configType.Equals("Normal") And usedPortCount = maxModuleCount) Or configType.Equals("Side A") Or configType.Equals("Breakout X") Or configType.Equals("Breakout A") Then
            ' Example: with maxModuleCount 2 and configType "Normal", two CheckForSkippingRemoval
            ' calls bring usedPortCount to 2, so the list is cleared and the search starts again
            ' from the first port.
            ResetUsedPorts()
        End If

        Try
            ' This padded default is searched only when formFactor matches no case below. In that
            ' case currentDaughterFormFactor keeps whatever value it already had.
            Dim DaughterType As String = "DB-SFP    "
            Select Case formFactor
                Case "SFP", "CSFP"
                    ' The text has no padding, so a board whose serial contains "DB-SFP-DD" also
                    ' satisfies an SFP search.
                    DaughterType = "DB-SFP"
                    currentDaughterFormFactor = DaughterFormFactor.SFP
                Case "SFP-DD"
                    DaughterType = "DB-SFP-DD"
                    currentDaughterFormFactor = DaughterFormFactor.SFPDD
                Case "CFP1"
                    DaughterType = "DB-CFP1"
                    currentDaughterFormFactor = DaughterFormFactor.CFP1
                Case "CFP2"
                    DaughterType = "DB-CFP2"
                    currentDaughterFormFactor = DaughterFormFactor.CFP2
                Case "CFP4"
                    DaughterType = "DB-CFP4"
                    currentDaughterFormFactor = DaughterFormFactor.CFP4
                Case "CFP8"
                    DaughterType = "DB-CFP8"
                    currentDaughterFormFactor = DaughterFormFactor.CFP8
                Case "GBIC"
                    DaughterType = "DB-GBIC"
                    currentDaughterFormFactor = DaughterFormFactor.GBIC
                Case "X2"
                    DaughterType = "DB-X2"
                    currentDaughterFormFactor = DaughterFormFactor.X2
                Case "XENPAK"
                    DaughterType = "DB-XENPAK"
                    currentDaughterFormFactor = DaughterFormFactor.XENPAK
                Case "XFP"
                    ' The trailing spaces are part of the text, so the board serial must contain
                    ' them for the XFP search to match.
                    DaughterType = "DB-XFP    "
                    currentDaughterFormFactor = DaughterFormFactor.XFP
                Case "QSFP"
                    DaughterType = "DB-QSFP"
                    currentDaughterFormFactor = DaughterFormFactor.QSFP
                Case "Q/SFP"
                    DaughterType = "DB-QSFP"
                    ' By default a Q/SFP product is searched for on a QSFP board; the check below
                    ' can switch it to SFP.
                    currentDaughterFormFactor = DaughterFormFactor.QSFP
                    ' This is a check for breakout testing Q/SFP
                    ' Inserting an Q/SFP with 1x4 requires different port configuration 
                    ' Change Daughter Board Type to SFP
                    ' Except normal on QSFP Side for Q/SFP
                    If configType.Equals("Breakout 1") Or configType.Equals("Breakout 2") Or
                        configType.Equals("Breakout 3") Or configType.Equals("Breakout 4") Or
                        (formFactor.Equals("Q/SFP") AndAlso configType.Equals("Side B")) Then
                        ' Breakout 1 to 4 and Side B search for an SFP board and configure it as
                        ' SFP. The Equals test inside this case always holds, because the case
                        ' already matched "Q/SFP".
                        DaughterType = "DB-SFP"
                        currentDaughterFormFactor = DaughterFormFactor.SFP
                    End If
                Case "QSFP-DD", "QSFP-DD / OSFP"
                    DaughterType = "DB-QSFP-DD"
                    ' "QSFP-DD / OSFP" is handled exactly like QSFP-DD. Only Breakout 1 to 4
                    ' switch to SFP here; Side B keeps the QSFP-DD board.
                    currentDaughterFormFactor = DaughterFormFactor.QSFPDD
                    ' This is a check for breakout testing Q/SFP-DD
                    ' Inserting an Q/SFP-DD with 1x4 or 1x2 requires different port configuration 
                    ' Change Daughter Board Type to SFP
                    ' Except normal on QSFP Side for Q/SFP
                    If configType.Equals("Breakout 1") Or configType.Equals("Breakout 2") Or
                        configType.Equals("Breakout 3") Or configType.Equals("Breakout 4") Then
                        DaughterType = "DB-SFP"
                        currentDaughterFormFactor = DaughterFormFactor.SFP
                    End If
                Case "OSFP"
                    DaughterType = "DB-OSFP"
                    currentDaughterFormFactor = DaughterFormFactor.OSFP
                Case "OSFPRHS"
                    DaughterType = "DB-OSFPRHS"
                    currentDaughterFormFactor = DaughterFormFactor.OSFPRHS
            End Select

            ' No reversing for QSFP Breakout test or Normal Test
            Dim invert As Boolean = False
            If configType.Equals("Side B") Then
                ' Side B searches from port Five down to One. Example: with matching boards on
                ' ports 1 and 4, Side A picks port 1 and Side B picks port 4.
                invert = True
            End If

            If Not GetCorrectPort(DaughterType, invert, portLabel) Then
                ' GetCorrectPort has already cleared the label. After a breakout switch the
                ' message names SFP rather than the requested form factor.
                MessageBox.Show("Missing Board: " & currentDaughterFormFactor.ToString)
                Return False
            End If
            ' Configuration goes to the port GetCorrectPort left selected. CheckPort switched that
            ' port's power bit off again after reading its serial.
            If ConfigureDaughterBoard(currentDaughterFormFactor, pinsToUnlock) Then
                Console.WriteLine("Configure Port One set up successful")
            Else
                Console.WriteLine("Configure Port One set up failed")
                Return False
            End If
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Console.Write(ex.StackTrace)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Tries the five ports in the given order; the first free port whose serial contains
    ''' expectedSerial wins, and sets currentDaughterPort and the label. If none match, the label is
    ''' blanked and currentDaughterPort keeps its earlier value.
    ''' </summary>
    Private Function GetCorrectPort(expectedSerial As String, reversed As Boolean, portLabel As Label) As Boolean
        Dim boardPorts

        If Not reversed Then
            boardPorts = New BoardPort() {BoardPort.One, BoardPort.Two, BoardPort.Three, BoardPort.Four, BoardPort.Five}
        Else
            boardPorts = New BoardPort() {BoardPort.Five, BoardPort.Four, BoardPort.Three, BoardPort.Two, BoardPort.One}
        End If

        'Loop over ports
        For Each port As BoardPort In boardPorts
            If CheckPort(expectedSerial, port) Then
                currentDaughterPort = port
                ' Example: BoardPort.Three has value 2, so the label shows "Port 3".
                portLabel.Text = "Port " & (currentDaughterPort + 1).ToString
                Return True
            End If
        Next

        portLabel.Text = ""
        Return False
    End Function

    ''' <summary>
    ''' Selects and powers the port, reads its board serial, then powers it off. If selecting the
    ''' port fails, the serial stays empty and matches nothing. Every call also overwrites
    ''' hardwareLockingSupport.
    ''' </summary>
    Private Function CheckPort(expectedSerial As String, port As BoardPort) As Boolean
        Dim serialNumber As String = ""

        If ConnectPortX(port) Then
            serialNumber = GetDaughterBoardSerialNumber()
            PowerOffPortX(port)
        End If

        ' And binds tighter than Or, so the flag is set when the serial contains "HW", or when it
        ' contains "SFP-DD" but not "QSFP-DD". For example "DB-OSFP+HW" sets it and "DB-QSFP-DD"
        ' clears it.
        If serialNumber.Contains("HW") Or serialNumber.Contains("SFP-DD") And Not serialNumber.Contains("QSFP-DD") Then
            hardwareLockingSupport = True
        Else
            hardwareLockingSupport = False
        End If

        ' If the correct type of board and not already being tested on
        If serialNumber.Contains(expectedSerial) And Not currentPortsInUse.Contains(port) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reads 23 bytes from device &amp;H50, starting at register 0, on the selected port and
    ''' decodes them as ASCII, which turns bytes above 127 into '?'. The result is therefore always
    ''' 23 characters long, and CheckDaughterboardFormFactor relies on that when it cuts the text at
    ''' character 13.
    ''' </summary>
    Public Function GetDaughterBoardSerialNumber() As String Implements intCodingBoxDll.GetDaughterBoardSerialNumber
        Dim outputBytes As Byte() = New Byte(22) {}

        Sub2.I2C_Read(&H50, &H0, 1, outputBytes)
        Dim daughterSerial As String = System.Text.Encoding.ASCII.GetString(outputBytes)

        Return daughterSerial
    End Function


    ''' <summary>
    ''' Writes a two-byte setup for the board type to register &amp;H6 of device &amp;H27. Boards
    ''' with unlock pins then get their pin bits in register &amp;H2, XFP, QSFP and QSFP-DD boards
    ''' get register &amp;H3 set, and SFP-DD boards get extra writes to device &amp;H23. Returns
    ''' False when the first write, the register &amp;H3 write or the device &amp;H23 writes fail.
    ''' </summary>
    Public Function ConfigureDaughterBoard(boardType As DaughterFormFactor, pinsToUnlock As Dictionary(Of String, String)) As Boolean
        Dim writeBytes As Byte() = Nothing
        ' Every enum member has a case here, so writeBytes is always assigned before the write.
        Select Case boardType
            Case DaughterFormFactor.SFP, DaughterFormFactor.GBIC
                writeBytes = New Byte() {7, 7}
            Case DaughterFormFactor.SFPDD
                writeBytes = New Byte() {7, 31}
            Case DaughterFormFactor.XFP
                writeBytes = New Byte() {7, 15}
            Case DaughterFormFactor.QSFP, DaughterFormFactor.QSFPDD, DaughterFormFactor.X2, DaughterFormFactor.XENPAK, DaughterFormFactor.OSFP, DaughterFormFactor.OSFPRHS
                writeBytes = New Byte() {7, 3}
            Case DaughterFormFactor.CFP1, DaughterFormFactor.CFP2
                writeBytes = New Byte() {63, 7}
            Case DaughterFormFactor.CFP4, DaughterFormFactor.CFP8
                writeBytes = New Byte() {7, 7}
        End Select

        ' If this write fails, nothing else is sent and the function returns False.
        Dim result As Boolean = Sub2.I2C_Write(&H27, &H6, 1, writeBytes)

        If result Then
            ' Configure module for break out (for Q/SFP and Q/SFP-DD and others if have HW control pins
            If boardType.Equals(DaughterFormFactor.SFP) Or boardType.Equals(DaughterFormFactor.QSFP) Or boardType.Equals(DaughterFormFactor.OSFP) Or boardType.Equals(DaughterFormFactor.OSFPRHS) Or boardType.Equals(DaughterFormFactor.QSFPDD) Then

                ' Starts from a zeroed pair, so every unlock bit that is not requested ends up
                ' cleared rather than kept from the board's current state.
                Dim GPIO As Byte() = New Byte(1) {}
                'See QSFP-DD CMIS automated manufacturing instruction and TOL20-1260
                Dim GPIOModified As Byte() = DetermineGPIOForHardwareUnlocking(GPIO, pinsToUnlock)

                ' Only byte 0 of the modified pair is sent.
                result = Sub2.I2C_Write(&H27, &H2, 1, New Byte() {GPIOModified(0)})

            End If
            If boardType.Equals(DaughterFormFactor.XFP) Or boardType.Equals(DaughterFormFactor.QSFP) Or boardType.Equals(DaughterFormFactor.QSFPDD) Then
                Dim setModuleSoftwareControl As Byte() = New Byte(0) {}
                Select Case boardType
                    Case DaughterFormFactor.XFP
                        setModuleSoftwareControl = New Byte() {0}
                    Case DaughterFormFactor.QSFP, DaughterFormFactor.QSFPDD
                        ' &H40 sets bit 6 and leaves every other register &H3 bit at 0; XFP writes
                        ' all zeros. The laser and low-power-mode methods later rewrite this
                        ' register from the board's status byte.
                        setModuleSoftwareControl = New Byte() {&H40}
                End Select

                Dim result1 As Boolean = Sub2.I2C_Write(&H27, &H3, 1, setModuleSoftwareControl)
                If Not result1 Then
                    Return False
                End If
            ElseIf boardType.Equals(DaughterFormFactor.SFPDD) Then
                ' SFP-DD boards get a zeroed pair written to register 6 of device &H23. Register 2
                ' then receives both bytes, with bits 0 and 1 taken from pins 15 and 35.
                Dim GPIO_SFPDD As Byte() = New Byte(1) {}
                Dim result1 As Boolean = Sub2.I2C_Write(&H23, &H6, 1, GPIO_SFPDD)

                'See QSFP-DD CMIS automated manufacturing instruction and TOL20-1260
                Dim GPIOModified As Byte() = DetermineGPIOForHardwareUnlocking(GPIO_SFPDD, pinsToUnlock)

                ' The write runs before AndAlso tests result1, so both writes always happen, and
                ' result1 stays True only if both succeeded.
                result1 = Sub2.I2C_Write(&H23, &H2, 1, GPIOModified) AndAlso result1
                Dim dataCheck As Byte() = New Byte(1) {}
                Sub2.I2C_Read(&H23, &H0, 1, dataCheck)

                If Not result1 Then
                    Return False
                End If

            End If
            Return True
        End If

        Return False
    End Function


    ''' <summary>
    ''' Maps the port to one of GPIO bits 0 to 4, or all five (&amp;H1F) for All. Value and mask are
    ''' the same bits, so only those power bits are driven high. None returns True without touching
    ''' the adapter.
    ''' </summary>
    Public Function PowerOnPortX(boardPort As BoardPort) As Boolean
        Dim i2cPortBit As UInt32
        Select Case boardPort
            Case BoardPort.One
                i2cPortBit = &H1
            Case BoardPort.Two
                i2cPortBit = &H2
            Case BoardPort.Three
                i2cPortBit = &H4
            Case BoardPort.Four
                i2cPortBit = &H8
            Case BoardPort.Five
                i2cPortBit = &H10
            Case BoardPort.All
                i2cPortBit = &H1F
            Case BoardPort.None
                Return True
        End Select

        If Sub2.GPIO_Write(i2cPortBit, i2cPortBit) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Writes 0 under the port's mask. None is treated like All here and powers off all five ports,
    ''' whereas PowerOnPortX does nothing for None.
    ''' </summary>
    Public Function PowerOffPortX(boardPort As BoardPort) As Boolean
        Dim i2cPortBit As UInt32
        Select Case boardPort
            Case BoardPort.One
                i2cPortBit = &H1
            Case BoardPort.Two
                i2cPortBit = &H2
            Case BoardPort.Three
                i2cPortBit = &H4
            Case BoardPort.Four
                i2cPortBit = &H8
            Case BoardPort.Five
                i2cPortBit = &H10
            Case BoardPort.All, BoardPort.None
                i2cPortBit = &H1F
        End Select

        If Sub2.GPIO_Write(0, i2cPortBit) Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Selects the port's I2C path using one of four high bits, or bit 6 for port Five. The mask
    ''' covers all five select bits, so the other paths are cleared in the same write. The port is
    ''' then powered and the bit-bang I2C setup is applied again. For All or None the select value
    ''' stays 0, which deselects every path; All then powers every port and None powers nothing.
    ''' </summary>
    Public Function ConnectPortX(boardPort As BoardPort) As Boolean
        Dim i2cPortBit As UInt32
        Dim otherBitsShouldBeSetOrNotSet As UInt32 = &HF00040
        Select Case boardPort
            Case BoardPort.One
                i2cPortBit = &H800000
            Case BoardPort.Two
                i2cPortBit = &H400000
            Case BoardPort.Three
                i2cPortBit = &H200000
            Case BoardPort.Four
                i2cPortBit = &H100000
            Case BoardPort.Five
                i2cPortBit = &H40
        End Select

        ' Example: port Two writes &H400000 under &HF00040, which sets bit 22 and clears bits 23,
        ' 21, 20 and 6.
        If Not Sub2.GPIO_Write(i2cPortBit, otherBitsShouldBeSetOrNotSet) Then
            Return False
        Else
            If Not PowerOnPortX(boardPort) Then
                Return False
            End If

            Sub2.I2C_BB_SetConfig(3, 300)

            Return True
        End If
    End Function


    ''' <summary>
    ''' Returns two uppercase hex digits per byte read, for example bytes 0x0A and 0xFF give "0AFF".
    ''' </summary>
    Public Function ReadI2C(I2cAddress As Integer, offset As Byte, length As Integer, Optional byteWriteSize As Integer = 1, Optional addressSize As Integer = 1) As String Implements intCodingBoxDll.ReadI2C
        Return ByteArrayToHex(rdI2CBytes(I2cAddress, offset, length, byteWriteSize, addressSize))
    End Function

    ''' <summary>
    ''' Reads length bytes starting at offset. CFP boards are read over MDIO one register per byte;
    ''' all other boards use a bit-bang I2C read with retries. The result array holds length times
    ''' addressSize bytes.
    ''' </summary>
    Public Function rdI2CBytes(ByVal I2cAddress As Integer, offset As Byte, length As Integer, Optional byteWriteSize As Integer = 1, Optional addressSize As Integer = 1) As Byte() Implements intCodingBoxDll.rdI2CBytes

        Dim result As Byte() = New Byte(((length * addressSize) - 1)) {}

        If byteWriteSize > length Then
            byteWriteSize = length
        End If
        'Overriding above (CFP4 reading errors)
        byteWriteSize = length

        'CFP bytewrite set to 1 (reading errors when writing more than 1 byte at a time)
        If GetDaughterFormFactor.Contains("CFP") Then
            For i2cDataIndex = 0 To length - 1
                ' Calculate which actual register to read, e.g. In a 2 byte register I2C_Address = &h3200 e.g 3200 + ofset passed in + 0 or 1 depending on which datum we are passing
                Dim register As Integer = (I2cAddress + offset + i2cDataIndex)
                ' Set up address which indicated which register to write to
                CustomMdio45_Address(&H0, &H1, register)     ' Set register number
                ' Read data from Coder
                Dim readValue As Integer
                ' The register value comes back through readValue, which is passed by reference.
                Sub2.Mdio45_Read(&H0, &H1, readValue)
                If addressSize > 1 Then
                    Dim bytes As Byte() = BitConverter.GetBytes(readValue)
                    ' BitConverter gives the low byte first on little-endian machines, so this
                    ' stores the high byte of the register first, at the register's own pair.
                    result(i2cDataIndex * addressSize + 0) = bytes(1)
                    result(i2cDataIndex * addressSize + 1) = bytes(0)
                Else
                    ' The Integer is converted to Byte here, so the register value must lie
                    ' between 0 and 255 for the conversion to succeed.
                    result(i2cDataIndex) = readValue
                End If
            Next
        Else ' Used for SFP As CFP adds a level of complication
            For iDataIndex = 0 To length - 1 Step byteWriteSize
                Dim rdData As Byte() = New Byte(byteWriteSize - 1) {}
                Dim rdStatus As Object = False
                Dim RdI2CRetries As Integer = 0
                ' Up to five attempts. The first two run back to back, and the third, fourth and
                ' fifth each wait 200 ms first.
                While rdStatus = False And RdI2CRetries < 5
                    If RdI2CRetries > 1 Then
                        waitFor(200)
                    End If
                    ' The fourth argument is always 1, whatever addressSize was passed.
                    rdStatus = Sub2.I2C_BB_Read(&H0, I2cAddress, offset + iDataIndex, 1, rdData)
                    RdI2CRetries += 1
                End While

                Dim tmpDataIndex As Integer = 0
                ' If all five attempts fail, rdData is still zero-filled, and those zeros are
                ' copied into the result without any error.
                For Each dataByte In rdData
                    result(iDataIndex + tmpDataIndex) = dataByte
                    tmpDataIndex += 1
                Next
            Next
        End If

        Return result
    End Function
    ' Added for SFPDD
    Public Function WriteI2C(I2CWriteAddress As Integer, offset As Byte, Data As Byte()) As Integer Implements intCodingBoxDll.WriteI2C
        Dim retValue As Integer = 0
        If GetDaughterFormFactor.Contains("CFP") Then
            'Cycle through data, (note only ever writes 1 byte at a time when CFP broken out bytewise)
            For dataIndex = 0 To Data.Length - 1
                ' Each byte becomes the register value, widened to an Integer.
                Dim wrDataBuf As Integer = Data(dataIndex)
                ' Calculate which actual register to write to, e.g. In a 2 byte register I2C_Address = &h3200 e.g 3200 + ofset passed in + 0 or 1 depending on which datum we are passing
                Dim register As Integer = (I2CWriteAddress + offset + dataIndex)
                ' Set up address which indicated which register to write to
                CustomMdio45_Address(&H0, &H1, register)    ' Set port and register number
                ' After each write the address is set again and the register read back. A failed
                ' write returns immediately and leaves the later bytes unwritten; an empty Data
                ' array returns 0.
                retValue = CustomMdio45_Write(&H0, &H1, wrDataBuf)
                Dim readValue As Integer
                CustomMdio45_Address(&H0, &H1, register)
                Sub2.Mdio45_Read(&H0, &H1, readValue)
                ' A failed write leaves 0 here, and Not 0 is -1, which counts as true, so the loop
                ' exits and returns 0.
                If Not retValue Then
                    Return retValue
                End If
            Next dataIndex

        Else
            ' The whole Data array goes in one call starting at offset. A failure is only logged
            ' to the console and returned as 0.
            retValue = Sub2.I2C_BB_Write(&H0, I2CWriteAddress, offset, 1, Data)
            If Not retValue Then
                Console.WriteLine("failed to write to sub20 coder")
            End If
        End If
        Return retValue
    End Function

    ''' <summary>
    ''' Late-bound pass-through to the adapter's MDIO address call; the arguments are converted when
    ''' the call is made.
    ''' </summary>
    Private Function CustomMdio45_Address(ByVal portAddress, ByVal devAddress, ByVal address)
        Return Sub2.Mdio45_Address(portAddress, devAddress, address)
    End Function

    ''' <summary>
    ''' Late-bound pass-through to the adapter's MDIO write call; WriteI2C takes its result as the
    ''' write outcome.
    ''' </summary>
    Private Function CustomMdio45_Write(ByVal portAddress, ByVal devAddress, ByVal write)
        Return Sub2.Mdio45_Write(portAddress, devAddress, write)
    End Function

    ''' <summary>
    ''' Appends one line. StreamWriter with append set to True creates the file if it is missing,
    ''' but the folder must already exist or the constructor throws.
    ''' </summary>
    Private Sub LogToFile(ByVal toWrite As String)
        Dim filePath As String = "C:\Users\jdoe\Documents\CFPPC2Log\CFPLog.txt"
        Using writer As StreamWriter = New StreamWriter(filePath, True)
            writer.WriteLine(toWrite)
        End Using
    End Sub

    ''' <summary>
    ''' Reads 23 bytes from address 0 of the adapter's own EEPROM and decodes them as ASCII, so the
    ''' result is always 23 characters.
    ''' </summary>
    Public Function GetMainBoardSerialNumber() As String Implements intCodingBoxDll.GetMainBoardSerialNumber
        Dim outputBytes As Byte() = New Byte(22) {}

        Sub2.EEP_Read(0, outputBytes)
        Dim boardSerial = System.Text.Encoding.ASCII.GetString(outputBytes)
        Return boardSerial
    End Function

    ''' <summary>
    ''' Closes the adapter handle and marks the box disconnected; any later hardware call needs
    ''' connect first.
    ''' </summary>
    Public Sub Disconnect() Implements intCodingBoxDll.Disconnect
        Sub2.Close()
        connected = False
    End Sub

    Private Function ModuleInserted() As Boolean
        Dim GPIO As Byte() = GetDaughterGPIO()
        Dim moduleStatus As Byte = GPIO(1)

    End Function

    ''' <summary>
    ''' Reads two bytes from register 0 of device &amp;H27 on the selected port. The read's result
    ''' is not checked, so after a failed read the zero-filled array comes back; its module-absent
    ''' bit is 0, which the NotInserted checks take to mean a module is seated.
    ''' </summary>
    Private Function GetDaughterGPIO() As Byte()
        Dim outputByte As Byte() = New Byte(1) {}

        Sub2.I2C_Read(&H27, &H0, 1, outputByte)
        Return outputByte
    End Function

    ''' <summary>
    ''' Busy-waits while calling Application.DoEvents, so the UI stays responsive but other event
    ''' handlers can run and call into this class during the wait. Example: 200 gives a deadline 0.2
    ''' s ahead.
    ''' </summary>
    Public Sub waitFor(msToDelay, Optional ByVal I2cAddress = Nothing) Implements intCodingBoxDll.waitFor

        Dim waitTill = DateTime.Now.AddSeconds(msToDelay / 1000)
        Dim diff As TimeSpan
        Do
            diff = waitTill.Subtract(DateTime.Now)
            Application.DoEvents()
        Loop While diff.TotalSeconds > 0
        Return
    End Sub

    ''' <summary>
    ''' Same wait, but the exit clause is checked after each DoEvents and the wait returns as soon
    ''' as it is true. Because the test sits at the end of the loop, the clause is checked at least
    ''' once even when msToDelay is 0 or negative.
    ''' </summary>
    Public Sub waitForWithExitClause(msToDelay As Integer, exitClause As Func(Of Object), Optional ByVal I2cAddress As UInt16 = 0) Implements intCodingBoxDll.waitForWithExitClause
        Dim waitTill = DateTime.Now.AddSeconds(msToDelay / 1000)
        Dim diff As TimeSpan
        Do
            diff = waitTill.Subtract(DateTime.Now)
            Application.DoEvents()
            If exitClause.Invoke Then
                Return
            End If
        Loop While diff.TotalSeconds > 0
    End Sub

    Public Sub TurnPowerOn(ByRef powerOn As Boolean) Implements intCodingBoxDll.TurnPowerOn
        ' Powers only the port found by the last search; the other ports keep their power state.
        PowerOnPortX(currentDaughterPort)
        waitFor(200)
        powerOn = True
    End Sub

    Public Sub TurnPowerOff(ByRef powerOn As Boolean) Implements intCodingBoxDll.TurnPowerOff
        ' Powers off all five ports, not just the current one.
        PowerOffPortX(BoardPort.All)
        waitFor(200)
        powerOn = False
    End Sub

    ''' <summary>
    ''' Reads the board status byte, clears the laser-disable bit and writes the result to register
    ''' &amp;H3 of device &amp;H27. SFP, GBIC and CFP boards use bit 7 and XFP boards use bit 6.
    ''' QSFP, QSFP-DD, OSFP, OSFPRHS, X2 and XENPAK boards return at once without changing laserOn.
    ''' </summary>
    Public Sub TurnLaserOn(ByRef laserOn As Boolean) Implements intCodingBoxDll.TurnLaserOn
        Dim maskByte As Byte = 0
        Dim GPIO As Byte() = GetDaughterGPIO()
        Dim GPIOModuleStatus As Byte = GPIO(1)
        ' modifiedI2CChip = I2C_ADDRESS    &H4E = 4E ( this is the daughter board address line) and not 50 which is the address of the chip to query goes here
        ' Control byte = &H3 (TOL 20-1260)

        Select Case currentDaughterFormFactor
            Case DaughterFormFactor.SFP, DaughterFormFactor.GBIC, DaughterFormFactor.CFP1, DaughterFormFactor.CFP2, DaughterFormFactor.CFP4, DaughterFormFactor.CFP8
                maskByte = &H7F 'Complement
            Case DaughterFormFactor.XFP
                maskByte = &HBF 'Complement
            Case DaughterFormFactor.QSFP, DaughterFormFactor.QSFPDD, DaughterFormFactor.OSFP, DaughterFormFactor.OSFPRHS
                Exit Sub ' LBC BYTE 3
            Case DaughterFormFactor.X2, DaughterFormFactor.XENPAK
                Exit Sub
        End Select

        ' Turn laser on
        Dim modifiedGPIOStatus As Byte = GPIOModuleStatus And maskByte
        ' Example for an SFP board: status 0xC1 And 0x7F writes 0x41.
        Dim result = Sub2.I2C_Write(&H27, &H3, 1, {modifiedGPIOStatus})

        If Not result Then
            MessageBox.Show("Failed to turn Laser On")
        End If
        ' The flag is set even when the write failed, after the message has been shown.
        laserOn = True
    End Sub

    ''' <summary>
    ''' Mirror of TurnLaserOn: sets the same bit instead of clearing it, and skips the same form
    ''' factors.
    ''' </summary>
    Public Sub TurnLaserOff(ByRef laserOn As Boolean) Implements intCodingBoxDll.TurnLaserOff
        Dim maskByte As Byte = 0
        Dim GPIO As Byte() = GetDaughterGPIO()
        Dim GPIOModuleStatus As Byte = GPIO(1)
        ' modifiedI2CChip = I2C_ADDRESS    &H4E = 4E ( this is the daughter board address line) and not 50 which is the address of the chip to query goes here
        ' Control byte = &H3 (TOL 20-1260)

        Select Case currentDaughterFormFactor
            Case DaughterFormFactor.SFP, DaughterFormFactor.GBIC, DaughterFormFactor.CFP1, DaughterFormFactor.CFP2, DaughterFormFactor.CFP4, DaughterFormFactor.CFP8
                maskByte = &H80
            Case DaughterFormFactor.XFP
                maskByte = &H40
            Case DaughterFormFactor.QSFP, DaughterFormFactor.QSFPDD, DaughterFormFactor.OSFP, DaughterFormFactor.OSFPRHS
                Exit Sub ' LBC BYTE 3
            Case DaughterFormFactor.X2, DaughterFormFactor.XENPAK
                Exit Sub
        End Select

        ' Turn laser off
        Dim modifiedGPIOStatus As Byte = GPIOModuleStatus Or maskByte
        ' Example for an XFP board: status 0x01 Or 0x40 writes 0x41.
        Dim result = Sub2.I2C_Write(&H27, &H3, 1, {modifiedGPIOStatus})

        If Not result Then
            MessageBox.Show("Failed to turn Laser Off")
        End If
        laserOn = False
    End Sub

    ' This turns LPMODE to OFF and NOT LOWER means you are enabling LPMODE
    Public Sub TurnLPMODEOff(ByRef lpModeOn As Boolean) Implements intCodingBoxDll.TurnLPMODEOff
        ' Only QSFP and QSFP-DD boards are changed. Bit 7 of the status byte is cleared and the
        ' result written to register &H3; other form factors return without touching lpModeOn.
        Dim maskByte As Byte = 0
        Dim GPIO As Byte() = GetDaughterGPIO()
        Dim GPIOModuleStatus As Byte = GPIO(1)

        Select Case currentDaughterFormFactor
            Case DaughterFormFactor.QSFP, DaughterFormFactor.QSFPDD
                maskByte = &H7F ' LPMODE RESET IS BIT 8
            Case Else
                Exit Sub
        End Select

        ' Example: status 0xC0 And 0x7F writes 0x40.
        Dim modifiedGPIOStatus As Byte = GPIOModuleStatus And maskByte
        Dim result = Sub2.I2C_Write(&H27, &H3, 1, {modifiedGPIOStatus})

        If Not result Then
            MessageBox.Show("Failed to disable LPMode")
        End If
        lpModeOn = False
    End Sub

    ' This turns LPMODE to OFF and Higher means you are enabling LPMODE
    Public Sub TurnLPMODEOn(ByRef lpModeOn As Boolean) Implements intCodingBoxDll.TurnLPMODEOn
        ' Mirror of TurnLPMODEOff: sets bit 7 instead, for QSFP and QSFP-DD boards only.
        Dim maskByte As Byte = 0
        Dim GPIO As Byte() = GetDaughterGPIO()
        Dim GPIOModuleStatus As Byte = GPIO(1)

        Select Case currentDaughterFormFactor
            Case DaughterFormFactor.QSFP, DaughterFormFactor.QSFPDD
                maskByte = &H80 ' LPMODE SET IS BIT 8
            Case Else
                Exit Sub
        End Select

        ' Example: status 0x40 Or 0x80 writes 0xC0.
        Dim modifiedGPIOStatus As Byte = GPIOModuleStatus Or maskByte
        Dim result = Sub2.I2C_Write(&H27, &H3, 1, {modifiedGPIOStatus})

        If Not result Then
            MessageBox.Show("Failed to enable LPMode")
        End If
        lpModeOn = True
    End Sub

    Public Function CheckForCMISLowPowerModeOnStart(formFactor As String, isCMIS As Boolean) As Nullable(Of Boolean) Implements intCodingBoxDll.CheckForCMISLowPowerModeOnStart
        ' Assume False and no need to change Low Power Mode
        Return New Nullable(Of Boolean)(False)
    End Function
    Public Function CheckForCMISLowPowerModeOnFinish(formFactor As String, isCMIS As Boolean) As Nullable(Of Boolean) Implements intCodingBoxDll.CheckForCMISLowPowerModeOnFinish
        ' Returns a Nullable with no value, so callers see HasValue as False.
        Return Nothing
    End Function

    ' Assumes everything is set to a false preinialized state
    ' This is a check for breakout testing
    ' Inserting an Q/SFP with 1x4 requires different port configuration 
    ' Change Daughter Board Type to SFP
    Public Function CheckMethodFormFactor(transceiverCategory As String, formFactor As String) As Boolean Implements intCodingBoxDll.CheckMethodFormFactor
        ' Counts the daughter boards on all five ports and decides whether the product can be
        ' tested, setting reusePort and maxModuleCount for the later ConnectDaughterBoard and
        ' CheckForSkippingRemoval calls. Returns True when at least one suitable board exists;
        ' reuse is switched on when there are fewer boards than modules.
        Dim moduleCount As Integer = 1
        ' Scanning every port also turns each port's LED off as a side effect.
        Dim daughterBoardFormFactorCount As Dictionary(Of DaughterFormFactor, Integer) = CountDaughterBoardFormFactors() ' find all the daughter boards
        reusePort = False ' Use if you need to reuse a port for a breakout test
        maxModuleCount = 1 ' Max number of modules allowed at once
        ' An unknown category keeps moduleCount at 1.
        Select Case transceiverCategory
            Case "Standard"
                moduleCount = 1
            Case "DAC/AOC"
                moduleCount = 2
            Case "Breakout 1x4"
                moduleCount = 5
            Case "Breakout 1x2"
                moduleCount = 3
        End Select

        ' If have QSFP but not QSFPDD add QSFPDD if have a QSFPDD but not a QSFP add one of those
        If daughterBoardFormFactorCount.ContainsKey(DaughterFormFactor.QSFP) And Not daughterBoardFormFactorCount.ContainsKey(DaughterFormFactor.QSFPDD) Then
            daughterBoardFormFactorCount(DaughterFormFactor.QSFPDD) = 0
        ElseIf daughterBoardFormFactorCount.ContainsKey(DaughterFormFactor.QSFPDD) And Not daughterBoardFormFactorCount.ContainsKey(DaughterFormFactor.QSFP) Then
            daughterBoardFormFactorCount(DaughterFormFactor.QSFP) = 0
        End If

        ' If have SFP but not SFPDD add SFPDD if have SFPDD but not a SFP add one of those
        If daughterBoardFormFactorCount.ContainsKey(DaughterFormFactor.SFP) And Not daughterBoardFormFactorCount.ContainsKey(DaughterFormFactor.SFPDD) Then
            daughterBoardFormFactorCount(DaughterFormFactor.SFPDD) = 0
        ElseIf daughterBoardFormFactorCount.ContainsKey(DaughterFormFactor.SFPDD) And Not daughterBoardFormFactorCount.ContainsKey(DaughterFormFactor.SFP) Then
            daughterBoardFormFactorCount(DaughterFormFactor.SFP) = 0
        End If

        ' A form factor not listed here falls through to return True, with reuse off and
        ' maxModuleCount 1.
        Select Case formFactor
            Case "SFP", "CSFP"
                If Not daughterBoardFormFactorCount.ContainsKey(DaughterFormFactor.SFP) And Not daughterBoardFormFactorCount.ContainsKey(DaughterFormFactor.SFPDD) Then
                    Return False
                End If
                ' Example: two SFP boards for a DAC/AOC product (moduleCount 2) give a sum of 2,
                ' which is at least 2, so reuse stays off and maxModuleCount becomes 2.
                If daughterBoardFormFactorCount(DaughterFormFactor.SFP) + daughterBoardFormFactorCount(DaughterFormFactor.SFPDD) >= moduleCount Then
                    reusePort = False
                    ' 2 or more daughter boards onboard if QSFPxSFP Q/SFP
                    If daughterBoardFormFactorCount(DaughterFormFactor.SFP) + daughterBoardFormFactorCount(DaughterFormFactor.SFPDD) >= 2 Then
                        ' Need to allow port used counter to count up
                        maxModuleCount = daughterBoardFormFactorCount(DaughterFormFactor.SFP) + daughterBoardFormFactorCount(DaughterFormFactor.SFPDD)
                    End If
                    Return True
                Else
                    ' Example: one SFP board for Breakout 1x4 (moduleCount 5) gives 1, which is
                    ' less than 5 but more than 0, so the one board is reused for every module.
                    If (daughterBoardFormFactorCount(DaughterFormFactor.SFP) + daughterBoardFormFactorCount(DaughterFormFactor.SFPDD)) > 0 Then
                        reusePort = True
                        Return True
                    End If
                End If
                Return False
            Case "XFP"
                If Not daughterBoardFormFactorCount.ContainsKey(DaughterFormFactor.XFP) Then
                    Return False
                End If
                ' XFP counts only XFP boards; SFP-family boards do not help here.
                If daughterBoardFormFactorCount(DaughterFormFactor.XFP) >= moduleCount Then
                    reusePort = False
                    If daughterBoardFormFactorCount(DaughterFormFactor.XFP) >= 2 Then
                        ' Need to allow port used counter to count up
                        maxModuleCount = daughterBoardFormFactorCount(DaughterFormFactor.XFP)
                    End If
                    Return True
                Else
                    If daughterBoardFormFactorCount(DaughterFormFactor.XFP) > 0 Then
                        reusePort = True
                        Return True
                    End If
                End If
                Return False
            Case "QSFP"
                If Not daughterBoardFormFactorCount.ContainsKey(DaughterFormFactor.QSFP) And Not daughterBoardFormFactorCount.ContainsKey(DaughterFormFactor.QSFPDD) Then
                    Return False
                End If
                ' QSFP and QSFP-DD boards are pooled, so a QSFP product can use either board type.
                If daughterBoardFormFactorCount(DaughterFormFactor.QSFP) + daughterBoardFormFactorCount(DaughterFormFactor.QSFPDD) >= moduleCount Then
                    reusePort = False
                    ' 2 or more daughter boards onboard if QSFCD Q/SFP
                    If daughterBoardFormFactorCount(DaughterFormFactor.QSFP) + daughterBoardFormFactorCount(DaughterFormFactor.QSFPDD) >= 2 Then
                        ' Need to allow port used counter to count up
                        maxModuleCount = daughterBoardFormFactorCount(DaughterFormFactor.QSFP) + daughterBoardFormFactorCount(DaughterFormFactor.QSFPDD)
                    End If
                    Return True
                Else
                    If (daughterBoardFormFactorCount(DaughterFormFactor.QSFP) + daughterBoardFormFactorCount(DaughterFormFactor.QSFPDD)) > 0 Then
                        reusePort = True
                        Return True
                    End If
                End If
                Return False
            Case "QSFP-DD", "QSFP-DD / OSFP"
                If Not daughterBoardFormFactorCount.ContainsKey(DaughterFormFactor.QSFPDD) Then
                    Return False
                End If
                ' A QSFP-DD product counts only QSFP-DD boards; plain QSFP boards are not pooled
                ' here.
                If daughterBoardFormFactorCount(DaughterFormFactor.QSFPDD) >= moduleCount Then
                    reusePort = False
                    ' 2 or more daughter boards onboard
                    If daughterBoardFormFactorCount(DaughterFormFactor.QSFPDD) >= 2 Then
                        ' Need to allow port used counter to count up
                        maxModuleCount = daughterBoardFormFactorCount(DaughterFormFactor.QSFPDD)
                    End If
                    Return True
                Else
                    If daughterBoardFormFactorCount(DaughterFormFactor.QSFPDD) > 0 Then
                        reusePort = True
                        Return True
                    End If
                End If
                Return False
            Case "SFP-DD"
                If Not daughterBoardFormFactorCount.ContainsKey(DaughterFormFactor.SFPDD) Then
                    Return False
                End If
                If daughterBoardFormFactorCount(DaughterFormFactor.SFPDD) >= moduleCount Then
                    reusePort = False
                    ' 2 or more daughter boards onboard
                    If daughterBoardFormFactorCount(DaughterFormFactor.SFPDD) >= 2 Then
                        ' Need to allow port used counter to count up
                        maxModuleCount = daughterBoardFormFactorCount(DaughterFormFactor.SFPDD)
                    End If
                    Return True
                Else
                    If daughterBoardFormFactorCount(DaughterFormFactor.SFPDD) > 0 Then
                        reusePort = True
                        Return True
                    End If
                End If
                Return False
            Case "Q/SFP"
                ' Needs at least one board from each family, so a bench with only QSFP boards or
                ' only SFP boards returns False.
                If Not (daughterBoardFormFactorCount.ContainsKey(DaughterFormFactor.QSFP) Or daughterBoardFormFactorCount.ContainsKey(DaughterFormFactor.QSFPDD)) Or
                    Not (daughterBoardFormFactorCount.ContainsKey(DaughterFormFactor.SFP) Or daughterBoardFormFactorCount.ContainsKey(DaughterFormFactor.SFPDD)) Then
                    Return False
                End If
                ' Expects moduleCount minus 1 SFP-side boards plus one QSFP-side board. Example:
                ' Breakout 1x4 (moduleCount 5) needs 4 SFP-family boards and 1 QSFP-family board
                ' for reuse to stay off. maxModuleCount stays 1 in this case.
                If daughterBoardFormFactorCount(DaughterFormFactor.SFP) + daughterBoardFormFactorCount(DaughterFormFactor.SFPDD) >= moduleCount - 1 And daughterBoardFormFactorCount(DaughterFormFactor.QSFP) + daughterBoardFormFactorCount(DaughterFormFactor.QSFPDD) >= 1 Then
                    reusePort = False
                    Return True
                Else
                    If daughterBoardFormFactorCount(DaughterFormFactor.SFP) + daughterBoardFormFactorCount(DaughterFormFactor.SFPDD) > 0 And daughterBoardFormFactorCount(DaughterFormFactor.QSFP) + daughterBoardFormFactorCount(DaughterFormFactor.QSFPDD) > 0 Then
                        reusePort = True
                        Return True
                    End If
                End If
                Return False
            Case "GBIC"
                If Not daughterBoardFormFactorCount.ContainsKey(DaughterFormFactor.GBIC) Then
                    Return False
                End If
                ' GBIC, X2, XENPAK and the CFP types never raise maxModuleCount, so it stays at 1
                ' for them.
                If daughterBoardFormFactorCount(DaughterFormFactor.GBIC) >= moduleCount Then
                    reusePort = False
                    Return True
                Else
                    If daughterBoardFormFactorCount(DaughterFormFactor.GBIC) > 0 Then
                        reusePort = True
                        Return True
                    End If
                End If
                Return False
            Case "X2"
                If Not daughterBoardFormFactorCount.ContainsKey(DaughterFormFactor.X2) Then
                    Return False
                End If
                If daughterBoardFormFactorCount(DaughterFormFactor.X2) >= moduleCount Then
                    reusePort = False
                    Return True
                Else
                    If daughterBoardFormFactorCount(DaughterFormFactor.X2) > 0 Then
                        reusePort = True
                        Return True
                    End If
                End If
                Return False
            Case "XENPAK"
                If Not daughterBoardFormFactorCount.ContainsKey(DaughterFormFactor.XENPAK) Then
                    Return False
                End If
                If daughterBoardFormFactorCount(DaughterFormFactor.XENPAK) >= moduleCount Then
                    reusePort = False
                    Return True
                Else
                    If daughterBoardFormFactorCount(DaughterFormFactor.XENPAK) > 0 Then
                        reusePort = True
                        Return True
                    End If
                End If
                Return False
            Case "CFP1"
                If Not daughterBoardFormFactorCount.ContainsKey(DaughterFormFactor.CFP1) Then
                    Return False
                End If
                If daughterBoardFormFactorCount(DaughterFormFactor.CFP1) >= moduleCount Then
                    reusePort = False
                    Return True
                Else
                    If daughterBoardFormFactorCount(DaughterFormFactor.CFP1) > 0 Then
                        reusePort = True
                        Return True
                    End If
                End If
                Return False
            Case "CFP2"
                If Not daughterBoardFormFactorCount.ContainsKey(DaughterFormFactor.CFP2) Then
                    Return False
                End If
                If daughterBoardFormFactorCount(DaughterFormFactor.CFP2) >= moduleCount Then
                    reusePort = False
                    Return True
                Else
                    If daughterBoardFormFactorCount(DaughterFormFactor.CFP2) > 0 Then
                        reusePort = True
                        Return True
                    End If
                End If
                Return False
            Case "CFP4"
                If Not daughterBoardFormFactorCount.ContainsKey(DaughterFormFactor.CFP4) Then
                    Return False
                End If
                If daughterBoardFormFactorCount(DaughterFormFactor.CFP4) >= moduleCount Then
                    reusePort = False
                    Return True
                Else
                    If daughterBoardFormFactorCount(DaughterFormFactor.CFP4) > 0 Then
                        reusePort = True
                        Return True
                    End If
                End If
                Return False
            Case "CFP8"
                If Not daughterBoardFormFactorCount.ContainsKey(DaughterFormFactor.CFP8) Then
                    Return False
                End If
                If daughterBoardFormFactorCount(DaughterFormFactor.CFP8) >= moduleCount Then
                    reusePort = False
                    Return True
                Else
                    If daughterBoardFormFactorCount(DaughterFormFactor.CFP8) > 0 Then
                        reusePort = True
                        Return True
                    End If
                End If
                Return False
            Case "OSFP"
                If Not daughterBoardFormFactorCount.ContainsKey(DaughterFormFactor.OSFP) Then
                    Return False
                End If
                ' OSFP counts only boards recognised as OSFP, which includes "DB-OSFP+HW".
                If daughterBoardFormFactorCount(DaughterFormFactor.OSFP) >= moduleCount Then
                    reusePort = False
                    ' 2 or more daughter boards onboard
                    If daughterBoardFormFactorCount(DaughterFormFactor.OSFP) >= 2 Then
                        ' Need to allow port used counter to count up
                        maxModuleCount = daughterBoardFormFactorCount(DaughterFormFactor.OSFP)
                    End If
                    Return True
                Else
                    If daughterBoardFormFactorCount(DaughterFormFactor.OSFP) > 0 Then
                        reusePort = True
                        Return True
                    End If
                End If
                Return False
            Case "OSFPRHS"
                If Not daughterBoardFormFactorCount.ContainsKey(DaughterFormFactor.OSFPRHS) Then
                    Return False
                End If
                If daughterBoardFormFactorCount(DaughterFormFactor.OSFPRHS) >= moduleCount Then
                    reusePort = False
                    ' 2 or more daughter boards onboard
                    If daughterBoardFormFactorCount(DaughterFormFactor.OSFPRHS) >= 2 Then
                        ' Need to allow port used counter to count up
                        maxModuleCount = daughterBoardFormFactorCount(DaughterFormFactor.OSFPRHS)
                    End If
                    Return True
                Else
                    If daughterBoardFormFactorCount(DaughterFormFactor.OSFPRHS) > 0 Then
                        reusePort = True
                        Return True
                    End If
                End If
                Return False
        End Select

        Return True
    End Function

    Public Function CheckForSkippingRemoval() As Boolean Implements intCodingBoxDll.CheckForSkippingRemoval
        ' Marks the current port as used and counts it. Returns True while reuse is off and fewer
        ' ports are used than maxModuleCount. Example: with maxModuleCount 2, the first call gives
        ' a count of 1 and returns True, and the second gives 2 and returns False.
        Me.currentPortsInUse.Add(Me.currentDaughterPort)
        usedPortCount += 1
        If Not reusePort And usedPortCount < maxModuleCount Then
            Return True
        End If
        Return False
    End Function

    ' This returns a dictionary of the board type to the port it is attached to
    ' No explicit duplicate check is done here
    Public Function ReturnDaughterBoards() As Dictionary(Of String, String) Implements intCodingBoxDll.ReturnDaughterBoards
        ' Keys are "Port1" to "Port5" and values are the raw 23-character serials. A port is left
        ' out when selecting it fails or its serial contains any NUL character.
        Dim returnDictionary As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim daughterBoardSerial As String

        ' Return the daughter board on the port or 0
        If ConnectPortX(BoardPort.One) Then
            daughterBoardSerial = GetDaughterBoardSerialNumber()
            PowerOffPortX(BoardPort.One)
            If Not daughterBoardSerial.Contains(Chr(0)) Then
                returnDictionary.Item("Port1") = daughterBoardSerial
            End If
        End If

        If ConnectPortX(BoardPort.Two) Then
            daughterBoardSerial = GetDaughterBoardSerialNumber()
            PowerOffPortX(BoardPort.Two)
            If Not daughterBoardSerial.Contains(Chr(0)) Then
                returnDictionary.Item("Port2") = daughterBoardSerial
            End If
        End If

        If ConnectPortX(BoardPort.Three) Then
            daughterBoardSerial = GetDaughterBoardSerialNumber()
            PowerOffPortX(BoardPort.Three)
            If Not daughterBoardSerial.Contains(Chr(0)) Then
                returnDictionary.Item("Port3") = daughterBoardSerial
            End If
        End If

        If ConnectPortX(BoardPort.Four) Then
            daughterBoardSerial = GetDaughterBoardSerialNumber()
            PowerOffPortX(BoardPort.Four)
            If Not daughterBoardSerial.Contains(Chr(0)) Then
                returnDictionary.Item("Port4") = daughterBoardSerial
            End If
        End If

        If ConnectPortX(BoardPort.Five) Then
            daughterBoardSerial = GetDaughterBoardSerialNumber()
            PowerOffPortX(BoardPort.Five)
            If Not daughterBoardSerial.Contains(Chr(0)) Then
                returnDictionary.Item("Port5") = daughterBoardSerial
            End If
        End If
        Return returnDictionary
    End Function


    Public Function CountDaughterBoardFormFactors() As Dictionary(Of DaughterFormFactor, Integer)
        ' Counts boards per form factor across all five ports. A serial containing a NUL character
        ' is not counted. A serial whose text matches no known board falls to the enum default and
        ' is counted as SFP.
        Dim returnDictionary As Dictionary(Of DaughterFormFactor, Integer) = New Dictionary(Of DaughterFormFactor, Integer)
        Dim daughterBoardSerial As String = ""

        ' Return the daughter board on the port or 0
        If ConnectPortX(BoardPort.One) Then
            ' The LED is switched off while this port is selected, before its serial is read.
            TurnPortLEDOff()
            daughterBoardSerial = GetDaughterBoardSerialNumber()
            PowerOffPortX(BoardPort.One)
            If Not daughterBoardSerial.Contains(Chr(0)) Then
                Dim boardFormFactor As DaughterFormFactor = CheckDaughterboardFormFactor(daughterBoardSerial)
                If returnDictionary.ContainsKey(boardFormFactor) Then
                    returnDictionary.Item(boardFormFactor) += 1
                Else
                    returnDictionary.Item(boardFormFactor) = 1
                End If
            End If
        End If

        If ConnectPortX(BoardPort.Two) Then
            TurnPortLEDOff()
            daughterBoardSerial = GetDaughterBoardSerialNumber()
            PowerOffPortX(BoardPort.Two)
            If Not daughterBoardSerial.Contains(Chr(0)) Then
                Dim boardFormFactor As DaughterFormFactor = CheckDaughterboardFormFactor(daughterBoardSerial)
                If returnDictionary.ContainsKey(boardFormFactor) Then
                    returnDictionary.Item(boardFormFactor) += 1
                Else
                    returnDictionary.Item(boardFormFactor) = 1
                End If
            End If
        End If

        If ConnectPortX(BoardPort.Three) Then
            TurnPortLEDOff()
            daughterBoardSerial = GetDaughterBoardSerialNumber()
            PowerOffPortX(BoardPort.Three)
            If Not daughterBoardSerial.Contains(Chr(0)) Then
                Dim boardFormFactor As DaughterFormFactor = CheckDaughterboardFormFactor(daughterBoardSerial)
                If returnDictionary.ContainsKey(boardFormFactor) Then
                    returnDictionary.Item(boardFormFactor) += 1
                Else
                    returnDictionary.Item(boardFormFactor) = 1
                End If
            End If
        End If

        If ConnectPortX(BoardPort.Four) Then
            TurnPortLEDOff()
            daughterBoardSerial = GetDaughterBoardSerialNumber()
            PowerOffPortX(BoardPort.Four)
            If Not daughterBoardSerial.Contains(Chr(0)) Then
                Dim boardFormFactor As DaughterFormFactor = CheckDaughterboardFormFactor(daughterBoardSerial)
                If returnDictionary.ContainsKey(boardFormFactor) Then
                    returnDictionary.Item(boardFormFactor) += 1
                Else
                    returnDictionary.Item(boardFormFactor) = 1
                End If
            End If
        End If

        If ConnectPortX(BoardPort.Five) Then
            TurnPortLEDOff()
            daughterBoardSerial = GetDaughterBoardSerialNumber()
            PowerOffPortX(BoardPort.Five)
            If Not daughterBoardSerial.Contains(Chr(0)) Then
                Dim boardFormFactor As DaughterFormFactor = CheckDaughterboardFormFactor(daughterBoardSerial)
                If returnDictionary.ContainsKey(boardFormFactor) Then
                    returnDictionary.Item(boardFormFactor) += 1
                Else
                    returnDictionary.Item(boardFormFactor) = 1
                End If
            End If
        End If

        Return returnDictionary
    End Function


    Public Function CheckDaughterboardFormFactor(boardSerial As String) As DaughterFormFactor
        Dim formFactor As DaughterFormFactor

        ' Takes the text from character 13 onward and trims the padding. Example: a serial whose
        ' last ten characters are "DB-SFP" plus four spaces yields "DB-SFP". The serial is always
        ' 23 characters, so the cut is always within range.
        boardSerial = boardSerial.Substring(13).Trim()

        ' Both "DB-OSFP" and "DB-OSFP+HW" map to OSFP. Any other text leaves formFactor at its
        ' default value, which is SFP.
        Select Case boardSerial
            Case "DB-SFP"
                formFactor = DaughterFormFactor.SFP
            Case "DB-SFP-DD"
                formFactor = DaughterFormFactor.SFPDD
            Case "DB-QSFP"
                formFactor = DaughterFormFactor.QSFP
            Case "DB-QSFP-DD"
                formFactor = DaughterFormFactor.QSFPDD
            Case "DB-XFP"
                formFactor = DaughterFormFactor.XFP
            Case "DB-X2"
                formFactor = DaughterFormFactor.X2
            Case "DB-XENPAK"
                formFactor = DaughterFormFactor.XENPAK
            Case "DB-GBIC"
                formFactor = DaughterFormFactor.GBIC
            Case "DB-CFP1"
                formFactor = DaughterFormFactor.CFP1
            Case "DB-CFP2"
                formFactor = DaughterFormFactor.CFP2
            Case "DB-CFP4"
                formFactor = DaughterFormFactor.CFP4
            Case "DB-CFP8"
                formFactor = DaughterFormFactor.CFP8
            Case "DB-OSFP", "DB-OSFP+HW"
                formFactor = DaughterFormFactor.OSFP
            Case "DB-OSFPRHS"
                formFactor = DaughterFormFactor.OSFPRHS
        End Select

        Return formFactor
    End Function

    Public Function ByteArrayToHex(bytes_Input As Byte()) As String
        ' Capacity is two characters per byte; an empty array gives an empty string.
        Dim hexString As New System.Text.StringBuilder(bytes_Input.Length * 2)

        For Each b As Byte In bytes_Input
            ' Hex gives uppercase digits with no leading zero, so single digits are padded; for
            ' example 0x0A becomes "A" and then "0A".
            Dim byteval As String = Hex(b)

            If byteval.Length = 1 Then
                byteval = "0" & byteval
            End If
            hexString.Append(byteval)
        Next

        Return hexString.ToString()
    End Function

    ' WHILE NOT RETURNING 0 - READING AND WRITING MAY WORK BUT NOT ALWAYS!!!!!!!!!!!!!!!!!!!
    Private Function LEDReset()
        ' BitConverter.GetBytes of an Integer literal gives four bytes with the low byte first, so
        ' the first byte written is the value shown. The LED helpers below follow the same
        ' pattern.
        Return Sub2.I2C_Write(&H68, &H2F, 1, BitConverter.GetBytes(&H0)) ' Retuns 0 when does its Job
    End Function

    Private Function LEDShutdown()
        Return Sub2.I2C_Write(&H68, &H0, 1, BitConverter.GetBytes(&H20)) ' Retuns 0 when does its Job
    End Function

    ''' <summary>
    ''' Writes &amp;H20 to register &amp;H2 when pulsing and 0 otherwise; TurnPortLEDOn decides
    ''' which from pulseSetting.
    ''' </summary>
    Private Function LEDMode(pulse As Boolean)
        Dim OutputModeByte As Byte = 0
        If pulse Then
            OutputModeByte = &H20
        End If
        Return Sub2.I2C_Write(&H68, &H2, 1, BitConverter.GetBytes(OutputModeByte)) ' Retuns 0 when does its Job
    End Function

    Private Function LEDCurrentLimitV2()
        Return Sub2.I2C_Write(&H68, &H3, 1, BitConverter.GetBytes(&H0)) ' Retuns 0 when does its Job
    End Function

    Private Function LEDBlueBrightness(brightness As Byte)
        Return Sub2.I2C_Write(&H68, &H4, 1, BitConverter.GetBytes(brightness)) ' Retuns 0 when does its Job
    End Function

    Private Function LEDRedBrightness(brightness As Byte)
        Return Sub2.I2C_Write(&H68, &H5, 1, BitConverter.GetBytes(brightness)) ' Retuns 0 when does its Job
    End Function

    Private Function LEDGreenBrightness(brightness As Byte)
        Return Sub2.I2C_Write(&H68, &H6, 1, BitConverter.GetBytes(brightness)) ' Retuns 0 when does its Job
    End Function

    Private Function LEDLoadBrightnessData()
        Return Sub2.I2C_Write(&H68, &H7, 1, BitConverter.GetBytes(&H0)) ' Retuns 0 when does its Job
    End Function

    Private Function LEDPulseSetting1(setting As Byte)
        Return Sub2.I2C_Write(&H68, &H10, 1, BitConverter.GetBytes(setting)) ' Retuns 0 when does its Job
    End Function

    Private Function LEDPulseSetting2(setting As Byte)
        Return Sub2.I2C_Write(&H68, &H11, 1, BitConverter.GetBytes(setting)) ' Retuns 0 when does its Job
    End Function

    Private Function LEDPulseSetting3(setting As Byte)
        Return Sub2.I2C_Write(&H68, &H12, 1, BitConverter.GetBytes(setting)) ' Retuns 0 when does its Job
    End Function

    Private Function LEDPulseSetting4(setting As Byte)
        Return Sub2.I2C_Write(&H68, &H16, 1, BitConverter.GetBytes(setting)) ' Retuns 0 when does its Job
    End Function

    Private Function LEDPulseSetting5(setting As Byte)
        Return Sub2.I2C_Write(&H68, &H17, 1, BitConverter.GetBytes(setting)) ' Retuns 0 when does its Job
    End Function

    Private Function LEDPulseSetting6(setting As Byte)
        Return Sub2.I2C_Write(&H68, &H18, 1, BitConverter.GetBytes(setting)) ' Retuns 0 when does its Job
    End Function

    Private Function LEDLoadPulseSettings()
        Return Sub2.I2C_Write(&H68, &H1C, 1, BitConverter.GetBytes(&H0)) ' Retuns 0 when does its Job
    End Function

    Private Function LEDSetColour(colour As Color)
        ' Red, green and blue brightness all start at 0, so any colour without a case below leaves
        ' the LED dark.
        Dim RedBrightness As Byte = 0
        Dim GreenBrightness As Byte = 0
        Dim BlueBrightness As Byte = 0
        ' Color equality includes the colour's name, so a Color built with Color.FromArgb never
        ' matches a named case, even with the same channel values.
        Select Case colour
            Case Color.Green
                RedBrightness = &H0
                GreenBrightness = &HFF
                BlueBrightness = &H0
            Case Color.Red
                RedBrightness = &HFF
                GreenBrightness = &H0
                BlueBrightness = &H0
            Case Color.Pink
                RedBrightness = &HFF
                GreenBrightness = &H0
                BlueBrightness = &H3C
            Case Color.Magenta
                RedBrightness = &HFF
                GreenBrightness = &H0
                BlueBrightness = &H14
            Case Color.Blue
                RedBrightness = &H0
                GreenBrightness = &H0
                BlueBrightness = &HFF
            Case Color.Cyan
                RedBrightness = &H0
                GreenBrightness = &HC8
                BlueBrightness = &HFF
            Case Color.Aqua
                RedBrightness = &H0
                GreenBrightness = &HFF
                BlueBrightness = &H32
            Case Color.Yellow
                RedBrightness = &HFF
                GreenBrightness = &H3C
                BlueBrightness = &H0
            Case Color.Black
                RedBrightness = &H0
                GreenBrightness = &H0
                BlueBrightness = &H0
            Case Color.White
                RedBrightness = &HFF
                GreenBrightness = &H50
                BlueBrightness = &H50
            Case Color.Orange
                RedBrightness = &HFF
                GreenBrightness = &H14
                BlueBrightness = &H0
        End Select
        ' Writes the blue, red and green registers in that order. TurnPortLEDOn then calls
        ' LEDLoadBrightnessData after this.
        LEDBlueBrightness(BlueBrightness)
        LEDRedBrightness(RedBrightness)
        LEDGreenBrightness(GreenBrightness)
    End Function
    ' Note toggle only does 0 = LED & 1 to 6
    Private Function LEDSetPulse(pulseSetting As Integer)
        ' All six pulse bytes start at 0, so any pulseSetting other than 1 or 2 writes zeros.
        Dim toggleByteA As Byte = 0
        Dim toggleByteB As Byte = 0
        Dim toggleByteC As Byte = 0
        Dim toggleByteD As Byte = 0
        Dim toggleByteE As Byte = 0
        Dim toggleByteF As Byte = 0

        ' Only handling 0 and 70% as need red (FF) as red LED has lower impedance than other colours
        '100% is at &H8F
        Select Case pulseSetting
            Case 0
                toggleByteA = &H0 ' OFF
                toggleByteB = &H0
                toggleByteC = &H0
                toggleByteD = &H0
                toggleByteE = &H0
                toggleByteF = &H0
            Case 1
                toggleByteA = &H84
                toggleByteB = &H84
                toggleByteC = &H84

                toggleByteD = &H64
                toggleByteE = &H64
                toggleByteF = &H64
            Case 2
                toggleByteA = &H40
                toggleByteB = &H40
                toggleByteC = &H40

                toggleByteD = &H20
                toggleByteE = &H20
                toggleByteF = &H20
        End Select
        ' The first three bytes go to registers &H10 to &H12 and the last three to &H16 to &H18.
        LEDPulseSetting1(toggleByteA)
        LEDPulseSetting2(toggleByteB)
        LEDPulseSetting3(toggleByteC)

        LEDPulseSetting4(toggleByteD)
        LEDPulseSetting5(toggleByteE)
        LEDPulseSetting6(toggleByteF)
    End Function

    Public Function TurnPortLEDOff() Implements intCodingBoxDll.TurnPortLEDOff
        ' Reset then shutdown, the same first two steps TurnPortLEDOn uses. The results are
        ' ignored and True is always returned.
        LEDReset()
        LEDShutdown()
        Return True
    End Function


    Public Function TurnPortLEDOn(colour As Color, pulseSetting As Integer) Implements intCodingBoxDll.TurnPortLEDOn

        ' Any positive pulseSetting selects pulse mode. Example: pulseSetting 3 turns pulse mode
        ' on while LEDSetPulse writes all zeros.
        Dim pulse As Boolean = False
        If pulseSetting > 0 Then
            pulse = True
        End If
        ' Brightness values are written after the mode and current-limit steps and before
        ' LEDLoadBrightnessData, and the pulse registers come last. All step results are ignored
        ' and True is always returned.
        LEDReset()
        LEDShutdown() ' Initialise Device - Turn off device
        LEDMode(pulse)
        LEDCurrentLimitV2()
        LEDSetColour(colour)
        LEDLoadBrightnessData()
        LEDSetPulse(pulseSetting) 'Setup different flash settings

        Return True
    End Function

    Public Function CheckForQSFPDDLowPowerModeOnStart(formFactor As String) As Nullable(Of Boolean) Implements intCodingBoxDll.CheckForQSFPDDLowPowerModeOnStart
        ' Assume False and no need to change Low Power Mode
        Return New Nullable(Of Boolean)(False)
    End Function

    Public Function CheckForQSFPDDLowPowerModeOnFinish(formFactor As String) As Nullable(Of Boolean) Implements intCodingBoxDll.CheckForQSFPDDLowPowerModeOnFinish
        ' Returns a Nullable with no value, so callers see HasValue as False.
        Return Nothing
    End Function
End Class
