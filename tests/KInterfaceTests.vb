Imports SolreRio.CommInterface
Imports VirtualSerial

''' <summary>
''' The device end sends no packet: the reader thread reads a hidden tag on every complete packet.
''' </summary>
Public Class KInterfaceTests
    ''' <summary>
    ''' Opening a path that does not exist reports the general exception code instead of throwing. A
    ''' second open on a live port is refused. After ClosePort the same port opens again, so closing
    ''' must release the handle.
    ''' </summary>
    <Fact>
    Public Sub OpensAndClosesThePort()
        Using terminal As New PseudoTerminal()
            Dim board As New KInterface()
            Assert.Equal(KInterface.XERROR_GEN_EXCEPTION, board.OpenPort("/dev/no-such-port", 115200))
            Assert.Equal(KInterface.XERR_NOERR, board.OpenPort(terminal.PortName, 115200))
            Assert.Equal(KInterface.XERR_CONN_ALREADY_ESTABLISHED, board.OpenPort(terminal.PortName, 115200))
            board.ClosePort()
            Assert.Equal(KInterface.XERR_NOERR, board.OpenPort(terminal.PortName, 115200))
            board.ClosePort()
        End Using
    End Sub

    <Fact>
    Public Sub AnswersOutOfRangeChannelsAndCommandsWithErrorCodes()
        ' No port is opened here, so each in-range call below answers from the board's initial
        ' state: a success code or a zero reading.
        Dim board As New KInterface()
        ' Each range is probed at both ends and one past each end. Digital outputs accept 1 to 64.
        Assert.Equal({KInterface.XERROR_DIG_IO_OUTOFRANGE, KInterface.XERR_NOERR, KInterface.XERR_NOERR, KInterface.XERROR_DIG_IO_OUTOFRANGE},
                     {board.OperateDout(0, True), board.OperateDout(1, True), board.OperateDout(64, False), board.OperateDout(65, True)})
        Dim bad As Single = KInterface.XERROR_BAD_INPUT_ARGS
        ' The error code is held as Single so that out-of-range readings compare equal to it.
        ' Probes and gauges accept 1 to 32, ADC 1 to 64, and temperatures are zero-based from 0 to
        ' 31.
        Assert.Equal({bad, 0, 0, bad}, {board.GetCurrentProbeReading(0), board.GetCurrentProbeReading(1), board.GetCurrentProbeReading(32), board.GetCurrentProbeReading(33)})
        Assert.Equal({bad, 0, 0, bad}, {board.GetAPGValue(0), board.GetAPGValue(1), board.GetAPGValue(32), board.GetAPGValue(33)})
        Assert.Equal({bad, 0, 0, bad}, {board.GetADCValue(0), board.GetADCValue(1), board.GetADCValue(64), board.GetADCValue(65)})
        Assert.Equal({bad, 0, 0, bad}, {board.GetTemperatureValue(-1), board.GetTemperatureValue(0), board.GetTemperatureValue(31), board.GetTemperatureValue(32)})
        ' Encoders accept 1 to 16 and report the same error code, widened to Long.
        Assert.Equal({CLng(bad), 0, 0, CLng(bad)}, {board.GetCurrentEncoderReading(0), board.GetCurrentEncoderReading(1), board.GetCurrentEncoderReading(16), board.GetCurrentEncoderReading(17)})
        ' Out-of-range digital and footswitch inputs read as False. Or evaluates all four calls,
        ' so each one must return without throwing.
        Assert.False(board.GetDigitalInput(0) Or board.GetDigitalInput(65) Or board.GetFootswitchInput(0) Or board.GetFootswitchInput(7))
        ' LAST and any code beyond it are rejected with the bad-arguments code before any text is
        ' looked up.
        Assert.Equal(KInterface.XERROR_BAD_INPUT_ARGS, board.SendCommand(__CMDCODE.LAST))
        Assert.Equal(KInterface.XERROR_BAD_INPUT_ARGS, board.SendCommand(CType(99, __CMDCODE)))
        ' Below LAST the command goes on to read its text from the hidden string table, which throws here.
        Assert.ThrowsAny(Of Exception)(Function() board.SendCommand(__CMDCODE.IOTSETTING))
    End Sub
End Class
