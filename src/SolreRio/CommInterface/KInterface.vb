Imports System.Threading
Imports System.IO.Ports
Imports Device.Native

Namespace SolreRio.CommInterface
    Public Class KInterface

#Region "CLASS VARS AND PROPERTIES"
        'Responses
        'Encoders: "ENC<value>"
        'DigitalIO: "DIN<value>"
        'FootSwitch: "FSW<value>"
        'DeviceID: "DUT<value>"
        'Probe Data: "PRB<value>"
        'APG: "APG<value>"
        'Temps: "TMP<value>"
        'ADC: "ADC<value>"

        Const InterfaceName As String = "KINTERFACE"

        'Return codes; the errors are negative, since they also stand in for a reading
        Public Const XERR_NOERR As Integer = 0
        Public Const XERROR_GEN_EXCEPTION As Integer = -1
        Public Const XERR_CONN_ALREADY_ESTABLISHED As Integer = -2
        Public Const XERROR_BAD_INPUT_ARGS As Integer = -3
        Public Const XERROR_DIG_IO_OUTOFRANGE As Integer = -4

        'Packet tokens
        Const SerialEndOfPacketToken As Char = ChrW(13)
        Const NumberDataTagEnd As Char = ">"c
        Const XCOM_Max As Integer = __CMDCODE.LAST

        'Encoder stuff
        Const EncoderTagStart As String = "ENC<"
        Const MaxEncodersSupported As Integer = 16
        Dim EncoderValues() As Long
        Dim EncoderMutex As Mutex

        'Interface variables
        'Digital I/O Stuff
        Const DINTagStart As String = "DIN<"
        Const DINByteArraySize As Integer = 64
        Dim MinDINUpdated As Short
        Dim DINUpdateSizes() As Short
        Dim DINByteCounter As Byte
        Dim DINValues() As Integer
        Dim DINOldValues() As Boolean  'the old entry, as booleaned
        Public DINRisingEdge() As Boolean
        Public DINFallingEdge() As Boolean

        'Footswitch stuff
        Const FSTagStart As String = "FSW<"
        Const FSByteArraySize As Integer = 6
        Dim MinFSUpdated As Short
        Dim FSUpdateSizes() As Short
        Dim FSByteCounter As Byte
        Dim FSValues() As Integer

        'Device under test ID stuff / digital outputs
        Const SNTagStart As String = "DUT<"
        Const SNByteArraySize As Integer = 64
        Dim DOUTValues() As Integer
        Dim iWaitTimeBuffer As Short
        Dim UpdateDINS As Boolean

        'Probe Data Stuff
        Const ProbeTagStart As String = "PRB<"
        Const MaxProbesSupported As Integer = 32
        Dim ProbeValues() As Single  'Current ProbeValues as they come in
        Dim ActiveProbeCount As Short    'number of active probes
        Dim ProbeUpdateSizes() As Short
        Dim ProbeByteCounter As Byte
        Dim ProbesMutex As Mutex

        'APG Data stuff
        Const APGTagStart As String = "APG<"
        Const MaxAPGSupported As Integer = 32
        Dim APGValues() As Single  'Current APGValues as they come in
        Dim ActiveAirGaugeCount As Short
        Dim APGUpdateSizes() As Short
        Dim APGByteCounter As Byte
        Dim AirGaugeMutex As Mutex

        'TEMP BOARD
        Const TMPTagStart As String = "TMP<"
        Const MaxTMPSupported As Integer = 32
        Dim TempValues() As Single  'Current TempsADCValues as they come in
        Dim TMPMutex As Mutex

        'ADC Data stuff
        Const ADCTagStart As String = "ADC<"
        Const ADCSupported As Integer = 64
        Dim ADCValues() As Single  'Current ADCs as they come in
        Dim ActiveADCCount As Short
        Dim ADCUpdateSizes() As Short
        Dim ADCByteCounter As Byte
        Dim ADCMutex As Mutex

        Dim ResponseFrame As String

        'Main Capture Array
        'This is an array that is configured exactly like the peripheral for ease-of-transfer
        Const MAINARRAY_RECORDS As Integer = 25000
        Dim MainCaptureBuffer(,) As Single
        Dim MainCaptureBufferINT(,) As Integer
        Dim LastCaptureSampleIndex As Short
        Dim MinLastCaptureSampleIndex As Short
        Dim CaptureON As Boolean
        Dim LoadingBuffer As Boolean
        Dim DataPurgerCount As Short

        'Data Streams
        Dim SendCommandString As String
        Dim SerialPortInterfaceFlag As Boolean

        'Interface Status
        Dim ComPortOK As Boolean
        Dim PacketCount As Short
        Dim mySerialPort As SerialPort

        Dim SerialTalker As Thread
        Dim DataStream As String
        Dim Response As String

        Dim PortsMutex As Mutex 'THIS NEEDS TO BE LOCKED WHEN WE ARE ACCESSING THE SERIAL PORT
        Dim ListenToComPort As Boolean
        Dim PacketHandleCounter As Short
        Dim Handshakeflag As Boolean

        Private WithEvents BaseTimer As Timers.Timer
#End Region

#Region "CONSTRUCTOR"

        Public Sub New()
            'INITIALIZE ARRAYS
            ReDim EncoderValues(MaxEncodersSupported - 1)  'what is the size of the encoder array which goes up to the number of encoder boards

            ReDim DINUpdateSizes(DINByteArraySize - 1)
            ReDim DINValues(DINByteArraySize - 1)
            ReDim DINOldValues(DINByteArraySize - 1)
            ReDim DINRisingEdge(DINByteArraySize - 1)
            ReDim DINFallingEdge(DINByteArraySize - 1)
            ReDim FSUpdateSizes(FSByteArraySize - 1)
            ReDim FSValues(FSByteArraySize - 1)

            'Supported values for the digital outputs
            ReDim DOUTValues(SNByteArraySize - 1)

            'Supported values for the probes
            ReDim ProbeValues(MaxProbesSupported - 1)
            ReDim ProbeUpdateSizes(MaxProbesSupported - 1)

            'Supported values for the APGs
            ReDim APGValues(MaxAPGSupported - 1)
            ReDim APGUpdateSizes(MaxAPGSupported - 1)

            'Supported values for the temps
            ReDim TempValues(MaxTMPSupported - 1)

            'Supported values for the ADs
            ReDim ADCValues(ADCSupported - 1)
            ReDim ADCUpdateSizes(ADCSupported - 1)

            'FLAGS
            CaptureON = False
            SerialPortInterfaceFlag = False
            ComPortOK = False
            DataStream = ""
            ListenToComPort = False
            PacketHandleCounter = &H0
            Handshakeflag = False

            'LOCKS
            BaseTimer = New Timers.Timer
            PortsMutex = New Mutex
            ProbesMutex = New Mutex   'TO MAKE SURE THAT THINGS DON'T GET MUCKED UP
            EncoderMutex = New Mutex
            AirGaugeMutex = New Mutex
            TMPMutex = New Mutex
            ADCMutex = New Mutex

            'COUNTERS
            ProbeByteCounter = 0
            DINByteCounter = 0

            'EXECUTE THESE METHODS
            TurnOffAllOutputs()

            'Instantiate the main capture array
            ReDim MainCaptureBuffer(23, MAINARRAY_RECORDS - 1)

            'THE INTEGER CAPTURE ARRAY
            ReDim MainCaptureBufferINT(23, MAINARRAY_RECORDS - 1)

        End Sub
#End Region

#Region "CLASS METHODS AND PROPERTIES"
        Public Overrides Function ToString() As String
            Return (InterfaceName)
        End Function
#Region "SERIAL IO STUFF"
        'THIS SHOULD TAKE IN A STRING OF THE PORT NAME, AND THE BAUD RATE
        Public Function OpenPort(ByRef PortName As String, ByVal BaudRate As Long) As Integer
            'CHECK TO SEE IF WE ARE ALREADY CONNECTED
            If ComPortOK = True Then
                'DONT OPEN PORT, SAY AS MUCH AND RETURN
                Return (XERR_CONN_ALREADY_ESTABLISHED)
            End If

            '1. DIM A SERIAL PORT AND CONFIGURE IT
            mySerialPort = New SerialPort

            Try
                With mySerialPort
                    'SET THE BASICS
                    .PortName = PortName
                    .BaudRate = BaudRate
                    .Parity = Parity.None
                    .StopBits = StopBits.One
                    .DataBits = 8
                    .ReadBufferSize = 100000
                    .WriteBufferSize = 3000

                    .Open()

                    'START THE LISTENING THREAD
                    ListenToComPort = True
                    SerialTalker = New Thread(AddressOf Talk)
                    SerialTalker.IsBackground = True
                    SerialTalker.Start()

                    'THERE WAS NO ERROR SO WE ARE CONNECTED
                    ComPortOK = True
                    UpdateDINS = True
                End With

            Catch myEX As Exception
                Return (XERROR_GEN_EXCEPTION)
            End Try

            'NOW WE CONFIGURE OUR BASE CLOCK
            With BaseTimer
                .Interval = 50
                .Enabled = True
            End With

            Return (XERR_NOERR)
        End Function

        Public Sub ClosePort()
            'Set the serial talking flag false, AND WAIT FOR THE LISTENING THREAD TO STOP SO THAT IT
            'READS NEITHER THE CLOSING PORT NOR ONE OPENED RIGHT AFTER
            ListenToComPort = False
            SerialTalker?.Join()

            'TERMINATE THE BASE TIMER
            BaseTimer.Stop()

            Try
                'Alters flag to show that the port is closed
                ComPortOK = False

                'DISPOSE BUFFERS OF THE SERIAL PORT; A LOST DEVICE CAN FAIL THIS, THE PORT IS CLOSED ANYWAY
                Try
                    mySerialPort.DiscardInBuffer()
                    mySerialPort.DiscardOutBuffer()
                Catch myException As Exception
                End Try

                'Actual CloseUp of the port and disposal
                If mySerialPort.IsOpen = True Then
                    mySerialPort.Close()
                End If
                mySerialPort.Dispose()
            Catch myException As Exception
            End Try
        End Sub

#End Region

#Region "DATA CAPTURE"
        'This is to be read-only, as all modifications are done internally
        Public Property LoadingBufferData() As Boolean
            Get
                Return (LoadingBuffer)
            End Get
            Private Set(ByVal value As Boolean)
                LoadingBuffer = value
            End Set
        End Property
        Public Sub StartCapture()
            'RESET THE CAPTURE INDICES
            LastCaptureSampleIndex = 0
            MinLastCaptureSampleIndex = 0
            CaptureON = True

            'QUEUE THE START COMMAND
            SendCommandString = StringTable.ReadString(471)
            SerialPortInterfaceFlag = True
        End Sub

        Public Sub StopCapture()
            CaptureON = False

            'QUEUE THE STOP COMMAND
            SendCommandString = StringTable.ReadString(486)
            SerialPortInterfaceFlag = True
        End Sub
        Public Function GetCapturedSamples(ByRef DestArray(,) As Single) As Short
            'THE DESTINATION ARRAY PASSED WHEN CALLED IS RETURNED BY COPY
            ReDim DestArray(23, LastCaptureSampleIndex + 1)

            'GET EXCLUSIVE LOCK ON THE ENTIRE ARRAY
            ProbesMutex.WaitOne()
            'COPY THE CAPTURED SAMPLES OF EACH CHANNEL ROW INTO THE SAME ROW OF THE DESTINATION
            For Channel As Integer = 0 To MainCaptureBuffer.GetUpperBound(0)
                Array.Copy(MainCaptureBuffer, Channel * MAINARRAY_RECORDS, DestArray, Channel * DestArray.GetLength(1), LastCaptureSampleIndex)
            Next
            ProbesMutex.ReleaseMutex()

            'FINALLY WE NEED TO RETURN THE LAST CAPTURED SAMPLE INDEX
            Return (LastCaptureSampleIndex)
        End Function

        'FUNCTION WITH INTEGER VALUES OVERLOADED TO ALLOW SUPPORT FOR GAUGE READINGS
        Public Function GetCapturedSamples(ByRef DestArray(,) As Integer) As Short
            'THE DESTINATION ARRAY PASSED WHEN CALLED IS RETURNED BY COPY
            ReDim DestArray(23, MAINARRAY_RECORDS - 1)

            'GET EXCLUSIVE LOCK ON THE ENTIRE ARRAY
            AirGaugeMutex.WaitOne()
            Array.Copy(MainCaptureBufferINT, DestArray, MainCaptureBufferINT.Length)
            AirGaugeMutex.ReleaseMutex()

            'FINALLY WE NEED TO RETURN THE LAST CAPTURED SAMPLE INDEX
            Return (MinLastCaptureSampleIndex)
        End Function

#End Region

#Region "CURRENT STATUS DATA ACCESS"

        'GET CURRENT PROBE READING
        Public Function GetCurrentProbeReading(ByVal ProbeChannelNumber As Short) As Single
            'CHECK THAT THE PROBE CHANNEL IS WITHIN RANGE
            If (ProbeChannelNumber < 1) Or (ProbeChannelNumber > MaxProbesSupported) Then
                Return (XERROR_BAD_INPUT_ARGS)
            End If
            'NOW WE NEED TO GET EXCLUSIVE ACCESS AND RELEASE
            ProbesMutex.WaitOne()

            Dim PeripheralProbeValue As Single
            'FINALLY RETURN THE PROBE VALUE
            PeripheralProbeValue = ProbeValues(ProbeChannelNumber - 1)

            'RELEASE
            ProbesMutex.ReleaseMutex()
            Return (PeripheralProbeValue)
        End Function

        'GET NUMBER OF ACTIVE PROBES
        Public Function GetActiveProbeCount() As Short
            'GET AN EXCLUSIVE LOCK AND ACCESS THE VALUE
            ProbesMutex.WaitOne()

            Dim PeripheralActiveProbeCount As Short
            PeripheralActiveProbeCount = ActiveProbeCount

            'RELEASE
            ProbesMutex.ReleaseMutex()
            Return (PeripheralActiveProbeCount)
        End Function

        'GET NUMBER OF ACTIVE AIR GAUGES
        Public Function GetActiveAirGaugeCount() As Short
            'GET AN EXCLUSIVE LOCK AND ACCESS THE VALUE
            AirGaugeMutex.WaitOne()

            Dim PeripheralActiveAirGaugeCount As Short
            PeripheralActiveAirGaugeCount = ActiveAirGaugeCount

            'RELEASE
            AirGaugeMutex.ReleaseMutex()
            Return (PeripheralActiveAirGaugeCount)
        End Function

        'GET NUMBER OF ACTIVE ADCS
        Public Function GetActiveADCCount() As Short
            'GET AN EXCLUSIVE LOCK AND ACCESS THE VALUE
            ADCMutex.WaitOne()

            Dim tempADCSChannels As Short
            tempADCSChannels = ActiveADCCount

            'RELEASE
            ADCMutex.ReleaseMutex()
            Return (tempADCSChannels)
        End Function


        'A METHOD TO GRAB THE CURRENT ENCODER VALUES
        Public Function GetCurrentEncoderReading(ByVal EncChannelNumber As Short) As Long
            '1. CHECK THAT WE ARE PUTTING IN A VALUE THAT EXISTS IN THE PACKET
            If (EncChannelNumber < 1 Or EncChannelNumber > MaxEncodersSupported) Then
                Return (XERROR_BAD_INPUT_ARGS)
            End If

            'GET THE VALUE OF THE ENCODER FROM THE ENCODER ARRAY
            EncoderMutex.WaitOne()

            Dim PeripheralEncoderValue As Long
            PeripheralEncoderValue = EncoderValues(EncChannelNumber - 1)

            'RELEASE AND RETURN
            EncoderMutex.ReleaseMutex()
            Return (PeripheralEncoderValue)

        End Function

#End Region

#Region "DIGITAL INPUT/OUTPUTSTUFF"

        'DEFAULT OFF ALL OF THEM
        Public Sub TurnOffAllOutputs()
            'SET THE VALUE OF ALL DIGITAL OUTPUTS
            For iLoopCounter As Integer = 0 To SNByteArraySize - 1 Step 1
                DOUTValues(iLoopCounter) = 0
            Next

            'FINALLY UPDATE THE DIO FOR EXECUTION
            UpdateDINS = True
        End Sub


        'THIS METHOD TAKES THE DESIRED DIGITAL OUTPUT CHANNEL AND ITS STATE,
        'AND AFTER CHECKING THE INPUTS IT FLAGS THE OUTPUTS TO BE SENT
        Public Function OperateDout(ByVal ChannelNumber As Integer, ByVal DesiredState As Boolean) As Integer
            '1. CHECK TO ENSURE THE CHANNEL NUMBER IS WITHIN A VALID USABLE RANGE
            If ((ChannelNumber < 1) Or (ChannelNumber > SNByteArraySize)) Then
                'RETURN THE CHANNEL OUT OF RANGE ERROR
                Return (XERROR_DIG_IO_OUTOFRANGE)
            End If

            If DesiredState = True Then
                DOUTValues(ChannelNumber - 1) = 1
            Else
                DOUTValues(ChannelNumber - 1) = 0
            End If

            UpdateDINS = True
            Return (XERR_NOERR)
        End Function

        Public Function GetDigitalInput(ByVal ChannelNumber As Integer) As Boolean
            'THIS FUNCTION IS SUPPOSED TO ONLY ACCEPT VALUES BETWEEN 1 AND THE NUMBER OF INPUTS
            If (ChannelNumber < 1) Or (ChannelNumber > DINByteArraySize) Then
                Return (False)
            End If
            GetDigitalInput = IIf(DINValues(ChannelNumber - 1) > 0, True, False)

            Exit Function
        End Function

        'THERE ARE ONLY 6 FOOT SWITCHES
        Public Function GetFootswitchInput(ByVal ChannelNumber As Integer) As Boolean
            If (ChannelNumber < 1) Or (ChannelNumber > FSByteArraySize) Then
                Return (False)
            End If
            GetFootswitchInput = FSValues(ChannelNumber - 1) <> 0

            Exit Function
        End Function
#End Region

#Region "ANALOG INPUTS/GAUGES/TEMPS"
        'HOW TO GET THE APG, ADC, AND TEMP VALUES

        'APG OBJECT
        Function GetAPGValue(ByVal ChannelNumber As Short) As Single
            'MAKE SURE THAT YOU ARE NOT TRYING TO GET A VALUE THAT DOESN'T EXIST
            If ChannelNumber < 1 Or ChannelNumber > MaxAPGSupported Then
                Return (XERROR_BAD_INPUT_ARGS)
            End If

            'LOCK
            AirGaugeMutex.WaitOne()
            Dim PeripheralAPGValue As Single
            PeripheralAPGValue = APGValues(ChannelNumber - 1)

            'RELEASE
            AirGaugeMutex.ReleaseMutex()
            Return (PeripheralAPGValue)
        End Function

        Function GetADCValue(ByVal ChannelNumber As Short) As Single
            'MAKE SURE THAT YOU ARE NOT TRYING TO GET A VALUE THAT DOESN'T EXIST
            If ChannelNumber < 1 Or ChannelNumber > ADCSupported Then
                Return (XERROR_BAD_INPUT_ARGS)
            End If

            'LOCK
            ADCMutex.WaitOne()
            Dim PeripheralADCValue As Single
            PeripheralADCValue = ADCValues(ChannelNumber - 1)

            'RELEASE
            ADCMutex.ReleaseMutex()
            Return (PeripheralADCValue)
        End Function

        'TEMPERATURE SENSOR HERE
        Function GetTemperatureValue(ByVal ChannelNumber As Short) As Single
            'MAKE SURE THAT YOU ARE NOT TRYING TO GET A VALUE THAT DOESN'T EXIST
            If ChannelNumber < 0 Or ChannelNumber >= MaxTMPSupported Then
                Return (XERROR_BAD_INPUT_ARGS)
            End If

            'LOCK
            TMPMutex.WaitOne()
            Dim PeripheralTempValue As Single
            PeripheralTempValue = TempValues(ChannelNumber)
            'RELEASE
            TMPMutex.ReleaseMutex()
            Return (PeripheralTempValue)
        End Function


#End Region

#Region "INCOMING PACKET PARSERS"

        'THE PURPOSE OF THIS METHOD IS TO PARSE THE RESPONSE STRING
        Public Sub GetResponseFrame(ByVal SrcFrame As String)
            Dim CommandField As String = ""
            Dim ResponseValue As Integer
            Dim CommandCode As __CMDCODE

            'CASE RESPONSE
            Int32.TryParse(ExtractNextField(SrcFrame, CommandField), ResponseValue)
            If [Enum].TryParse(CommandField, CommandCode) Then
                Select Case CommandCode
                    Case __CMDCODE.DATAREQ
                        LoadingBuffer = True
                        DataPurgerCount = 0
                    Case Else

                End Select
            End If
        End Sub

        Public Sub SetFilterDepth(ByVal DesiredFilterSize As Short)
            'To be called if we get a succesful connection
            If ComPortOK Then
                If Not (DesiredFilterSize < 1 Or DesiredFilterSize > 16) Then
                    mySerialPort.Write(StringTable.ReadString(501) & DesiredFilterSize.ToString(StringTable.ReadString(215)) & SerialEndOfPacketToken)
                End If
            End If
        End Sub

        Public Sub SetBaudRate(ByVal DesiredBaudRate As UInt32)
            'Only configure if the Serial Port is connected
            If ComPortOK Then
                'CONFIRM COMMAND VALUE
                If DesiredBaudRate = 2400 Or DesiredBaudRate = 9600 Or DesiredBaudRate = 19200 Or DesiredBaudRate = 57600 Or DesiredBaudRate = 115200 Then
                    'GET AN EXCLUSIVE LOCK ON THE SERIAL PORT BY TRYING TO LOCK THE MUTEX
                    PortsMutex.WaitOne()
                    mySerialPort.Write(StringTable.ReadString(516) & DesiredBaudRate.ToString & SerialEndOfPacketToken)
                    'RELEASE
                    PortsMutex.ReleaseMutex()
                End If
            End If
        End Sub

        Public Function SendCommand(ByVal Command As __CMDCODE, Optional ByVal Parameters As String = "") As Integer
            'CHECK THE COMMAND RANGE
            If (CInt(Command) >= XCOM_Max) Then
                'RETURN THE MAJOR ERROR
                Return (XERROR_BAD_INPUT_ARGS)
            End If

            Dim FinalInteger As Integer = CInt(Command)
            Me.SendCommandString = String.Concat(New String() {StringTable.ReadString(531), FinalInteger.ToString(StringTable.ReadString(215)), StringTable.ReadString(220), Parameters, NumberDataTagEnd})

            'THERE IS DEFINITELY A SEND COMMAND STRING
            SerialPortInterfaceFlag = True

            Return (XERR_NOERR)
        End Function

#End Region


#Region "COMM FUNCTIONS"

        'UPON EACH TICK WE SEND OUT ANY PENDING COMMAND OR THE DIGITAL OUTPUTS
        Private Sub BaseTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles BaseTimer.Elapsed
            If ComPortOK = True Then
                'Update Internal Counter
                iWaitTimeBuffer += 1

                If Me.SerialPortInterfaceFlag = True Then
                    'SEND THE PENDING COMMAND
                    mySerialPort.Write(SendCommandString & SerialEndOfPacketToken)
                    Me.SerialPortInterfaceFlag = False
                ElseIf UpdateDINS Or iWaitTimeBuffer > 200 Then
                    'SEND THE DIGITAL OUTPUT STATES
                    Dim OutputString As String = ""
                    For iLoopCounter As Integer = 0 To SNByteArraySize - 1 Step 1
                        OutputString &= DOUTValues(iLoopCounter).ToString
                    Next
                    mySerialPort.Write(StringTable.ReadString(543) & OutputString & StringTable.ReadString(223))
                    UpdateDINS = False
                    iWaitTimeBuffer = 0
                End If
                PacketCount = 0

            Else
                'ATTEMPT TO GET A SERIAL PORT TO OPEN UP
                PacketCount += 1   'Increments each timer interval which is fairly slow
                If PacketCount > 50 Then
                    Try
                        mySerialPort.Open()

                        'Set our Comm port flag here
                        ComPortOK = True
                        UpdateDINS = True

                    Catch myException As Exception
                    End Try

                    PacketCount = 0  'RESET
                End If
            End If

            'IF THE BUFFER IS LOADING FOR TOO LONG WE STOP WAITING FOR IT
            If LoadingBuffer = True Then
                DataPurgerCount += 1

                If DataPurgerCount > 50 Then
                    LoadingBuffer = False
                End If
            End If

        End Sub

        Private Sub Talk()
            Dim parsedvalue As String
            Dim parsedresponse As String
            Dim ByteCounter As Short
            'As long as the Boolean is Good we continue in this thread
            While ListenToComPort = True

                Try
                    'WE CONTINUE TO ADD THE BUFFER CONTENTS UNTIL WE GET THE END OF PACKET TOKEN
                    DataStream &= mySerialPort.ReadExisting
                Catch myException As Exception
                    DataStream = ""
                    ComPortOK = False

                    Thread.Sleep(0)
                    Continue While
                End Try

                'CHECK IF A PACKET IS COMPLETE
                If DataStream <> Nothing Then  'WE NEED TO CHECK FIRST THAT DATASTREAM ISNT NOTHING
                    ByteCounter = DataStream.IndexOf(SerialEndOfPacketToken)
                Else
                    ByteCounter = 0
                End If
                'MAKE A JUDGMENT ON THE BYTECOUNTER WE JUST DETERMINED
                If ByteCounter > 0 Then
                    'PACKET COMPLETION CONFIRMED

                    'Here we Reset our packet handle
                    PacketHandleCounter = 0

                    parsedvalue = DataStream.Substring(0, ByteCounter).Trim 'STARTS AT INDEX ZERO (BUT DOESN'T TAKE THE TERMINATOR)
                    DataStream = DataStream.Substring(ByteCounter + 1, DataStream.Length - ByteCounter - 1).Trim 'THIS KEEPS THE REMAINING DATA AFTER THE TERMINATOR

                    '1. GET THE DIGITAL INPUT DATA
                    parsedresponse = ExtractFromPacket(parsedvalue, DINTagStart)
                    GetDigitalIOData(parsedresponse)

                    '2. GET THE Footswitch Data
                    parsedresponse = ExtractFromPacket(parsedvalue, FSTagStart)
                    GetFSData(parsedresponse)

                    '3. GET THE PROBE DATA
                    parsedresponse = ExtractFromPacket(parsedvalue, ProbeTagStart)
                    GetProbeData(parsedresponse)

                    '4. GET THE CAPTURE BUFFER
                    parsedresponse = ExtractFromPacket(parsedvalue, StringTable.ReadString(585))
                    GetCapturedDataFrame(parsedresponse)

                    '5. GET THE DATA VALUES OF THE ENCODER BOARDS AND PUT THEM IN ENCODER ARRAY
                    parsedresponse = ExtractFromPacket(parsedvalue, EncoderTagStart)
                    GetEncoderCount(parsedresponse)

                    '6. GET THE APG VALUES
                    parsedresponse = ExtractFromPacket(parsedvalue, APGTagStart)
                    GetAirGaugeData(parsedresponse)

                    '7. GET THE TEMP VALUES
                    parsedresponse = ExtractFromPacket(parsedvalue, TMPTagStart)
                    GetTempData(parsedresponse)

                    '8. GET THE ADC VALUES
                    parsedresponse = ExtractFromPacket(parsedvalue, ADCTagStart)
                    GetADCData(parsedresponse)

                    '9. GET THE RESPONSE
                    ResponseFrame = ExtractFromPacket(parsedvalue, "RSP<")
                    GetResponseFrame(ResponseFrame)
                Else
                    'THE PACKET IS NOT COMPLETE YET
                    PacketHandleCounter = PacketHandleCounter + 1

                    If PacketHandleCounter > 10 Then
                        'We reset our packetHandle Distance and the active counts
                        PacketHandleCounter = 0
                        ActiveProbeCount = 0
                        ActiveAirGaugeCount = 0
                        MinDINUpdated = 0
                        ActiveADCCount = 0
                    End If
                    Thread.Sleep(0)
                End If
            End While
        End Sub

#End Region
#End Region

#Region "PRIVATE PARSERS"
        'BASIC FUNCTION TO EXTRACT DATA OUT OF PACKETS
        Private Function ExtractFromPacket(ByRef SrcFrame As String, ByVal TagStart As String) As String
            'TAKE A SOURCE FRAME AND A TAG AND RETURN THE VALUE AFTER THE TAG
            Dim TagPosition As Integer = SrcFrame.IndexOf(TagStart)
            'This tag doesnt exist
            If TagPosition < 0 Then
                Return (String.Empty)
            End If
            'NOW JUST MOVE PAST THE TAG
            TagPosition = TagPosition + TagStart.Length
            'Get the rest of the frame and find the end tag
            Dim InStream As String = SrcFrame.Substring(TagPosition, SrcFrame.Length - TagPosition)
            Dim TagEndPosition As Integer = InStream.IndexOf(NumberDataTagEnd)
            If TagEndPosition > 0 Then
                Return (InStream.Substring(0, TagEndPosition))
            End If
            Return (String.Empty)
        End Function

        'SPLITS OFF THE NEXT FIELD OF A STRING AND RETURNS THE REST
        Private Function ExtractNextField(ByVal SrcString As String, ByRef FieldValue As String) As String
            If SrcString = Nothing Then
                FieldValue = Nothing
                Return (String.Empty)
            ElseIf SrcString.Trim = Nothing Then
                FieldValue = Nothing
                Return (String.Empty)
            End If

            Dim SeparatorPosition As Short = SrcString.IndexOf(StringTable.ReadString(220))
            If SeparatorPosition < 0 Then
                FieldValue = SrcString
                Return (String.Empty)
            End If
            FieldValue = SrcString.Substring(0, SeparatorPosition)
            Return (SrcString.Substring(SeparatorPosition + 1, SrcString.Length - SeparatorPosition - 1))
        End Function

        Private Sub GetEncoderCount(ByVal SrcString As String)
            If SrcString = Nothing Then
                Exit Sub
            End If

            Dim index As Integer = 0
            Dim EncoderParamValue As String = ""

            'Get a lock on the encoder array
            EncoderMutex.WaitOne()

            While SrcString <> Nothing
                SrcString = ExtractNextField(SrcString, EncoderParamValue)
                If IsNumeric(EncoderParamValue) Then
                    EncoderValues(index) = CLng(EncoderParamValue)
                End If
                index += 1

                If index >= MaxEncodersSupported Then
                    Exit While
                End If

            End While

            EncoderMutex.ReleaseMutex()
        End Sub

        Private Sub GetDigitalIOData(ByVal SrcString As String)
            'If We do not get passed an ACTUAL STRING VALUE WE DO NOTHING
            If SrcString = Nothing Then Exit Sub

            'WE PARSE EACH OF THE CHARACTERS AND UPDATE EACH DIO PIN
            For index As Integer = 0 To SrcString.Length - 1 Step 1
                'LOADS THE INTEGERS INTO THE DINVALUES STREAM
                Integer.TryParse(SrcString.Substring(index, 1), DINValues(index))
            Next

            'the update sizes array keeps track of the size of each packet
            DINUpdateSizes(DINByteCounter) = SrcString.Length
            DINByteCounter += 1
            If DINByteCounter >= DINByteArraySize Then
                DINByteCounter = 0
            End If
            'IF WE HAVE GOTTEN EQUAL SIZED PACKETS WE UPDATE THE MINIMUM ARRAY SIZE
            If DINUpdateSizes(0) = DINUpdateSizes(1) And DINUpdateSizes(1) = DINUpdateSizes(2) Then
                MinDINUpdated = DINUpdateSizes(0)
            End If

            'NOW UPDATE THE RISING AND FALLING EDGES
            For index As Integer = 0 To MinDINUpdated - 1
                If DINValues(index) > 0 And DINOldValues(index) = False Then
                    DINRisingEdge(index) = True
                End If
                If DINValues(index) = 0 And DINOldValues(index) Then
                    DINFallingEdge(index) = True
                End If
                DINOldValues(index) = IIf(DINValues(index) > 0, True, False)
            Next

        End Sub

        Private Sub GetFSData(ByVal SrcString As String)
            If SrcString = Nothing Then
                Exit Sub
            End If

            For index As Integer = 0 To SrcString.Length - 1 Step 1
                Integer.TryParse(SrcString.Substring(index, 1), FSValues(index))
            Next
            'Now update the footswitch update list
            FSUpdateSizes(FSByteCounter) = SrcString.Length
            FSByteCounter += 1

            If FSByteCounter >= FSByteArraySize Then
                FSByteCounter = 0
            End If

            If FSUpdateSizes(0) = FSUpdateSizes(1) And FSUpdateSizes(1) = FSUpdateSizes(2) Then
                MinFSUpdated = FSUpdateSizes(0)
            End If
        End Sub

        'PARSES A FRAME OF THE CAPTURE BUFFER
        Private Sub GetCapturedDataFrame(ByVal SrcString As String)
            If SrcString = Nothing Then Exit Sub

            'Update our flag to show that there is new data available
            LoadingBuffer = True
            DataPurgerCount = 0

            'PARSE THROUGH EACH ARRAY BLOCK AND ATTEMPT TO UPDATE THE CAPTURED SAMPLES
            Dim index As Integer = 0
            Dim captureBufferParamValue As String = ""
            Dim SecondFrame As String = ""

            SecondFrame = ExtractNextField(SrcString, SrcString)

            If SrcString.Length Mod 2 <> 0 Then
                Exit Sub
            End If

            'THE CAPTURE ARRAY IS LOCKED WHILE ITS SAMPLES ARE STORED
            ProbesMutex.WaitOne()

            While SrcString <> Nothing
                'Get the next value
                captureBufferParamValue = SrcString.Substring(0, 2)

                'Strip the value from the string
                SrcString = SrcString.Substring(2, SrcString.Length - 2)

                Try
                    MainCaptureBuffer(index, LastCaptureSampleIndex) = Convert.ToInt32(captureBufferParamValue, 16)

                    If MainCaptureBuffer(index, LastCaptureSampleIndex) > 79 Then
                        MainCaptureBuffer(index, LastCaptureSampleIndex) -= 90
                    End If

                Catch myexcom As Exception

                End Try

                'Increment to the next sample array
                index += 1

                If index >= 23 Then
                    Exit While
                End If

            End While

            LastCaptureSampleIndex += 1
            If LastCaptureSampleIndex >= MAINARRAY_RECORDS Then
                CaptureON = False
            End If

            'THE SECOND FRAME IN THE SAME PACKET, TAKEN LIKE THE FIRST ONLY WHEN ITS LENGTH IS EVEN
            If SecondFrame IsNot Nothing AndAlso SecondFrame <> Nothing AndAlso SecondFrame.Length Mod 2 = 0 Then
                index = 0
                SrcString = SecondFrame
                While SrcString <> Nothing
                    captureBufferParamValue = SrcString.Substring(0, 2)
                    SrcString = SrcString.Substring(2, SrcString.Length - 2)

                    Try
                        MainCaptureBuffer(index, LastCaptureSampleIndex) = Convert.ToInt32(captureBufferParamValue, 16)

                        If MainCaptureBuffer(index, LastCaptureSampleIndex) > 79 Then
                            MainCaptureBuffer(index, LastCaptureSampleIndex) -= 90
                        End If

                    Catch myexcom As Exception

                    End Try

                    index += 1

                    If index >= 23 Then
                        Exit While
                    End If
                End While

                LastCaptureSampleIndex += 1
                If LastCaptureSampleIndex >= MAINARRAY_RECORDS Then
                    CaptureON = False
                End If
            End If
            ProbesMutex.ReleaseMutex()
        End Sub

        Private Sub GetProbeData(ByVal SrcString As String)
            'If We do not get passed an ACTUAL STRING VALUE WE DO NOTHING
            If SrcString = Nothing Then Exit Sub

            Dim index As Integer = 0
            Dim ProbeParamValue As String = ""

            'GET THE MUTEX ACCESS HERE
            ProbesMutex.WaitOne()

            While SrcString <> Nothing
                'Attempt to get the next probe value in the data stream
                SrcString = ExtractNextField(SrcString, ProbeParamValue)

                'WE SHOULD HAVE NOTHING BUT NUMERIC CHARACTERS IN OUR PROBE VALUE STRING
                If IsNumeric(ProbeParamValue) Then
                    Single.TryParse(ProbeParamValue, ProbeValues(index))
                End If

                'Increment to the next probe
                index += 1

                If index >= MaxProbesSupported Then
                    Exit While
                End If
            End While

            'UPDATE THE NUMBER OF PROPERLY UPDATED PROBES
            ProbeUpdateSizes(ProbeByteCounter) = index
            ProbeByteCounter += 1
            If ProbeByteCounter >= MaxProbesSupported Then
                ProbeByteCounter = 0
            End If
            If ProbeUpdateSizes(0) = ProbeUpdateSizes(1) And ProbeUpdateSizes(1) = ProbeUpdateSizes(2) Then
                ActiveProbeCount = ProbeUpdateSizes(0)
            End If

            'STORE THE PROBE VALUES IN THE CAPTURE ARRAY, WHICH HAS A ROW FOR EACH OF ITS FIRST PROBES ONLY,
            'BEFORE RELEASING, SO THAT A COPY OF THE ARRAY NEVER SEES A SAMPLE HALF STORED
            If CaptureON And LoadingBuffer = False Then
                Dim CaptureRows As Integer = MainCaptureBuffer.GetLength(0)
                For rowChannel As Short = 0 To Math.Min(index, CaptureRows) - 1
                    MainCaptureBuffer(rowChannel, LastCaptureSampleIndex) = ProbeValues(rowChannel)
                Next
                For rowChannel As Short = index To Math.Min(ActiveProbeCount, CaptureRows) - 1
                    MainCaptureBuffer(rowChannel, LastCaptureSampleIndex) = ProbeValues(rowChannel)
                Next

                LastCaptureSampleIndex += 1
                If LastCaptureSampleIndex >= MAINARRAY_RECORDS Then
                    CaptureON = False
                End If
            End If

            ProbesMutex.ReleaseMutex()
        End Sub

        Private Sub GetAirGaugeData(ByVal SrcString As String)
            '1. IF The data is empty THEN DO nothing
            If SrcString = Nothing Then Exit Sub

            Dim index As Integer = 0
            Dim AirGaugeParamValue As String = ""

            'THIS NEEDS EXCLUSIVE ACCESS
            AirGaugeMutex.WaitOne()

            While SrcString <> Nothing
                'Attempt to get the next air gauge value in the data stream
                SrcString = ExtractNextField(SrcString, AirGaugeParamValue)

                If IsNumeric(AirGaugeParamValue) Then
                    Single.TryParse(AirGaugeParamValue, APGValues(index))
                End If

                'Increment to the next Air Gauge
                index += 1

                If index >= MaxAPGSupported Then
                    Exit While
                End If

            End While

            'UPDATE THE NUMBER OF PROPERLY UPDATED AIR GAUGES
            APGUpdateSizes(APGByteCounter) = index
            APGByteCounter += 1
            If APGByteCounter >= MaxAPGSupported Then
                APGByteCounter = 0
            End If
            If APGUpdateSizes(0) = APGUpdateSizes(1) And APGUpdateSizes(1) = APGUpdateSizes(2) Then
                ActiveAirGaugeCount = APGUpdateSizes(0)
            End If

            'STORE THE GAUGE VALUES IN THE INTEGER CAPTURE ARRAY, WHICH HAS A ROW FOR EACH OF ITS FIRST GAUGES
            'ONLY, BEFORE RELEASING, SO THAT A COPY OF THE ARRAY NEVER SEES A SAMPLE HALF STORED
            If CaptureON Then
                Dim CaptureRows As Integer = MainCaptureBufferINT.GetLength(0)
                For rowChannel As Short = 0 To Math.Min(index, CaptureRows) - 1
                    MainCaptureBufferINT(rowChannel, MinLastCaptureSampleIndex) = CInt(APGValues(rowChannel))
                Next
                For rowChannel As Short = index To Math.Min(ActiveAirGaugeCount, CaptureRows) - 1
                    MainCaptureBufferINT(rowChannel, MinLastCaptureSampleIndex) = CInt(APGValues(rowChannel))
                Next

                MinLastCaptureSampleIndex += 1
                If MinLastCaptureSampleIndex >= MAINARRAY_RECORDS Then
                    CaptureON = False
                End If
            End If

            AirGaugeMutex.ReleaseMutex()

        End Sub

        'THIS FUNCTION UPDATES THE TEMPERATURE ARRAY
        Private Sub GetTempData(ByVal SrcString As String)
            If SrcString = Nothing Then Exit Sub

            Dim index As Integer = 0
            Dim TempParamValue As String = ""

            TMPMutex.WaitOne()

            While SrcString <> Nothing
                SrcString = ExtractNextField(SrcString, TempParamValue)

                If IsNumeric(TempParamValue) Then
                    TempValues(index) = CSng(TempParamValue)
                End If

                index += 1

                If index >= MaxTMPSupported Then
                    Exit While
                End If
            End While

            TMPMutex.ReleaseMutex()
        End Sub

        'THIS FUNCTION UPDATES THE ADC ARRAY
        Private Sub GetADCData(ByVal SrcString As String)
            If SrcString = Nothing Then Exit Sub

            Dim index As Integer = 0
            Dim ADCParamValue As String = ""

            ADCMutex.WaitOne()

            While SrcString <> Nothing
                'Attempt to get the next ADC value in the data stream
                SrcString = ExtractNextField(SrcString, ADCParamValue)

                'WE SHOULD HAVE NOTHING BUT NUMERIC CHARACTERS IN OUR ADC VALUE STRING
                If IsNumeric(ADCParamValue) Then
                    ADCValues(index) = CSng(ADCParamValue)
                End If

                'Increment to the next channel
                index += 1

                If index >= ADCSupported Then
                    Exit While
                End If

            End While

            'UPDATE THE NUMBER OF PROPERLY UPDATED ADCS
            ADCUpdateSizes(ADCByteCounter) = index
            ADCByteCounter += 1
            If ADCByteCounter >= ADCSupported Then
                ADCByteCounter = 0
            End If
            If ADCUpdateSizes(0) = ADCUpdateSizes(1) And ADCUpdateSizes(1) = ADCUpdateSizes(2) Then
                ActiveADCCount = ADCUpdateSizes(0)
            End If

            ADCMutex.ReleaseMutex()
        End Sub

#End Region

    End Class
End Namespace
