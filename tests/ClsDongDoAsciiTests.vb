Imports SolreRio.CommInterface
Imports VirtualSerial

''' <summary>
''' ClsDongDoAscii.OpenPort returns plain integers, which these tests expect to be 1 when the port
''' opens, 3 when the path cannot be opened and 4 when the port is already open.
''' </summary>
Public Class ClsDongDoAsciiTests
    ''' <summary>
    ''' A DongDo frame: six header characters, the marker at index 6 (0x05 when valid), a
    ''' separator, then each five-character field followed by a separator, and the 0x83 end byte.
    ''' </summary>
    Private Function Frame(ByVal marker As Integer, ByVal ParamArray fields As String()) As String
        ' For example, Frame(5, "01234") gives "A00ST1", character 5, " 01234 " and then character
        ' 0x83.
        Return "A00ST1" & ChrW(marker) & " " & String.Join(" ", fields) & " " & ChrW(&H83)
    End Function

    <Fact>
    Public Sub OpenPortGreetsTheDeviceAndReportsPortStates()
        Using terminal As New PseudoTerminal()
            Dim reader As New ClsDongDoAscii(LicenseFile)
            Assert.Equal(3, reader.OpenPort("/dev/no-such-port", 9600))
            Assert.Equal(1, reader.OpenPort(terminal.PortName, 9600))
            ' Opening a port sends six bytes to the device: CR LF, "ST", CR LF.
            Assert.Equal(vbCrLf & "ST" & vbCrLf, ReadText(terminal.Device, 6))
            Assert.Equal(4, reader.OpenPort(terminal.PortName, 9600))
            reader.ClosePort()
            ' After ClosePort the same reader opens again and returns 1.
            Assert.Equal(1, reader.OpenPort(terminal.PortName, 9600))
            reader.ClosePort()
        End Using
    End Sub

    <Fact>
    Public Sub ParsesFramesEndingInByte83()
        Using terminal As New PseudoTerminal()
            Dim reader As New ClsDongDoAscii(LicenseFile)
            Assert.Equal(1, reader.OpenPort(terminal.PortName, 9600))
            Dim first As String = Frame(5, "01234", "00001", "99999", "00100", "00200", "00300", "00400", "00500", "00600")
            WriteText(terminal.Device, first)
            Assert.True(WaitFor(Function() reader.GetLatestFullFrame() <> ""))
            ' The latest full frame is the frame text without its 0x83 end byte.
            Assert.Equal(first.Substring(0, first.Length - 1), reader.GetLatestFullFrame())
            ' The expected values put field i in slot 2 × i, divided by 100: "01234" gives 12.34
            ' in slot 0, "00001" gives 0.01 in slot 2, "99999" gives 999.99 in slot 4 and the
            ' ninth field "00600" gives 6.0 in slot 16; the odd slots 1 and 3 and slot 18, past
            ' the nine fields, read 0.
            Assert.Equal({12.34F, 0.0F, 0.01F, 0.0F, 999.99F, 6.0F, 0.0F}, {reader.GetValue(0), reader.GetValue(1), reader.GetValue(2), reader.GetValue(3), reader.GetValue(4), reader.GetValue(16), reader.GetValue(18)})
            reader.ClosePort()
        End Using
    End Sub

    <Fact>
    Public Sub IgnoresAPartialFrameAndFramesWithAnotherMarker()
        Using terminal As New PseudoTerminal()
            Dim reader As New ClsDongDoAscii(LicenseFile)
            Assert.Equal(1, reader.OpenPort(terminal.PortName, 9600))
            ' A marker of 6 instead of 0x05 makes the reader skip this frame even though it is
            ' complete.
            Dim ignored As String = Frame(6, "11111", "11111", "11111", "11111", "11111", "11111", "11111", "11111", "11111")
            Dim valid As String = Frame(5, "00100", "00100", "00100", "00100", "00100", "00100", "00100", "00100")
            ' Opened mid-stream, the port first reads the tail of a frame, ended by an early 0x83.
            WriteText(terminal.Device, "00700 00800 " & ChrW(&H83) & ignored & valid)
            ' The reader takes one frame each time new data arrives, so more bytes let it reach the valid one.
            Assert.True(WaitFor(Function()
                                    ' Each poll writes one LF, which gives the reader new data and
                                    ' a chance to take its next frame.
                                    WriteText(terminal.Device, vbLf)
                                    Return reader.GetLatestFullFrame() <> ""
                                End Function))
            Assert.Equal(valid.Substring(0, valid.Length - 1), reader.GetLatestFullFrame())
            ' The valid frame has eight "00100" fields, so slots 0 and 14 hold 1.0 and slot 16,
            ' which would hold a ninth field, reads 0.
            Assert.Equal({1.0F, 1.0F, 0.0F}, {reader.GetValue(0), reader.GetValue(14), reader.GetValue(16)})
            reader.ClosePort()
        End Using
    End Sub

    <Fact>
    Public Sub ADeviceLostDuringWriteAsyncLeavesThePortToOpenAgain()
        ' No Using block, because the terminal is disposed while the reader still has the port
        ' open.
        Dim terminal As New PseudoTerminal()
        Dim reader As New ClsDongDoAscii(LicenseFile)
        Assert.Equal(1, reader.OpenPort(terminal.PortName, 9600))
        ' Nothing reads the device end, so the write is still pending when the device is lost.
        reader.WriteAsync(New String("x"c, 100000))
        Threading.Thread.Sleep(200)
        terminal.Dispose()
        Threading.Thread.Sleep(1200)
        reader.ClosePort()
        Using other As New PseudoTerminal()
            Assert.Equal(1, reader.OpenPort(other.PortName, 9600))
            ' Discards the six greeting bytes that OpenPort sends, so the next read sees only the
            ' text written by WriteAsync.
            ReadText(other.Device, 6)
            reader.WriteAsync("ST" & vbCrLf)
            Assert.Equal("ST" & vbCrLf, ReadText(other.Device, 4))
            reader.ClosePort()
        End Using
    End Sub

    <Fact>
    Public Sub WriteAsyncSendsTextToTheDevice()
        Using terminal As New PseudoTerminal()
            Dim reader As New ClsDongDoAscii(LicenseFile)
            Assert.Equal(1, reader.OpenPort(terminal.PortName, 9600))
            ' Discards the six-byte greeting first, for the same reason.
            ReadText(terminal.Device, 6)
            reader.WriteAsync("ST" & vbCrLf)
            Assert.Equal("ST" & vbCrLf, ReadText(terminal.Device, 4))
            reader.ClosePort()
        End Using
    End Sub
End Class
