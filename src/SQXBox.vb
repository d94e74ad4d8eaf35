Imports System.Text
Imports System.Drawing
Imports sub20dnc_v4
Imports System.Console
Imports System.Windows.Forms

''' <summary>
''' Drives the test box through an FT4222 I2C master. Almost all module and board control goes
''' through one register block at address 56: it is read at offset 0 and written back at offset 1
''' after single bits are masked. connect must run first so that the handle is open and
''' currentVersion is set.
''' </summary>
Public Class SQXBox
    Implements HardwareCommLibrary.intCodingBoxDll

#Disable Warning IDE0044 ' Add readonly modifier
    ''' <summary>
    ''' This holds the driver handle filled in by the USB open. A value of 0 means no device is
    ''' open; connect tests for this before opening, and Disconnect puts it back.
    ''' </summary>
    Private handle As Integer
#Enable Warning IDE0044 ' Add readonly modifier
    Private _I2CAddress As UShort
    Private _ByteData As Byte
    ''' <summary>
    ''' Receives the byte count reported by the most recent FT4222 read or write call.
    ''' </summary>
    Private _ft4222Size As UInt16
    Private _I2CRate As UInt16
    Private _ByteArray() As Byte
    Private delayTime As Integer = 150
    Private boxConnected As Boolean = False
    ''' <summary>
    ''' Only connect sets this, from the serial number. Until then it holds VerPre23, the enum's
    ''' zero value, so the laser, low-power and CMIS methods take their pre-23 branches.
    ''' </summary>
    Private currentVersion As BoardVersion

    ''' <summary>
    ''' Board generations split at family number 23, taken from the main board serial. Ver23 uses
    ''' different bits for XFP laser control and rejects the low-power calls.
    ''' </summary>
    Public Enum BoardVersion
        VerPre23 = 0
        Ver23 = 1
        VerPost23 = 2
    End Enum

    ''' <summary>
    ''' Fixed answers for a box with no daughter boards and no port skipping; neither method touches
    ''' the hardware.
    ''' </summary>
    Function CheckForSkippingRemoval() As Boolean Implements intCodingBoxDll.CheckForSkippingRemoval
        Return False
    End Function

    Function CheckMethodFormFactor(specialHandling As String, formFactor As String) As Boolean Implements intCodingBoxDll.CheckMethodFormFactor
        Return True
    End Function

    ''' <summary>
    ''' connect sets this True after a successful open and board read, and Disconnect sets it
    ''' False.
    ''' </summary>
    Property connected As Boolean Implements intCodingBoxDll.connected
        Get
            Return boxConnected
        End Get
        Set(value As Boolean)
            boxConnected = value
        End Set
    End Property


    '@DESCRIPTION:Update the I2C address
    Public Property I2CAddress() As UShort
        Get
            Return _I2CAddress
        End Get
        Set(ByVal Value As UShort)
            ' The setter sends the value through TestHexByte, then stores it as the address used
            ' by every call that takes no address of its own.
            TestHexByte(Value, "I2CAddress")
            _I2CAddress = Value
        End Set
    End Property

    '@DESCRIPTION:Update the byte data
    Public Property ByteData() As UShort
        Get
            Return _ByteData
        End Get
        Set(ByVal Value As UShort)
            TestHexByte(Value, "ByteData")
            _ByteData = Value
        End Set
    End Property

    Public Property ByteArray() As Byte()
        Get
            Return _ByteArray
        End Get
        Set(ByVal Value() As Byte)
            _ByteArray = Value
        End Set
    End Property

    Public Property I2CRate() As UInt16
        Get
            Return _I2CRate
        End Get
        Set(ByVal Value As UInt16)
            ' Each time the rate is set, the FT4222 is re-initialised as I2C master at that speed.
            ' connect sets 100 right after opening.
            D2XX_Unit_NET.FT4222_I2CMaster_Init(handle, Value)
            _I2CRate = Value
        End Set
    End Property

    '**********************************************************************
    '@DESCRIPTION:Check the hex byte isn't >255dec (not a legal byte value)
    '@VARIABLES:
    'byte - the dec byte to be checked
    '**********************************************************************
    Private Function TestHexByte(intbyte As Short, varName As String) As Boolean
        ' Only the upper bound is tested. Values above 255 show a message box naming the property
        ' and return False; anything else returns True.
        If (intbyte > 255) Then
            MsgBox(varName & " is not a valid hex byte, value: " & intbyte)
            Return False
        End If
        Return True
    End Function

    '**********************************************************************
    '@DESCRIPTION:Connect to universal coder board via FT4222 I2C I/F
    '@VARIABLES:
    'handle - FT4222 I2C I/F handle
    '**********************************************************************
    Public Function connect() As Integer Implements intCodingBoxDll.connect
        'Connect to QSFP DUT Board----------------------------------------------------------------------------------------
        'var declarations
        Dim ft_status As Integer
        Dim cbuf(2) As Byte

        ' A nonzero handle means a device is already open, so the call returns 0 without touching
        ' the hardware.
        If handle = 0 Then
            'connect to box
            Try
                handle = 0
                ' Opens the FT4222 interface by its description string. A status of 0 means
                ' success, and the handle argument is filled in.
                ft_status = D2XX_Unit_NET.Open_USB_Device_By_Description("FT4222 A", handle)
                If (ft_status = 0) Then
                    'successfully connected
                    WriteLine("Connected to QSFP-DD - Handle: " & handle)

                    'Initialize device
                    I2CRate = 100

                    'Set LED DB to Alternating Red/Green then leave it Green-----
                    'Set LEDs Red--------------------------------------
                    cbuf = {3, &H1E}
                    ' Passing address 56 here also makes it the current I2CAddress for later
                    ' address-less calls.
                    Me.wrMultiByte(56, cbuf)  '0x38 = 56d
                    ' Pauses 100 ms, pumping UI messages, between the two LED writes.
                    Me.waitFor(100, I2CAddress)
                    'Set LEDs Green------------------------------------
                    Me.wrMultiByte(56, cbuf)
                    ' Read-modify-write that clears bit value 128 in the register at 56.
                    Me.ChangeLEDGreen() 'Ensure the LED is green
                    Me.waitFor(100, I2CAddress)
                    ReadI2C(56, 0, 1, 1, 1)
                    'Check the board version; the format is different pre and post board version 23. Version is encoded as part of the main board serial number
                    Dim serialNumber As String = GetMainBoardSerialNumber()
                    ' Characters 5 to 7 of the serial are parsed as a family number. For example,
                    ' "023" gives 23 and selects Ver23, "024" gives VerPost23, and "022" gives
                    ' VerPre23. A shorter serial or non-digits at that position throws, and the
                    ' Catch turns that into a -1 return.
                    Dim boardFamCode As String = serialNumber.Substring(4, 3)
                    If Integer.Parse(boardFamCode) > 23 Then
                        boardFamCode = BoardVersion.VerPost23
                    ElseIf Integer.Parse(boardFamCode) = 23 Then
                        boardFamCode = BoardVersion.Ver23
                    Else
                        boardFamCode = BoardVersion.VerPre23
                    End If
                    ' boardFamCode now holds the enum's numeric value as text, which is converted
                    ' back on this assignment.
                    currentVersion = boardFamCode
                    connected = True
                Else
                    'failed to connect
                    WriteLine("Failed to connect to QSFP-DD Board - Error Code: " & ft_status)
                End If
            Catch ex As Exception
                ' Any exception from opening or from the board reads is shown to the user and
                ' returned as -1. connected is left as it was, and the device is closed so that a
                ' later connect opens it again.
                MsgBox(ex.Message)
                Write(ex.StackTrace)
                D2XX_Unit_NET.FT_Close(handle)
                handle = 0
                Return -1
            End Try
            ' Returns the open status: 0 on success, otherwise the driver's error code.
            Return ft_status
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Always reports success without any I/O.
    ''' </summary>
    Public Function ConnectDaughterBoard(formFactor As String, configType As String, portLabel As Label, pinsToUnlock As Dictionary(Of String, String)) As Boolean Implements intCodingBoxDll.ConnectDaughterBoard
        Return True
    End Function

    'Disconnect from universal coder board
    Public Sub Disconnect() Implements intCodingBoxDll.Disconnect
        Try
            ' The LED is set red while the handle is still open, because changing it needs an I2C
            ' transfer.
            Me.ChangeLEDRed()
            D2XX_Unit_NET.FT4222_UnInitialize(handle)
            D2XX_Unit_NET.FT_Close(handle)
            ' Clearing the handle lets a later connect open the device again.
            handle = 0

            connected = False
            Exit Sub
        Catch ex As Exception
            ' A failure while closing still marks the box as disconnected.
            connected = False
        End Try
    End Sub

    ' THE I2C BASIC ROUTINES ON P.4

    '@DESCRIPTION:Write a byte to the I2C I/F
    Public Sub wrSingleByte(Data As Byte)
        ' The byte is staged in the shared buffer, which the driver call sends to the current
        ' I2CAddress.
        ReDim _ByteArray(0)
        ByteArray(0) = Data

        'Send Byte
        If I2CAddress = 0 Then MsgBox("No I2C Address set")
        Dim result As Integer = D2XX_Unit_NET.FT4222_I2CMaster_Write(handle, _I2CAddress, _ByteArray(0), 1, _ft4222Size)
        If result <> 0 Then
            WriteLine("failed to write to universal coder")
        End If
    End Sub

    '@DESCRIPTION:Write a byte to the I2C I/F
    Public Sub wrSingleByte(ByVal I2CWriteAddress As Short, ByVal Data As Byte)
        ' Setting the property here also makes this address the default for later calls that take
        ' no address.
        I2CAddress = I2CWriteAddress
        ReDim _ByteArray(0)
        ByteArray(0) = Data

        'Send Byte
        Dim result As Integer = D2XX_Unit_NET.FT4222_I2CMaster_Write(handle, _I2CAddress, _ByteArray(0), 1, _ft4222Size)
        If result <> 0 Then
            WriteLine("failed to write to universal coder")
        End If
    End Sub

    '@DESCRIPTION:Write a byte array to the I2C I/F
    Public Sub wrMultiByte(Data() As Byte)
        ReDim _ByteArray(Data.Length - 1)
        ' The assignment replaces the shared buffer with the caller's array itself, so all of Data
        ' goes out as one transfer with no offset byte in front.
        ByteArray = Data

        If I2CAddress = 0 Then MsgBox("No I2C Address set")

        Dim result As Integer = D2XX_Unit_NET.FT4222_I2CMaster_Write(handle, _I2CAddress, _ByteArray(0), _ByteArray.Length, _ft4222Size)
        If result <> 0 Then
            WriteLine("failed to write to universal coder")
        End If
    End Sub

    '@DESCRIPTION:Write a byte array to the I2C I/F
    Public Sub wrMultiByte(ByVal I2CWriteAddress As Short, ByVal Data() As Byte)
        I2CAddress = I2CWriteAddress
        ReDim _ByteArray(Data.Length - 1)
        ByteArray = Data

        If I2CAddress = 0 Then MsgBox("No I2C Address set")

        Dim result As Integer = D2XX_Unit_NET.FT4222_I2CMaster_Write(handle, _I2CAddress, _ByteArray(0), _ByteArray.Length, _ft4222Size)
        If result <> 0 Then
            WriteLine("failed to write to universal coder")
        End If
    End Sub

    '@DESCRIPTION:Write a byte array to the I2C I/F at specified add and offset
    Public Function WriteI2C(ByVal I2CWriteAddress As Integer, ByVal offset As Byte, ByVal Data() As Byte) As Integer Implements intCodingBoxDll.WriteI2C
        I2CAddress = I2CWriteAddress
        ' The buffer is one byte longer than Data: the register offset goes first, then the
        ' payload. For example, offset 1 with Data {&H21} sends {&H01, &H21}.
        ReDim _ByteArray(Data.Length)

        _ByteArray(0) = offset
        Array.Copy(Data, 0, _ByteArray, 1, Data.Length)

        If I2CAddress = 0 Then MsgBox("No I2C Address set")

        Dim result As Integer = D2XX_Unit_NET.FT4222_I2CMaster_Write(handle, _I2CAddress, _ByteArray(0), _ByteArray.Length, _ft4222Size)
        If result <> 0 Then
            WriteLine("failed to write to universal coder")
        End If
        ' Returns the driver status, 0 on success; a failure is also logged to the console.
        Return result
    End Function

    '@DESCRIPTION:Write a byte array to the I2C I/F at specified address
    Public Function wrI2C(ByVal offset As Byte, ByVal Data() As Byte) As Integer
        ' Same framing as WriteI2C, but sent to the current I2CAddress after a 100 ms pause.
        ReDim _ByteArray(Data.Length)

        _ByteArray(0) = offset
        Array.Copy(Data, 0, _ByteArray, 1, Data.Length)

        If I2CAddress = 0 Then MsgBox("No I2C Address set")
        waitFor(100, I2CAddress)
        Dim result As Integer = D2XX_Unit_NET.FT4222_I2CMaster_Write(handle, _I2CAddress, _ByteArray(0), _ByteArray.Length, _ft4222Size)
        If result <> 0 Then
            WriteLine("failed to write to universal coder")
        End If
        Return result
    End Function


    '@DESCRIPTION:Read a byte from the I2C I/F
    Public Function rdSingleByte() As Byte
        If I2CAddress = 0 Then MsgBox("No I2C Address set")

        'Recieve byte
        D2XX_Unit_NET.FT4222_I2CMaster_Read(handle, _I2CAddress, _ByteData, 1, _ft4222Size)
        ' The byte returned is read back from _ByteData, which the driver call fills.
        Return _ByteData
    End Function

    '@DESCRIPTION:Read a byte from the I2C I/F
    Public Function rdSingleByte(ByVal I2CReadAddress As Short) As Byte
        I2CAddress = I2CReadAddress
        If I2CAddress = 0 Then MsgBox("No I2C Address set")

        'Recieve byte
        D2XX_Unit_NET.FT4222_I2CMaster_Read(handle, _I2CAddress, _ByteData, 1, _ft4222Size)
        Return _ByteData
    End Function

    'This can be used for reading one byte at a time
    Public Function rdI2C(ByVal offset As Byte, ByVal length As Integer)

        ' Writes the offset as a one-byte pointer and waits one second. It then reads length bytes
        ' as separate one-byte transfers, appending each as two hex digits; for example, bytes
        ' 0x0A and 0xFF give "0AFF".
        Dim retStr As String = ""
        wrSingleByte(offset)
        waitFor(1000, I2CAddress)
        For i As Integer = 1 To length
            retStr = retStr & Hex(rdSingleByte).PadLeft(2, "0")
        Next

        Return retStr
    End Function

    Public Function ReadI2C(ByVal I2cAddress As Integer, ByVal offset As Byte, ByVal length As Integer, Optional ByVal byteWriteSize As Integer = 1, Optional ByVal addressSize As Integer = 1) As String Implements intCodingBoxDll.ReadI2C
        ' Returns the bytes as an uppercase hex string with two digits per byte. Register reads
        ' elsewhere parse it back with Convert.ToInt32(..., 16).
        Return ByteArrayToHex(rdI2CBytes(I2cAddress, offset, length, byteWriteSize, addressSize))
    End Function


    '@Comments:length and offset are used interchangeably see wrI2C and use appropriately
    Public Function rdI2CBytes(ByVal I2cAddress As Integer, ByVal offset As Byte, ByVal length As Integer, Optional ByVal byteWriteSize As Integer = 1, Optional ByVal addressSize As Integer = 1) As Byte() Implements intCodingBoxDll.rdI2CBytes
        ' Setting the chunk size equal to length makes the loop below run once, reading every byte
        ' in a single transfer. Whatever byteWriteSize value was passed in has no effect.
        byteWriteSize = length
        'if the address is already set don't reset it, this block is for log processing
        waitFor(5, I2cAddress)
        ' Sends the register offset so the device's read pointer is set before the read.
        wrSingleByte(offset)

        ReDim _ByteArray(byteWriteSize - 1)
        If (byteWriteSize > length) Then
            byteWriteSize = length
        End If
        ' The result holds length times addressSize bytes. The read fills only the first length of
        ' them; the rest stay zero.
        Dim totalByteArray(length * addressSize - 1) As Byte
        For i As Integer = 0 To length - 1 Step byteWriteSize
            Dim count As Integer = 0
            'Recieve bytes
            '@DOCCTVSUB@ COMMUNICATION TOOLS / I2C - FTDI / ACCESS TO D2XX I2C MASTER FUNCTION: FT4222_I2CMaster_Read
            D2XX_Unit_NET.FT4222_I2CMaster_Read(handle, _I2CAddress, _ByteArray(0), _ByteArray.Length, _ft4222Size)
            ' Copies the shared buffer into the result starting at index i.
            For Each bite As Byte In _ByteArray
                totalByteArray(i + count) = bite
                count = count + 1
            Next
        Next

        Return totalByteArray
    End Function

    Public ReadOnly Property GetDaughterFormFactor As String Implements intCodingBoxDll.GetDaughterFormFactor
        Get
            Return "n/a"
        End Get
    End Property

    ''' <summary>
    ''' These form factors are always reported absent. Only SFP, XFP, QSFP and QSFP-DD are detected,
    ''' from register bits.
    ''' </summary>
    Public ReadOnly Property OSFPNotInserted As Boolean Implements intCodingBoxDll.OSFPNotInserted
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property OSFPRHSNotInserted As Boolean Implements intCodingBoxDll.OSFPRHSNotInserted
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property CFP1NotInserted As Boolean Implements intCodingBoxDll.CFP1NotInserted
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property ModuleNotInsertedInCurrentPorts As Boolean
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SFPDDNotInserted As Boolean Implements intCodingBoxDll.SFPDDNotInserted
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property CFP2NotInserted As Boolean Implements intCodingBoxDll.CFP2NotInserted
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property CFP4NotInserted As Boolean Implements intCodingBoxDll.CFP4NotInserted
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property CFP8NotInserted As Boolean Implements intCodingBoxDll.CFP8NotInserted
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property GBICNotInserted As Boolean Implements intCodingBoxDll.GBICNotInserted
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property XenpakNotInserted As Boolean Implements intCodingBoxDll.XenpakNotInserted
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property X2NotInserted As Boolean Implements intCodingBoxDll.X2NotInserted
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' True only when the SFP, XFP and QSFP presence bits are all set. And does not short-circuit,
    ''' so all three properties run and three register reads happen.
    ''' </summary>
    Public ReadOnly Property ModuleNotInserted As Boolean Implements intCodingBoxDll.ModuleNotInserted
        Get
            'TESTED
            Return SFPNotInserted And XFPNotInserted And QSFPNotInserted
        End Get
    End Property

    ''' <summary>
    ''' A set bit means the module is absent. Bit value 2 of the register at 56 is tested: 0x0C has
    ''' it clear, so an SFP is reported inserted, while 0x0E reports it absent.
    ''' </summary>
    Public ReadOnly Property SFPNotInserted As Boolean Implements intCodingBoxDll.SFPNotInserted
        Get
            'TESTED
            Return IIf((((Convert.ToInt32(ReadI2C(56, 0, 1, 1, 1), 16) And 2) / 2) = 0), False, True)
        End Get
    End Property

    Public ReadOnly Property GPONNotInserted As Boolean Implements intCodingBoxDll.GPONNotInserted
        Get
            ' Reads one byte at address 80, offset 68; an all-ones value, "FF", counts as no GPON
            ' module.
            Dim presenceByte = ReadI2C(80, 68, 1, 1, 1)
            Return IIf(presenceByte.Equals("FF"), True, False)
        End Get
    End Property

    Public ReadOnly Property XFPNotInserted As Boolean Implements intCodingBoxDll.XFPNotInserted
        Get
            'TESTED
            Return IIf((((Convert.ToInt32(ReadI2C(56, 0, 1, 1, 1), 16) And 4) / 4) = 0), False, True)
        End Get

    End Property

    Public ReadOnly Property QSFPNotInserted As Boolean Implements intCodingBoxDll.QSFPNotInserted
        Get
            ' QSFP presence is bit value 8. Masking gives 0 or 8 and halving keeps it nonzero, so
            ' a set bit means absent.
            Return IIf((((Convert.ToInt32(ReadI2C(56, 0, 1, 1, 1), 16) And 8) / 2) = 0), False, True)
        End Get
    End Property

    Public ReadOnly Property QSFPDDNotInserted As Boolean Implements intCodingBoxDll.QSFPDDNotInserted
        Get
            ' Uses the same bit as QSFPNotInserted, so the two always agree.
            Return IIf((((Convert.ToInt32(ReadI2C(56, 0, 1, 1, 1), 16) And 8) / 2) = 0), False, True)
        End Get
    End Property

    Public Property TxEnable() As Boolean
        Get
            'TESTED
            Return IIf((((Convert.ToInt32(ReadI2C(56, 0, 1, 1, 1), 16) And 32) / 32) = 0), False, True)
        End Get
        Set(ByVal laserOn As Boolean)
            Dim currentRegister As Integer = Convert.ToInt32(ReadI2C(56, 0, 1, 1, 1), 16)
            WriteI2C(56, 1, {If(laserOn, currentRegister Or 32, currentRegister And 223)})
        End Set
    End Property

    Public Function GetMainBoardSerialNumber() As String Implements intCodingBoxDll.GetMainBoardSerialNumber
        'For version 23 of the board series, the main board serial number changed with the addition of the alphanumeric country code
        Dim boardSerial As String = ReadI2C(87, 0, 23, 1, 1)
        boardSerial = hex2ascii(boardSerial)
        Return boardSerial
    End Function
    Public Function GetDaughterBoardSerialNumber() As String Implements intCodingBoxDll.GetDaughterBoardSerialNumber
        'N/A as no need to read the daughter board
        Return "N/A"
    End Function

    Private Function hex2ascii(hextext As String) As String
        Dim newhextext As String
        Dim newtext As String
        Dim hexchar1 As String
        Dim newchar As String
        newhextext = hextext
        newtext = ""
        ' Each pair of hex digits becomes one character via Val. With an odd length, the last
        ' single digit is turned into a character on its own.
        For i = 1 To Len(newhextext) Step 2
            newchar = ""
            hexchar1 = Mid(newhextext, i, 2)
            newchar = Chr(Val("&h" & hexchar1))
            newtext = newtext & newchar
        Next

        hex2ascii = newtext

    End Function

    Public Sub TurnLaserOn(ByRef laserOn As Boolean) Implements intCodingBoxDll.TurnLaserOn
        Dim laserByteToSend
        Dim laserByteToOr
        Dim laserByteToAnd
        ' On Ver23 boards, an SFP sets bit value 32 and an XFP sets bit value 64. On other boards,
        ' either one sets bit value 32, while a QSFP or QSFP-DD returns with nothing written.
        If currentVersion.Equals(BoardVersion.Ver23) Then
            If Not Me.SFPNotInserted Then
                laserByteToOr = 32
            ElseIf Not Me.XFPNotInserted Then
                laserByteToOr = 64
            End If
        Else
            If Not Me.SFPNotInserted Or Not Me.XFPNotInserted Then
                laserByteToOr = 32
            ElseIf Not Me.QSFPNotInserted Or Not Me.QSFPDDNotInserted Then
                Return
            End If
        End If

        ' The register is read, ORed and written to offset 1. For example, "01" with an SFP
        ' inserted gives 0x01 Or 32 = 0x21.
        Dim offsetReg = ReadI2C(56, 0, 1, 1, 1)
        If Not laserByteToOr Is Nothing Then
            laserByteToSend = (Convert.ToByte(offsetReg, 16) Or laserByteToOr)
        ElseIf Not laserByteToAnd Is Nothing Then
            laserByteToSend = (Convert.ToByte(offsetReg, 16) And laserByteToAnd)
        End If

        ' laserOn becomes True even when no module matched and the write below is skipped.
        laserOn = True
        ' When no form factor matched, laserByteToSend stays Nothing and no write is made.
        If Not (laserByteToSend = Nothing) Then
            WriteI2C(56, 1, {laserByteToSend})
        End If

    End Sub

    Public Sub TurnLaserOff(ByRef laserOn As Boolean) Implements intCodingBoxDll.TurnLaserOff
        Dim laserByteToSend
        Dim laserByteToAnd
        Dim laserByteToOr

        ' Masks clear a single bit: 223 clears bit value 32 and 191 clears bit value 64. For
        ' example, 0x21 And 223 = 0x01.
        If currentVersion.Equals(BoardVersion.Ver23) Then
            If Not Me.SFPNotInserted Then
                laserByteToAnd = 223
            ElseIf Not Me.XFPNotInserted Then
                laserByteToAnd = 191
            End If
        Else
            If Not Me.SFPNotInserted Or Not Me.XFPNotInserted Then
                laserByteToAnd = 223
            ElseIf Not Me.QSFPNotInserted Or Not Me.QSFPDDNotInserted Then
                Return
            End If
        End If

        Dim offsetReg = ReadI2C(56, 0, 1, 1, 1)

        ' laserByteToOr is never assigned in this method, so only the AND branch can apply.
        If Not laserByteToOr Is Nothing Then
            laserByteToSend = (Convert.ToByte(offsetReg, 16) Or laserByteToOr)
        ElseIf Not laserByteToAnd Is Nothing Then
            laserByteToSend = (Convert.ToByte(offsetReg, 16) And laserByteToAnd)
        End If

        laserOn = False
        If Not laserByteToSend Is Nothing Then
            WriteI2C(56, 1, {laserByteToSend})
        End If
    End Sub

    Public Sub TurnLPMODEOff(ByRef lpModeOn As Boolean) Implements intCodingBoxDll.TurnLPMODEOff
        Dim LPMODEByteToSend
        Dim lpModeByte
        ' Ver23 boards cut module power and throw. On other boards, a QSFP or QSFP-DD has bit
        ' value 64 cleared with &HBF; for any other module the method exits without a write.
        If currentVersion.Equals(BoardVersion.Ver23) Then
            TurnPowerOff(True)
            Throw New Exception("Wrong Board Type Used")
        Else
            If Not Me.QSFPNotInserted Or Not Me.QSFPDDNotInserted Then
                lpModeByte = &HBF
            Else
                Exit Sub
            End If
        End If

        Dim existingReg = ReadI2C(56, 0, 1, 1, 1)
        LPMODEByteToSend = (Convert.ToByte(existingReg, 16) And lpModeByte)

        lpModeOn = False
        If Not LPMODEByteToSend Is Nothing Then
            WriteI2C(56, 1, {LPMODEByteToSend})
        End If
    End Sub

    Public Sub TurnLPMODEOn(ByRef lpModeOn As Boolean) Implements intCodingBoxDll.TurnLPMODEOn
        Dim LPMODEByteToSend
        Dim lpModeByte
        If currentVersion.Equals(BoardVersion.Ver23) Then
            TurnPowerOff(True)
            Throw New Exception("Wrong Board Type Used")
        Else
            If Not Me.QSFPNotInserted Or Not Me.QSFPDDNotInserted Then
                ' Sets bit value 64, so for example 0x01 becomes 0x41; any other module exits
                ' without a write.
                lpModeByte = &H40
            Else
                Exit Sub
            End If
        End If

        Dim existingReg = ReadI2C(56, 0, 1, 1, 1)
        LPMODEByteToSend = (Convert.ToByte(existingReg, 16) Or lpModeByte)

        lpModeOn = True
        If Not (LPMODEByteToSend = Nothing) Then
            WriteI2C(56, 1, {LPMODEByteToSend})
        End If
    End Sub

    Public Sub TurnPowerOn(ByRef powerOn As Boolean) Implements intCodingBoxDll.TurnPowerOn
        ' Read-modify-write that keeps the other bits: for example, "20" becomes 0x21.
        Dim eorreadstate = ReadI2C(56, 0, 1, 1, 1)
        waitFor(100)
        ' OR 1 sets only bit 0, the same bit that TurnPowerOff clears with 254.
        Dim setRegister = 1 'And not 254
        Dim currentRegister As Integer = Convert.ToByte(eorreadstate, 16)
        Dim power As Integer = (currentRegister Or setRegister)

        WriteI2C(56, 1, {power})
        waitFor(100)
        powerOn = True

        ' Runs only after the power write. It resets the I2C master and bus, then turns the LED
        ' green.
        GPIOReset()

        waitFor(100)
        ReadI2C(56, 0, 1, 1, 1)
        waitFor(100)
    End Sub

    ''' <summary>
    ''' ChangeLEDGreen runs after the bus reset and does its own read and write of the register.
    ''' </summary>
    Private Sub GPIOReset()
        D2XX_Unit_NET.FT4222_I2CMaster_Reset(handle)
        D2XX_Unit_NET.FT4222_I2CMaster_ResetBus(handle)
        ChangeLEDGreen()
    End Sub

    Public Sub TurnPowerOff(ByRef powerOn As Boolean) Implements intCodingBoxDll.TurnPowerOff
        Dim eorreadstate = ReadI2C(56, 0, 1, 1, 1)
        waitFor(100)
        ' 254 clears only bit 0: for example, 0x21 becomes 0x20.
        Dim setRegister = 254
        Dim currentRegister As Integer = Convert.ToByte(eorreadstate, 16)
        Dim power As Integer = (currentRegister And setRegister)

        WriteI2C(56, 1, {power})
        waitFor(100)
        powerOn = False

        ReadI2C(56, 0, 1, 1, 1)
        waitFor(100)
        ReadI2C(56, 0, 1, 1, 1)
    End Sub

    '@Comments: Not necessary for old board type
    Public Sub SetQSFPDDLengthByte(ByRef lengthByte As Byte)
        ' Writes one byte to offset 132 of the module at address 80.
        WriteI2C(80, 132, {lengthByte})
    End Sub

    Public Sub ChangeLEDRed()
        Dim eorreadstate = ReadI2C(56, 0, 1, 1, 1)
        waitFor(100)
        ' Sets bit value 128 and keeps the rest, so 0x21 becomes 0xA1. ChangeLEDGreen clears that
        ' same bit, so it alone selects the colour.
        Dim setRegister = 128
        Dim currentRegister As Integer = Convert.ToByte(eorreadstate, 16)
        Dim newRegister As Integer = (currentRegister Or setRegister)

        WriteI2C(56, 1, {newRegister})
        waitFor(100)

        ReadI2C(56, 0, 1, 1, 1)
        waitFor(100)
    End Sub

    Public Sub ChangeLEDGreen()
        Dim eorreadstate = ReadI2C(56, 0, 1, 1, 1)
        waitFor(100)
        ' 127 clears only bit value 128.
        Dim setRegister = 127
        Dim currentRegister As Integer = Convert.ToByte(eorreadstate, 16)
        Dim newRegister As Integer = (currentRegister And setRegister)

        WriteI2C(56, 1, {newRegister})
        waitFor(100)

        ReadI2C(56, 0, 1, 1, 1)
        waitFor(100)
    End Sub

    Public Sub TurnOffGPIOQSFPLowPowerMode()
        Dim eorreadstate = ReadI2C(56, 0, 1, 1, 1)
        waitFor(100)
        ' Clears bit value 64, like TurnLPMODEOff, but with no board-version or module check.
        Dim setRegister = &HBF
        Dim currentRegister As Integer = Convert.ToByte(eorreadstate, 16)
        Dim newRegister As Integer = (currentRegister And setRegister)

        WriteI2C(56, 1, {newRegister})
        waitFor(100)

        ReadI2C(56, 0, 1, 1, 1)
        waitFor(100)
    End Sub

    Public Function ReturnDaughterBoards() As Dictionary(Of String, String) Implements intCodingBoxDll.ReturnDaughterBoards
        ' A fixed port map, returned without any hardware access.
        Dim portsToModules As New Dictionary(Of String, String)
        portsToModules("Port1") = "SFP"
        portsToModules("Port2") = "QSFP"
        portsToModules("Port3") = "XFP"
        Return portsToModules
    End Function

    Public Sub waitFor(ByVal msToDelay, Optional I2cAddress = Nothing) Implements intCodingBoxDll.waitFor
        ' Busy-waits by the wall clock, pumping Windows messages so the UI keeps responding.
        ' Afterwards, a nonzero I2cAddress becomes the current address; callers rely on this to
        ' select a device before the address-less reads and writes.
        Dim pauseTime As Date = Date.Now.AddSeconds(msToDelay / 1000)
        Dim duration As TimeSpan
        Do
            duration = pauseTime.Subtract(Date.Now)
            Application.DoEvents()
        Loop While duration.TotalSeconds > 0

        If I2cAddress <> Nothing Then
            Me.I2CAddress = I2cAddress
        End If
    End Sub

    Public Sub waitForWithExitClause(ByVal msToDelay As Integer, ByVal exitClause As System.Func(Of Object), Optional ByVal I2cAddress As UShort = Nothing) Implements intCodingBoxDll.waitForWithExitClause
        ' Same wait as waitFor, but it stops early once exitClause returns True. exitClause is
        ' called after every message pump, so it may run many times; the address is handled as in
        ' waitFor.
        Dim pauseTime As Date = Date.Now.AddSeconds(msToDelay / 1000)
        Dim duration As TimeSpan
        Do
            duration = pauseTime.Subtract(Date.Now)
            Application.DoEvents()
            If exitClause() Then
                Exit Do
            End If
        Loop While duration.TotalSeconds > 0

        If I2cAddress <> Nothing Then
            Me.I2CAddress = I2cAddress
        End If

    End Sub

    Public Function CheckForCMISLowPowerModeOnStart(formFactor As String, isCMIS As Boolean) As Nullable(Of Boolean) Implements intCodingBoxDll.CheckForCMISLowPowerModeOnStart
        ' Nothing means no low-power action is requested. CMIS modules get True on pre-23 boards
        ' and False on later boards; formFactor is not used.
        If currentVersion = BoardVersion.VerPre23 Then
            If isCMIS Then
                Return True
            End If
        ElseIf currentVersion = BoardVersion.Ver23 OrElse currentVersion = BoardVersion.VerPost23 Then
            If isCMIS Then
                Return False
            End If
        End If
        Return Nothing
    End Function

    Public Function CheckForCMISLowPowerModeOnFinish(formFactor As String, isCMIS As Boolean) As Nullable(Of Boolean) Implements intCodingBoxDll.CheckForCMISLowPowerModeOnFinish
        ' Only pre-23 boards with a CMIS module get False; every other case gets Nothing.
        If currentVersion = BoardVersion.VerPre23 Then
            If isCMIS Then
                Return False
            End If
        End If
        Return Nothing
    End Function


    Public Sub ResetUsedPorts() Implements intCodingBoxDll.ResetUsedPorts
        'no port usage logic required as SQX is not hooked up to the BER tester
        Exit Sub
    End Sub
    Public Sub SkipPort() Implements intCodingBoxDll.SkipPort
        'no port usage logic required as SQX is not hooked up to the BER tester
        Exit Sub
    End Sub

    ''' <summary>
    ''' Always returns True without touching the hardware.
    ''' </summary>
    Public Function TurnPortLEDOff() Implements intCodingBoxDll.TurnPortLEDOff
        'nothing required for BERT
        Return True
    End Function
    Public Function TurnPortLEDOn(colour As Color, pulseSetting As Integer) Implements intCodingBoxDll.TurnPortLEDOn
        'nothing required for BERT
        Return True
    End Function

    Public Function ByteArrayToHex(bytes_Input As Byte()) As String
        ' Each byte becomes two uppercase hex digits, with single digits padded with 0; for
        ' example, {10, 255} gives "0AFF".
        Dim strHex_Output As New StringBuilder(bytes_Input.Length * 2)
        For Each bRetValue In bytes_Input
            Dim strHex As String = Hex(bRetValue)
            If (strHex.Length = 1) Then strHex = "0" & strHex
            strHex_Output.Append(strHex)
        Next

        Return strHex_Output.ToString()
    End Function

    Public ReadOnly Property SFPOnlyBoard As Boolean
        Get
            ' Reads the same 23-byte serial; any serial containing "SQX" means the board is not
            ' SFP-only.
            If CommonLogic.HexToASCII(ReadI2C(87, 0, 23, 1, 1)).Contains("SQX") Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public ReadOnly Property Post23Board As Boolean
        Get
            Dim serialNum As String = CommonLogic.HexToASCII(ReadI2C(87, 0, 23, 1, 1))
            ' True for family numbers of 24 or more, so a family-23 board returns False here even
            ' though connect classes it as Ver23. Non-digits at characters 5 to 7 throw.
            Dim fam As Integer = Integer.Parse(serialNum.Substring(4, 3))
            If Not fam < 24 Then
                Return True
            End If
            Return False
        End Get
    End Property

    Function CheckForQSFPDDLowPowerModeOnStart(formFactor As String) As Nullable(Of Boolean) Implements intCodingBoxDll.CheckForQSFPDDLowPowerModeOnStart
        ' Reaching the end returns Nothing for Nullable(Of Boolean). With the QSFP bit clear and
        ' "QSFP-DD" in formFactor, pre-23 boards get True and later boards get False.
        If currentVersion = BoardVersion.VerPre23 Then
            If Not Me.QSFPNotInserted And formFactor.Contains("QSFP-DD") Then
                Return True
            End If
        ElseIf currentVersion = BoardVersion.Ver23 OrElse currentVersion = BoardVersion.VerPost23 Then
            If Not Me.QSFPNotInserted And formFactor.Contains("QSFP-DD") Then
                Return False
            End If
        End If
    End Function
    Public Function CheckForQSFPDDLowPowerModeOnFinish(formFactor As String) As Nullable(Of Boolean) Implements intCodingBoxDll.CheckForQSFPDDLowPowerModeOnFinish
        ' Only pre-23 boards with the QSFP bit clear and a QSFP-DD form factor get False; every
        ' other case gets Nothing.
        If currentVersion = BoardVersion.VerPre23 Then
            If Not Me.QSFPNotInserted And formFactor.Contains("QSFP-DD") Then
                Return False
            End If
        End If
    End Function

End Class
