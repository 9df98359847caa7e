''' <summary>The error paths that the calls rest on, grouped by the status they answer.</summary>
<Collection("adapter")>
Public Class ErrorPathTests
    ''' <summary>
    ''' All tests in the "adapter" collection share one AdapterStandIn process, so this transport is
    ''' registered against the same node whose target registers and memory persist between tests.
    ''' </summary>
    Private ReadOnly t As PMBus_Transport.PMBus_Transport

    Sub New(ByVal standIn As StandInFixture)
        t = standIn.Attached()
    End Sub

    <Fact>
    Public Sub AddressOutside1To7FIsInvalid()
        Dim data As Byte
        ' Both sides of the 1 to &H7F range are probed, 0 just below and &H80 just above, on a
        ' byte read, a word write and an I2C read.
        Assert.Equal(Status.invalidAddress, t.readByte(0, 0, data))
        Assert.Equal(Status.invalidAddress, t.writeWord(&H80, 0, 0, 0))
        Assert.Equal(Status.invalidAddress, t.i2cRead(0, 0, 1, New Byte(0) {}))
    End Sub

    <Fact>
    Public Sub BadLengthIsInvalid()
        Dim len As Integer
        Dim data(63) As Byte
        ' writeBlock refuses 0 and 33 here, while 32 and 194 succeed elsewhere.
        Assert.Equal(Status.invalidLength, t.writeBlock(&H58, &H40, 0, data))
        Assert.Equal(Status.invalidLength, t.writeBlock(&H58, &H40, 33, data))
        Assert.Equal(Status.invalidLength, t.groupCommand(&H58, &H40, 0, data))
        Assert.Equal(Status.invalidLength, t.blockWriteBlockReadProcessCall(&H58, &H40, 32, data, len, data))
        ' 61 and 63 are one past AdapterStandIn's own limits: 4 header bytes plus 60 data bytes
        ' fill a 64-byte write report, and 2 plus 62 fill a read answer.
        Assert.Equal(Status.invalidLength, t.i2cWrite(&H58, &H40, 61, data))
        Assert.Equal(Status.invalidLength, t.i2cRead(&H50, 0, 0, 63, data))
        ' A block answer that counts more than 32 bytes is refused.
        Assert.Equal(Status.success, t.writeBlock(&H58, &H41, 194, New Byte(193) {}))
        ' Register &H41 now holds 194 bytes, and AdapterStandIn puts that held length, 194, into
        ' the count byte of a block read answer.
        Assert.Equal(Status.invalidLength, t.readBlock(&H58, &H41, len, data))
    End Sub

    <Fact>
    Public Sub TargetThatDoesNotAnswer()
        Dim data As Byte
        Dim block(95) As Byte
        ' &H11 is not among AdapterStandIn's targets, so every request to it gets status 1 back.
        ' The same byte surfaces as invalidResponse from byte and block calls, and as
        ' generalFailure from the segmented read and the I2C calls.
        Assert.Equal(Status.invalidResponse, t.readByte(&H11, 0, data))
        Assert.Equal(Status.invalidResponse, t.writeBlock(&H11, 0, 1, {1}))
        Assert.Equal(Status.generalFailure, t.readBlock(&H11, 2, 96, block, True))
        Assert.Equal(Status.generalFailure, t.i2cRead(&H11, 0, 1, block))
        ' WriteIICData answers the status name as a String, not a Status.
        Assert.Equal("generalFailure", t.WriteIICData(&H11, 0, 1, {1}))
    End Sub

    <Fact>
    Public Sub WithoutAdapterEveryCallAnswersDeviceNotFound()
        ' The fixture set this variable for the whole process, so it is restored in Finally or
        ' later tests would lose the adapter.
        Dim saved As String = Environment.GetEnvironmentVariable("PMBUS_HID_DEVICE")
        Environment.SetEnvironmentVariable("PMBUS_HID_DEVICE", Nothing)
        Try
            ' A new transport is needed because t already registered while the variable was set.
            Dim transport As New PMBus_Transport.PMBus_Transport()
            Dim data As Byte
            Assert.Equal(Status.deviceNotFound, transport.registerAdapter())
            Assert.Equal(Status.deviceNotFound, transport.readByte(&H58, 0, data))
        Finally
            Environment.SetEnvironmentVariable("PMBUS_HID_DEVICE", saved)
        End Try
    End Sub
End Class
