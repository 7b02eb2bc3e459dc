' Drives a motor controller over a serial port with short text commands and collects its replies.
' OpenPort configures and opens the port, starts a background thread and enables a 100 ms timer.
' Each timer tick appends whatever text has arrived to a shared buffer, and the thread cuts that
' buffer into lines ended by carriage returns. A Mutex guards the buffer between the two. The
' motor methods write to the port directly, so they need a successful OpenPort first, and
' ClosePort stops the timer and the thread loop before releasing the port.
Imports System.IO.Ports
Imports System.Threading
Imports Device.Native

Namespace SolreRio.CommInterface
    Public Class KControl
        Private Const ModuleName As String = "KCONTROL"
        Private serialPortOpen As Boolean = False
        Private _serialPort As SerialPort
        Private _threadStarted As Boolean = False
        Private _readThread As Thread
        WithEvents BaseTimer As New Timers.Timer
        Private _syncLock As New Mutex()
        Private _rcvString As String

        Public Overrides Function ToString() As String
            Return "VELVOVANPortLib.KControl"
        End Function

        ''' <summary>
        ''' Returns 0 when opened and 1 if a port is already open, in which case nothing changes.
        ''' Returns 2 if configuring or opening throws; then the timer is not enabled and
        ''' serialPortOpen stays False.
        ''' </summary>
        Public Function OpenPort(ByRef PortName As String, ByVal BaudRate As Int64) As Int32
            If serialPortOpen Then Return 1

            _serialPort = New SerialPort

            With _serialPort
                Try
                    .PortName = PortName
                    .BaudRate = BaudRate
                    .Parity = Parity.None
                    .StopBits = StopBits.One
                    .DataBits = 8
                    .ReadBufferSize = 512
                    .WriteBufferSize = 512
                    .Open()

                    ' The flag is set before the thread starts, so its loop condition is already
                    ' true on the first check.
                    Me._threadStarted = True
                    Me._readThread = New Thread(AddressOf ReceiveCallback)
                    _readThread.IsBackground = True
                    _readThread.Start()

                    serialPortOpen = True
                Catch ex As Exception
                    Return 2
                End Try
            End With

            ' The timer reads the received text into the buffer that the reader thread splits.
            With BaseTimer
                .Interval = 100
                .Enabled = True
            End With

            Return 0
        End Function

        Public Sub ClosePort()
            ' Disabling the timer first stops new reads while the port is torn down. Clearing the
            ' flag lets the reader loop exit after its current pass.
            BaseTimer.Enabled = False
            Me._threadStarted = False
            ' A failed discard, as after the device was unplugged, does not keep the port from
            ' closing. Any other exception here is swallowed; serialPortOpen then stays True.
            Try
                Try
                    _serialPort.DiscardInBuffer()
                    _serialPort.DiscardOutBuffer()
                Catch ex As Exception
                End Try
                If _serialPort.IsOpen = True Then
                    _serialPort.Close()
                End If
                _serialPort.Dispose()
                serialPortOpen = False
            Catch ex As Exception

            End Try
        End Sub

        Public Sub RunMotorFixed(ByVal MotorNumber As Int16, ByVal Direction As Int16, ByVal Pulses As Int32)
            ' Requests under 100 pulses or with motor numbers below 1 are dropped silently.
            If Pulses < 100 OrElse MotorNumber < 1 Then Exit Sub

            ' The command text is "!", motor, "M", direction, "M", pulse count, ";". Motor and
            ' direction use the same format string from StringTable.
            _serialPort.Write("!" & MotorNumber.ToString(StringTable.ReadString(215)) & "M" & Direction.ToString(StringTable.ReadString(215)) & "M" & Pulses.ToString() & ";")
        End Sub

        Public Sub RunMotorContinuous(ByVal MotorNumber As Int16, ByVal Direction As Int16)
            If MotorNumber < 1 Then Return

            ' Any direction above 1 is sent as 6, while 0, 1 and negative values go unchanged.
            If Direction > 1 Then Direction = 6

            ' Unlike the fixed run, this command ends with "RS" and no semicolon.
            _serialPort.Write("!" & MotorNumber.ToString(StringTable.ReadString(215)) & "M" & Direction.ToString(StringTable.ReadString(215)) & "RS")
        End Sub

        Public Sub StopMotor(ByVal MotorNumber As Int16)
            If MotorNumber < 1 Then Exit Sub
            ' The stop command is "S", the motor number and ";".
            _serialPort.Write("S" & MotorNumber.ToString(StringTable.ReadString(215)) & ";")
        End Sub

        ''' <summary>
        ''' Runs on a thread-pool thread every 100 ms. ReadExisting returns only what has arrived
        ''' since the last tick, possibly a partial line, which stays in the buffer until its
        ''' carriage return comes.
        ''' </summary>
        Private Sub BaseTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles BaseTimer.Elapsed
            If serialPortOpen = False Then Exit Sub

            Dim l_TempString As String
            l_TempString = _serialPort.ReadExisting()                       ''' 읽기
            ' The Mutex is held only for the append, so the reader thread is not blocked during
            ' the port read.
            Me._syncLock.WaitOne()
            Me._rcvString = Me._rcvString + l_TempString
            Me._syncLock.ReleaseMutex()
        End Sub

        ''' <summary>
        ''' Loops until ClosePort clears _threadStarted. A Mutex must be released by the thread that
        ''' took it, so each branch releases it before the iteration ends.
        ''' </summary>
        Private Sub ReceiveCallback()

            While Me._threadStarted

                Me._syncLock.WaitOne()

                Dim l_LocIndex As Int16
                ' VB compares a String with Nothing as if Nothing were empty, so both Nothing and
                ' an empty buffer take the wait branch.
                If Me._rcvString <> Nothing Then
                    l_LocIndex = Me._rcvString.IndexOf(vbCr)
                Else
                    l_LocIndex = -1

                End If

                ' A carriage return at index 0 ends an empty line, which is consumed too.
                If l_LocIndex >= 0 Then

                    Dim l_CopyString As String

                    ' TrimStart drops a following line feed, so "AB" & vbCr & vbLf & "CD" yields
                    ' "AB" and leaves "CD", and keeps the carriage return that ends the next line.
                    l_CopyString = Me._rcvString.Substring(0, l_LocIndex).Trim()
                    Me._rcvString = Me._rcvString.Substring(l_LocIndex + 1, Me._rcvString.Length - l_LocIndex - 1).TrimStart()
                    Me._syncLock.ReleaseMutex()

                    If l_CopyString.Length >= 20 Then
                        Continue While
                    End If

                Else
                    Me._syncLock.ReleaseMutex()
                    ' Sleeping 1 ms between empty checks keeps the loop from spinning at full CPU
                    ' while the timer fills the buffer.
                    Thread.Sleep(1)
                End If
            End While

        End Sub
    End Class
End Namespace
