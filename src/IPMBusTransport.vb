' Declares the shared value sets and the contract that a bus adapter object must fulfil, with no
' implementation of its own. Callers work only through the interface. Bus transactions take a
' device address and usually a register address, and return results through ByRef arguments. Each
' member reports its outcome as a Status, a Boolean or a String, depending on the member. The
' UsbCommand codes pair each request with a reply code, while ControlLine and LogicLevel type the
' auxiliary-signal members.
Option Explicit On
Imports System.Reflection

#Region ".NET version information"
' Version information for an assembly consists of the following four values:
'
'      Major Version
'      Minor Version 
'      Build Number
'      Revision
'
' You can specify all the values, or you can default the Build and Revision Numbers
' by using the '*' as shown below:

<Assembly: AssemblyVersion("1.0.*")> 

#End Region

''' <summary>
''' Zero-based line indices used by the single-line getControl overload; the byte-mask overload of
''' getControl takes masks instead of these values.
''' </summary>
Public Enum ControlLine
    CONTROL_1 = 0
    CONTROL_2 = 1
    CONTROL_3 = 2
    CONTROL_4 = 3
    CONTROL_5 = 4
End Enum

''' <summary>
''' Because low is 0 and high is 1, a level converts directly to or from a single bit value.
''' </summary>
Public Enum LogicLevel
    low = 0
    high = 1
End Enum

''' <summary>
''' success is 0, so any nonzero Status denotes some kind of failure; codeToString and StatusStr are
''' the interface members that turn a code into text.
''' </summary>
Public Enum Status
    success = 0
    generalFailure = 1
    invalidAddress = 2
    invalidRegister = 3
    invalidLength = 4
    invalidResponse = 5
    driverError = 6
    deviceNotFound = 7
    unsupportedFeature = 8
End Enum

''' <summary>
''' The members carry no explicit values, so they number 0, 1 and 2 in declaration order; type
''' returns one of them.
''' </summary>
Public Enum TransportType
    stub
    usbHid
    Ev2300
End Enum

''' <summary>
''' Request codes sit below 128, and each response code is its request code plus 128. For example,
''' blockRead 9 + 128 = 137 = blockReadResponse, and i2cEEPROMRead 53 + 128 = 181 =
''' i2cEEPROMReadResponse.
''' </summary>
Public Enum UsbCommand
    ' PMBus Low Level Commands
    sendByte = 1
    receiveByte = 2
    writeByte = 3
    writeWord = 4
    readByte = 5
    readWord = 6
    processCall = 7
    blockWrite = 8
    blockRead = 9
    blockReadProcessCall = 10
    groupCommand = 11

    ' Auxiliary Signals Commands
    setControl = 12
    setReset = 13
    setWriteProtect = 14
    pollPmbusSignalLines = 15

    ' Other Commands
    enablePec = 17
    blockWrite96 = 18
    blockRead96 = 19
    i2cWrite = 20
    i2cRead = 21
    i2cEEPROMWrite = 52
    i2cEEPROMRead = 53
    gpioReadWrite = 22
    i2cSpeed = 27

    ' Low Level Responses
    sendByteResponse = 129
    receiveByteResponse = 130
    writeByteResponse = 131
    writeWordResponse = 132
    readByteResponse = 133
    readWordResponse = 134
    processCallResponse = 135
    blockWriteResponse = 136
    blockReadResponse = 137
    blockReadProcessCallResponse = 138
    groupCommandResponse = 139

    ' Auxiliary Signals Responses
    setControlResponse = 140
    setResetResponse = 141
    setWriteProtectResponse = 142
    pollPmbusSignalLinesResponse = 143
    ''' <summary>
    ''' 144 is 16 + 128, and no request uses 16, so this is the only response-range code here with
    ''' no matching request.
    ''' </summary>
    alertLineAction = 144

    ' Other Responses
    enablePecResponse = 145
    blockWrite96Response = 146
    blockRead96Response = 147
    i2cWriteResponse = 148
    i2cReadResponse = 149
    i2cEEPROMWriteResponse = 180
    i2cEEPROMReadResponse = 181
    gpioReadWriteResponse = 150
End Enum

''' <summary>
''' The auxiliary-signal getters return Boolean while most setters and transactions return Status,
''' so callers must test each kind of result differently.
''' </summary>
Public Interface IPMBusTransport
    ' Configuration Functions
    Function registerAdapter() As Status
    Function unregister() As Status

    ' Low Level Command Transactions
    Function receiveByte(ByVal devAddr As Byte, ByRef data As Byte) As Status
    Function readByte(ByVal devAddr As Byte, ByVal regAddr As Byte, ByRef data As Byte) As Status
    ''' <summary>
    ''' The word travels as two separate bytes, high in dataHi and low in dataLo; writeWord and
    ''' processCall use the same split.
    ''' </summary>
    Function readWord(ByVal devAddr As Byte, ByVal regAddr As Byte, ByRef dataHi As Byte, ByRef dataLo As Byte) As Status
    ''' <summary>
    ''' len is passed ByRef alongside data, so the implementation can update both; block96 defaults
    ''' to False when omitted.
    ''' </summary>
    Function readBlock(ByVal devAddr As Byte, ByVal regAddr As Byte, ByRef len As Integer, ByRef data() As Byte, Optional ByVal block96 As Boolean = False) As Status
    Function sendByte(ByVal devAddr As Byte, ByVal data As Byte) As Status
    Function writeByte(ByVal devAddr As Byte, ByVal regAddr As Byte, ByVal data As Byte) As Status
    Function writeWord(ByVal devAddr As Byte, ByVal regAddr As Byte, ByVal dataHi As Byte, ByVal dataLo As Byte) As Status
    Function writeBlock(ByVal devAddr As Byte, ByVal regAddr As Byte, ByVal len As Integer, ByVal data() As Byte) As Status
    Function processCall(ByVal devAddr As Byte, ByVal regAddr As Byte, ByVal dataHi As Byte, ByVal dataLo As Byte, ByRef inDataHi As Byte, ByRef inDataLo As Byte) As Status
    ''' <summary>
    ''' byteCount and data describe the outgoing block, while inByteCount and inData receive the
    ''' reply within the same call.
    ''' </summary>
    Function blockWriteBlockReadProcessCall(ByVal devAddr As Byte, ByVal regAddr As Byte, ByVal byteCount As Integer, ByVal data() As Byte, ByRef inByteCount As Integer, ByRef inData() As Byte) As Status
    Function pecEnabled() As Boolean
    Function setPecEnabled(ByVal enabled As Boolean) As Status
    ''' <summary>
    ''' issueStop is optional and defaults to False when omitted.
    ''' </summary>
    Function groupCommand(ByVal devAddr As Byte, ByVal regAddr As Byte, ByVal byteCount As Integer, ByVal data() As Byte, Optional ByVal issueStop As Boolean = False) As Status

    ' Auxiliary Signal Support Functions
    Function getAlertLogicLevel(ByRef level As LogicLevel) As Boolean
    Function getControl(ByVal lineNum As ControlLine, ByRef level As LogicLevel) As Boolean
    Function getControl(ByVal lineNumMask As Byte, ByRef levelMask As Byte) As Boolean
    Function setControl(ByVal lineMask As Byte, ByVal levelMask As Byte) As Status
    Function getWriteProtect(ByRef level As LogicLevel) As Status
    Function setWriteProtect(ByVal level As LogicLevel) As Status

    ' util
    Function StatusStr(ByVal InStatus As Integer) As String

    Function ResetPulse() As String

    ''' <summary>
    ''' WriteIICData and ReadIICData report their outcome as a String rather than a Status, unlike
    ''' i2cWrite and i2cRead.
    ''' </summary>
    Function WriteIICData(ByVal IICAddr As Byte, ByVal RegAddr As Byte, ByVal NumBytes As Integer, ByVal data() As Byte) As String

    ''' <summary>
    ''' The overloads with RegAddr1 and RegAddr2 take the register address as two bytes; the same
    ''' pairing repeats for ReadIICData, i2cWrite and i2cRead.
    ''' </summary>
    Function WriteIICData(ByVal IICAddr As Byte, ByVal RegAddr1 As Byte, ByVal RegAddr2 As Byte, ByVal NumBytes As Integer, ByVal data() As Byte) As String
    Function ReadIICData(ByVal IICAddr As Byte, ByVal RegAddr As Byte, ByVal NumBytes As Integer, ByRef data() As Byte) As String
    Function ReadIICData(ByVal IICAddr As Byte, ByVal RegAddr1 As Byte, ByVal RegAddr2 As Byte, ByVal NumBytes As Integer, ByRef data() As Byte) As String
    Function i2cWrite(ByVal devAddr As Byte, ByVal RegAddr As Byte, ByVal dataLen As Integer, ByVal data() As Byte) As Status
    Function i2cWrite(ByVal devAddr As Byte, ByVal RegAddr1 As Byte, ByVal RegAddr2 As Byte, ByVal dataLen As Integer, ByVal data() As Byte) As Status
    Function i2cRead(ByVal devAddr As Byte, ByVal RegAddr As Byte, ByVal dataLen As Integer, ByRef data() As Byte) As Status
    Function i2cRead(ByVal devAddr As Byte, ByVal RegAddr1 As Byte, ByVal RegAddr2 As Byte, ByVal dataLen As Integer, ByRef data() As Byte) As Status
    Function gpioSet(ByVal mask As Byte) As Status

    Function gpioGet(ByRef mask As Byte) As Status


    ' Auxiliary Signal Control Functions
    Function sendOneByte(ByVal b As Byte) As Status
    Function getReset(ByRef level As LogicLevel) As Status
    Function setReset(ByVal level As LogicLevel) As Status

    ' Status Information functions
    Sub codeToString(ByVal code As Status, ByRef str As String)
    Function type() As TransportType
    Function typeString() As String
    Function targetAttached() As Boolean

    ' Raw packet functions
    Function sendAndReceive(ByVal inBuf() As Byte) As Boolean

End Interface
