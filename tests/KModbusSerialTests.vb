Imports System.IO
Imports SolreRio.CommInterface
Imports VirtualSerial

''' <summary>
''' A standard Modbus RTU slave at address 1 is played on the device end of a pseudo-terminal: it
''' checks each request's CRC with its own bitwise CRC-16 and answers from its own registers and coils.
''' </summary>
Public Class KModbusSerialTests
    ''' <summary>
    ''' Slave memory is indexed by the full 16-bit Modbus address, so every start plus count the
    ''' master sends fits inside the arrays. xUnit builds a new test-class instance per test, so
    ''' each test starts with all zeros.
    ''' </summary>
    Private ReadOnly Registers(65535) As UInt16
    Private ReadOnly Coils(65535) As Boolean

    ''' <summary>
    ''' CRC-16/MODBUS: polynomial A001 reflected, starting at FFFF, sent low byte first.
    ''' </summary>
    Private Shared Function WithCrc(ByVal ParamArray frame As Byte()) As Byte()
        ' Each byte is XORed into the low byte and then shifted right eight times, XORing A001
        ' whenever a 1 falls out. For the single byte 01, the first XOR turns FFFF into FFFE.
        Dim crc As Integer = &HFFFF
        For Each value As Byte In frame
            crc = crc Xor value
            For bit As Integer = 1 To 8
                crc = If((crc And 1) <> 0, (crc >> 1) Xor &HA001, crc >> 1)
            Next
        Next
        ' A new array is returned and the input frame is left as it was, so callers can compare
        ' the result with what was read.
        Return frame.Concat({CByte(crc And &HFF), CByte(crc >> 8)}).ToArray()
    End Function

    ''' <summary>
    ''' Reads one request and checks its CRC.
    ''' </summary>
    Private Function ReadRequest(ByVal device As Stream) As Byte()
        ' Seven bytes cover the slave address, function code, start, count and one more byte. For
        ' functions 15 and 16 that seventh byte is the byte count of the data that follows. For
        ' functions 1 and 3 it is the first CRC byte.
        Dim request As Byte() = ReadBytes(device, 7)
        ' For writes, the data bytes plus two CRC bytes remain. Writing three registers has byte
        ' count 6, so 8 more bytes are read, 15 in total.
        If request(1) = 15 Or request(1) = 16 Then request = request.Concat(ReadBytes(device, request(6) + 2)).ToArray()
        ' The function code is unchanged by the line above, so exactly one of these two lines
        ' applies. For reads only the second CRC byte is left, giving eight bytes.
        If request(1) <> 15 And request(1) <> 16 Then request = request.Concat(ReadBytes(device, 1)).ToArray()
        ' The CRC is recomputed over all but the last two bytes and the whole frames are compared.
        ' This fails the test on either a bad CRC or a wrong frame length.
        Assert.Equal(WithCrc(request.Take(request.Length - 2).ToArray()), request)
        Return request
    End Function

    ''' <summary>
    ''' Reads one request, answers it as a slave does and returns the request.
    ''' </summary>
    Private Function Serve(ByVal device As Stream) As Byte()
        Dim request As Byte() = ReadRequest(device)
        Answer(device, request)
        Return request
    End Function

    ''' <summary>
    ''' Answers request as a slave does; a corrupt answer has its last CRC byte inverted.
    ''' </summary>
    Private Sub Answer(ByVal device As Stream, ByVal request As Byte(), Optional ByVal corrupt As Boolean = False)
        ' Start and count are big-endian in bytes 2-3 and 4-5 of every request this slave handles.
        Dim start As Integer = request(2) * 256 + request(3), count As Integer = request(4) * 256 + request(5)
        ' Every reply echoes the slave address and function code.
        Dim answer As New List(Of Byte) From {request(0), request(1)}
        Select Case request(1)
            Case 3
                ' Register reads send two bytes per register, high byte first, so a register
                ' holding 256 goes out as 1, 0.
                answer.Add(CByte(count * 2))
                For i As Integer = 0 To count - 1
                    answer.Add(CByte(Registers(start + i) >> 8))
                    answer.Add(CByte(Registers(start + i) And &HFF))
                Next
            Case 1
                ' Coil reads pack eight coils per byte, lowest address in bit 0. Ten coils need
                ' (10 + 7) \ 8 = 2 bytes.
                answer.Add(CByte((count + 7) \ 8))
                For i As Integer = 0 To count - 1 Step 8
                    Dim packed As Integer = 0
                    ' The bound stops the last byte at the remaining coils. For coils 60105,
                    ' 60107, 60108 and 60114 from 60105, offsets 0, 2, 3 give &HD and offset 9
                    ' gives &H2.
                    For bit As Integer = 0 To Math.Min(7, count - 1 - i)
                        If Coils(start + i + bit) Then packed = packed Or (1 << bit)
                    Next
                    answer.Add(CByte(packed))
                Next
            Case 16
                For i As Integer = 0 To count - 1
                    ' Register data starts at byte 7, after the byte count, two bytes per value
                    ' with the high byte first. For example, 3, 232 stores 1000.
                    Registers(start + i) = CUShort(request(7 + 2 * i) * 256 + request(8 + 2 * i))
                Next
                ' A write reply echoes the start address and count of the request.
                answer.AddRange(request.Skip(2).Take(4))
            Case 15
                For i As Integer = 0 To count - 1
                    ' Bit i of the coil data sits in byte 7 + i \ 8 at bit i Mod 8. In WritesCoils
                    ' the byte &HD sets coils 12, 14 and 15.
                    Coils(start + i) = (request(7 + i \ 8) And (1 << (i Mod 8))) <> 0
                Next
                answer.AddRange(request.Skip(2).Take(4))
        End Select
        Dim reply As Byte() = WithCrc(answer.ToArray())
        ' Flipping only the last CRC byte keeps the reply's length. The master therefore reads a
        ' full frame and can reject it on the CRC alone.
        If corrupt Then reply(reply.Length - 1) = reply(reply.Length - 1) Xor CByte(&HFF)
        device.Write(reply, 0, reply.Length)
    End Sub

    ''' <summary>
    ''' A master for slave 1 reading addresses 100 to 119 and writing addresses 10 to 29.
    ''' </summary>
    Private Function OpenMaster(ByVal terminal As PseudoTerminal) As KModbusSerial
        Dim master As New KModbusSerial(1, 100, 20, 10, 20)
        ' OpenPort returns 0 on success. Every test opens the pseudo-terminal's port this way and
        ' closes it before the terminal is disposed.
        Assert.Equal(0, master.OpenPort(terminal.PortName, 19200))
        Return master
    End Function

    <Fact>
    Public Sub WritesRegisters()
        Using terminal As New PseudoTerminal()
            Dim master As KModbusSerial = OpenMaster(terminal)
            ' Three registers are written from address 12: 1000 travels as 3, 232 and 65535 as
            ' 255, 255, with byte count 6.
            master.WriteValues(__REGTYPE.REGISTERS, 12, {1000US, 2US, 65535US})
            Assert.Equal(WithCrc(1, 16, 0, 12, 0, 3, 6, 3, 232, 0, 2, 255, 255), Serve(terminal.Device))
            Assert.Equal({1000US, 2US, 65535US}, Registers.Skip(12).Take(3).ToArray())
            master.ClosePort()
        End Using
    End Sub

    <Fact>
    Public Sub WritesCoils()
        Using terminal As New PseudoTerminal()
            Dim master As KModbusSerial = OpenMaster(terminal)
            ' Ten coil values pack into two bytes. 1, 0, 1, 1 sets bits 0, 2 and 3, giving &HD,
            ' and the ninth and tenth values give &H3.
            master.WriteValues(__REGTYPE.COILS, 12, {1US, 0US, 1US, 1US, 0US, 0US, 0US, 0US, 1US, 1US})
            Assert.Equal(WithCrc(1, 15, 0, 12, 0, 10, 2, &HD, &H3), Serve(terminal.Device))
            ' The eleventh coil stays False, showing the write covered exactly ten coils.
            Assert.Equal({True, False, True, True, False, False, False, False, True, True, False}, Coils.Skip(12).Take(11).ToArray())
            master.ClosePort()
        End Using
    End Sub

    <Fact>
    Public Sub ReadsRegisters()
        Using terminal As New PseudoTerminal()
            Dim master As KModbusSerial = OpenMaster(terminal)
            Registers(103) = 1 : Registers(104) = 256 : Registers(105) = 65535
            master.RequestRead(__REGTYPE.REGISTERS, 103, 3)
            Assert.Equal(WithCrc(1, 3, 0, 103, 0, 3), Serve(terminal.Device))
            ' The reply is taken in away from the test thread, so the test waits for the last
            ' value before checking the rest.
            Assert.True(WaitFor(Function() master.GetValue(105) = 65535US))
            ' GetValue takes the Modbus address itself. Addresses 102 and 106 lie outside the
            ' request and stay 0.
            Assert.Equal({0US, 1US, 256US, 65535US, 0US}, {master.GetValue(102), master.GetValue(103), master.GetValue(104), master.GetValue(105), master.GetValue(106)})
            master.ClosePort()
        End Using
    End Sub

    <Fact>
    Public Sub ReadsCoilsFromAddress60000On()
        Using terminal As New PseudoTerminal()
            Dim master As KModbusSerial = OpenMaster(terminal)
            For Each address As Integer In {60105, 60107, 60108, 60114}
                Coils(address) = True
            Next
            master.RequestRead(__REGTYPE.COILS, 60105, 10)
            ' 60105 goes out as &HEA, &HC9, since 234 * 256 + 201 = 60105. The values come back
            ' under 105 to 115, the sent address less 60000.
            Assert.Equal(WithCrc(1, 1, &HEA, &HC9, 0, 10), Serve(terminal.Device))
            Assert.True(WaitFor(Function() master.GetValue(114) = &HFFFFUS))
            ' A set coil reads as &HFFFF and a clear one as 0. The eleventh entry lies past the
            ' ten requested and stays 0.
            Assert.Equal({&HFFFFUS, 0US, &HFFFFUS, &HFFFFUS, 0US, 0US, 0US, 0US, 0US, &HFFFFUS, 0US},
                         Enumerable.Range(105, 11).Select(Function(address) master.GetValue(CUShort(address))).ToArray())
            master.ClosePort()
        End Using
    End Sub

    <Fact>
    Public Sub AutoRefreshPollsRegistersOrCoilsWhileIdle()
        Using terminal As New PseudoTerminal()
            Dim master As KModbusSerial = OpenMaster(terminal)
            Registers(110) = 7 : Registers(111) = 8
            master.SetAutoRefresh(True, __REGTYPE.REGISTERS, 110, 2)
            ' Enabling auto refresh sends the first poll at once, with no RequestRead.
            Assert.Equal(WithCrc(1, 3, 0, 110, 0, 2), Serve(terminal.Device))
            Assert.True(WaitFor(Function() master.GetValue(111) = 8US))
            ' A second identical poll arrives once the first reply is handled. It is held
            ' unanswered while the refresh target is switched to coils.
            Dim again As Byte() = ReadRequest(terminal.Device)
            Assert.Equal(WithCrc(1, 3, 0, 110, 0, 2), again)
            ' Auto refreshed coils are held at the address sent.
            master.SetAutoRefresh(True, __REGTYPE.COILS, 104, 3)
            Registers(110) = 9 : Coils(104) = True : Coils(106) = True
            ' Register 110 is changed before the held poll is answered, so reading 9 shows the
            ' held register poll still lands in the table after the switch.
            Answer(terminal.Device, again)
            Assert.Equal(WithCrc(1, 1, 0, 104, 0, 3), Serve(terminal.Device))
            Assert.True(WaitFor(Function() master.GetValue(106) = &HFFFFUS))
            ' Coils 104 and 105 read &HFFFF and 0 under the very addresses sent, with no 60000
            ' offset.
            Assert.Equal({9US, &HFFFFUS, 0US}, {master.GetValue(110), master.GetValue(104), master.GetValue(105)})
            master.ClosePort()
        End Using
    End Sub

    <Fact>
    Public Sub ReplyWithBadCrcLeavesTheReadTableAndFreesTheLine()
        Using terminal As New PseudoTerminal()
            Dim master As KModbusSerial = OpenMaster(terminal)
            Registers(101) = 5
            ' A single register is polled. Its table entry stays 0 until a good reply arrives.
            master.SetAutoRefresh(True, __REGTYPE.REGISTERS, 101, 1)
            Answer(terminal.Device, ReadRequest(terminal.Device), corrupt:=True)
            ' The next poll goes out only once the bad reply has been processed.
            Dim request As Byte() = ReadRequest(terminal.Device)
            ' The read table still holds 0 after the corrupt reply.
            Assert.Equal(0US, master.GetValue(101))
            Answer(terminal.Device, request)
            Assert.True(WaitFor(Function() master.GetValue(101) = 5US))
            master.ClosePort()
        End Using
    End Sub

    <Fact>
    Public Sub DropsALateRepeatOfAReplyBeforeTheNextRequest()
        Using terminal As New PseudoTerminal()
            Dim master As KModbusSerial = OpenMaster(terminal)
            master.WriteValues(__REGTYPE.REGISTERS, 12, {1US})
            Dim write As Byte() = ReadRequest(terminal.Device)
            Answer(terminal.Device, write)
            ' The same reply comes again, late; the next reply must still be read from its first byte.
            Answer(terminal.Device, write)
            Registers(101) = 5
            master.RequestRead(__REGTYPE.REGISTERS, 101, 1)
            ' The read still goes out and its reply is recognised. This shows the stray repeat was
            ' not taken as the start of this reply.
            Assert.Equal(WithCrc(1, 3, 0, 101, 0, 1), Serve(terminal.Device))
            Assert.True(WaitFor(Function() master.GetValue(101) = 5US))
            master.ClosePort()
        End Using
    End Sub

    <Fact>
    Public Sub SendsWritesThenReadsThenAutoRefreshOneRequestAtATime()
        Using terminal As New PseudoTerminal()
            Dim master As KModbusSerial = OpenMaster(terminal)
            master.SetAutoRefresh(True, __REGTYPE.REGISTERS, 100, 1)
            ' The first auto-refresh poll is held unanswered while a read and then a write are
            ' queued behind it.
            Dim first As Byte() = ReadRequest(terminal.Device)
            master.RequestRead(__REGTYPE.REGISTERS, 101, 2)
            master.WriteValues(__REGTYPE.REGISTERS, 12, {5US})
            Answer(terminal.Device, first)
            ' Once it is answered, the queued write goes first, then the read, then the next
            ' refresh poll. Each one goes out only after the previous reply has been served.
            Assert.Equal(WithCrc(1, 16, 0, 12, 0, 1, 2, 0, 5), Serve(terminal.Device))
            Assert.Equal(WithCrc(1, 3, 0, 101, 0, 2), Serve(terminal.Device))
            Assert.Equal(WithCrc(1, 3, 0, 100, 0, 1), Serve(terminal.Device))
            master.ClosePort()
        End Using
    End Sub
End Class
