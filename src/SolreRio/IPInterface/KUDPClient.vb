Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Timers
Imports System.Text
Imports SolreRio.IOManagement
Imports System.Runtime.InteropServices
Imports Device.Native

Namespace SolreRio.IPInterface
''' <summary>
''' Class to facilitate communication with the UDP server
''' </summary>
''' <remarks></remarks>
Public Class KUDPClient
    Private Const UDPServerConst As String = "KUDPSERVER"

    Private LicenseOK As Boolean

    Private Const ENCConst As String = "ENC<"
    Private Const NumbENCChan As Integer = 16
    Private ENCData() As Long
    Private ENCMutex As Mutex

    Private Const DINConst As String = "DIN<"
    Private Const NumbDinChan As Integer = 16
    Private ActiveDinCount As Short
    Private DinUpdateSizes() As Short
    Private IndexDinUpdate As Byte
    Private StateDIN() As Integer

    Private Const DOUTConst As String = "DUT<"
    Private Const NumbDoutChan As Integer = 16
    Private StateDOUT() As Integer

    Private Const PRBConst As String = "PRB<"
    Private Const NumbPRBChan As Integer = 16
    Private ProbeData() As Single
    Private ActiveProbeCount As Short
    Private ProbeUpdateSizes() As Short
    Private IndexProbeUpdate As Byte
    Private PRBMutex As Mutex

    Private Const APGConst As String = "APG<"
    Private Const NumbAPGChan As Integer = 16
    Private AnalogPanelInput() As Single
    Private APGMutex As Mutex

    Private Const TMPConst As String = "TMP<"
    Private Const NumbTMPChan As Integer = 4
    Private Temperature() As Single
    Private TMPMutex As Mutex

    Private Const ADCConst As String = "ADC<"
    Private Const NumbADCChan As Integer = 16
    Private ModulationFrequency() As Single
    Private ADCMutex As Mutex

    Private Const NumberOfRecords As Integer = 4000
    Private ProbeRecord(,) As Single
    Private IndexRecord As Short
    Private RecordsAvailable As Boolean

    Private trdReceiveUDP As Thread

    Private ContinueToReceiveData As Boolean

    Private RemoteEndPointReady As Boolean

    Private RemoteIpEndPoint As IPEndPoint

    'The udpClient
    Private udpConnection As UdpClient

    Private ReceiveBuffer As String

    ' UDP setup
    Private PortNumberInt As Integer

    Private WithEvents BaseTimer As System.Timers.Timer

    Public Sub New(ByVal LicenseFile As String)

        'Let the new client declare some arrays
        ReDim ENCData(NumbENCChan)
        ReDim DinUpdateSizes(NumbDinChan)
        ReDim StateDIN(NumbDinChan)
        ReDim StateDOUT(NumbDoutChan)
        ReDim ProbeData(NumbPRBChan)
        ReDim ProbeUpdateSizes(NumbPRBChan)
        ReDim AnalogPanelInput(NumbAPGChan)
        ReDim Temperature(NumbTMPChan)
        ReDim ModulationFrequency(3999)

        RecordsAvailable = True
        If Not LicenseChecker.ValidateLicenseFile(LicenseFile, "SolreRio") Then
            LicenseOK = False
            Throw (New System.Exception("License is not valid"))
        End If
        LicenseOK = True
        ' Create mutes
        PRBMutex = New Mutex
        ENCMutex = New Mutex
        APGMutex = New Mutex
        TMPMutex = New Mutex
        ADCMutex = New Mutex

        udpConnection = New UdpClient()

        For i As Integer = 0 To NumbDoutChan - 1
            StateDOUT(i) = 0
        Next
        ReDim ProbeRecord(NumbPRBChan, NumberOfRecords - 1)
        BaseTimer = New System.Timers.Timer
        With BaseTimer
            .Interval = 500
            .Enabled = True
        End With

    End Sub

    Public Overrides Function ToString() As String
        ToString = "SolreRio"
    End Function

    Public Sub StartServer(ByVal PortNumber As Integer)
        PortNumberInt = PortNumber


        udpConnection.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)


        udpConnection.Client.Bind(New IPEndPoint(IPAddress.Any, PortNumberInt))


        ReceiveBuffer = String.Empty

        RemoteEndPointReady = False
        ContinueToReceiveData = True
        trdReceiveUDP = New Thread(AddressOf DataAvailable)
        trdReceiveUDP.IsBackground = True
        trdReceiveUDP.Start()

        ' Start monitor thread
        BaseTimer.Start()
    End Sub


    Public Sub StopServer()
        ContinueToReceiveData = False
        ' End monitor thread
        BaseTimer.Dispose()

        udpConnection.Close()
    End Sub
    Public Sub SendStringOnUDP(ByVal String2Send As String)
        If RemoteEndPointReady Then
            Dim SendBuffer() As Byte
            SendBuffer = Encoding.ASCII.GetBytes(String2Send)
            Try
                udpConnection.Send(SendBuffer, String2Send.Length, RemoteIpEndPoint)
            Catch exc As Exception
                RemoteEndPointReady = False
            End Try
        End If
    End Sub

    Private Sub TimerEvent(ByVal source As Object, ByVal e As ElapsedEventArgs) Handles BaseTimer.Elapsed
        If RemoteEndPointReady Then
            Dim spell As String = ""
            For i As Integer = StartDATA To NumbDoutChan - 1
                spell = spell & StateDOUT(i).ToString
            Next
            SendStringOnUDP(UDPServerConst & DOUTConst & SpellDelimiter & spell & EndOfMessageChar)
        End If
    End Sub

    ''' <summary>
    ''' Operates the state of the channel digital output state
    ''' </summary>
    ''' <param name="ChannelNumber">A value between 1 and 16</param>
    ''' <param name="DesiredState">A value of TRUE and FALSE</param>
    ''' <returns>0 = No error, 1 = ChannelNumber not in Range</returns>
    ''' <remarks></remarks>
    Public Function OperateDout(ByVal ChannelNumber As Integer, ByVal DesiredState As Boolean) As Integer
        If ChannelNumber < 1 Or ChannelNumber > NumbDoutChan Then
            OperateDout = 1 'Error number 1
        Else
            If DesiredState Then
                StateDOUT(ChannelNumber - 1) = 1

            Else
                StateDOUT(ChannelNumber - 1) = 0
            End If
            OperateDout = 0
        End If
    End Function

    ''' <summary>
    ''' Returns the state of the digital input
    ''' </summary>
    ''' <param name="ChannelNumber">The number of the input channel</param>
    ''' <returns>True = high logic level, False = low logic level</returns>
    ''' <remarks></remarks>
    Public Function GetDigitalInput(ByVal ChannelNumber As Integer) As Boolean
        If ChannelNumber < 1 Or ChannelNumber > NumbDinChan Then
            GetDigitalInput = False
        Else
            GetDigitalInput = CBool(StateDIN(ChannelNumber - 1))
        End If
    End Function

    ''' <summary>
    ''' Returns the value of the analog input with the value of Received Energy
    ''' </summary>
    ''' <param name="ChannelNumber">A value between 0 and 7</param>
    ''' <returns>The value of the analog input in volt</returns>
    ''' <remarks>If the channel number is out of range it returns -1</remarks>
    Public Function GetAPGValue(ByVal ChannelNumber As Short)
        If (ChannelNumber < 0 Or ChannelNumber >= 8) Then
            Return -1
        Else
            APGMutex.WaitOne()
            Dim output As Single = AnalogPanelInput(ChannelNumber)
            APGMutex.ReleaseMutex()
            Return output
        End If
    End Function

    ''' <summary>
    ''' Returns the value of the analog input with the value of Temperature
    ''' </summary>
    ''' <param name="ChannelNumber">A value between 0 and 3</param>
    ''' <returns>The value of the analog input in °C</returns>
    ''' <remarks>If the channel number is out of range it returns -1</remarks>
    Public Function GetTemperatureValue(ByVal ChannelNumber As Short)
        If (ChannelNumber < 0 Or ChannelNumber >= NumbTMPChan) Then
            Return -1
        Else
            TMPMutex.WaitOne()
            Dim output As Single = Temperature(ChannelNumber)
            TMPMutex.ReleaseMutex()
            Return output
        End If
    End Function
    ''' <summary>
    ''' Set the depth of the FiR filter
    ''' </summary>
    ''' <param name="DesiredFilterSize">A value between 4 and NumberOfDataBytes</param>
    ''' <remarks></remarks>
    Public Sub SetFilterDepth(ByVal DesiredFilterSize As Short)
        If Not ((DesiredFilterSize < 4) Or (DesiredFilterSize > NumberOfDataBytes)) Then
            SendStringOnUDP(UDPServerConst & ADCsetSPFConst & DesiredFilterSize.ToString & EndOfMessageChar)
        End If

    End Sub

    Private Sub DataAvailable()
        While ContinueToReceiveData
            If Not RemoteEndPointReady Then
                Try
                    RemoteIpEndPoint = New IPEndPoint(IPAddress.Any, PortNumberInt)
                    RemoteEndPointReady = True
                Catch exc As Exception
                    Thread.Sleep(1000)
                End Try
            Else
                Dim theCommand As String
                Dim theSingleMessage As String
                Dim indexOfChar As Short
                Dim receiveBytes As [Byte]()
                Try
                    'a buffer that still holds a whole message is handled before the next receive
                    If ReceiveBuffer.IndexOf(EndOfMessageChar) < 0 Then
                        receiveBytes = udpConnection.Receive(RemoteIpEndPoint)

                        If receiveBytes.Count > 2 Then
                            ReceiveBuffer &= Encoding.ASCII.GetString(receiveBytes)
                        End If
                    End If

                Catch exc As Exception
                    RemoteEndPointReady = True
                    Continue While
                End Try

                If ReceiveBuffer <> Nothing Then 'determine whether or not the buffer is empty
                    indexOfChar = ReceiveBuffer.IndexOf(EndOfMessageChar)
                Else
                    indexOfChar = -1
                End If

                'an end of message at index 0 ends an empty message, which is removed too
                If indexOfChar >= 0 Then
                    'obtain a message from the buffer
                    theSingleMessage = ReceiveBuffer.Substring(0, indexOfChar).Trim
                    'update the buffer to remove the message picked off
                    'in the most recent update, keeping the end of the next message
                    ReceiveBuffer = ReceiveBuffer.Substring(indexOfChar + 1, ReceiveBuffer.Length - indexOfChar - 1).TrimStart

                    'now have a variable that can do what ever we want to do with it
                    'a finite state machine to process the message


                    theCommand = CommandPart(theSingleMessage, DINConst)
                    ProcessDinInfo(theCommand)

                    theCommand = CommandPart(theSingleMessage, ADCgetDataConst)
                    ProcessADCInfo(theCommand)

                    theCommand = CommandPart(theSingleMessage, ENCConst)
                    ProcessENCInfo(theCommand)

                    theCommand = CommandPart(theSingleMessage, APGConst)
                    ProcessAPGInfo(theCommand)

                    theCommand = CommandPart(theSingleMessage, TMPConst)
                    ProcessTMPInfo(theCommand)

                    theCommand = CommandPart(theSingleMessage, ADCsetModConst)
                    ProcessADCInfoModulation(theCommand)
                Else
                    Thread.Sleep(100)
                End If
            End If
        End While

    End Sub

    'removes header from a message
    Private Function CommandPart(ByRef theMessage As String, ByVal Header As String) As String

        'removes given header from the message and returns just the body
        Dim indexOfMark As Integer

        'the index of where the given header first appears
        indexOfMark = theMessage.IndexOf(Header)

        'is the given label present?......
        '>= 0 means a label is present
        If indexOfMark < 0 Then 'no given label
            CommandPart = String.Empty
        Else
            'put the index directly on the first char of what is potentially the data
            indexOfMark = indexOfMark + Header.Length
            Dim indexOfEnd As Integer
            Dim restOfMessage As String
            'get the rest of the message
            restOfMessage = theMessage.Substring(indexOfMark, theMessage.Length - indexOfMark)
            indexOfEnd = restOfMessage.IndexOf(EndOfSpell)
            If indexOfEnd > 0 Then 'both beginning and end token present
                'return everything in between
                CommandPart = restOfMessage.Substring(0, indexOfEnd)
            Else 'no end token
                CommandPart = String.Empty
            End If


        End If
    End Function

    Private Sub ProcessDinInfo(ByVal theDIN As String)
        If theDIN = Nothing Then
            'skip
        Else
            Dim i As Integer
            For i = 0 To Math.Min(theDIN.Length, StateDIN.Length) - 1
                Dim digitValue As Integer
                If Integer.TryParse(theDIN.Substring(i, 1), digitValue) Then
                    StateDIN(i) = digitValue
                End If
            Next
            DinUpdateSizes(IndexDinUpdate) = CShort(Math.Min(theDIN.Length, Short.MaxValue))
            IndexDinUpdate = IndexDinUpdate + 1
            If IndexDinUpdate >= DinUpdateSizes.Length - 1 Then
                IndexDinUpdate = 0
            End If
            If (DinUpdateSizes(BasicPeakOrd) = DinUpdateSizes(BasicPeakOrd - 1)) And (DinUpdateSizes(BasicPeakOrd) = DinUpdateSizes(BasicPeakOrd + 1)) Then
                ActiveDinCount = DinUpdateSizes(BasicPeakOrd)
            End If
        End If
    End Sub

    Private Sub ProcessENCInfo(ByVal theData As String)
        If theData = Nothing Then
            'skip
        Else
            Dim theCount As Integer = 0
            Dim theSingleValue As String = ""
            'lock the resource
            ENCMutex.WaitOne()
            'take the whole string and put it out one byte at a time
            While theData <> Nothing
                'pick off the single commands one at a time
                theData = TakeNextValueFromMessage(theData, theSingleValue)
                'determine the incoming value
                If IsNumeric(theSingleValue) Then
                    ENCData(theCount) = CLng(theSingleValue)
                End If
                theCount = theCount + 1
                If theCount >= NumbENCChan Then
                    Exit While
                End If
            End While

            ENCMutex.ReleaseMutex()
        End If
    End Sub
    'pick of the next label of the string
    'returns updated string and out value.
    Private Function TakeNextValueFromMessage(ByVal theData As String, ByRef SingleValue As String) As String

        Dim indexOfDelimiter As Short

        If theData = Nothing Then
            'string was empty
            SingleValue = Nothing
            TakeNextValueFromMessage = String.Empty
        Else 'have something
            If theData.Trim = Nothing Then
                SingleValue = Nothing
                TakeNextValueFromMessage = String.Empty
            Else 'have significant data
                'string can be broken!

                indexOfDelimiter = CShort(theData.IndexOf(SpellDelimiterChar))

                If indexOfDelimiter < 0 Then

                    SingleValue = theData
                    TakeNextValueFromMessage = String.Empty
                Else
                    SingleValue = theData.Substring(0, indexOfDelimiter)
                    TakeNextValueFromMessage = theData.Substring(indexOfDelimiter + 1, theData.Length - indexOfDelimiter - 1)
                End If
            End If

        End If

    End Function

    Private Sub ProcessAPGInfo(ByVal theAPG As String)
        If theAPG = Nothing Then
            'skip
        Else
            Dim theCount As Integer = 0
            Dim theSingleAPG As String = ""
            'lock the resource
            APGMutex.WaitOne()
            'take the whole string and put it out one APG at a time
            While theAPG <> Nothing
                'pick off the single apg commands one at a time
                theAPG = TakeNextValueFromMessage(theAPG, theSingleAPG)
                'determine the incoming value
                If IsNumeric(theSingleAPG) Then
                    AnalogPanelInput(theCount) = CSng(theSingleAPG)
                End If
                theCount = theCount + 1
                If theCount >= 8 Then
                    Exit While
                End If
            End While
            APGMutex.ReleaseMutex()
        End If
    End Sub

    Private Sub ProcessTMPInfo(ByVal theTMP As String)
        If theTMP = Nothing Then
            'skip
        Else
            Dim theCount As Integer = 0
            Dim theSingleTMP As String = ""
            'lock the resource
            TMPMutex.WaitOne()
            'take the whole string and put it out one TMP at a time
            While theTMP <> Nothing
                'pick off the single temp commands one at a time
                theTMP = TakeNextValueFromMessage(theTMP, theSingleTMP)
                'determine the incoming value
                If IsNumeric(theSingleTMP) Then
                    Temperature(theCount) = CSng(theSingleTMP)
                End If
                theCount = theCount + 1
                If theCount >= NumbTMPChan Then
                    Exit While
                End If
            End While
            TMPMutex.ReleaseMutex()
        End If
    End Sub

    Private Sub ProcessADCInfoModulation(ByVal theADC As String)
        If theADC = Nothing Then
            'skip
        Else
            Dim theCount As Integer = 0
            Dim theSingleADC As String = ""
            'lock the resource
            ADCMutex.WaitOne()
            'take the whole string and put it out one ADC at a time
            While theADC <> Nothing
                'pick off the single ADC commands one at a time
                theADC = TakeNextValueFromMessage(theADC, theSingleADC)
                'determine the incoming value
                If IsNumeric(theSingleADC) Then
                    ModulationFrequency(theCount) = CSng(theSingleADC)
                End If
                theCount = theCount + 1
                If theCount >= 4000 Then
                    Exit While
                End If
            End While
            ADCMutex.ReleaseMutex()
        End If
    End Sub

    Private Sub ProcessADCInfo(ByVal theADC As String)
        If theADC = Nothing Then
            'skip
        Else
            Dim theCount As Integer = 0
            Dim theSingleADC As String = ""
            'lock the resource
            PRBMutex.WaitOne()
            'take the whole string and put it out one value at a time
            While theADC <> Nothing
                'pick off the single commands one at a time
                theADC = TakeNextValueFromMessage(theADC, theSingleADC)
                'determine the incoming value
                If IsNumeric(theSingleADC) Then
                    ProbeData(theCount) = CSng(theSingleADC)
                End If
                theCount = theCount + 1
                If theCount >= NumbPRBChan Then
                    Exit While
                End If
            End While
            ProbeUpdateSizes(IndexProbeUpdate) = CShort(theCount)
            IndexProbeUpdate = IndexProbeUpdate + 1
            If IndexProbeUpdate >= ProbeUpdateSizes.Length - 1 Then
                IndexProbeUpdate = 0
            End If
            If (ProbeUpdateSizes(BasicPeakOrd) = ProbeUpdateSizes(BasicPeakOrd - 1)) And (ProbeUpdateSizes(BasicPeakOrd) = ProbeUpdateSizes(BasicPeakOrd + 1)) Then
                ActiveProbeCount = ProbeUpdateSizes(BasicPeakOrd)
            End If
            PRBMutex.ReleaseMutex()
            If RecordsAvailable Then
                For i As Short = 0 To theCount - 1
                    ProbeRecord(i, IndexRecord) = ProbeData(i)
                Next
                For i As Short = theCount To ActiveProbeCount - 1
                    ProbeRecord(i, IndexRecord) = ProbeData(i)
                Next
                IndexRecord = IndexRecord + 1
                If IndexRecord >= NumberOfRecords Then
                    RecordsAvailable = False
                End If
            End If
        End If
    End Sub

End Class
End Namespace
