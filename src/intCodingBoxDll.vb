Imports System.Drawing
Imports System.Windows.Forms

Public Interface intCodingBoxDll

#Region "CB Specific Functions"
    Function connect() As Integer
    Function GetMainBoardSerialNumber() As String
    Function GetDaughterBoardSerialNumber() As String
    Sub Disconnect()

    ''' <summary>
    ''' Offset is a Byte, so a single call starts at register 0 to 255; byteWriteSize and
    ''' addressSize both default to 1, and rdI2CBytes takes the same arguments but returns raw bytes
    ''' instead of a String.
    ''' </summary>
    Function ReadI2C(I2cAddress As Integer, offset As Byte, length As Integer, Optional byteWriteSize As Integer = 1, Optional addressSize As Integer = 1) As String
    Function rdI2CBytes(I2cAddress As Integer, offset As Byte, length As Integer, Optional byteWriteSize As Integer = 1, Optional addressSize As Integer = 1) As Byte()
    ''' <summary>
    ''' Takes no length, byteWriteSize or addressSize argument, unlike the two reads.
    ''' </summary>
    Function WriteI2C(I2CWriteAddress As Integer, offset As Byte, Data() As Byte) As Integer 'Assumes write data index from 0

    ''' <summary>
    ''' Unlike the other status members, this property is writable, so callers can set it as well as
    ''' read it.
    ''' </summary>
    Property connected() As Boolean
    Function ReturnDaughterBoards() As Dictionary(Of String, String)
#End Region

#Region "CB Specific Paddle Board Functions"
    ReadOnly Property ModuleNotInserted As Boolean
    ReadOnly Property GetDaughterFormFactor As String
    ReadOnly Property SFPNotInserted As Boolean
    ReadOnly Property SFPDDNotInserted As Boolean
    ReadOnly Property XFPNotInserted As Boolean
    ReadOnly Property QSFPNotInserted As Boolean
    ReadOnly Property QSFPDDNotInserted As Boolean
    ReadOnly Property GBICNotInserted As Boolean
    ReadOnly Property X2NotInserted As Boolean
    ReadOnly Property XenpakNotInserted As Boolean
    ReadOnly Property CFP1NotInserted As Boolean
    ReadOnly Property CFP2NotInserted As Boolean
    ReadOnly Property CFP4NotInserted As Boolean
    ReadOnly Property CFP8NotInserted As Boolean
    ReadOnly Property GPONNotInserted As Boolean
    ReadOnly Property OSFPNotInserted As Boolean
    ReadOnly Property OSFPRHSNotInserted As Boolean
    ''' <summary>
    ''' Both parameters are typed Object, so any value compiles here; the delay and address are not
    ''' typed until an implementation converts them.
    ''' </summary>
    Sub waitFor(msToDelay As Object, Optional I2cAddress As Object = Nothing)
    ''' <summary>
    ''' The exit clause is a Func(Of Object), and here the address is a UInt16 that defaults to 0
    ''' rather than Nothing.
    ''' </summary>
    Sub waitForWithExitClause(msToDelay As Integer, exitClause As Func(Of Object), Optional I2cAddress As UInt16 = 0)
    ''' <summary>
    ''' The flag is passed ByRef, so an implementation can write the resulting state back into the
    ''' caller's variable; the laser and LPMODE calls below follow the same pattern.
    ''' </summary>
    Sub TurnPowerOn(ByRef powerOn As Boolean)
    Sub TurnPowerOff(ByRef powerOn As Boolean)
    Sub TurnLaserOn(ByRef laserOn As Boolean)
    Sub TurnLaserOff(ByRef laserOn As Boolean)
    Sub TurnLPMODEOn(ByRef lpModeOn As Boolean)
    Sub TurnLPMODEOff(ByRef lpModeOn As Boolean)
    Function ConnectDaughterBoard(formFactor As String, configType As String, portLabel As Label, pinsToUnlock As Dictionary(Of String, String)) As Boolean
    Function CheckMethodFormFactor(moduleType As String, formFactor As String) As Boolean
    ''' <summary>
    ''' The result is a nullable Boolean, so callers must handle Nothing as a third outcome besides
    ''' True and False.
    ''' </summary>
    Function CheckForCMISLowPowerModeOnStart(formFactor As String, isCMIS As Boolean) As Boolean?
    Function CheckForCMISLowPowerModeOnFinish(formFactor As String, isCMIS As Boolean) As Boolean?
    Function CheckForSkippingRemoval() As Boolean
    Sub ResetUsedPorts()
    Sub SkipPort()
#End Region

#Region "Gui Light Functions"
    ''' <summary>
    ''' Returns Object, so callers get an untyped result.
    ''' </summary>
    Function TurnPortLEDOff() As Object
    Function TurnPortLEDOn(colour As Color, pulseSetting As Integer) As Object
    ''' <summary>
    ''' Unlike the CMIS checks, these take only the form factor and no isCMIS flag.
    ''' </summary>
    Function CheckForQSFPDDLowPowerModeOnStart(formFactor As String) As Boolean?
    Function CheckForQSFPDDLowPowerModeOnFinish(formFactor As String) As Boolean?
#End Region

End Interface
