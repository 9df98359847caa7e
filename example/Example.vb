' Uses PMBus_Transport as a caller would: registers the adapter named by PMBUS_HID_DEVICE,
' writes and reads back a word on target &H58, then writes and reads back a few EEPROM bytes on
' target &H50 at the two-byte address &H0100.
Module Example
    Sub Main()
        Dim transport As New PMBus_Transport.PMBus_Transport()
        Dim result As Status = transport.registerAdapter()
        Console.WriteLine("registerAdapter: " & transport.StatusStr(result))
        If result <> Status.success Then Environment.Exit(1)

        Console.WriteLine("writeWord &H58 register &H21 = &H1234: " & transport.StatusStr(transport.writeWord(&H58, &H21, &H12, &H34)))
        Dim dataHi, dataLo As Byte
        result = transport.readWord(&H58, &H21, dataHi, dataLo)
        Console.WriteLine("readWord &H58 register &H21: {0}, value &H{1:X2}{2:X2}", transport.StatusStr(result), dataHi, dataLo)

        Dim written() As Byte = {&H10, &H20, &H30, &H40, &H50}
        Console.WriteLine("WriteIICData &H50 address &H0100, {0}: {1}", BitConverter.ToString(written), transport.WriteIICData(&H50, &H1, &H0, written.Length, written))
        Dim read(written.Length - 1) As Byte
        Console.WriteLine("ReadIICData &H50 address &H0100: {0}, {1}", transport.ReadIICData(&H50, &H1, &H0, read.Length, read), BitConverter.ToString(read))
    End Sub
End Module
