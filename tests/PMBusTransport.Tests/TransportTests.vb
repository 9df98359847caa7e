''' <summary>One test a call family, each through PMBus_Transport, the stand-in adapter and UsbHid.</summary>
<Collection("adapter")>
Public Class TransportTests
    ''' <summary>
    ''' Registers and memory written by one test persist into the next, so each test reads back only
    ''' what it wrote just before.
    ''' </summary>
    Private ReadOnly t As PMBus_Transport.PMBus_Transport

    Sub New(ByVal standIn As StandInFixture)
        t = standIn.Attached()
    End Sub

    Private Shared Function Bytes(ByVal count As Integer, ByVal first As Integer) As Byte()
        ' Counts up from first and wraps at 256, e.g. Bytes(3, 254) gives &HFE, &HFF, &H00.
        Return Enumerable.Range(first, count).Select(Function(i) CByte(i And &HFF)).ToArray()
    End Function

    <Fact>
    Public Sub RegisterAdapterFindsTheAdapter()
        Dim transport As New PMBus_Transport.PMBus_Transport()
        Assert.Equal(Status.success, transport.registerAdapter())
        Assert.True(transport.targetAttached())
    End Sub

    <Fact>
    Public Sub SendByteThenReceiveByte()
        ' sendByte shows a message box; a timer on this thread closes it from inside its loop.
        Dim closer As New Timer With {.Interval = 200}
        ' closed adds up across all ticks, and exactly one box must close for the later assertion
        ' to pass.
        Dim closed As Integer = 0
        AddHandler closer.Tick, Sub()
                                    ' ToList copies OpenForms first, because closing a form
                                    ' removes it from the collection being iterated.
                                    For Each box As Form In Application.OpenForms.Cast(Of Form).ToList()
                                        box.Close()
                                        closed += 1
                                    Next
                                End Sub
        closer.Start()
        Try
            Assert.Equal(Status.success, t.sendByte(&H58, &H5A))
        Finally
            ' Disposing stops the timer so it cannot close forms opened by later tests.
            closer.Dispose()
        End Try
        Assert.Equal(1, closed)
        Dim data As Byte
        ' AdapterStandIn keeps the last sent byte per target and answers it to a receive.
        Assert.Equal(Status.success, t.receiveByte(&H58, data))
        Assert.Equal(&H5A, data)
    End Sub

    <Fact>
    Public Sub WriteByteThenReadByte()
        Dim data As Byte
        Assert.Equal(Status.success, t.writeByte(&H58, &H1, &HA5))
        Assert.Equal(Status.success, t.readByte(&H58, &H1, data))
        Assert.Equal(&HA5, data)
    End Sub

    <Fact>
    Public Sub WriteWordThenReadWordLowByteFirst()
        Dim dataHi, dataLo, first As Byte
        Assert.Equal(Status.success, t.writeWord(&H58, &H21, &H12, &H34))
        Assert.Equal(Status.success, t.readWord(&H58, &H21, dataHi, dataLo))
        Assert.Equal({&H12, &H34}, {dataHi, dataLo})
        ' readByte returns the first stored byte of the register, so getting &H34 shows writeWord
        ' sends the low byte ahead of the high byte.
        Assert.Equal(Status.success, t.readByte(&H58, &H21, first))
        Assert.Equal(&H34, first)
    End Sub

    <Fact>
    Public Sub WriteBlockThenReadBlockOfOneTo32Bytes()
        ' Each pass uses first = count, so its values differ from the previous pass and a stale
        ' block would fail.
        For count As Integer = 1 To 32
            Dim written As Byte() = Bytes(count, count)
            Dim read(count - 1) As Byte
            Dim len As Integer
            Assert.Equal(Status.success, t.writeBlock(&H58, &H30, count, written))
            Assert.Equal(Status.success, t.readBlock(&H58, &H30, len, read))
            Assert.Equal(count, len)
            Assert.Equal(written, read)
        Next
    End Sub

    <Fact>
    Public Sub WriteBlockOf194BytesThenReadBlock96()
        ' 194 bytes match AdapterStandIn's four segments of 48, 48, 48 and 50 bytes (48 * 3 + 50),
        ' and its segmented read returns 48 bytes per segment, hence the 96 bytes compared.
        Dim written As Byte() = Bytes(194, 0)
        Dim read(95) As Byte
        Assert.Equal(Status.success, t.writeBlock(&H58, &H34, 194, written))
        Assert.Equal(Status.success, t.readBlock(&H58, &H34, 96, read, True))
        Assert.Equal(written.Take(96), read)
    End Sub

    <Fact>
    Public Sub ProcessCallAnswersTheWordHeldBefore()
        Dim inHi, inLo As Byte
        Assert.Equal(Status.success, t.writeWord(&H58, &H31, &HAB, &HCD))
        ' AdapterStandIn copies the held word into the answer before storing the new one, so the
        ' call returns &HABCD and &H1234 then takes its place.
        Assert.Equal(Status.success, t.processCall(&H58, &H31, &H12, &H34, inHi, inLo))
        Assert.Equal({&HAB, &HCD}, {inHi, inLo})
        Assert.Equal(Status.success, t.readWord(&H58, &H31, inHi, inLo))
        Assert.Equal({&H12, &H34}, {inHi, inLo})
    End Sub

    <Fact>
    Public Sub BlockWriteBlockReadProcessCall()
        Dim inCount, len As Integer
        Dim inData(2) As Byte
        Dim read(1) As Byte
        Assert.Equal(Status.success, t.writeBlock(&H58, &H32, 3, {9, 8, 7}))
        ' Same order for blocks: the three held bytes come back and the two sent bytes replace
        ' them, so the later readBlock sees two.
        Assert.Equal(Status.success, t.blockWriteBlockReadProcessCall(&H58, &H32, 2, {1, 2}, inCount, inData))
        Assert.Equal(3, inCount)
        Assert.Equal({9, 8, 7}, inData)
        Assert.Equal(Status.success, t.readBlock(&H58, &H32, len, read))
        Assert.Equal({1, 2}, read)
    End Sub

    <Fact>
    Public Sub GroupCommandWritesItsData()
        Dim len As Integer
        Dim read(2) As Byte
        Assert.Equal(Status.success, t.groupCommand(&H58, &H33, 3, {4, 5, 6}, True))
        Assert.Equal(Status.success, t.readBlock(&H58, &H33, len, read))
        Assert.Equal({4, 5, 6}, read)
    End Sub

    <Fact>
    Public Sub SetPecEnabled()
        ' Toggling both ways shows pecEnabled follows each set rather than staying at one value.
        Assert.Equal(Status.success, t.setPecEnabled(True))
        Assert.True(t.pecEnabled())
        Assert.Equal(Status.success, t.setPecEnabled(False))
        Assert.False(t.pecEnabled())
    End Sub

    <Fact>
    Public Sub SetControlThenGetControlAndAlert()
        Dim levelMask As Byte
        Dim level As LogicLevel
        ' Lines 1 and 3 and the alert (bit 5) high; line 4 is high in levelMask but outside lineMask.
        Assert.Equal(Status.success, t.setControl(&H2F, &H3A))
        ' &H3A And &H2F gives &H2A, dropping bit 4, and the &H1F read mask drops alert bit 5,
        ' leaving &H0A.
        Assert.True(t.getControl(CByte(&H1F), levelMask))
        Assert.Equal(&HA, levelMask)
        For Each line As ControlLine In [Enum].GetValues(GetType(ControlLine))
            Assert.True(t.getControl(line, level))
            ' Each ControlLine's level follows bit (1 << line) of &H0A.
            Assert.Equal(If((&HA And (1 << line)) <> 0, LogicLevel.high, LogicLevel.low), level)
        Next
        ' The level still comes back high from bit 5, even though the call's Boolean result is
        ' False.
        Assert.False(t.getAlertLogicLevel(level))
        Assert.Equal(LogicLevel.high, level)
        ' Mask &H3F with level 0 clears every line, the alert included.
        Assert.Equal(Status.success, t.setControl(&H3F, 0))
        t.getAlertLogicLevel(level)
        Assert.Equal(LogicLevel.low, level)
    End Sub

    <Fact>
    Public Sub SetWriteProtectThenGetWriteProtect()
        Dim level As LogicLevel
        ' AdapterStandIn reports write protect as bit 7 of the status answer, so setting high and
        ' then low checks both states.
        Assert.Equal(Status.success, t.setWriteProtect(LogicLevel.high))
        Assert.Equal(Status.success, t.getWriteProtect(level))
        Assert.Equal(LogicLevel.high, level)
        Assert.Equal(Status.success, t.setWriteProtect(LogicLevel.low))
        t.getWriteProtect(level)
        Assert.Equal(LogicLevel.low, level)
    End Sub

    <Fact>
    Public Sub SetResetThenGetReset()
        Dim level As LogicLevel
        ' A low reset shows as &H40 in a separate answer byte, so low is set first and high
        ' afterwards.
        Assert.Equal(Status.success, t.setReset(LogicLevel.low))
        Assert.Equal(Status.success, t.getReset(level))
        Assert.Equal(LogicLevel.low, level)
        Assert.Equal(Status.success, t.setReset(LogicLevel.high))
        t.getReset(level)
        Assert.Equal(LogicLevel.high, level)
    End Sub

    <Fact>
    Public Sub GpioSetGetAndResetPulse()
        Dim mask As Byte
        Assert.Equal(Status.success, t.gpioSet(&H5A))
        Assert.Equal(Status.success, t.gpioGet(mask))
        Assert.Equal(&H5A, mask)
        ' ResetPulse answers a status name as a String, and gpioGet afterwards reads &HFF, so the
        ' pulse leaves every GPIO bit high.
        Assert.Equal("success", t.ResetPulse())
        t.gpioGet(mask)
        Assert.Equal(&HFF, mask)
    End Sub

    <Fact>
    Public Sub I2cWriteThenI2cReadWithOneAndTwoRegisterBytes()
        Dim read(2) As Byte
        Assert.Equal(Status.success, t.i2cWrite(&H58, &H60, 3, {1, 2, 3}))
        Assert.Equal(Status.success, t.i2cRead(&H58, &H60, 3, read))
        Assert.Equal({1, 2, 3}, read)
        ' AdapterStandIn forms the start address as high byte * 256 + low byte, here &H0210 on
        ' target &H50.
        Assert.Equal(Status.success, t.i2cWrite(&H50, &H2, &H10, 3, {4, 5, 6}))
        Assert.Equal(Status.success, t.i2cRead(&H50, &H2, &H10, 3, read))
        Assert.Equal({4, 5, 6}, read)
    End Sub

    <Fact>
    Public Sub WriteIICDataThenReadIICDataWithOneRegisterByte()
        ' 130 is more than the 60 bytes AdapterStandIn takes per write request, so it passes only
        ' if WriteIICData spreads it over several transfers. 62 sits exactly at the read limit of
        ' one answer.
        For Each count As Integer In {130, 62}
            Dim written As Byte() = Bytes(count, count)
            Dim read(count - 1) As Byte
            Assert.Equal("success", t.WriteIICData(&H58, &H61, count, written))
            Assert.Equal("success", t.ReadIICData(&H58, &H61, count, read))
            Assert.Equal(written, read)
        Next
    End Sub

    <Fact>
    Public Sub WriteIICDataThenReadIICDataAcrossAPage()
        Dim written As Byte() = Bytes(100, 1)
        Dim read(99) As Byte
        ' &H01F0 plus 100 bytes ends at &H0253, crossing the &H0200 boundary.
        Assert.Equal("success", t.WriteIICData(&H50, &H1, &HF0, 100, written))
        Assert.Equal("success", t.ReadIICData(&H50, &H1, &HF0, 100, read))
        Assert.Equal(written, read)
    End Sub

    <Fact>
    Public Sub CodeToStringNamesInvalidRegister()
        Dim text As String = Nothing
        ' codeToString fills text by reference instead of returning it.
        t.codeToString(Status.invalidRegister, text)
        Assert.Equal("Invalid Register", text)
    End Sub
End Class
