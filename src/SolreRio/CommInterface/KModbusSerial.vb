Imports System.IO.Ports
Imports System.Threading
Namespace SolreRio.CommInterface
Partial Public Class KModbusSerial
    '   this flg is ALWAYS set to true when a response is got from last sent request' but is cleared as soon as the next request is sent...
    Private FlgResponseProcessed As Boolean
    ' this is used to match the response to the last sent request and the Request timeout code...
    Private PrevRequestPendingCntr As Int16
    'this is used to store the BitMask values...
    Private BitMask() As Byte
    'this is used to store the requestdetails of the most recently done request...
    Private RecentRequest As __REQUESTDINFO
    ''' <summary>
    ''' Device address put into every request frame.
    ''' </summary>
    Private m_RTUAddress As Int16

    Private m_WriteRegOffsetStart As UInt16
    Private m_ReadRegOffsetStart As UInt16

    ''' <summary>
    ''' When set, a fixed range is polled whenever no explicit request is pending.
    ''' </summary>
    Private m_AutoRefreshSpecified As Boolean
    Private m_AutoRefreshRangeStart As UInt16
    Private m_AutoRefreshRangeEnd As UInt16
    Private m_AutoRefreshType As __REGTYPE
    '   this is used to store the common area for the write registers...data for multiple register start addr
    '   goes to multiple locations...
    Private WriteRegisterContent() As UInt16
    '   this is used to lock access to diff registers byte lvl in multi-threaded environment...
    Private WriteRegisterLock As Mutex
    '   this array is used to store the response recvd, typecasted as necesary...
    Private ReadRegisterContent() As UInt16

    '   flg set by collect pending requests
    Private FlgWriteRegistersRequested, FlgWriteCoilsRequested As Boolean
    Private WriteReqRangeStart, WriteReqRangeEnd As UInt16
    '   flg set by collect pending requests
    Private FlgReadRegistersRequested, FlgReadCoilsRequested As Boolean
    Private ReadReqRangeStart, ReadReqRangeEnd As UInt16
    ' the port obj is required to be accessed both in read and write operations
    Private PortObj As SerialPort
    Private IsRunning As Boolean
    ' each tick sends at most one pending request...
    Private BaseTimer As Timers.Timer

    ''' <summary>
    ''' Master for the slave at RTUAddress. The read table holds ReadRegCount values from address
    ''' ReadRegOffsetStart on, the write table WriteRegCount values from WriteRegOffsetStart on.
    ''' </summary>
    Public Sub New(ByVal RTUAddress As Int16, ByVal ReadRegOffsetStart As UInt16, ByVal ReadRegCount As UInt16, _
                   ByVal WriteRegOffsetStart As UInt16, ByVal WriteRegCount As UInt16)
        m_RTUAddress = RTUAddress
        m_ReadRegOffsetStart = ReadRegOffsetStart
        m_WriteRegOffsetStart = WriteRegOffsetStart
        ReDim ReadRegisterContent(ReadRegCount)
        ReDim WriteRegisterContent(WriteRegCount)
        ' Modbus packs coils low bit first.
        BitMask = New Byte() {1, 2, 4, 8, 16, 32, 64, 128}
        ReDim auchCRCHi(255)
        ReDim auchCRCLo(255)
        InitializeMODBUS()
        WriteRegisterLock = New Mutex
        FlgResponseProcessed = True
    End Sub

    ''' <summary>
    ''' Opens the port (8N1) and starts polling. Returns 1 when already open, 2 when the port cannot
    ''' open, 0 on success.
    ''' </summary>
    Public Function OpenPort(ByRef PortName As String, ByVal BaudRate As Int64) As Int32
        If IsRunning Then Return 1
        PortObj = New SerialPort
        Try
            With PortObj
                .PortName = PortName
                .BaudRate = BaudRate
                .Parity = Parity.None
                .StopBits = StopBits.One
                .DataBits = 8
                .Open()
            End With
        Catch ex As Exception
            Return 2
        End Try
        ' The flag must be True before the reader starts, or its loop exits at once.
        IsRunning = True
        Dim ResponseThread As New Thread(AddressOf ProcessResponse)
        ResponseThread.IsBackground = True
        ResponseThread.Start()
        BaseTimer = New Timers.Timer(50)
        AddHandler BaseTimer.Elapsed, AddressOf BaseTimer_Tick
        BaseTimer.Start()
        Return 0
    End Function

    Public Sub ClosePort()
        IsRunning = False
        Try
            BaseTimer.Stop()
            PortObj.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Queues a write of Values from StartAddress on; for coils a nonzero value sets the coil.
    ''' </summary>
    Public Sub WriteValues(ByVal RegType As __REGTYPE, ByVal StartAddress As UInt16, ByVal Values() As UInt16)
        WriteRegisterLock.WaitOne()
        For i As Int32 = 0 To Values.Length - 1
            WriteRegisterContent(StartAddress - m_WriteRegOffsetStart + i) = Values(i)
        Next
        WriteReqRangeStart = StartAddress
        WriteReqRangeEnd = StartAddress + Values.Length - 1
        If RegType = __REGTYPE.COILS Then FlgWriteCoilsRequested = True Else FlgWriteRegistersRequested = True
        WriteRegisterLock.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Queues a read of Count values from StartAddress on. Coils are read from address 60000 on,
    ''' and the coil at 60000 + n is held at n in the read table.
    ''' </summary>
    Public Sub RequestRead(ByVal RegType As __REGTYPE, ByVal StartAddress As UInt16, ByVal Count As UInt16)
        ReadReqRangeStart = StartAddress
        ReadReqRangeEnd = StartAddress + Count - 1
        If RegType = __REGTYPE.COILS Then FlgReadCoilsRequested = True Else FlgReadRegistersRequested = True
    End Sub

    ''' <summary>
    ''' While Enabled, reads Count values from StartAddress on whenever no other request is pending.
    ''' </summary>
    Public Sub SetAutoRefresh(ByVal Enabled As Boolean, ByVal RegType As __REGTYPE, ByVal StartAddress As UInt16, ByVal Count As UInt16)
        m_AutoRefreshRangeStart = StartAddress
        m_AutoRefreshRangeEnd = StartAddress + Count - 1
        m_AutoRefreshType = RegType
        m_AutoRefreshSpecified = Enabled
    End Sub

    ''' <summary>
    ''' The value last read for Address: a register as read, a coil as &amp;HFFFF or 0.
    ''' </summary>
    Public Function GetValue(ByVal Address As UInt16) As UInt16
        Return ReadRegisterContent(Address - m_ReadRegOffsetStart)
    End Function

    ''' <summary>
    ''' Sends at most one request per tick, in fixed priority: register writes, coil writes,
    ''' register reads, coil reads, then auto refresh. A new request goes out only once the previous
    ''' reply is processed or has timed out, so two replies never arrive mixed in the port buffer.
    ''' </summary>
    Private Sub BaseTimer_Tick(sender As Object, e As Timers.ElapsedEventArgs)
        'rather later iteration of access is better than early iteration...not to cause clash...
        'but early response to access latest data is better...
        '  so use the response recvd flg to sync...

        Dim UnitModBusData(2000) As Byte, RTURequestCount As Int32

        Dim RTUFramebytes(2000) As Byte
        Dim RequestDataSize As Int16

        '      this is required for the data to be entered in the write registers...
        Dim LBA As Byte, HBA As Byte

        'IF fRESPONSERECVD IS NOT SET POLLING WILL ANYHOWS NOT HAPPEN.
        'request will be sent only after response is received..
        '  early sync may develop a problem where responses for 2 diff requests can be recvd together
        '  in such situation the current timeout logic will fail...
        ' RULE- COLLECT PENDING REQUESTS WHEN RESPONSE IS RECVD OR ALWAYS

        If FlgResponseProcessed = True Then GoTo GetPendingRequests


CheckResponseTimeout:

        PrevRequestPendingCntr += 1
        ' The timeout counts ticks, not time. After 3600 ticks with no processed reply the last
        ' request is dropped, and polling resumes on this same tick.
        If PrevRequestPendingCntr <= 3600 Then GoTo onExitProc


        RecentRequest.RequestType = __MBREQUESTTYPE.__NOREQUEST
        FlgResponseProcessed = True


GetPendingRequests:
        ' No reply is awaited here, so whatever is buffered (a late or repeated reply) is dropped
        ' before it can be read as the start of the next reply.
        PortObj.DiscardInBuffer()
        If FlgWriteRegistersRequested = True Then

            With RecentRequest
                .RequestType = __MBREQUESTTYPE.__WRITEMULTIPLEREGISTERS
                ' A multiple-register write is answered with a fixed 8-byte reply, whatever the
                ' register count.
                .ExpectedResponseBytes = 8   'or  5 for 5 vals   n number of bytes will be returned
                .DestinationRegStart = WriteReqRangeStart
                .DestinationRegCount = WriteReqRangeEnd - WriteReqRangeStart + 1
                ' Frame length counts from index 0: seven header bytes plus two per register.
                ' Example: 4 registers give 8 data bytes and a length of 15.
                RequestDataSize = (.DestinationRegCount * 2) + 7
            End With

            Convert_Int_To_bytes(WriteReqRangeStart, LBA, HBA)
            RTUFramebytes(2) = LBA  'this is Start addr
            RTUFramebytes(3) = HBA  '0 
            Convert_Int_To_bytes(RecentRequest.DestinationRegCount, LBA, HBA)
            RTUFramebytes(4) = LBA  'no of regs 0x04 to 0x07
            RTUFramebytes(5) = HBA  '0
            RTUFramebytes(6) = RecentRequest.DestinationRegCount * 2 '  8 bytes follow...eg of 0026 0004 08 [start addr], [1 2 3 4] regs

            Dim i As Byte = 7
            ' Held while copying so a concurrent writer cannot change the table halfway through a
            ' frame.
            WriteRegisterLock.WaitOne()
            For RegCntr As UInt16 = WriteReqRangeStart To WriteReqRangeEnd
                ' Table index 0 holds address m_WriteRegOffsetStart, so WriteReqRangeStart must
                ' not be below it or the UInt16 subtraction overflows.
                Convert_Int_To_bytes(WriteRegisterContent(RegCntr - m_WriteRegOffsetStart), LBA, HBA)
                RTUFramebytes(i) = LBA
                RTUFramebytes(i + 1) = HBA
                i += 2
            Next
            WriteRegisterLock.ReleaseMutex()
            RTURequestCount = BuildRTURequestFrame(m_RTUAddress, __MBFUNCCODES.__WriteMultipleRegisters, RTUFramebytes, RequestDataSize, UnitModBusData)
            ' Cleared before the request goes out, so that a quick reply is not processed first.
            FlgResponseProcessed = False
            If RTURequestCount > 0 Then
                PortObj.Write(UnitModBusData, 0, RTURequestCount)
            End If
            PrevRequestPendingCntr = 0
            FlgWriteRegistersRequested = False
            Exit Sub
            'POLLING IS COMPLETE

        End If

        If FlgWriteCoilsRequested = True Then
            'initially write multiple coil...
            Dim CoilCount As Integer = WriteReqRangeEnd - WriteReqRangeStart + 1
            ' VB "/" gives a fractional result that is rounded on assignment, so the next line
            ' bumps it when rounding went down. Either way this is ceiling(coils / 8). Example: 10
            ' coils give 1.25, rounded to 1, bumped to 2; 12 coils give 1.5, rounded to 2, kept.
            RequestDataSize = CoilCount / 8
            If RequestDataSize * 8 < CoilCount Then RequestDataSize += 1

            Convert_Int_To_bytes(WriteReqRangeStart, LBA, HBA)
            RTUFramebytes(2) = LBA  'this is Start addr
            RTUFramebytes(3) = HBA  '0 
            Convert_Int_To_bytes(CoilCount, LBA, HBA)
            RTUFramebytes(4) = LBA  'no of regs 0x04 to 0x07
            RTUFramebytes(5) = HBA  '0
            RTUFramebytes(6) = RequestDataSize '  8 bytes follow...eg of 0026 0004 08 [start addr], [1 2 3 4] regs

            Dim i As Int32 = WriteReqRangeStart - m_WriteRegOffsetStart
            Dim iEnd As Int32 = i + CoilCount
            ' Held while packing, as for registers, so a concurrent writer cannot change the table
            ' halfway through a frame.
            WriteRegisterLock.WaitOne()
            For x As Int32 = 0 To RequestDataSize - 1
                LBA = &H0
                For j As Integer = 0 To 7

                    If WriteRegisterContent(i) Then LBA = LBA Or BitMask(j)

                    i += 1
                    If i >= iEnd Then Exit For
                Next
                RTUFramebytes(x + 7) = LBA

            Next
            WriteRegisterLock.ReleaseMutex()

            With RecentRequest
                .RequestType = __MBREQUESTTYPE.__WRITEMULTIPLECOILS
                .DestinationRegStart = WriteReqRangeStart
                .DestinationRegCount = WriteReqRangeEnd - WriteReqRangeStart + 1
                .ExpectedResponseBytes = 8   'or  5 for 5 vals   n number of bytes will be returned
            End With

            ' Length is seven header bytes plus the packed coil bytes.
            RTURequestCount = BuildRTURequestFrame(m_RTUAddress, __MBFUNCCODES.__WriteMultipleCoils, RTUFramebytes, 7 + RequestDataSize, UnitModBusData)
            FlgResponseProcessed = False
            PortObj.Write(UnitModBusData, 0, RTURequestCount)
            PrevRequestPendingCntr = 0
            FlgWriteCoilsRequested = False
            Exit Sub
            'polling is complete
        End If

        If FlgReadRegistersRequested = True Then
            With RecentRequest
                .RequestType = __MBREQUESTTYPE.__READMULTIPLEREGISTERS
                .DestinationRegStart = ReadReqRangeStart
                .DestinationRegCount = ReadReqRangeEnd - ReadReqRangeStart + 1
                ' Reply overhead is 5 bytes (address, function, byte count, two CRC bytes) plus
                ' two per register. Example: 10 registers expect 25 bytes.
                .ExpectedResponseBytes = .DestinationRegCount * 2 + 5 'or  5 for 5 vals   n number of bytes will be returned
            End With
            Convert_Int_To_bytes(ReadReqRangeStart, LBA, HBA)
            RTUFramebytes(2) = LBA
            RTUFramebytes(3) = HBA
            Convert_Int_To_bytes(RecentRequest.DestinationRegCount, LBA, HBA)
            RTUFramebytes(4) = LBA
            RTUFramebytes(5) = HBA
            ' Six bytes cover indexes 0 to 5, with start and count at 2 to 5.
            RTURequestCount = BuildRTURequestFrame(m_RTUAddress, __MBFUNCCODES.__ReadMultipleRegisters, RTUFramebytes, 6, UnitModBusData)
            FlgResponseProcessed = False
            PortObj.Write(UnitModBusData, 0, RTURequestCount)
            PrevRequestPendingCntr = 0
            FlgReadRegistersRequested = False
            Exit Sub
            'required polling completd
        End If

        If FlgReadCoilsRequested = True Then

            With RecentRequest
                .RequestType = __MBREQUESTTYPE.__READMULTIPLECOILS
                ' The stored start is 60000 below the address sent in the frame, and
                ' ProcessResponse places coil values using this stored value.
                .DestinationRegStart = ReadReqRangeStart - 60000
                .DestinationRegCount = ReadReqRangeEnd - ReadReqRangeStart + 1
                ' Same rounded-then-bumped ceiling as the coil write. Example: 20 coils need 3
                ' data bytes, so 8 bytes are expected in all.
                .ExpectedResponseBytes = .DestinationRegCount / 8
                If .ExpectedResponseBytes * 8 < .DestinationRegCount Then .ExpectedResponseBytes += 1

                .ExpectedResponseBytes += 5 'or  5 for 5 vals   n number of bytes will be returned
            End With
            Convert_Int_To_bytes(ReadReqRangeStart, LBA, HBA)
            RTUFramebytes(2) = LBA
            RTUFramebytes(3) = HBA
            Convert_Int_To_bytes(RecentRequest.DestinationRegCount, LBA, HBA)
            RTUFramebytes(4) = LBA
            RTUFramebytes(5) = HBA
            RTURequestCount = BuildRTURequestFrame(m_RTUAddress, __MBFUNCCODES.__ReadMultipleCoils, RTUFramebytes, 6, UnitModBusData)
            FlgResponseProcessed = False
            PortObj.Write(UnitModBusData, 0, RTURequestCount)
            PrevRequestPendingCntr = 0
            FlgReadCoilsRequested = False
            Exit Sub
        End If

        'explicite requests will prevent execution of auto refresh...
        'auto refresh polling will happen at very low priority...
        If m_AutoRefreshSpecified = True Then
            If m_AutoRefreshType = __REGTYPE.REGISTERS Then
                'output register...HBA LBA RCOUNT01 RCOUNT02
                With RecentRequest
                    .RequestType = __MBREQUESTTYPE.__READMULTIPLEREGISTERS
                    .DestinationRegStart = m_AutoRefreshRangeStart
                    .DestinationRegCount = m_AutoRefreshRangeEnd - m_AutoRefreshRangeStart + 1
                    .ExpectedResponseBytes = (.DestinationRegCount * 2) + 5 'or  5 for 5 vals   n number of bytes will be returned
                End With
                Convert_Int_To_bytes(RecentRequest.DestinationRegStart, LBA, HBA)
                RTUFramebytes(2) = LBA
                RTUFramebytes(3) = HBA
                Convert_Int_To_bytes(RecentRequest.DestinationRegCount, LBA, HBA)
                RTUFramebytes(4) = LBA  'r cout 
                RTUFramebytes(5) = HBA
                RTURequestCount = BuildRTURequestFrame(m_RTUAddress, __MBFUNCCODES.__ReadMultipleRegisters, RTUFramebytes, 6, UnitModBusData)
            Else
                With RecentRequest
                    .RequestType = __MBREQUESTTYPE.__READMULTIPLECOILS
                    .DestinationRegStart = m_AutoRefreshRangeStart
                    .DestinationRegCount = m_AutoRefreshRangeEnd - m_AutoRefreshRangeStart + 1
                    .ExpectedResponseBytes = .DestinationRegCount / 8
                    If .ExpectedResponseBytes * 8 < .DestinationRegCount Then .ExpectedResponseBytes += 1
                    .ExpectedResponseBytes += 5 'or  5 for 5 vals   n number of bytes will be returned
                End With
                Convert_Int_To_bytes(m_AutoRefreshRangeStart, LBA, HBA)
                RTUFramebytes(2) = LBA
                RTUFramebytes(3) = HBA
                Convert_Int_To_bytes(RecentRequest.DestinationRegCount, LBA, HBA)
                RTUFramebytes(4) = LBA  'r cout 
                RTUFramebytes(5) = HBA
                RTURequestCount = BuildRTURequestFrame(m_RTUAddress, __MBFUNCCODES.__ReadMultipleCoils, RTUFramebytes, 6, UnitModBusData)
            End If
            FlgResponseProcessed = False
            PortObj.Write(UnitModBusData, 0, RTURequestCount)
            PrevRequestPendingCntr = 0
        End If

onExitProc:

    End Sub

    Private Sub ProcessResponse()
        Dim RTUFrameBytes() As Byte = (New Byte(2000) {})
        Static IdlePassCount As Int16 = 0
        Dim incomingData As Int16

        Do While IsRunning 'read valid read request.. remove invalid reads...
            Try
                ' Reads only when the whole expected reply is buffered. Zeroing
                ' ExpectedResponseBytes afterwards stops the same request from being read twice.
                ' Bytes arriving with no request outstanding stay in the buffer until the tick
                ' drops them before its next request.
                If PortObj.BytesToRead >= RecentRequest.ExpectedResponseBytes And RecentRequest.ExpectedResponseBytes > 0 Then
                    ' Read can return fewer bytes than asked for. The actual count goes to
                    ' CheckResponse and bounds the coil decode.
                    incomingData = PortObj.Read(RTUFrameBytes, 0, RecentRequest.ExpectedResponseBytes)
                    RecentRequest.ExpectedResponseBytes = 0
                Else
                    IdlePassCount = IdlePassCount + 1
                    If IdlePassCount > 10000 Then IdlePassCount = 0
                    Thread.Sleep(10)
                    GoTo onExitLoop
                End If
            Catch ex As Exception
                ' Port errors do not end the loop; it pauses and tries again while IsRunning
                ' holds.
                Thread.Sleep(40)
                GoTo onExitLoop
            End Try
PostPortRead:
            ' Nothing is outstanding once the reply is read. The type is cleared before the reply
            ' is handled, since a tick may send the next request, with its own type, as soon as
            ' FlgResponseProcessed is set below.
            Dim ReplyType As __MBREQUESTTYPE = Me.RecentRequest.RequestType
            Me.RecentRequest.RequestType = __MBREQUESTTYPE.__NOREQUEST
            Select Case ReplyType

                Case __MBREQUESTTYPE.__READMULTIPLEREGISTERS
                    If CheckResponse(RTUFrameBytes, incomingData) = True Then
                        For j As Int32 = 0 To Me.RecentRequest.DestinationRegCount - 1
                            ' Register data starts at byte 3, after address, function code and
                            ' byte count, two bytes per register.
                            ReadRegisterContent((Me.RecentRequest.DestinationRegStart - Me.m_ReadRegOffsetStart) + j) = Me.Convert_Bytes_To_Int(RTUFrameBytes((j * 2) + 3), RTUFrameBytes((j * 2) + 4))
                        Next
                    End If
                    ' Set even when the check fails, so a bad reply frees the line at once instead
                    ' of waiting for the tick timeout.
                    Me.FlgResponseProcessed = True

                Case __MBREQUESTTYPE.__READMULTIPLECOILS
                    If CheckResponse(RTUFrameBytes, incomingData) = True Then

                        Dim tByte As Byte
                        Dim j As Int32 = RecentRequest.DestinationRegStart - Me.m_ReadRegOffsetStart
                        Dim jEnd As Int32 = j + Me.RecentRequest.DestinationRegCount

                        Dim byteCount As Int32 = RTUFrameBytes(2)
                        ' Clamps the device's declared byte count to what was actually received,
                        ' less the 5 overhead bytes.
                        If byteCount > incomingData - 5 Then byteCount = incomingData - 5

                        For byteIdx As Int32 = 0 To byteCount - 1
                            If j < 0 Or j >= ReadRegisterContent.GetUpperBound(0) Or j >= jEnd Then Exit For
                            tByte = RTUFrameBytes(3 + byteIdx)
                            For k As Int16 = 0 To 7
                                If tByte And BitMask(k) Then
                                    ' Each coil takes a whole table entry: &HFFFF when set, 0 when
                                    ' clear.
                                    ReadRegisterContent(j) = &HFFFF
                                Else
                                    ReadRegisterContent(j) = &H0
                                End If
                                j += 1
                                If j >= ReadRegisterContent.GetUpperBound(0) Or j >= jEnd Then Exit For
                            Next
                        Next
                    End If
                    Me.FlgResponseProcessed = True

                Case __MBREQUESTTYPE.__WRITEMULTIPLECOILS

                    ' The check result is not used; the reply only frees the line for the next
                    ' request.
                    CheckResponse(RTUFrameBytes, incomingData)
                    Me.FlgResponseProcessed = True

                Case __MBREQUESTTYPE.__WRITEMULTIPLEREGISTERS

                    Me.FlgResponseProcessed = True

            End Select


            ' Resets the tick's timeout counter.
            If Me.FlgResponseProcessed = True Then
                PrevRequestPendingCntr = 0
            End If

onExitLoop:
        Loop

    End Sub

End Class
End Namespace
