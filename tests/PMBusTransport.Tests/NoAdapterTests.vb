Public Class NoAdapterTests
    <Fact>
    Public Sub WithoutAdapterEveryCallAnswersDeviceNotFound()
        Dim saved As String = Environment.GetEnvironmentVariable("PMBUS_HID_DEVICE")
        Environment.SetEnvironmentVariable("PMBUS_HID_DEVICE", Nothing)
        Try
            Dim transport As New PMBus_Transport.PMBus_Transport()
            Dim data As Byte
            Assert.Equal(Status.deviceNotFound, transport.registerAdapter())
            Assert.Equal(Status.deviceNotFound, transport.readByte(&H58, 0, data))
        Finally
            Environment.SetEnvironmentVariable("PMBUS_HID_DEVICE", saved)
        End Try
    End Sub
End Class
