' STAND-IN: this program stands in for the USB HID PMBus adapter and the targets on its bus,
' which this machine lacks. It is written from the requests that PMBus_Transport builds (see
' shared/adapter-protocol.md) and holds the plain model described there, save that i2cWrite
' and i2cRead address a 256-byte memory per target, counting up through a transfer and
' erased to &HFF, where the register byte is the start address; it is not the adapter's
' firmware. It serves one pseudo-terminal whose slave path it prints as its first line: set
' PMBUS_HID_DEVICE to that path. Each request is 65 bytes (report ID, then the
' report); each answer is one 64-byte report. Targets sit at the 7-bit addresses given on the
' command line in hex (58 and 50 when none are given).
Module AdapterStandIn
    Private Const O_RDWR As Integer = 2
    Private Const O_NOCTTY As Integer = &H100
    Private Const TCSANOW As Integer = 0

    Private Declare Function posix_openpt Lib "libc" (ByVal flags As Integer) As Integer
    Private Declare Function grantpt Lib "libc" (ByVal fd As Integer) As Integer
    Private Declare Function unlockpt Lib "libc" (ByVal fd As Integer) As Integer
    Private Declare Function ptsname Lib "libc" (ByVal fd As Integer) As IntPtr
    Private Declare Function open Lib "libc" (ByVal path As String, ByVal flags As Integer) As Integer
    Private Declare Function tcgetattr Lib "libc" (ByVal fd As Integer, ByVal termios() As Byte) As Integer
    Private Declare Sub cfmakeraw Lib "libc" (ByVal termios() As Byte)
    Private Declare Function tcsetattr Lib "libc" (ByVal fd As Integer, ByVal action As Integer, ByVal termios() As Byte) As Integer
    Private Declare Function read Lib "libc" (ByVal fd As Integer, ByVal buffer() As Byte, ByVal count As IntPtr) As IntPtr
    Private Declare Function write Lib "libc" (ByVal fd As Integer, ByVal buffer() As Byte, ByVal count As IntPtr) As IntPtr

    ''' <summary>One device on the bus.</summary>
    Private Class Target
        ' Each register holds the bytes last written to it; an unwritten one reads as zeros.
        Public Registers As New Dictionary(Of Byte, Byte())
        Public Memory(255) As Byte
        Public Eeprom(65535) As Byte
        Public SentByte As Byte

        Sub New()
            For i As Integer = 0 To Eeprom.Length - 1
                Eeprom(i) = &HFF
            Next
            For i As Integer = 0 To Memory.Length - 1
                Memory(i) = &HFF
            Next
        End Sub

        Function Register(ByVal reg As Byte) As Byte()
            If Not Registers.ContainsKey(reg) Then Return New Byte() {}
            Return Registers(reg)
        End Function
    End Class

    Private mTargets As New Dictionary(Of Integer, Target)
    Private mControlLevels As Byte = &H3F
    Private mWriteProtectHigh As Boolean = False
    Private mResetHigh As Boolean = True
    Private mGpio As Byte = &HFF
    Private mPecEnabled As Boolean = False

    Sub Main(ByVal args() As String)
        If args.Length = 0 Then args = New String() {"58", "50"}
        For Each address As String In args
            mTargets(Convert.ToInt32(address, 16)) = New Target
        Next

        Dim master As Integer = posix_openpt(O_RDWR Or O_NOCTTY)
        If master < 0 OrElse grantpt(master) <> 0 OrElse unlockpt(master) <> 0 Then
            Throw New IOException("No pseudo-terminal could be opened.")
        End If
        Dim slavePath As String = Marshal.PtrToStringAnsi(ptsname(master))
        ' The slave stays open so that its raw mode holds while clients come and go.
        Dim slave As Integer = open(slavePath, O_RDWR Or O_NOCTTY)
        Dim termios(255) As Byte
        If slave < 0 OrElse tcgetattr(slave, termios) <> 0 Then Throw New IOException("No terminal settings for " & slavePath)
        cfmakeraw(termios)
        tcsetattr(slave, TCSANOW, termios)
        Console.WriteLine(slavePath)
        Console.Out.Flush()

        Dim request(64) As Byte
        Dim chunk(64) As Byte
        Do
            Dim received As Integer = 0
            Do While received < request.Length
                Dim count As Integer = read(master, chunk, New IntPtr(request.Length - received)).ToInt32()
                If count <= 0 Then Return
                Array.Copy(chunk, 0, request, received, count)
                received += count
            Loop
            Dim answer As Byte() = Serve(request)
            write(master, answer, New IntPtr(answer.Length))
        Loop
    End Sub

    ''' <summary>Answers one request: byte 0 is the report ID, the report starts at byte 1.</summary>
    Private Function Serve(ByVal request() As Byte) As Byte()
        Dim r(63) As Byte
        Array.Copy(request, 1, r, 0, 64)
        Dim answer(63) As Byte
        Dim code As Byte = r(0)
        answer(0) = code Or &H80
        Dim ok As Boolean = True
        Dim address As Integer = -1

        Select Case code
            Case 12
                mControlLevels = r(1) And &H3F
            Case 13
                mResetHigh = r(1) <> 0
            Case 14
                mWriteProtectHigh = r(1) <> 0
            Case 15
                answer(1) = mControlLevels Or If(mWriteProtectHigh, &H80, 0)
                answer(3) = If(mResetHigh, 0, &H40)
            Case 17
                mPecEnabled = r(1) <> 0
            Case 22
                If r(1) = 0 Then mGpio = r(2)
                answer(2) = mGpio
            Case 1 To 11, 18 To 21, 52, 53
                address = r(1) >> 1
                If mTargets.ContainsKey(address) Then
                    ok = ServeTarget(mTargets(address), r, answer)
                Else
                    ok = False
                End If
            Case Else
                ok = False
        End Select

        If code <> 15 Then answer(1) = If(ok, 0, 1)
        Console.Error.WriteLine("command {0} address {1} status {2}", code, If(address < 0, "-", Hex(address)), If(ok, 0, 1))
        Return answer
    End Function

    ''' <summary>Carries out a bus transfer on one target; False answers status 1.</summary>
    Private Function ServeTarget(ByVal t As Target, ByVal r() As Byte, ByVal answer() As Byte) As Boolean
        Dim reg As Byte = r(2)
        Dim held As Byte() = t.Register(reg)
        Select Case r(0)
            Case 1
                t.SentByte = r(2)
            Case 2
                answer(2) = t.SentByte
            Case 3
                t.Registers(reg) = New Byte() {r(3)}
            Case 4
                t.Registers(reg) = New Byte() {r(3), r(4)}
            Case 5, 6, 7
                Array.Copy(held, 0, answer, 2, Math.Min(If(r(0) = 5, 1, 2), held.Length))
                If r(0) = 7 Then t.Registers(reg) = New Byte() {r(3), r(4)}
            Case 8
                t.Registers(reg) = Slice(r, 4, r(3))
            Case 9, 10
                If r(0) = 10 Then t.Registers(reg) = Slice(r, 5, r(3))
                answer(2) = CByte(held.Length)
                Array.Copy(held, 0, answer, 3, Math.Min(held.Length, 61))
            Case 11
                t.Registers(reg) = Slice(r, 5, r(3))
            Case 18
                Dim segment As Integer = r(3)
                If segment < 1 Or segment > 4 Then Return False
                If segment = 1 Or held.Length <> 194 Then held = New Byte(193) {}
                Array.Copy(r, 4, held, 48 * (segment - 1), If(segment = 4, 50, 48))
                t.Registers(reg) = held
            Case 19
                Dim segment As Integer = r(4)
                If segment < 1 Or segment > 2 Then Return False
                answer(2) = CByte(segment)
                For i As Integer = 0 To 47
                    Dim index As Integer = 48 * (segment - 1) + i
                    If index < held.Length Then answer(i + 3) = held(index)
                Next
            Case 20
                If r(3) < 1 Or r(3) > 60 Then Return False
                For i As Integer = 0 To r(3) - 1
                    t.Memory((reg + i) And &HFF) = r(i + 4)
                Next
            Case 21
                If r(4) < 1 Or r(4) > 62 Then Return False
                For i As Integer = 0 To r(4) - 1
                    answer(i + 2) = t.Memory((reg + i) And &HFF)
                Next
            Case 52
                If r(4) < 1 Or r(4) > 59 Then Return False
                For i As Integer = 0 To r(4) - 1
                    t.Eeprom((r(2) * 256 + r(3) + i) And &HFFFF) = r(i + 5)
                Next
            Case 53
                If r(5) < 1 Or r(5) > 62 Then Return False
                For i As Integer = 0 To r(5) - 1
                    answer(i + 2) = t.Eeprom((r(2) * 256 + r(3) + i) And &HFFFF)
                Next
        End Select
        Return True
    End Function

    Private Function Slice(ByVal r() As Byte, ByVal start As Integer, ByVal count As Integer) As Byte()
        Dim part(Math.Min(count, r.Length - start) - 1) As Byte
        Array.Copy(r, start, part, 0, part.Length)
        Return part
    End Function
End Module
