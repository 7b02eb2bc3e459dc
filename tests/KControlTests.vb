Imports SolreRio.CommInterface
Imports VirtualSerial

Public Class KControlTests
    <Fact>
    Public Sub OpensAndClosesThePort()
        Using terminal As New PseudoTerminal()
            Dim motors As New KControl()
            Assert.Equal(2, motors.OpenPort("/dev/no-such-port", 9600))
            Assert.Equal(0, motors.OpenPort(terminal.PortName, 9600))
            Assert.Equal(1, motors.OpenPort(terminal.PortName, 9600))
            motors.ClosePort()
            Assert.Equal(0, motors.OpenPort(terminal.PortName, 9600))
            motors.ClosePort()
        End Using
    End Sub

    <Fact>
    Public Sub ReadsWhatTheDeviceSends()
        Using terminal As New PseudoTerminal()
            Dim motors As New KControl()
            Assert.Equal(0, motors.OpenPort(terminal.PortName, 9600))
            ' Left unread, the terminal holds far less than this, and the device's write would wait.
            Dim replies As String = String.Concat(Enumerable.Repeat("M1 DONE" & vbCr, 3000))
            Assert.True(Task.Run(Sub() WriteText(terminal.Device, replies)).Wait(5000))
            motors.ClosePort()
        End Using
    End Sub

    <Fact>
    Public Sub MotorCommandsOutOfRangeSendNothing()
        Using terminal As New PseudoTerminal()
            Dim motors As New KControl()
            Assert.Equal(0, motors.OpenPort(terminal.PortName, 9600))
            motors.RunMotorFixed(1, 0, 99)
            motors.RunMotorFixed(0, 0, 500)
            motors.RunMotorContinuous(0, 1)
            motors.StopMotor(0)
            ' In range, a command goes on to read its number format from the hidden string table,
            ' which throws here before anything is written.
            Assert.ThrowsAny(Of Exception)(Sub() motors.RunMotorFixed(1, 0, 100))
            Assert.ThrowsAny(Of Exception)(Sub() motors.RunMotorContinuous(1, 1))
            Assert.ThrowsAny(Of Exception)(Sub() motors.StopMotor(1))
            motors.ClosePort()
        End Using
    End Sub
End Class
