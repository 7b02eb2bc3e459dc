Imports System.IO.Ports
Imports SolreRio.CommInterface
Imports VirtualSerial

''' <summary>
''' Each test plays the device on the device end of a pseudo-terminal while AsciiFrameReader has the
''' terminal end open as its port, and each calls ClosePort before the terminal is disposed, as
''' PseudoTerminal.Dispose asks.
''' </summary>
Public Class AsciiFrameReaderTests
    ''' <summary>
    ''' Configures input, a CR LF terminator, the given minimum frame length and three values split
    ''' on ";", then opens at 9600 baud; asserting NoError for both steps means a later failure is
    ''' about the behaviour under test, not the setup.
    ''' </summary>
    Private Function OpenReader(ByVal terminal As PseudoTerminal, ByVal expectedLength As Byte) As AsciiFrameReader
        Dim reader As New AsciiFrameReader(LicenseFile)
        Assert.Equal(CShort(__ErrorCodes.NoError), reader.ConfigureASCII(__DATADIR.INPUT, vbCrLf, expectedLength, 3, ";"c))
        Assert.Equal(CInt(__ErrorCodes.NoError), reader.OpenPort(terminal.PortName, 9600))
        Return reader
    End Function

    <Fact>
    Public Sub ReadsTheValuesOfEachFrame()
        Using terminal As New PseudoTerminal()
            ' An expected length of 0 lets every frame through, whatever its length.
            Dim reader As AsciiFrameReader = OpenReader(terminal, 0)
            WriteText(terminal.Device, "1.5;-22;abc" & vbCrLf)
            Assert.True(WaitFor(Function() reader.NewFrameAvailable))
            ' The full frame is reported without its CR LF terminator.
            Assert.Equal("1.5;-22;abc", reader.GetLatestFullFrame())
            Assert.Equal({"1.5", "-22", "abc"}, {reader.GetValue(0), reader.GetValue(1), reader.GetValue(2)})
            ' Asking for a slot past the three configured values returns an empty string rather
            ' than throwing.
            Assert.Equal("", reader.GetValue(3))
            reader.ClosePort()
        End Using
    End Sub

    <Fact>
    Public Sub DropsFramesShorterThanTheExpectedLength()
        Using terminal As New PseudoTerminal()
            ' With an expected length of 6, "1;2;3333" (8 characters) and "777;88" (exactly 6) are
            ' kept, while "4;5;6" (5) is dropped.
            Dim reader As AsciiFrameReader = OpenReader(terminal, 6)
            WriteText(terminal.Device, "1;2;3333" & vbCrLf)
            ' Waiting on the frame text works even though NewFrameAvailable is never cleared in
            ' this test.
            Assert.True(WaitFor(Function() reader.GetLatestFullFrame() = "1;2;3333"))
            ' The five-character frame is dropped; the next one has two values, so slot 2 keeps 3333.
            WriteText(terminal.Device, "4;5;6" & vbCrLf & "777;88" & vbCrLf)
            Assert.True(WaitFor(Function() reader.GetLatestFullFrame() = "777;88"))
            Assert.Equal({"777", "88", "3333"}, {reader.GetValue(0), reader.GetValue(1), reader.GetValue(2)})
            reader.ClosePort()
        End Using
    End Sub

    <Fact>
    Public Sub ReturnsErrorCodesForBadArgumentsAndPortStates()
        Using terminal As New PseudoTerminal()
            Dim reader As New AsciiFrameReader(LicenseFile)
            ' OpenPort refuses with ErrorFrameParsing until ConfigureASCII has succeeded.
            Assert.Equal(CInt(__ErrorCodes.ErrorFrameParsing), reader.OpenPort(terminal.PortName, 9600))
            ' Both NONE and a value outside the enumeration, 4, are rejected; BIDIR is accepted.
            Assert.Equal(CShort(__ErrorCodes.ErrorBadArgument), reader.ConfigureASCII(__DATADIR.NONE, vbCrLf, 0, 3, ";"c))
            Assert.Equal(CShort(__ErrorCodes.ErrorBadArgument), reader.ConfigureASCII(CType(4, __DATADIR), vbCrLf, 0, 3, ";"c))
            Assert.Equal(CShort(__ErrorCodes.NoError), reader.ConfigureASCII(__DATADIR.BIDIR, vbCrLf, 0, 3, ";"c))
            ' A failed open leaves the reader closed, so the next OpenPort can still succeed.
            Assert.Equal(CInt(__ErrorCodes.ErrorOpenPort), reader.OpenPort("/dev/no-such-port", 9600))
            Assert.Equal(CInt(__ErrorCodes.NoError), reader.OpenPort(terminal.PortName, 9600))
            Assert.Equal(CInt(__ErrorCodes.ErrorPortAlreadyOpen), reader.OpenPort(terminal.PortName, 9600))
            reader.ClosePort()
        End Using
    End Sub

    <Fact>
    Public Sub OpensWithEitherOverloadAfterClosePort()
        Using terminal As New PseudoTerminal()
            Dim reader As AsciiFrameReader = OpenReader(terminal, 0)
            reader.ClosePort()
            ' After ClosePort the same reader opens again through the overload taking parity, and
            ' the earlier configuration still applies, since "7;8;9" is split into slots.
            Assert.Equal(CInt(__ErrorCodes.NoError), reader.OpenPort(terminal.PortName, 19200, Parity.Even))
            WriteText(terminal.Device, "7;8;9" & vbCrLf)
            Assert.True(WaitFor(Function() reader.GetValue(2) = "9"))
            reader.ClosePort()
        End Using
    End Sub

    <Fact>
    Public Sub SendsTextToTheDevice()
        Using terminal As New PseudoTerminal()
            Dim reader As AsciiFrameReader = OpenReader(terminal, 0)
            reader.Send("SET;1" & vbCrLf)
            ' Seven bytes are "SET;1" plus CR LF, so Send writes the text exactly as given.
            Assert.Equal("SET;1" & vbCrLf, ReadText(terminal.Device, 7))
            reader.SendAsync("GET" & vbCrLf)
            Assert.Equal("GET" & vbCrLf, ReadText(terminal.Device, 5))
            reader.ClosePort()
        End Using
    End Sub

    <Fact>
    Public Sub ADeviceLostDuringAnAsyncWriteLeavesThePortToOpenAgain()
        ' No Using block, because the terminal is disposed partway through while the reader's port
        ' is still open.
        Dim terminal As New PseudoTerminal()
        Dim reader As AsciiFrameReader = OpenReader(terminal, 0)
        ' Nothing reads the device end, so the write is still pending when the device is lost.
        reader.SendAsync(New String("x"c, 100000))
        Threading.Thread.Sleep(200)
        terminal.Dispose()
        Threading.Thread.Sleep(200)
        reader.ClosePort()
        Using other As New PseudoTerminal()
            ' Opening on a fresh terminal must return NoError after the lost write, and SendAsync
            ' there must still deliver its bytes.
            Assert.Equal(CInt(__ErrorCodes.NoError), reader.OpenPort(other.PortName, 9600))
            reader.SendAsync("GET" & vbCrLf)
            Assert.Equal("GET" & vbCrLf, ReadText(other.Device, 5))
            reader.ClosePort()
        End Using
    End Sub
End Class
