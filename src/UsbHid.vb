''' <summary>
''' The answer of the last exchange and its completion flag, which PMBus_Transport reads
''' unqualified: rxBuffer holds the 64-byte input report, dataRxDone turns True once it is in.
''' </summary>
Public Module UsbHidReports
    Public rxBuffer(63) As Byte
    Public dataRxDone As Boolean
End Module

''' <summary>
''' The adapter's HID device node, named by the environment variable PMBUS_HID_DEVICE (on Linux
''' a hidraw node such as /dev/hidraw0). Each exchange writes one output report and reads one
''' 64-byte input report.
''' </summary>
Public Class UsbHid
    Private mDevice As FileStream

    Private Shared Function devicePath() As String
        Return Environment.GetEnvironmentVariable("PMBUS_HID_DEVICE")
    End Function

    Public Function deviceIsAttached() As Boolean
        Dim path As String = devicePath()
        Return Not String.IsNullOrEmpty(path) AndAlso File.Exists(path)
    End Function

    ''' <summary>
    ''' Writes the report ID and then the first outputLength bytes of outputReport, reads the
    ''' 64-byte answer into inputReport and sets dataRxDone. The node stays open between calls.
    ''' </summary>
    Public Sub ExchangeInputAndOutputReports(ByVal outputReport() As Byte, ByVal outputLength As Integer, ByVal inputReport() As Byte, ByVal reportId As Byte)
        If mDevice Is Nothing Then
            mDevice = New FileStream(devicePath(), FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
        End If

        Dim report(outputLength) As Byte
        report(0) = reportId
        Array.Copy(outputReport, 0, report, 1, outputLength)
        mDevice.Write(report, 0, report.Length)
        mDevice.Flush()

        Dim received As Integer = 0
        Do While received < 64
            Dim count As Integer = mDevice.Read(inputReport, received, 64 - received)
            If count = 0 Then Throw New EndOfStreamException("The adapter closed its device node.")
            received += count
        Loop
        dataRxDone = True
    End Sub
End Class
