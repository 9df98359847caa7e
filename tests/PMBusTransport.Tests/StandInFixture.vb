<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the adapter stand-in the way the README does (mono AdapterStandIn.exe), points
''' PMBUS_HID_DEVICE at the path it prints, and stops it when the tests end.
''' </summary>
Public Class StandInFixture
    Implements IDisposable

    Private ReadOnly mStandIn As Process

    Sub New()
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AdapterStandIn.exe")
        Dim start As New ProcessStartInfo("mono", """" & exe & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        mStandIn = Process.Start(start)
        mStandIn.BeginErrorReadLine()
        Environment.SetEnvironmentVariable("PMBUS_HID_DEVICE", mStandIn.StandardOutput.ReadLine())
    End Sub

    ''' <summary>A transport whose adapter is registered, as a caller makes one.</summary>
    Function Attached() As PMBus_Transport.PMBus_Transport
        Dim transport As New PMBus_Transport.PMBus_Transport()
        Assert.Equal(Status.success, transport.registerAdapter())
        Return transport
    End Function

    Sub Dispose() Implements IDisposable.Dispose
        mStandIn.Kill()
        mStandIn.WaitForExit()
    End Sub
End Class

<CollectionDefinition("adapter")>
Public Class AdapterCollection
    Implements ICollectionFixture(Of StandInFixture)
End Class
