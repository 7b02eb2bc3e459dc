Imports System.IO.Ports
Imports Device.Native
Namespace SolreRio.CommInterface
''' ----------------------------------------------------------------------------
''' <summary>
''' Class used for handling ASCII frame based communication
''' </summary>
''' <remarks>
''' The communication is established on a serial port. In order to read data
''' from an open port in buffered manner, a background thread running
''' Port_ReadAndWrite is used.
'''
''' This class also provides synchronous and asynchronous write access to the
''' connected medium.
''' </remarks>
''' -----------------------------------------------------------------------------
Public Class AsciiFrameReader
    Private Const ClassIdentifier As String = "KASCII"
    Private isLicenseOk As Boolean
    Private dataframeDir As Byte
    Private _frameDelimiter As String
    Private focusedFrame As String
    Private _valueDelimiter As Char
    Private _expectedframeLength As Byte
    Private _noofParametersInFrame As Int16
    Private isFrameParsingConfigured As Boolean
    Private isPortOpen As Boolean
    Private comPort As SerialPort
    Private isInputCapturing As Boolean
    Private ReadWritethread As Threading.Thread
    Private ParamList() As String
    Private readCache As String
    Private portWriteMutex As Threading.Mutex
    Private parameterMutex As Threading.Mutex
    Public NewFrameAvailable As Boolean
    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Default constructor
    ''' </summary>
    ''' <param name="LicenseFile">Name of the license file to be verified</param>
    ''' -----------------------------------------------------------------------------
    Public Sub New(ByVal LicenseFile As String)
        isPortOpen = False
        isInputCapturing = False
        ' ToString is passed as the identifier that the licence is checked against, so changing
        ' its return value changes which licence matches.
        If Not LicenseChecker.ValidateLicenseFile(LicenseFile, Me.ToString) Then
            isLicenseOk = False
            Throw New Exception(ErrorMessages.LicenseError)
        End If
        ' The mutexes are created only after the licence check passes, because an invalid licence
        ' makes the constructor throw.
        portWriteMutex = New Threading.Mutex()
        parameterMutex = New Threading.Mutex()
        isLicenseOk = True
        isFrameParsingConfigured = False
        NewFrameAvailable = False
        focusedFrame = ""
    End Sub
    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns the identifier of the class
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function ToString() As String
        Return "KASCII"
    End Function
    ''' ---------------------------------------------------------------------------
    ''' <summary>
    ''' Configure the parameters for sending and receiving frames containing parameters
    ''' and data values
    ''' </summary>
    ''' <param name="DataFlowDirection">Whether data is to be sent or received or both</param>
    ''' <param name="FrameDelimiter">Delimiter used to decide start/end of a frame</param>
    ''' <param name="ExpectedFrameLength">Expected length of the frame in bytes if any</param>
    ''' <param name="NoofParametersInFrame">No of parameters to be sent/ or expected in the frame</param>
    ''' <param name="ValueDelimiter">Delimiter to be used for separating individual parameters</param>
    ''' <remarks>
    ''' This function has to be necessarily called before any data is read/written on the
    ''' medium
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Public Function ConfigureASCII(ByVal DataFlowDirection As __DATADIR, _
    ByVal FrameDelimiter As String, ByVal ExpectedFrameLength As Byte, _
    ByVal NoofParametersInFrame As Int16, _
    ByVal ValueDelimiter As Char) As Int16
        If Not isLicenseOk Then
            Return __ErrorCodes.ErrorLicense
        ElseIf DataFlowDirection = 0 Or DataFlowDirection > __DATADIR.BIDIR Then
            Return __ErrorCodes.ErrorBadArgument
        End If
        dataframeDir = DataFlowDirection
        Me._frameDelimiter = FrameDelimiter
        Me._expectedframeLength = ExpectedFrameLength
        Me._noofParametersInFrame = NoofParametersInFrame
        Me._valueDelimiter = ValueDelimiter
        ' The upper bound is count + 2, so the array has count + 3 slots, but parsing fills only
        ' indexes 0 to count - 1.
        ReDim ParamList(Me._noofParametersInFrame + 2)
        isFrameParsingConfigured = True
        Return __ErrorCodes.NoError
    End Function
    ''' ---------------------------------------------------------------------------
    ''' <summary>
    ''' Open and configure the given serial port in the given baud rate
    ''' </summary>
    ''' <param name="PortName">String name of the serial port, e.g "COM3" on Windows, "ttyS0"/"ttyACM0" on Unix</param>
    ''' <param name="BaudRate">Desired baud rate</param>
    ''' <remarks>
    ''' This method uses no parity
    ''' </remarks>
    Public Function OpenPort(ByRef PortName As String, ByVal BaudRate As Int64) As Int32
        Return OpenPort(PortName, BaudRate, Parity.None)
    End Function
    ''' ---------------------------------------------------------------------------
    ''' <summary>
    ''' Open and configure the given serial port in the given baud rate
    ''' </summary>
    ''' <param name="PortName">String name of the serial port, e.g "COM3" on Windows, "ttyS0"/"ttyACM0" on Unix</param>
    ''' <param name="BaudRate">Desired baud rate</param>
    ''' <param name="parity">The parity scheme to be used</param>
    ''' <remarks>
    ''' This method uses the parity passed in the argument
    ''' </remarks>
    Public Function OpenPort(ByRef PortName As String, ByVal BaudRate As Int64, ByVal parity As Parity) As Int32
        If Not isLicenseOk Then
            Return __ErrorCodes.ErrorLicense
        ElseIf Not isFrameParsingConfigured Then
            Return __ErrorCodes.ErrorFrameParsing
        ElseIf isPortOpen Then
            Return __ErrorCodes.ErrorPortAlreadyOpen
        End If

        comPort = New SerialPort()
        Try
            With comPort
                .PortName = PortName
                .BaudRate = BaudRate
                .Parity = parity
                .StopBits = StopBits.One
                .DataBits = 8
                .ReadBufferSize = 1024
                .WriteBufferSize = 1024
                .Open()
                ' The cache and the capture flag must be set before the thread starts, because the
                ' reader loop exits at once if the flag is False.
                readCache = ""
                isInputCapturing = True

                ReadWritethread = New Threading.Thread(AddressOf Port_ReadAndWrite)
                ReadWritethread.IsBackground = True
                ReadWritethread.Start()
                ' The port counts as open only after the reader thread has started.
                isPortOpen = True
            End With
        Catch ex As Exception
            isPortOpen = False
            Return __ErrorCodes.ErrorOpenPort
        End Try
        Return __ErrorCodes.NoError
    End Function
    ''' ---------------------------------------------------------------------------
    ''' <summary>
    ''' Close and release the serial port to the system
    ''' </summary>
    ''' ---------------------------------------------------------------------------
    Public Sub ClosePort()
        ' The flag is cleared first so that the reader loop stops on its next check, and the
        ' reader thread is waited for, so that it reads neither the closing port nor a port
        ' opened right after.
        isInputCapturing = False
        ReadWritethread?.Join()
        Try
            ' A lost device can fail the discards; the port is closed all the same.
            Try
                comPort.DiscardInBuffer()
                comPort.DiscardOutBuffer()
            Catch ex As Exception
            End Try
            If comPort.IsOpen Then
                comPort.Close()
            End If
            comPort.Dispose()
            isPortOpen = False
        Catch ex As Exception
        End Try
    End Sub
    ''' ---------------------------------------------------------------------------
    ''' <summary>
    ''' Return the latest full frame in the buffer
    ''' </summary>
    ''' <remarks>
    ''' This method will return the latest complete frame that has been read from
    ''' the medium. OpenPort() should be called before using this method
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Function GetLatestFullFrame() As String
        Return focusedFrame
    End Function
    ''' ---------------------------------------------------------------------------
    ''' <summary>
    ''' Get the value of the specified parameter index
    ''' </summary>
    ''' <param name="ParamIndex">Index of the parameter</param>
    ''' <returns>String containing value of the parameter at the specified Index</returns>
    ''' <remarks>
    ''' This method will return the Value corresponding to a parameter from the last full
    ''' frame read on the medium if NewFrameAvailable is true and frame parsing is
    ''' configured.
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Function GetValue(ByVal ParamIndex As Integer) As String
        ' Indexes at or above the configured parameter count return an empty string instead of
        ' reading the array.
        If ParamIndex >= _noofParametersInFrame Then
            Return ""
        Else
            Dim retVal As String
            parameterMutex.WaitOne()
            retVal = ParamList(ParamIndex)
            parameterMutex.ReleaseMutex()
            Return retVal
        End If
    End Function
    ''' ---------------------------------------------------------------------------
    ''' <summary>
    ''' Asynchronously send data to medium
    ''' </summary>
    ''' <param name="Data2Write">The data to be written</param>
    ''' <remarks>
    ''' This is a asynchronous call which returns immediately. The call ensures that
    ''' the write is atomic, i.e. all characters in Data2Write are transmitted
    ''' together
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Public Sub SendAsync(ByRef Data2Write As String)
        ' The argument is copied to a local because the thread below runs after this call returns.
        ' A ByRef parameter cannot be used inside a lambda.
        Dim dataToWrite As String = Data2Write
        If comPort.IsOpen Then
            Dim writethread As Threading.Thread
            writethread = New Threading.Thread(Sub()
                                                    ' The mutex makes each write finish before the next
                                                    ' one starts among SendAsync threads, but the
                                                    ' threads may not run in the order they were
                                                    ' started.
                                                    portWriteMutex.WaitOne()
                                                    ' A port closed or lost meanwhile drops the
                                                    ' write, and the mutex is still released.
                                                    Try
                                                        comPort.Write(dataToWrite)
                                                    Catch ex As Exception
                                                    End Try
                                                    portWriteMutex.ReleaseMutex()
                                                End Sub)
            writethread.IsBackground = True
            writethread.Start()

        End If
    End Sub
    ''' ---------------------------------------------------------------------------
    ''' <summary>
    ''' Synchronously send data to medium
    ''' </summary>
    ''' <param name="Data2Write">The data to be written</param>
    ''' <remarks>
    ''' This method ensures that all the characters of Data2Write are written
    ''' to the medium but the user itself needs to take care of ensuring that no other
    ''' write operation occurs till the last one is completed
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Public Sub Send(ByRef Data2Write As String)
        If comPort.IsOpen Then
            ' This write does not take portWriteMutex, so it can interleave with a pending
            ' SendAsync write.
            comPort.Write(Data2Write)
        End If
    End Sub
    ''' ---------------------------------------------------------------------------
    ''' <summary>
    ''' Continuous read of the frames from the medium
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Sub Port_ReadAndWrite()
        Const emptyString As String = Nothing
        Dim framelength As Int16
        Dim frameEndIndex As Int16
        Dim completeFrame As String
        ' The delimiter length is read once, when the reader thread starts, so a later
        ' ConfigureASCII call does not change how frames are cut until the port is reopened.
        framelength = _frameDelimiter.Length
        While isInputCapturing
            If Not comPort.IsOpen Then
                isInputCapturing = False
                Exit While
            End If
            ' A lost device makes the read throw; the loop then stops as for a closed port.
            Try
                readCache = String.Concat(readCache, comPort.ReadExisting)
            Catch ex As Exception
                isInputCapturing = False
                Exit While
            End Try
            ' In VB a string compared with Nothing equals the empty string, so this test means the
            ' cache holds at least one character.
            If readCache <> emptyString Then
                frameEndIndex = readCache.IndexOf(_frameDelimiter)
            Else
                frameEndIndex = -1
            End If
            ' Only one frame is taken per pass and no sleep follows it, so frames already buffered
            ' are drained on the following passes before the thread waits again.
            If frameEndIndex >= 0 And readCache.Length > framelength Then
                completeFrame = readCache.Substring(0, frameEndIndex).Trim
                ' Example: with cache "12;34" & vbCrLf & "56" and delimiter vbCrLf, the frame is
                ' "12;34" and the cache keeps "56" for the next pass.
                readCache = readCache.Substring(frameEndIndex + framelength, readCache.Length - frameEndIndex - framelength).TrimStart
                ' A frame shorter than the expected length is dropped, but it has already been
                ' removed from the cache.
                If completeFrame.Length >= _expectedframeLength Then
                    ' The frame text is published before its values are parsed, so for a short
                    ' time GetLatestFullFrame can return the new frame while GetValue still
                    ' returns the old values.
                    focusedFrame = completeFrame
                    ' The reader thread only ever sets this flag to True; clearing it is left to
                    ' the caller.
                    NewFrameAvailable = True
                    AssignFrameToParamList(completeFrame)
                End If
            Else
                Threading.Thread.Sleep(2)
            End If

        End While
    End Sub
    ''' ---------------------------------------------------------------------------
    ''' <summary>
    ''' Decode the frame and export the values of the parameters into the buffer
    ''' </summary>
    ''' <param name="frame">The complete frame to decode</param>
    ''' -----------------------------------------------------------------------------
    Private Sub AssignFrameToParamList(ByVal frame As String)
        Dim paramCount As Integer
        Dim temp As String
        Const EmptyString As String = Nothing
        If frame <> EmptyString Then
            If _noofParametersInFrame = 1 Then
                ParamList(0) = frame.Trim
                Exit Sub
            End If

            paramCount = 0
            temp = ""
            parameterMutex.WaitOne()
            ' If a frame has fewer values than expected, the slots it does not reach keep their
            ' values from an earlier frame.
            While frame <> EmptyString
                frame = GetNextValue(frame, temp)
                ParamList(paramCount) = temp
                paramCount = paramCount + 1
                ' Values after the expected count are ignored.
                If paramCount >= _noofParametersInFrame Then
                    Exit While
                End If
            End While
            parameterMutex.ReleaseMutex()
        End If
    End Sub
    ''' ---------------------------------------------------------------------------
    ''' <summary>
    ''' Search for the value delimiter and extract the first value string to the
    ''' left of the first delimiter.
    ''' </summary>
    ''' <param name="ParamList">The string to search for parameter values</param>
    ''' <param name="OneValueStr">Extracted parameter value</param>
    ''' <returns>The remaining part of the string after the first delimiter</returns>
    ''' -----------------------------------------------------------------------------
    Private Function GetNextValue(ByVal ParamList As String, ByRef OneValueStr As String) As String
        Const emptyString As String = Nothing
        If ParamList = emptyString Then
            OneValueStr = emptyString
            Return ""
        ElseIf ParamList.Trim = emptyString Then
            OneValueStr = emptyString
            Return ""
        End If
        Dim delimiterIndex As Int16
        ' Example: "1;2;3" with delimiter ";" gives "1" and returns "2;3". For "1;;2" the second
        ' value is an empty string.
        delimiterIndex = ParamList.IndexOf(_valueDelimiter)
        If delimiterIndex < 0 Then
            OneValueStr = ParamList
            Return ""
        Else
            OneValueStr = ParamList.Substring(0, delimiterIndex)
            Return ParamList.Substring(delimiterIndex + 1, ParamList.Length - delimiterIndex - 1)
        End If
    End Function

End Class
End Namespace
