' Drives a USB HID adapter that runs PMBus, SMBus and raw I2C transactions on the caller's behalf.
' Each transaction method checks its arguments, waits for and takes the mUsbHidInUse busy flag,
' packs a request into a 64-byte report and hands it to sendAndReceive. sendAndReceive exchanges
' the report through mUsbHid and waits for dataRxDone. The method then reads the shared rxBuffer
' and turns its answer code and status byte into a Status value, clearing the busy flag on each
' Return once it has been taken. mDeviceAttached is sampled at construction and again by
' registerAdapter, and most methods return deviceNotFound while it is False. The OPL03 helpers and
' ResetPulse build larger jobs from repeated i2cRead, i2cWrite and gpioSet calls.
Imports System.Threading

''' <summary>
''' USB HID transport. Each request puts a command code in byte 0 and sends one 64-byte report.
''' The reply carries an answer code in byte 0 and a status in byte 1. For the codes
''' used here, the answer code is the request code with bit 7 set, for example &amp;H14 becomes
''' &amp;H94 and &amp;H35 becomes &amp;HB5.
''' </summary>
Public Class PMBus_Transport
    Implements IPMBusTransport

#Region " Member Variables "
    ''' <summary>
    ''' Handle to the adapter; registerAdapter replaces it with a fresh instance. It is declared
    ''' before mDeviceAttached because field initializers run in declaration order and that
    ''' initializer calls into this object.
    ''' </summary>
    Private mUsbHid As UsbHid = New UsbHid
    ''' <summary>
    ''' Cached PEC setting; setPecEnabled changes it only after the adapter reports success, and
    ''' pecEnabled returns it without sending anything.
    ''' </summary>
    Private mPecEnabled As Boolean
    ''' <summary>
    ''' Attachment state sampled once at construction and again by registerAdapter; the transaction
    ''' methods test this cached value, while targetAttached asks mUsbHid each time.
    ''' </summary>
    Private mDeviceAttached As Boolean = mUsbHid.deviceIsAttached()
    ''' <summary>
    ''' Busy flag shared by every method that talks to the adapter: a method spins until it is
    ''' False, sets it, and clears it on each Return that follows, because all methods read their
    ''' reply from the same rxBuffer.
    ''' </summary>
    Private mUsbHidInUse As Boolean = False
#End Region

#Region " IPMBusTransport Implementation "

    ''' <summary>
    ''' Builds a new UsbHid handle and records whether the adapter is present, so later calls can
    ''' fail fast on the cached flag instead of querying the device.
    ''' </summary>
    Function registerAdapter() As Status Implements IPMBusTransport.registerAdapter
        mUsbHid = New UsbHid
        If (mUsbHid.deviceIsAttached() = True) Then
            mDeviceAttached = True
            Return Status.success
        Else
            mDeviceAttached = False
            Return Status.deviceNotFound
        End If
    End Function

    ''' <summary>
    ''' Releasing the adapter is not supported; the call has no other effect.
    ''' </summary>
    Function unregister() As Status Implements IPMBusTransport.unregister
        Return Status.unsupportedFeature
    End Function

    ''' <summary>
    ''' Reads one byte with no register address: the request carries only the read-form address in
    ''' byte 1, and the byte comes back in rxBuffer(2).
    ''' </summary>
    Function receiveByte(ByVal devAddr As Byte, ByRef data As Byte) As Status Implements IPMBusTransport.receiveByte
        '
        ' PmBus Receive Byte Function
        ' Transfer = Addr + RA + Dla + Data
        '
        Dim txBuf(64) As Byte

        ' Argument checks run before the busy flag is taken, so these early returns have nothing
        ' to release.
        If mDeviceAttached = False Then Return Status.deviceNotFound

        ' Only 7-bit addresses 1 to &H7F pass, and the largest still fits a byte after shifting,
        ' since &H7F * 2 + 1 = &HFF.
        If (devAddr < &H1) Or (devAddr > &H7F) Then
            Return Status.invalidAddress
        End If

        'Load the packet data
        Do While mUsbHidInUse = True
            ' Sleep(0) gives up the rest of the time slice so the thread holding the flag can run
            ' while this one waits.
            Thread.Sleep(0)
        Loop
        mUsbHidInUse = True

        txBuf(0) = UsbCommand.receiveByte
        ' The 7-bit address is shifted left with the read bit set: address &H40 goes out as &H81.
        txBuf(1) = devAddr * 2 + 1 'Dev_Addr + RD/WR bit

        ' On a failed exchange the flag is cleared before returning, as on every later return in
        ' these methods.
        If Not sendAndReceive(txBuf) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        ' A mismatched answer code is reported as driverError, while a matching code with a
        ' non-success status becomes invalidResponse; the status byte is compared directly with
        ' the Status enum's numeric values.
        If rxBuffer(0) = UsbCommand.receiveByteResponse Then
            'PMBus Receive Byte
            If rxBuffer(1) = Status.success Then
                data = rxBuffer(2)
                mUsbHidInUse = False
                Return Status.success
            Else
                mUsbHidInUse = False
                Return Status.invalidResponse
            End If
        Else
            mUsbHidInUse = False
            Return Status.driverError
        End If
    End Function

    ''' <summary>
    ''' Writes the register address and reads one byte back: write address in byte 1, register in
    ''' byte 2 and read address in byte 3 for the repeated start.
    ''' </summary>
    Function readByte(ByVal devAddr As Byte, ByVal regAddr As Byte, ByRef data As Byte) As Status Implements IPMBusTransport.readByte
        '
        'PmBus Read Byte Function
        'Use Repeated Start Condition
        'Transfer = Addr + Data + Repeated Start + Addr +RA + Dla + Data
        '
        Dim txBuf(64) As Byte

        If mDeviceAttached = False Then Return Status.deviceNotFound

        ' Check Address
        If (devAddr < &H1) Or (devAddr > &H7F) Then
            Return Status.invalidAddress
        End If

        Do While mUsbHidInUse = True
            Thread.Sleep(0)
        Loop
        mUsbHidInUse = True

        'Load the packet data
        txBuf(0) = UsbCommand.readByte
        ' Write form of the address with bit 0 clear; byte 3 repeats it with the read bit, so &H40
        ' gives &H80 and then &H81.
        txBuf(1) = devAddr * 2
        txBuf(2) = regAddr
        txBuf(3) = devAddr * 2 + 1

        If Not sendAndReceive(txBuf) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If rxBuffer(0) = UsbCommand.readByteResponse Then
            'PMBus Read Byte
            If rxBuffer(1) = Status.success Then
                data = rxBuffer(2)
                mUsbHidInUse = False
                Return Status.success
            Else
                mUsbHidInUse = False
                Return Status.invalidResponse
            End If
        Else
            mUsbHidInUse = False
            Return Status.driverError
        End If
    End Function

    ''' <summary>
    ''' Reads a two-byte register; the reply holds the low byte first at rxBuffer(2) and the high
    ''' byte at rxBuffer(3), which are split into dataLo and dataHi.
    ''' </summary>
    Function readWord(ByVal devAddr As Byte, ByVal regAddr As Byte, ByRef dataHi As Byte, ByRef dataLo As Byte) As Status Implements IPMBusTransport.readWord
        '
        'Pmbus Read Word Function
        'Use Repeated Start Condition
        'Transfer = Addr + Data + Repeated Start + Addr +RA + Dla_lo + Data_lo + Data_hi
        '
        Dim txBuf(64) As Byte

        If mDeviceAttached = False Then Return Status.deviceNotFound

        'Check address validity
        If (devAddr < &H1) Or (devAddr > &H7F) Then
            Return Status.invalidAddress
        End If

        Do While mUsbHidInUse = True
            Thread.Sleep(0)
        Loop
        mUsbHidInUse = True

        'Load the packet data
        txBuf(0) = UsbCommand.readWord
        txBuf(1) = devAddr * 2
        txBuf(2) = regAddr
        txBuf(3) = devAddr * 2 + 1

        If Not sendAndReceive(txBuf) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If rxBuffer(0) = UsbCommand.readWordResponse Then
            'PMBus Read Word
            If rxBuffer(1) = Status.success Then
                dataHi = rxBuffer(3)
                dataLo = rxBuffer(2)
                mUsbHidInUse = False
                Return Status.success
            Else
                mUsbHidInUse = False
                Return Status.invalidResponse
            End If
        Else
            mUsbHidInUse = False
            Return Status.driverError
        End If
    End Function

    ''' <summary>
    ''' Reads a counted block. With block96 False, one exchange returns the count in rxBuffer(2) and
    ''' up to 32 bytes from rxBuffer(3). With block96 True, two exchanges each return 48 bytes and
    ''' fill data(0) to data(95). data must already be large enough for len bytes or for 96.
    ''' </summary>
    Function readBlock(ByVal devAddr As Byte, ByVal regAddr As Byte, ByRef len As Integer, ByRef data() As Byte, Optional ByVal block96 As Boolean = False) As Status Implements IPMBusTransport.readBlock
        '
        ' PMBus Read Block Function
        ' Use Repeated Start Condition
        ' Transfer: Addr + Data + Repeated Start + Addr + RA + Dla + Count + Data(n)
        '

        Dim txBuf(64) As Byte
        ' "Zero" offset array, since C# and VB arrays start with 0.
        Dim transmitBuffer(98) As Byte

        If mDeviceAttached = False Then Return Status.deviceNotFound

        If (devAddr < &H1) Or (devAddr > &H7F) Then
            Return Status.invalidAddress
        End If

        'Load the packet data
        Do While mUsbHidInUse = True
            Thread.Sleep(0)
        Loop
        mUsbHidInUse = True

        ' REGULAR BLOCK READ (1-32 byte response)
        If block96 = False Then
            txBuf(0) = UsbCommand.blockRead
            txBuf(1) = devAddr * 2
            txBuf(2) = regAddr
            txBuf(3) = devAddr * 2 + 1

            If Not sendAndReceive(txBuf) Then
                mUsbHidInUse = False
                Return Status.driverError
            End If

            If rxBuffer(0) = UsbCommand.blockReadResponse Then
                'PMBus Read Block
                If rxBuffer(1) = Status.success Then
                    ' The count is stored in len before it is checked, so a count above 32 returns
                    ' invalidLength with len holding that value and data untouched.
                    len = rxBuffer(2)
                    If len > 32 Then
                        mUsbHidInUse = False
                        Return Status.invalidLength
                    End If

                    ' Copies reply bytes 3 to len + 2 into data(0) onward; a count of 0 copies
                    ' nothing and still returns success.
                    For indx As Integer = 0 To len - 1
                        data(indx) = rxBuffer(indx + 3)
                    Next indx
                    mUsbHidInUse = False
                    Return Status.success
                Else
                    mUsbHidInUse = False
                    Return Status.invalidResponse
                End If
            Else
                mUsbHidInUse = False
                Return Status.driverError
            End If
            ' BLOCK READ 96 (48-96 byte response)
        Else
            ' Command 1 - Flie Read CNTRL (1byte)
            transmitBuffer(0) = UsbCommand.blockRead96
            ' Same address layout as a regular block read, with byte 4 holding the segment number:
            ' 1 here and 2 for the second request.
            transmitBuffer(1) = devAddr * 2
            transmitBuffer(2) = regAddr
            transmitBuffer(3) = devAddr * 2 + 1
            transmitBuffer(4) = 1

            If Not sendAndReceive(transmitBuffer) Then
                mUsbHidInUse = False
                Return Status.driverError
            End If

            ' Each segment must carry the blockRead96 answer code, a success status and an echo of
            ' its own segment number in rxBuffer(2). A failed status on this path maps to
            ' generalFailure rather than invalidResponse.
            If rxBuffer(0) <> UsbCommand.blockRead96Response Then
                mUsbHidInUse = False
                Return Status.driverError
            End If

            If rxBuffer(1) <> Status.success Then
                mUsbHidInUse = False
                Return Status.generalFailure
            End If

            If rxBuffer(2) <> 1 Then
                mUsbHidInUse = False
                Return Status.driverError
            End If

            ' The first segment's 48 bytes fill data(0) to data(47); the second segment's fill
            ' data(48) to data(95).
            For i As Integer = 0 To 47
                data(i) = rxBuffer(i + 3)
            Next i


            ' Command 2
            dataRxDone = False
            ' The request is rebuilt in the same buffer with only the segment number changed.
            transmitBuffer(0) = UsbCommand.blockRead96
            transmitBuffer(1) = devAddr * 2
            transmitBuffer(2) = regAddr
            transmitBuffer(3) = devAddr * 2 + 1
            transmitBuffer(4) = 2
            If Not sendAndReceive(transmitBuffer) Then
                mUsbHidInUse = False
                Return Status.driverError
            End If

            If rxBuffer(0) <> UsbCommand.blockRead96Response Then
                mUsbHidInUse = False
                Return Status.driverError
            End If

            If rxBuffer(1) <> Status.success Then
                mUsbHidInUse = False
                Return Status.generalFailure
            End If

            If rxBuffer(2) <> 2 Then
                mUsbHidInUse = False
                Return Status.driverError
            End If

            For i As Integer = 0 To 47
                data(i + 48) = rxBuffer(i + 3)
            Next
            mUsbHidInUse = False
            dataRxDone = False
            Return Status.success

        End If
    End Function

    ''' <summary>
    ''' Sends a single data byte with no register address: write-form address in byte 1 and the byte
    ''' in byte 2. Only the answer code and status come back.
    ''' </summary>
    Function sendByte(ByVal devAddr As Byte, ByVal data As Byte) As Status Implements IPMBusTransport.sendByte
        '
        'PmBus Send Byte Function
        'Transfer = Addr + Dla + Data
        '

        Dim txBuf(64) As Byte

        If mDeviceAttached = False Then Return Status.deviceNotFound

        If (devAddr < &H1) Or (devAddr > &H7F) Then
            Return Status.invalidAddress
        End If

        'Load the packet data
        Do While mUsbHidInUse = True
            Thread.Sleep(0)
        Loop
        mUsbHidInUse = True

        txBuf(0) = UsbCommand.sendByte
        txBuf(1) = devAddr * 2
        txBuf(2) = data

        MessageBox.Show("Modified Buffer")

        If Not sendAndReceive(txBuf) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If rxBuffer(0) = UsbCommand.sendByteResponse Then
            'PMBus Receive Byte
            If rxBuffer(1) = Status.success Then
                mUsbHidInUse = False
                Return Status.success
            Else
                mUsbHidInUse = False
                Return Status.invalidResponse
            End If
        Else
            mUsbHidInUse = False
            Return Status.driverError
        End If
    End Function

    ''' <summary>
    ''' Writes one byte to a register, with write address, register and data in bytes 1 to 3; the
    ''' result depends only on the answer code and status byte.
    ''' </summary>
    Function writeByte(ByVal devAddr As Byte, ByVal regAddr As Byte, ByVal data As Byte) As Status Implements IPMBusTransport.writeByte
        '
        'PmBus Write Byte Function
        'Transfer = Addr + Dla + Data
        '

        Dim txBuf(64) As Byte

        If mDeviceAttached = False Then Return Status.deviceNotFound

        If (devAddr < &H1) Or (devAddr > &H7F) Then
            Return Status.invalidAddress
        End If

        'Load the packet data
        Do While mUsbHidInUse = True
            Thread.Sleep(0)
        Loop
        mUsbHidInUse = True

        txBuf(0) = UsbCommand.writeByte
        txBuf(1) = devAddr * 2
        txBuf(2) = regAddr
        txBuf(3) = data

        If Not sendAndReceive(txBuf) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If rxBuffer(0) = UsbCommand.writeByteResponse Then
            'PMBus Receive Byte
            If rxBuffer(1) = Status.success Then
                mUsbHidInUse = False
                Return Status.success
            Else
                mUsbHidInUse = False
                Return Status.invalidResponse
            End If
        Else
            mUsbHidInUse = False
            Return Status.driverError
        End If
    End Function

    ''' <summary>
    ''' Writes a two-byte register with the low byte first in byte 3 and the high byte in byte 4,
    ''' the same order in which readWord receives them.
    ''' </summary>
    Function writeWord(ByVal devAddr As Byte, ByVal regAddr As Byte, ByVal dataHi As Byte, ByVal dataLo As Byte) As Status Implements IPMBusTransport.writeWord
        '
        'PmBus Write Word
        'Transfer = Addr + Dla + Data_lo + Data_hi
        '

        Dim txBuf(64) As Byte

        If mDeviceAttached = False Then Return Status.deviceNotFound

        If (devAddr < &H1) Or (devAddr > &H7F) Then
            Return Status.invalidAddress
        End If

        'Load the packet data
        Do While mUsbHidInUse = True
            Thread.Sleep(0)
        Loop
        mUsbHidInUse = True

        txBuf(0) = UsbCommand.writeWord
        txBuf(1) = devAddr * 2
        txBuf(2) = regAddr
        txBuf(3) = dataLo
        txBuf(4) = dataHi

        If Not sendAndReceive(txBuf) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If rxBuffer(0) = UsbCommand.writeWordResponse Then
            'PMBus Receive Byte
            If rxBuffer(1) = Status.success Then
                mUsbHidInUse = False
                Return Status.success
            Else
                mUsbHidInUse = False
                Return Status.invalidResponse
            End If
        Else
            mUsbHidInUse = False
            Return Status.driverError
        End If
    End Function

    ''' <summary>
    ''' Writes a counted block. Counts of 1 to 32 go in a single blockWrite report. Counts of 192 or
    ''' 194 are split into four blockWrite96 segments, numbered 1 to 4 in byte 3. Any other count
    ''' returns invalidLength after the busy flag has been taken and released.
    ''' </summary>
    Function writeBlock(ByVal devAddr As Byte, ByVal regAddr As Byte, ByVal len As Integer, ByVal data() As Byte) As Status Implements IPMBusTransport.writeBlock
        '
        'PMBus Write Block
        'Use Repeated Start Condition
        'Transfer = Addr + Data + Repeated Start + Addr +RA + Dla + Data(n)
        '


        Dim txBuf(64) As Byte
        ' A separate 65-element buffer (indices 0 to 64) for the segmented path, refilled in place
        ' for each of the four segments.
        Dim txbuf_max(64) As Byte
        Dim strErr As String
        Dim strHex As String

        If mDeviceAttached = False Then Return Status.deviceNotFound

        If (devAddr < &H1) Or (devAddr > &H7F) Then
            Return Status.invalidAddress
        End If

        Do While mUsbHidInUse = True
            Thread.Sleep(0)
        Loop
        mUsbHidInUse = True

        ' VERIFY LEGAL DATA COUNT
        If ((len < 1) Or (len > 32)) And (len <> 192) And (len <> 194) Then
            mUsbHidInUse = False
            Return Status.invalidLength
        End If

        ' After the length check only 1 to 32, 192 and 194 remain, so comparing with 96 separates
        ' the single-report path from the segmented one.
        If len < 96 Then
            '-------------------------------------------------------------
            'REGULAR TRANSACTION
            'The target supports up to 32 data bytes.
            '-------------------------------------------------------------
            'Send Lenght followed by data
            txBuf(0) = UsbCommand.blockWrite
            txBuf(1) = devAddr * 2
            txBuf(2) = regAddr
            ' The count goes in byte 3 and the data starts at byte 4, so 32 bytes end at index 35.
            txBuf(3) = CByte(len)
            For indx As Integer = 0 To len - 1
                txBuf(indx + 4) = data(indx)
            Next indx

            If Not sendAndReceive(txBuf) Then
                mUsbHidInUse = False
                Return Status.driverError
            End If

            If rxBuffer(0) = UsbCommand.blockWriteResponse Then
                'PMBus Receive Block
                If rxBuffer(1) = Status.success Then
                    mUsbHidInUse = False
                    Return Status.success
                Else
                    mUsbHidInUse = False
                    Return Status.invalidResponse
                End If
            Else
                mUsbHidInUse = False
                Return Status.driverError
            End If
        Else
            '-------------------------------------------------------------
            'BLOCK SIZE > 96
            'If the length of the write block data is greater than 96 bytes
            'then the data is sent across four separate transactions.
            '-------------------------------------------------------------
            ' PART 1
            '-------------------------------------------------------------
            txbuf_max(0) = UsbCommand.blockWrite96
            ' Segments 1 to 3 each carry 48 bytes, taken from data offsets 0, 48 and 96, in bytes
            ' 4 to 51 after the segment number in byte 3.
            txbuf_max(1) = devAddr * 2
            txbuf_max(2) = regAddr
            txbuf_max(3) = 1
            For i As Integer = 0 To 47
                txbuf_max(i + 4) = data(i)
            Next i

            If Not sendAndReceive(txbuf_max) Then
                mUsbHidInUse = False
                Return Status.driverError
            End If

            strHex = ""
            ' Segments 1 to 3 fail only on a wrong answer code or a status equal to
            ' generalFailure, so other non-success status values let the write go on; segment 4
            ' instead requires success.
            If (rxBuffer(0) <> UsbCommand.blockWrite96Response) Or (rxBuffer(1) = Status.generalFailure) Then
                ' The failure text lists the 64 sent bytes and then the 64 received bytes in hex,
                ' each followed by a space, with the two lists separated by a line break.
                strErr = "Segment 1, buf: "
                For i As Integer = 0 To 63
                    strHex = Format("{0:X}", Hex(txbuf_max(i)))
                    If txbuf_max(i) < 15 Then
                        strHex = "0" & strHex
                    End If
                    strErr = strErr & strHex & " "
                Next
                strErr = strErr & "h" & Environment.NewLine
                strErr = strErr & "rxBuffer: "
                For i As Integer = 0 To 63
                    strHex = Format("{0:X}", Hex(rxBuffer(i)))
                    If rxBuffer(i) < 15 Then
                        strHex = "0" & strHex
                    End If
                    strErr = strErr & strHex & " "
                Next
                strErr = strErr & "h"
                mUsbHidInUse = False
                Return Status.driverError
            End If

            '-------------------------------------------------------
            ' PART 2 
            '-------------------------------------------------------
            txbuf_max(0) = UsbCommand.blockWrite96
            txbuf_max(1) = devAddr * 2
            txbuf_max(2) = regAddr
            ' Between segments only the segment number and the payload change; bytes 0 to 2 are
            ' rewritten with the same values.
            txbuf_max(3) = 2
            For i As Integer = 0 To 47
                txbuf_max(i + 4) = data(i + 48)
            Next


            If Not sendAndReceive(txbuf_max) Then
                mUsbHidInUse = False
                Return Status.driverError
            End If

            If (rxBuffer(0) <> UsbCommand.blockWrite96Response) Or (rxBuffer(1) = Status.generalFailure) Then
                strErr = "Segment 2, buf: "
                For i As Integer = 0 To 63
                    strHex = Format("{0:X}", Hex(txbuf_max(i)))
                    If txbuf_max(i) < 15 Then
                        strHex = "0" & strHex
                    End If
                    strErr = strErr & strHex & " "
                Next
                strErr = strErr & "h" & Environment.NewLine
                strErr = strErr & "rxBuffer: "
                For i As Integer = 0 To 63
                    strHex = Format("{0:X}", Hex(rxBuffer(i)))
                    If rxBuffer(i) < 15 Then
                        strHex = "0" & strHex
                    End If
                    strErr = strErr & strHex & " "
                Next
                strErr = strErr & "h"
                mUsbHidInUse = False
                Return Status.driverError
            End If

            '-------------------------------------------------------
            ' PART 3 
            '-------------------------------------------------------
            txbuf_max(0) = UsbCommand.blockWrite96
            txbuf_max(1) = devAddr * 2
            txbuf_max(2) = regAddr
            txbuf_max(3) = 3
            For i As Integer = 0 To 47
                txbuf_max(i + 4) = data(i + 96)
            Next

            If Not sendAndReceive(txbuf_max) Then
                mUsbHidInUse = False
                Return Status.driverError
            End If

            If (rxBuffer(0) <> UsbCommand.blockWrite96Response) Or (rxBuffer(1) = Status.generalFailure) Then
                strErr = "Segment 3, buf: "
                For i As Integer = 0 To 63
                    strHex = Format("{0:X}", Hex(txbuf_max(i)))
                    If txbuf_max(i) < 15 Then
                        strHex = "0" & strHex
                    End If
                    strErr = strErr & strHex & " "
                Next
                strErr = strErr & "h" & Environment.NewLine
                strErr = strErr & "rxBuffer: "
                For i As Integer = 0 To 63
                    strHex = Format("{0:X}", Hex(rxBuffer(i)))
                    If rxBuffer(i) < 15 Then
                        strHex = "0" & strHex
                    End If
                    strErr = strErr & strHex & " "
                Next
                strErr = strErr & "h"
                mUsbHidInUse = False
                Return Status.driverError
            End If

            '-------------------------------------------------------
            ' PART 4 (needs at least 50 bytes of data.)
            '-------------------------------------------------------
            txbuf_max(0) = UsbCommand.blockWrite96
            txbuf_max(1) = devAddr * 2
            txbuf_max(2) = regAddr
            txbuf_max(3) = 4
            ' The last segment copies 50 bytes from data(144), so the four segments together read
            ' data(0) to data(193); data needs at least 194 elements even when len is 192.
            For i As Integer = 0 To 49
                txbuf_max(i + 4) = data(i + 144)
            Next

            If Not sendAndReceive(txbuf_max) Then
                mUsbHidInUse = False
                Return Status.driverError
            End If

            If rxBuffer(0) = UsbCommand.blockWrite96Response And rxBuffer(1) = Status.success Then
                ' After the final segment succeeds, the method waits 30 ms while still holding the
                ' busy flag, so no other transaction can start during that time.
                Thread.Sleep(30)
                mUsbHidInUse = False
                Return Status.success
            End If
            ' Reached when segment 4 returns a wrong answer code or any non-success status; the
            ' dump is built the same way as for the earlier segments.
            strErr = "Segment 4, buf: "
            For i As Integer = 0 To 63
                strHex = Format("{0:X}", Hex(txbuf_max(i)))
                If txbuf_max(i) < 15 Then
                    strHex = "0" & strHex
                End If
                strErr = strErr & strHex & " "
            Next
            strErr = strErr & "h" & Environment.NewLine
            strErr = strErr & "rxBuffer: "
            For i As Integer = 0 To 63
                strHex = Format("{0:X}", Hex(rxBuffer(i)))
                If rxBuffer(i) < 15 Then
                    strHex = "0" & strHex
                End If
                strErr = strErr & strHex & " "
            Next
            strErr = strErr & "h"
            mUsbHidInUse = False
            Return Status.driverError
            '-------------------------------------------------------
            ' End Multi-segment 4
            '-------------------------------------------------------
        End If
    End Function

    ''' <summary>
    ''' Writes a word and reads a word in one transaction. The register goes in byte 2, the outgoing
    ''' low and high bytes in bytes 3 and 4, and the read address in byte 5. The reply gives the low
    ''' byte at rxBuffer(2) and the high byte at rxBuffer(3).
    ''' </summary>
    Function processCall(ByVal devAddr As Byte, ByVal regAddr As Byte, ByVal dataHi As Byte, ByVal dataLo As Byte, ByRef inDataHi As Byte, ByRef inDataLo As Byte) As Status Implements IPMBusTransport.processCall
        '
        'PMBus Process Call Function
        'Use Repeated Start Condition
        'Transfer = Addr + Dla + Data_lo + Data_hi + Repeated Start + Addr + Data_lo
        '
        Dim txBuf(64) As Byte

        If mDeviceAttached = False Then Return Status.deviceNotFound

        If (devAddr < &H1) Or (devAddr > &H7F) Then
            Return Status.invalidAddress
        End If

        'Load the packet data
        Do While mUsbHidInUse = True
            Thread.Sleep(0)
        Loop
        mUsbHidInUse = True

        txBuf(0) = UsbCommand.processCall
        txBuf(1) = devAddr * 2
        txBuf(2) = regAddr
        txBuf(3) = dataLo
        txBuf(4) = dataHi
        txBuf(5) = devAddr * 2 + 1

        If Not sendAndReceive(txBuf) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If rxBuffer(0) = UsbCommand.processCallResponse Then
            'PMBus Receive Byte
            If rxBuffer(1) = Status.success Then
                inDataLo = rxBuffer(2)
                inDataHi = rxBuffer(3)
                mUsbHidInUse = False
                Return Status.success
            Else
                mUsbHidInUse = False
                Return Status.invalidResponse
            End If
        Else
            mUsbHidInUse = False
            Return Status.driverError
        End If
    End Function

    ''' <summary>
    ''' Sends byteCount bytes and reads back a counted block in one request. Byte 3 holds the
    ''' outgoing count, byte 4 the read address, and data starts at byte 5, so the 31-byte limit
    ''' puts the last byte at index 35.
    ''' </summary>
    Function blockWriteBlockReadProcessCall(ByVal devAddr As Byte, ByVal regAddr As Byte, ByVal byteCount As Integer, ByVal data() As Byte, ByRef inByteCount As Integer, ByRef inData() As Byte) As Status Implements IPMBusTransport.blockWriteBlockReadProcessCall
        '
        'PMBus Block Write Block Read Process Call
        'Use Repeated Start Condition
        'Transfer = S + Addr + Dla + Count(m) + Data_Byte1(m)...+
        'DataByte(m)S+Addr+Cnt(n)+Data_Byte1(n)...DataByte(n)
        '
        Dim i As Integer
        Dim j As Integer
        Dim txBuf(64) As Byte

        If mDeviceAttached = False Then Return Status.deviceNotFound

        If (devAddr < &H1) Or (devAddr > &H7F) Then
            Return Status.invalidAddress
        End If

        ' Only the upper bound is tested here; a count of 0 sends a zero count and no data.
        If (byteCount > 31) Then
            Return Status.invalidLength
        End If

        'Load the packet data
        Do While mUsbHidInUse = True
            Thread.Sleep(0)
        Loop
        mUsbHidInUse = True

        txBuf(0) = UsbCommand.blockReadProcessCall
        txBuf(1) = devAddr * 2
        txBuf(2) = regAddr
        txBuf(3) = CByte(byteCount)
        txBuf(4) = devAddr * 2 + 1

        For i = 0 To byteCount - 1
            txBuf(i + 5) = data(i)
        Next i

        If Not sendAndReceive(txBuf) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If rxBuffer(0) = UsbCommand.blockReadProcessCallResponse Then
            'PMBus Receive Byte
            If rxBuffer(1) = Status.success Then
                ' inData receives exactly the count the adapter reports, copied from rxBuffer(3)
                ' onward, so it must be sized for the largest reply the caller expects.
                inByteCount = rxBuffer(2)
                For j = 0 To rxBuffer(2) - 1
                    inData(j) = rxBuffer(j + 3)
                Next j
                mUsbHidInUse = False
                Return Status.success
            Else
                mUsbHidInUse = False
                Return Status.invalidResponse
            End If
        Else
            mUsbHidInUse = False
            Return Status.driverError
        End If
    End Function

    ''' <summary>
    ''' Reports the cached setting only; no request is sent.
    ''' </summary>
    Function pecEnabled() As Boolean Implements IPMBusTransport.pecEnabled
        Return mPecEnabled
    End Function

    ''' <summary>
    ''' Sends 1 or 0 in byte 1 to turn packet error checking on or off. mPecEnabled changes only
    ''' when the reply's status byte is success; the answer code in byte 0 is not compared.
    ''' </summary>
    Function setPecEnabled(ByVal enabled As Boolean) As Status Implements IPMBusTransport.setPecEnabled
        If mDeviceAttached = False Then Return Status.deviceNotFound

        Dim txBuf(64) As Byte
        Do While mUsbHidInUse = True
            Thread.Sleep(0)
        Loop
        mUsbHidInUse = True

        txBuf(0) = UsbCommand.enablePec    'PEC
        If enabled = True Then
            txBuf(1) = &H1
        Else
            txBuf(1) = &H0
        End If

        If Not sendAndReceive(txBuf) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If rxBuffer(1) = Status.success Then
            mPecEnabled = enabled
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If
    End Function

    ''' <summary>
    ''' Sends one part of a group command: write address, register, byte count in byte 3, a stop
    ''' flag in byte 4 (&amp;HFF when issueStop, else 0), and the data from byte 5.
    ''' </summary>
    Function groupCommand(ByVal devAddr As Byte, ByVal regAddr As Byte, ByVal byteCount As Integer, ByVal data() As Byte, Optional ByVal issueStop As Boolean = False) As Status Implements IPMBusTransport.groupCommand
        '
        ' PMBus Group Command
        ' This functions performs a group command for SMBus or IIC protocols.
        ' In any transmission, a start, address with the write bit, 
        ' command code, but no stop is used. Then, a the number of bytes is sent
        ' with the data.
        '
        Dim txBuf(64) As Byte

        If mDeviceAttached = False Then Return Status.deviceNotFound

        If (devAddr < &H1) Or (devAddr > &H7F) Then
            Return Status.invalidAddress
        End If

        ' The count must be 1 to 32; with data starting at byte 5, 32 bytes end at index 36.
        If (byteCount < 1) Or (byteCount > 32) Then
            Return Status.invalidLength
        End If
        Do While mUsbHidInUse = True
            Thread.Sleep(0)
        Loop
        mUsbHidInUse = True

        txBuf(0) = UsbCommand.groupCommand
        txBuf(1) = devAddr * 2
        txBuf(2) = regAddr
        txBuf(3) = byteCount ' Number of bytes in data.

        If issueStop = True Then
            txBuf(4) = &HFF
        Else
            txBuf(4) = &H0
        End If

        For i As Integer = 0 To byteCount - 1
            txBuf(i + 5) = data(i)
        Next

        If Not sendAndReceive(txBuf) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If rxBuffer(0) = UsbCommand.groupCommandResponse Then
            'PMBus Receive Byte
            If rxBuffer(1) = Status.success Then
                mUsbHidInUse = False
                Return Status.success
            Else
                mUsbHidInUse = False
                Return Status.invalidResponse
            End If
        Else
            mUsbHidInUse = False
            Return Status.driverError
        End If
    End Function

    ''' <summary>
    ''' Polls the signal lines and reports bit &amp;H20 of rxBuffer(1) as the alert level. The
    ''' Boolean result is True when the adapter is missing or the exchange fails, and False
    ''' otherwise. With a wrong answer code it is also False, and level is left as passed in.
    ''' </summary>
    Function getAlertLogicLevel(ByRef level As LogicLevel) As Boolean Implements IPMBusTransport.getAlertLogicLevel
        If mDeviceAttached = False Then Return True

        Dim txBuf(64) As Byte

        Do While mUsbHidInUse = True
            Thread.Sleep(0)
        Loop
        mUsbHidInUse = True

        txBuf(0) = UsbCommand.pollPmbusSignalLines
        If Not sendAndReceive(txBuf) Then
            mUsbHidInUse = False
            Return True
        End If

        If rxBuffer(0) = UsbCommand.pollPmbusSignalLinesResponse Then
            If (rxBuffer(1) And &H20) Then
                level = LogicLevel.high
            Else
                level = LogicLevel.low
            End If
            mUsbHidInUse = False
            Return False
        Else
            mUsbHidInUse = False
            Return False
        End If
    End Function

    ''' <summary>
    ''' Tests one bit of the polled line byte, with the bit number taken from the numeric value of
    ''' lineNum, so a value of 3 tests mask 8. Returns True when the level was read and also when
    ''' the adapter is absent or the exchange fails; it returns False only for a wrong answer code.
    ''' </summary>
    Function getControl(ByVal lineNum As ControlLine, ByRef level As LogicLevel) As Boolean Implements IPMBusTransport.getControl
        If mDeviceAttached = False Then Return True

        Dim txBuf(64) As Byte

        Do While mUsbHidInUse = True
            Thread.Sleep(0)
        Loop
        mUsbHidInUse = True

        txBuf(0) = UsbCommand.pollPmbusSignalLines
        If Not sendAndReceive(txBuf) Then
            mUsbHidInUse = False
            Return True
        End If

        'If response code does not match request return False
        'Could be bad connection, bad code.
        If rxBuffer(0) = UsbCommand.pollPmbusSignalLinesResponse Then
            If (rxBuffer(1) And 2 ^ lineNum) Then
                level = LogicLevel.high
            Else
                level = LogicLevel.low
            End If
            mUsbHidInUse = False
            Return True
        Else
            mUsbHidInUse = False
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the polled line byte in levelMask, with the same True and False convention as the
    ''' single-line overload.
    ''' </summary>
    Function getControl(ByVal lineNumMask As Byte, ByRef levelMask As Byte) As Boolean Implements IPMBusTransport.getControl
        If mDeviceAttached = False Then Return True

        Dim txBuf(64) As Byte

        Do While mUsbHidInUse = True
            Thread.Sleep(0)
        Loop
        mUsbHidInUse = True

        txBuf(0) = UsbCommand.pollPmbusSignalLines
        If Not sendAndReceive(txBuf) Then
            mUsbHidInUse = False
            Return True
        End If

        'If response code does not match request return False
        'Could be bad connection, bad code.
        If rxBuffer(0) = UsbCommand.pollPmbusSignalLinesResponse Then
            ' And 31 keeps bits 0 to 4, so a reply byte of &HE6 yields &H06.
            levelMask = CByte(rxBuffer(1) And 31)
            mUsbHidInUse = False
            Return True
        Else
            mUsbHidInUse = False
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds one level byte for bits 0 to 5 and sends it; a bit is 1 only when it is selected in
    ''' lineMask and high in levelMask.
    ''' </summary>
    Function setControl(ByVal lineMask As Byte, ByVal levelMask As Byte) As Status Implements IPMBusTransport.setControl
        ' Set Control Lines
        ' The byte that represents the control lines:
        '               MS BIT             LS BIT
        '              unused  Alert, SCA, SCL, AD1, AD0, RS0
        '  Direction: 0 is low, 1 is high
        Dim txBuf(64) As Byte

        If mDeviceAttached = False Then Return Status.deviceNotFound

        Do While mUsbHidInUse = True
            Thread.Sleep(0)
        Loop
        mUsbHidInUse = True

        'Construct Request 
        txBuf(0) = UsbCommand.setControl
        txBuf(1) = &H0
        ' Example: lineMask &H05 and levelMask &H0C give &H04, because bit 0 is selected but low
        ' and bit 3 is high but not selected. Lines outside lineMask are sent as 0, the same as
        ' lines selected low.
        For i As Integer = 0 To 5
            If (lineMask And 2 ^ i) Then
                If (levelMask And 2 ^ i) Then
                    txBuf(1) = txBuf(1) Or (2 ^ i)
                End If
            End If
        Next
        'reset buffer if it was not sent
        If Not sendAndReceive(txBuf) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        ' Only the answer code is checked; the status byte in rxBuffer(1) does not affect the
        ' result.
        If rxBuffer(0) <> UsbCommand.setControlResponse Then
            mUsbHidInUse = False
            Return Status.invalidResponse
        End If
        mUsbHidInUse = False
        Return Status.success
    End Function

    ''' <summary>
    ''' The write protect level is bit &amp;H80 of rxBuffer(1), from the same poll command the other
    ''' line readers use.
    ''' </summary>
    Function getWriteProtect(ByRef level As LogicLevel) As Status Implements IPMBusTransport.getWriteProtect
        If mDeviceAttached = False Then Return Status.deviceNotFound

        Dim txBuf(64) As Byte

        Do While mUsbHidInUse = True
            Thread.Sleep(0)
        Loop
        mUsbHidInUse = True


        'Construct Request 
        txBuf(0) = UsbCommand.pollPmbusSignalLines
        If Not sendAndReceive(txBuf) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If rxBuffer(0) = UsbCommand.pollPmbusSignalLinesResponse Then
            If rxBuffer(1) And &H80 Then
                level = LogicLevel.high
            Else
                level = LogicLevel.low
            End If
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.driverError
        End If
    End Function

    ''' <summary>
    ''' Sends 1 for high and 0 for low. A matching answer code with a failed status gives
    ''' generalFailure, and a wrong answer code gives driverError.
    ''' </summary>
    Function setWriteProtect(ByVal level As LogicLevel) As Status Implements IPMBusTransport.setWriteProtect
        If mDeviceAttached = False Then Return Status.deviceNotFound

        Dim txBuf(64) As Byte

        Do While mUsbHidInUse = True
            Thread.Sleep(0)
        Loop
        mUsbHidInUse = True

        'Construct Request 
        txBuf(0) = UsbCommand.setWriteProtect  'Write protect
        If level = LogicLevel.high Then
            txBuf(1) = &H1
        Else
            txBuf(1) = &H0
        End If

        'Reset buffer, if the transmit failed.
        If Not sendAndReceive(txBuf) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If rxBuffer(0) <> UsbCommand.setWriteProtectResponse Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If rxBuffer(1) = Status.success Then
            mUsbHidInUse = False
            Return Status.success
        End If
        mUsbHidInUse = False
        Return Status.generalFailure
    End Function

#End Region
#Region "New Function"

    ''' <summary>
    ''' Maps a numeric status to the matching Status member name, 0 to 8 in enum order; any other
    ''' value, negative or above 8, returns "success". The result is assigned through the function
    ''' name before each Exit Function.
    ''' </summary>
    Function StatusStr(ByVal InStatus As Integer) As String Implements IPMBusTransport.StatusStr

        Select Case InStatus
            Case 0
                StatusStr = "success"
                Exit Function
            Case 1
                StatusStr = "generalFailure"
                Exit Function
            Case 2
                StatusStr = "invalidAddress"
                Exit Function
            Case 3
                StatusStr = "invalidRegister"
                Exit Function
            Case 4
                StatusStr = "invalidLength"
                Exit Function
            Case 5
                StatusStr = "invalidResponse"
                Exit Function
            Case 6
                StatusStr = "driverError"
                Exit Function
            Case 7
                StatusStr = "deviceNotFound"
                Exit Function
            Case 8
                StatusStr = "unsupportedFeature"
                Exit Function
            Case Else
                StatusStr = "success"
        End Select

    End Function

    ''' <summary>
    ''' Calls gpioSet with &amp;H20, then &amp;H00, then &amp;HFF, busy-waiting 0.2 s after each of
    ''' the first two. The returned text is the status name of the &amp;H00 call, replaced by
    ''' "I2CError" when the final &amp;HFF call does not succeed; the first call's result is
    ''' overwritten.
    ''' </summary>
    Function ResetPulse() As String Implements IPMBusTransport.ResetPulse

        ResetPulse = StatusStr(gpioSet(&H20))
        ' waitTimer spins rather than sleeps, so the calling thread stays busy for the whole
        ' pulse.
        waitTimer(0.2)

        ResetPulse = StatusStr(gpioSet(&H0))
        waitTimer(0.2)

        If gpioSet(&HFF) <> Status.success Then
            ResetPulse = "I2CError"
        End If

    End Function

    '     OPL03 Support Fuinctions       Rev2
    Function WriteIICData(ByVal IICAddr As Byte, ByVal RegAddr As Byte, ByVal NumBytes As Integer, ByVal data() As Byte) As String Implements IPMBusTransport.WriteIICData

        ' Splits NumBytes bytes into writes of at most 60 through the single-address i2cWrite,
        ' whose own limit is 60. For 130 bytes it writes 60 at RegAddr, 60 at RegAddr + 60 and 10
        ' at RegAddr + 120, each address wrapped to one byte.
        Dim i As Integer
        Dim indx_buf As Integer

        'Send data to the IIc interface. 
        ' The maximum data length is 60 bytes. So break up the data in blocks of 60 bytes. 
        ' This is done by sending when the indx-buf variable is at it's maximum value of 59,
        ' then resetting to zero and starting again.
        Dim buf(64) As Byte

        indx_buf = 0
        ' Each chunk is written where the last one ended. The returned string reflects only the
        ' last write made, and with NumBytes of 0 no write is made and the result is Nothing.
        For i = 0 To NumBytes - 1
            ' buf is reused for every chunk and only the count just filled is sent, so bytes left
            ' over from a longer earlier chunk are not written.
            buf(indx_buf) = data(i)
            If (indx_buf = 59) Then
                WriteIICData = StatusStr(i2cWrite(IICAddr, RegAddr, indx_buf + 1, buf))    'IIC Block write
                ' And &HFF wraps the one-byte address: starting at &HF0, the second chunk goes to
                ' &H2C.
                RegAddr = (RegAddr + 60) And &HFF
                indx_buf = 0
            Else
                indx_buf = indx_buf + 1
            End If
        Next

        'Send remaining bytes. 
        If indx_buf <> 0 Then
            WriteIICData = StatusStr(i2cWrite(IICAddr, RegAddr, indx_buf, buf))    'IIC Block write
        End If

    End Function
    'OPL03 Support Fuinctions       Rev2
    Function WriteIICData(ByVal IICAddr As Byte, ByVal RegAddr1 As Byte, ByVal RegAddr2 As Byte, ByVal TotalBytes As Integer, ByVal data() As Byte) As String Implements IPMBusTransport.WriteIICData

        ' Writes TotalBytes to a 16-bit address, with RegAddr1 as the high byte and RegAddr2 as
        ' the low byte, breaking the data at 32-byte page boundaries. A first piece fills up to
        ' the next boundary, full 32-byte pages follow, and a final piece carries the rest. Every
        ' piece goes through the two-address i2cWrite, and the returned text is the status of the
        ' last one.
        Dim i As Integer
        Dim NumBytes As Integer
        Dim RegDataStart As Integer

        'Send data to the IIc interface in pages of 32 bytes.
        NumBytes = TotalBytes
        Dim buf(32) As Byte
        Dim NumBytestoPageEnd As Integer
        Dim pageoffset As Byte

        'Set the number of bytes to send at the current location so that the 
        'write happens on a page boundary, unless the number of bytes is less
        'than the number of bytes to the end of the page.

        pageoffset = (RegAddr2 And &H7F)  'Offset from PageStart in bytes
        ' Another example: RegAddr2 &HF0 gives pageoffset &H70, which is 112; 112 Mod 32 is 16, so
        ' 16 bytes fit before the boundary.
        NumBytestoPageEnd = 32 - (pageoffset Mod 32)      '32 bytes per page.  So if the pageoffset is 5, 27 bytes fit in Page

        'If the total number of bytes is less than the number of bytes to the end of the page, 
        'use the total number of bytes.  Otherwise write to the end of the page and then the data 
        'hits a page boundary and the data will be stored in code space.

        If (NumBytes < NumBytestoPageEnd) Then NumBytestoPageEnd = NumBytes

        ' Worked case: RegAddr2 &H25 with TotalBytes 100 writes 27 bytes at &H25, then 32 at &H40
        ' and 32 at &H60, and the last 9 at &H80, with RegAddr1 carried as the high byte each
        ' time.
        For i = 0 To NumBytestoPageEnd - 1
            buf(i) = data(i)
        Next
        ' With TotalBytes 0 this first piece has length 0, which i2cWrite rejects, so the text
        ' becomes "invalidLength" and no later write is made.
        WriteIICData = StatusStr(i2cWrite(IICAddr, RegAddr1, RegAddr2, NumBytestoPageEnd, buf))    'IIC Block write

        NumBytes = NumBytes - NumBytestoPageEnd
        ' The 16-bit address is rebuilt, advanced and split again so that a carry out of RegAddr2
        ' reaches RegAddr1: &H01F0 plus 16 becomes &H0200.
        RegDataStart = (CInt(RegAddr1) << 8) Or RegAddr2
        RegDataStart = RegDataStart + NumBytestoPageEnd
        RegAddr1 = (RegDataStart >> 8) And &HFF
        RegAddr2 = (RegDataStart) And &HFF


        'Send remaining bytes.  Send on Page Boundaires
        Do While (NumBytes > 32)
            ' data is indexed by TotalBytes - NumBytes, the count already written, so each page
            ' continues where the last one stopped. A remainder of exactly 32 leaves the loop and
            ' is sent by the final block instead.
            For i = 0 To 31
                buf(i) = data(TotalBytes - NumBytes + i)
            Next
            WriteIICData = StatusStr(i2cWrite(IICAddr, RegAddr1, RegAddr2, 32, buf))    'IIC Block write

            RegDataStart = (CInt(RegAddr1) << 8) Or RegAddr2
            RegDataStart = RegDataStart + 32
            RegAddr1 = (RegDataStart >> 8) And &HFF
            RegAddr2 = (RegDataStart) And &HFF
            NumBytes = NumBytes - 32
        Loop

        'Send remaining butes
        If NumBytes > 0 Then
            For i = 0 To NumBytes - 1
                buf(i) = data(TotalBytes - NumBytes + i)
            Next
            WriteIICData = StatusStr(i2cWrite(IICAddr, RegAddr1, RegAddr2, NumBytes, buf))    'IIC Block write
        End If

    End Function

    ''' <summary>
    ''' Reads NumBytes from a one-byte register address in pieces of at most 62, the limit of the
    ''' single-address i2cRead, and copies each piece into data in order; data must hold NumBytes
    ''' bytes.
    ''' </summary>
    Function ReadIICData(ByVal IICAddr As Byte, ByVal RegAddr As Byte, ByVal NumBytes As Integer, ByRef data() As Byte) As String Implements IPMBusTransport.ReadIICData


        'Read data in blocks of 0x3E (62 bytes)
        ' If Numbytes > 62, then perform block reads of 62 bytes and then increment
        ' the starting register address for the next set of bytes to read
        Dim i As Integer
        Dim indx As Integer
        Dim blocknum As Integer
        Dim TotalBytes As Integer
        Dim BlockCount As Integer

        Dim buf(64) As Byte

        TotalBytes = NumBytes
        ' The block count is recomputed from the total each pass. For 130 bytes the reads are
        ' 62, 62 and 6, after which 129 \ 186 = 0 ends the loop. The string returned is the
        ' status of the last read only.
        blocknum = NumBytes \ 62
        ' A request of 0 still makes one pass: i2cRead rejects the length, nothing is copied, and
        ' the text returned is "invalidLength".
        If (blocknum < 1) Then blocknum = 1
        BlockCount = 0

        indx = 0
        Do While blocknum > 0
            BlockCount = BlockCount + 1
            If (NumBytes >= 62) Then NumBytes = 62
            ReadIICData = StatusStr(i2cRead(IICAddr, RegAddr, NumBytes, buf))
            ' The next read starts where this one ended, wrapped to one byte.
            RegAddr = (RegAddr + NumBytes) And &HFF

            'Update the data array from the buf array
            For i = 0 To NumBytes - 1
                data(indx) = buf(i)
                indx = indx + 1
            Next

            NumBytes = TotalBytes - (62 * BlockCount)
            ' Dividing TotalBytes - 1 keeps an exact multiple from making an empty extra pass: 124
            ' bytes are read as 62 and 62, after which 123 \ 124 is 0.
            blocknum = (TotalBytes - 1) \ (62 * BlockCount)

        Loop

    End Function
    'OPL03 Support Fuinctions  Rev2
    Function ReadIICData(ByVal IICAddr As Byte, ByVal RegAddr1 As Byte, ByVal RegAddr2 As Byte, ByVal TotalBytes As Integer, ByRef data() As Byte) As String Implements IPMBusTransport.ReadIICData


        'Read data in blocks of 60 bytes (0x3C bytes)
        ' If Numbytes > 60, then perform block reads of 60 bytes and then increment
        ' the starting register address for the next set of bytes to read
        Dim i As Integer
        ' Reads TotalBytes from a 16-bit address split into RegAddr1 and RegAddr2, in pieces of at
        ' most 60 through the two-address i2cRead. Each piece goes to data(BytesRead), and the
        ' address advances by the piece size with carry. A TotalBytes of 0 or less skips the loop
        ' and returns Nothing; otherwise the text is the status of the last read.
        Dim NumBytes As Integer
        Dim buf(60) As Byte
        'Modified on 2/23/2010
        Dim BytesRead As Integer
        Dim RegDataStart As Integer

        'Modified on 2/23/2010
        ' The following variables are needed.
        'BytesRead - Number of Bytes read.  TotalBytes will not change.

        'RegDataStart - The address where data from memory will be read.

        NumBytes = TotalBytes


        BytesRead = 0

        Do While NumBytes > 0
            ' Check if the number of bytes is greater than MAX allowed.
            If (NumBytes >= 60) Then
                ' i holds this pass's byte count, so 150 bytes are read as 60, 60 and 30.
                i = 60
            Else
                i = NumBytes
            End If

            ' The status is only turned into text, so a failed read still copies buf and advances
            ' the address before the next pass.
            ReadIICData = StatusStr(i2cRead(IICAddr, RegAddr1, RegAddr2, i, buf))

            'Update the data array from the buf array
            For j As Integer = 0 To i - 1
                data(BytesRead + j) = buf(j)
            Next

            'Modified 2/23/2010
            BytesRead = BytesRead + i
            ' Same carry handling as the paged write: &H00FF plus 60 becomes &H013B.
            RegDataStart = (CInt(RegAddr1) << 8) Or RegAddr2
            RegDataStart = RegDataStart + i
            RegAddr1 = (RegDataStart >> 8) And &HFF
            RegAddr2 = (RegDataStart) And &HFF

            NumBytes = NumBytes - i

        Loop

    End Function

    ''' <summary>
    ''' Raw I2C write: write address, register, count in byte 3 and data from byte 4. The 60-byte
    ''' limit puts the last data byte at index 63, the end of the 64-byte report. A failed status
    ''' returns generalFailure.
    ''' </summary>
    Function i2cWrite(ByVal devAddr As Byte, ByVal RegAddr As Byte, ByVal dataLen As Integer, ByVal data() As Byte) As Status Implements IPMBusTransport.i2cWrite
        Dim txBuf(64) As Byte

        If mDeviceAttached = False Then Return Status.deviceNotFound

        If (devAddr < &H1) Or (devAddr > &H7F) Then
            Return Status.invalidAddress
        End If

        If (RegAddr < 0) Or (RegAddr > 255) Then
            Return Status.invalidRegister
        End If

        If (dataLen < 1) Or (dataLen > 60) Then
            Return Status.invalidLength
        End If

        Do While mUsbHidInUse = True
            Thread.Sleep(0)
        Loop
        mUsbHidInUse = True

        'Load the packet data
        txBuf(0) = UsbCommand.i2cWrite
        txBuf(1) = devAddr * 2
        txBuf(2) = RegAddr
        txBuf(3) = CByte(dataLen)
        For i As Integer = 0 To dataLen - 1
            txBuf(i + 4) = data(i)
        Next

        If Not sendAndReceive(txBuf) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If rxBuffer(0) <> UsbCommand.i2cWriteResponse Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If rxBuffer(1) = Status.success Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If
    End Function

    ''' <summary>
    ''' Same as the one-address write but with two address bytes in bytes 2 and 3. The count moves
    ''' to byte 4 and the data starts at byte 5, so the limit drops to 59 to keep the last byte at
    ''' index 63.
    ''' </summary>
    Function i2cWrite(ByVal devAddr As Byte, ByVal RegAddr1 As Byte, ByVal RegAddr2 As Byte, ByVal dataLen As Integer, ByVal data() As Byte) As Status Implements IPMBusTransport.i2cWrite
        Dim txBuf(64) As Byte

        If mDeviceAttached = False Then Return Status.deviceNotFound

        If (devAddr < &H1) Or (devAddr > &H7F) Then
            Return Status.invalidAddress
        End If

        If (RegAddr1 < 0) Or (RegAddr1 > 512) Then
            Return Status.invalidRegister
        End If

        If (RegAddr2 < 0) Or (RegAddr2 > 512) Then
            Return Status.invalidRegister
        End If

        If (dataLen < 1) Or (dataLen > 59) Then
            Return Status.invalidLength
        End If

        Do While mUsbHidInUse = True
            Thread.Sleep(0)
        Loop
        mUsbHidInUse = True

        'Load the packet data
        txBuf(0) = UsbCommand.i2cEEPROMWrite
        txBuf(1) = devAddr * 2
        txBuf(2) = RegAddr1
        txBuf(3) = RegAddr2
        txBuf(4) = CByte(dataLen)
        For i As Integer = 0 To dataLen - 1
            txBuf(i + 5) = data(i)
        Next

        If Not sendAndReceive(txBuf) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If rxBuffer(0) <> UsbCommand.i2cEEPROMWriteResponse Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If rxBuffer(1) = Status.success Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If
    End Function

    ''' <summary>
    ''' Sends the write address, register, read address and count in bytes 1 to 4. The reply data
    ''' begins at rxBuffer(2) with no count byte, so 62 bytes end at index 63.
    ''' </summary>
    Function i2cRead(ByVal devAddr As Byte, ByVal RegAddr As Byte, ByVal dataLen As Integer, ByRef data() As Byte) As Status Implements IPMBusTransport.i2cRead
        Dim txBuf(64) As Byte

        If mDeviceAttached = False Then Return Status.deviceNotFound

        If (devAddr < &H1) Or (devAddr > &H7F) Then
            Return Status.invalidAddress
        End If

        If (RegAddr < 0) Or (RegAddr > 255) Then
            Return Status.invalidRegister
        End If

        If (dataLen < 1) Or (dataLen > 62) Then
            Return Status.invalidLength
        End If

        Do While mUsbHidInUse = True
            Thread.Sleep(0)
        Loop
        mUsbHidInUse = True

        'Load the packet data
        txBuf(0) = UsbCommand.i2cRead
        txBuf(1) = devAddr * 2
        txBuf(2) = RegAddr
        txBuf(3) = devAddr * 2 + 1
        txBuf(4) = CByte(dataLen)

        If Not sendAndReceive(txBuf) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If rxBuffer(0) <> UsbCommand.i2cReadResponse Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If rxBuffer(1) <> Status.success Then
            mUsbHidInUse = False
            Return Status.generalFailure
        End If

        For i As Integer = 0 To dataLen - 1
            data(i) = rxBuffer(i + 2)
        Next
        mUsbHidInUse = False
        Return Status.success
    End Function

    ''' <summary>
    ''' The two address bytes push the read address to byte 4 and the count to byte 5. The reply
    ''' layout matches the one-address read, so the limit stays 62.
    ''' </summary>
    Function i2cRead(ByVal devAddr As Byte, ByVal RegAddr1 As Byte, ByVal RegAddr2 As Byte, ByVal dataLen As Integer, ByRef data() As Byte) As Status Implements IPMBusTransport.i2cRead
        Dim txBuf(64) As Byte

        If mDeviceAttached = False Then Return Status.deviceNotFound

        If (devAddr < &H1) Or (devAddr > &H7F) Then
            Return Status.invalidAddress
        End If

        If (RegAddr1 < 0) Or (RegAddr1 > 512) Then
            Return Status.invalidRegister
        End If

        If (RegAddr2 < 0) Or (RegAddr2 > 512) Then
            Return Status.invalidRegister
        End If

        If (dataLen < 1) Or (dataLen > 62) Then
            Return Status.invalidLength
        End If

        Do While mUsbHidInUse = True
            Thread.Sleep(0)
        Loop
        mUsbHidInUse = True

        'Load the packet data
        txBuf(0) = UsbCommand.i2cEEPROMRead
        txBuf(1) = devAddr * 2
        txBuf(2) = RegAddr1
        txBuf(3) = RegAddr2
        txBuf(4) = devAddr * 2 + 1
        txBuf(5) = CByte(dataLen)

        If Not sendAndReceive(txBuf) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If rxBuffer(0) <> UsbCommand.i2cEEPROMReadResponse Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If rxBuffer(1) <> Status.success Then
            mUsbHidInUse = False
            Return Status.generalFailure
        End If

        For i As Integer = 0 To dataLen - 1
            data(i) = rxBuffer(i + 2)
        Next
        mUsbHidInUse = False
        Return Status.success
    End Function

    ''' <summary>
    ''' Sends the gpioReadWrite command with byte 1 set to 0 and the mask in byte 2, whereas gpioGet
    ''' sends byte 1 as 1. Success needs the matching answer code and a success status.
    ''' </summary>
    Function gpioSet(ByVal mask As Byte) As Status Implements IPMBusTransport.gpioSet
        Dim txBuf(64) As Byte

        If mDeviceAttached = False Then Return Status.deviceNotFound

        Do While mUsbHidInUse = True
            Thread.Sleep(0)
        Loop
        mUsbHidInUse = True

        'Construct Request 
        txBuf(0) = UsbCommand.gpioReadWrite
        txBuf(1) = &H0
        txBuf(2) = mask
        txBuf(3) = &H0

        If Not sendAndReceive(txBuf) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If rxBuffer(0) <> UsbCommand.gpioReadWriteResponse Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If rxBuffer(1) <> Status.success Then
            mUsbHidInUse = False
            Return Status.generalFailure
        End If

        mask = rxBuffer(2)
        mUsbHidInUse = False
        Return Status.success
    End Function

    ''' <summary>
    ''' Reads the GPIO byte from rxBuffer(2). mask is preset to &amp;HFF once the busy flag is held,
    ''' so any failure after that point leaves the caller with &amp;HFF; a deviceNotFound return
    ''' leaves it as passed in.
    ''' </summary>
    Function gpioGet(ByRef mask As Byte) As Status Implements IPMBusTransport.gpioGet
        Dim txBuf(64) As Byte

        If mDeviceAttached = False Then Return Status.deviceNotFound

        Do While mUsbHidInUse = True
            Thread.Sleep(0)
        Loop
        mUsbHidInUse = True

        mask = &HFF

        'Construct Request 
        txBuf(0) = UsbCommand.gpioReadWrite
        txBuf(1) = &H1

        If Not sendAndReceive(txBuf) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If rxBuffer(0) <> UsbCommand.gpioReadWriteResponse Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If rxBuffer(1) <> Status.success Then
            mUsbHidInUse = False
            Return Status.generalFailure
        End If

        mask = rxBuffer(2)
        mUsbHidInUse = False
        Return Status.success
    End Function

    ''' <summary>
    ''' This single-byte send always reports generalFailure over this adapter and sends nothing.
    ''' </summary>
    Function sendOneByte(ByVal b As Byte) As Status Implements IPMBusTransport.sendOneByte
        Return Status.generalFailure
    End Function
#End Region
#Region " Standard Control Line "

    ''' <summary>
    ''' Reads bit &amp;H40 of rxBuffer(3), not rxBuffer(1) like the other line readers, and inverts
    ''' it: a set bit reports low, and a clear bit reports high.
    ''' </summary>
    Function getReset(ByRef level As LogicLevel) As Status Implements IPMBusTransport.getReset
        If mDeviceAttached = False Then Return Status.deviceNotFound

        Dim txBuf(64) As Byte

        Do While mUsbHidInUse = True
            Thread.Sleep(0)
        Loop
        mUsbHidInUse = True

        'Construct Request 
        txBuf(0) = UsbCommand.pollPmbusSignalLines
        If Not sendAndReceive(txBuf) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If rxBuffer(0) = UsbCommand.pollPmbusSignalLinesResponse Then
            If rxBuffer(3) And &H40 Then
                level = LogicLevel.low
            Else
                level = LogicLevel.high

            End If
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.driverError
        End If
    End Function

    ''' <summary>
    ''' Sends 1 for high and 0 for low, then checks the answer code before the status byte, in the
    ''' same order as setWriteProtect.
    ''' </summary>
    Function setReset(ByVal level As LogicLevel) As Status Implements IPMBusTransport.setReset
        If mDeviceAttached = False Then Return Status.deviceNotFound

        Dim txBuf(64) As Byte

        Do While mUsbHidInUse = True
            Thread.Sleep(0)
        Loop
        mUsbHidInUse = True

        'Construct Request 
        txBuf(0) = UsbCommand.setReset
        If level = LogicLevel.high Then
            txBuf(1) = &H1
        Else
            txBuf(1) = &H0
        End If

        'Reset buffer if the transmit failed.
        If Not sendAndReceive(txBuf) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If rxBuffer(0) <> UsbCommand.setResetResponse Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If rxBuffer(1) = Status.success Then
            mUsbHidInUse = False
            Return Status.success
        End If
        mUsbHidInUse = False
        Return Status.generalFailure
    End Function

#End Region

#Region " General Functions "
    ''' <summary>
    ''' Gives a readable phrase for a Status; unlike StatusStr, an unknown value yields "Unknown
    ''' Code".
    ''' </summary>
    Sub codeToString(ByVal code As Status, ByRef str As String) Implements IPMBusTransport.codeToString
        Select Case code
            Case Status.success
                str = "Success"
            Case Status.generalFailure
                str = "General Failure"
            Case Status.invalidAddress
                str = "Invalid Address"
            Case Status.invalidRegister
                str = "Invalid Register"
            Case Status.invalidLength
                str = "Invalid Data Length"
            Case Status.invalidResponse
                str = "Invalid Response from target"
            Case Status.driverError
                str = "Driver error"
            Case Status.deviceNotFound
                str = "Device Not Found"
            Case Status.unsupportedFeature
                str = "Unsupported Feature"
            Case Else
                str = "Unknown Code"
        End Select
    End Sub

    Function type() As TransportType Implements IPMBusTransport.type
        Return TransportType.usbHid
    End Function

    Function typeString() As String Implements IPMBusTransport.typeString
        Return "USB HID"
    End Function

    ''' <summary>
    ''' Queries mUsbHid directly, so the result can differ from mDeviceAttached until
    ''' registerAdapter runs again.
    ''' </summary>
    Function targetAttached() As Boolean Implements IPMBusTransport.targetAttached
        Return mUsbHid.deviceIsAttached()
    End Function

    ''' <summary>
    ''' Hands the report to ExchangeInputAndOutputReports with a length of 64 and rxBuffer as the
    ''' destination, then spins, yielding the time slice, until dataRxDone turns True. It clears
    ''' dataRxDone before returning True so the next exchange waits for its own reply. Callers hold
    ''' the busy flag, since rxBuffer and dataRxDone are shared.
    ''' </summary>
    Private Function sendAndReceive(ByVal inBuf() As Byte) As Boolean Implements IPMBusTransport.sendAndReceive

        mUsbHid.ExchangeInputAndOutputReports(inBuf, 64, rxBuffer, 0)
        Do While dataRxDone = False
            Thread.Sleep(0)
        Loop
        dataRxDone = False
        Return True
    End Function


    ''' <summary>
    ''' Busy-waits by polling DateAndTime.Timer, which counts seconds since midnight as a Double,
    ''' until nSeconds have passed; the thread does no other work meanwhile.
    ''' </summary>
    Private Sub waitTimer(ByVal nSeconds As Double)
        Dim start As Double
        Dim stop_timer As Double

        start = DateAndTime.Timer
        stop_timer = start + nSeconds
        Do Until DateAndTime.Timer >= stop_timer
        Loop

    End Sub
#End Region
End Class
