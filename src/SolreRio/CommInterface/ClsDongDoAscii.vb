Imports System.IO.Ports
Imports System.Threading
Namespace SolreRio.CommInterface
Public Class ClsDongDoAscii
    Private Const mc_sCOMM_MODULE_KEY = "KDONGDO"
    Private m_bLicenseOK As Boolean
    Private m_bIsConnected As Boolean
    Private m_SerialPort As SerialPort
    Private m_bIsPortOpen As Boolean
    Private m_ReadThread As Thread
    Private m_WaitMutex As Mutex
    Private m_iEmptyReadCount As Integer
    Private m_sBuffer As String, m_sLatestFullFrame As String
    Private Const mc_iERROR_BUFFER_SIZE As Integer = 32
    Private m_fBuffer() As Single, m_iErrorCode As Short, m_iErrorBuffer() As Short
    Private m_iUnitBuffer As Byte
    Sub New(ByVal LicenseFile As String)
        m_bIsConnected = False
        m_bIsPortOpen = False
        m_fBuffer = New Single(31) {}
        m_iErrorBuffer = New Short(mc_iERROR_BUFFER_SIZE - 1) {}
        ' On a rejected license the constructor throws with the module key as the message, so no
        ' usable instance exists.
        If Not Device.Native.LicenseChecker.ValidateLicenseFile(LicenseFile, mc_sCOMM_MODULE_KEY) Then
            m_bLicenseOK = False
            Throw New Exception(mc_sCOMM_MODULE_KEY)
        End If
        m_WaitMutex = New Mutex
        m_bLicenseOK = True
        m_sLatestFullFrame = ""
    End Sub
    Overrides Function ToString() As String
        Return mc_sCOMM_MODULE_KEY
    End Function
    ''' <summary>
    ''' Returns 0 if the license was rejected, 4 if already connected, 3 if opening or the first
    ''' writes failed, and 1 on success.
    ''' </summary>
    Function OpenPort(ByRef PortName As String, ByVal BaudRate As Long) As Integer
        If (Not m_bLicenseOK) Then Return 0
        If m_bIsConnected Then Return 4
        ' The 0x83 end byte needs code page 1252, both for Chr(&H83) and for the port to read it.
        Text.Encoding.RegisterProvider(Text.CodePagesEncodingProvider.Instance)
        m_SerialPort = New SerialPort
        Try
            With m_SerialPort
                .PortName = PortName
                .BaudRate = BaudRate
                .Parity = Parity.None
                .StopBits = StopBits.One
                .DataBits = 8
                .ReadBufferSize = 4096
                .Encoding = Text.Encoding.GetEncoding(1252)
                .WriteBufferSize = 1024
                .Open()
                m_bIsPortOpen = True
                m_ReadThread = New Thread(AddressOf ReadSerialPort)
                m_ReadThread.IsBackground = True
                m_ReadThread.Start()
                m_bIsConnected = True
                m_iEmptyReadCount = 0
                m_SerialPort.Write(vbCrLf)
                m_SerialPort.Write("ST" & vbCrLf) 'The DongDo module may already be "stucked" with a value. This value won't be updated if a multi-drop mode is already selected
            End With
        Catch ex As Exception
            m_bIsConnected = False
            Return 3
        End Try
        Return 1
    End Function
    Sub ClosePort()
        ' Clearing this flag first ends the read loop on its next pass, which is waited for, so
        ' that the thread reads neither the closing port nor a port opened right after. A failed
        ' discard does not keep the port from closing; other errors during close are ignored.
        m_bIsPortOpen = False
        m_ReadThread?.Join()
        Try
            Try
                m_SerialPort.DiscardInBuffer()
                m_SerialPort.DiscardOutBuffer()
            Catch ex As Exception
            End Try
            If m_SerialPort.IsOpen Then
                m_SerialPort.Close()
            End If
            m_SerialPort.Dispose()
            m_bIsConnected = False
        Catch ex As Exception

        End Try
    End Sub
    Function GetLatestFullFrame() As String
        Return m_sLatestFullFrame
    End Function
    Function GetValue(ByVal ParamIndex As Integer) As Single
        ' An index of 32 or more returns 0. A negative index throws.
        If (ParamIndex >= 32) Then Return 0
        Return m_fBuffer(ParamIndex)
    End Function
    Private Sub ReadSerialPort()
        Dim sPartString As String, sFrame As String
        Dim iStx2Pos As Short
        Do While (m_bIsPortOpen)
            Try
                sPartString = m_SerialPort.ReadExisting()
            Catch ex As Exception
                ' The port was lost; the loop ends as for a closed port.
                Exit Do
            End Try
            If (sPartString <> Nothing) Then
                m_sBuffer &= sPartString
                m_iEmptyReadCount = 0
            Else
                m_iEmptyReadCount += 1
                If (m_iEmptyReadCount > 6) Then m_iEmptyReadCount = 0
                Thread.Sleep(1000)
                Continue Do
            End If
            iStx2Pos = m_sBuffer.IndexOf(Chr(&H83)) 'until the STX_2 char (0x83), eliminating the rest of the buffer until then
            ' IndexOf returns -1 until a 0x83 has arrived, so the loop keeps buffering and waits
            ' 100 ms until a 0x83 shows up at index 51 or later. A 0x83 before index 51 ends a
            ' partial frame, e.g. when the port was opened mid-stream, which is dropped with it.
            If (iStx2Pos < 51) Then
                If (iStx2Pos >= 0) Then m_sBuffer = m_sBuffer.Substring(iStx2Pos + 1)
                Thread.Sleep(100)
                Continue Do
            End If
            sFrame = m_sBuffer.Substring(0, iStx2Pos) 'read everything up to the STX2_pos
            ' The 0x83 itself is dropped. Everything after it stays buffered as the start of the
            ' next frame.
            m_sBuffer = m_sBuffer.Substring(iStx2Pos + 1, m_sBuffer.Length - iStx2Pos - 1) 'retain everything after the STX2_pos
            If (sFrame <> Nothing) Then
                If (sFrame.Length >= 50) Then
                    ' Only frames with character 0x05 at index 6 are stored and parsed. Any other
                    ' frame is discarded and the previous readings are kept.
                    If Asc(sFrame.Substring(6, 1)) = &H5 Then 'the frame is valid - "A005"
                        m_sLatestFullFrame = sFrame 'store the full buffer, as is
                        Dim sVal As String
                        ' Fields are 5 characters long and start every 6 characters. Field n lands
                        ' in slot 2n, so odd slots are never written. Each value is divided by
                        ' 100, e.g. "01234" gives 12.34. A non-numeric field leaves the old value
                        ' in place.
                        sVal = sFrame.Substring(08, 5) : If IsNumeric(sVal) Then m_fBuffer(0) = CSng(sVal) / 100
                        sVal = sFrame.Substring(14, 5) : If IsNumeric(sVal) Then m_fBuffer(2) = CSng(sVal) / 100
                        sVal = sFrame.Substring(20, 5) : If IsNumeric(sVal) Then m_fBuffer(4) = CSng(sVal) / 100
                        sVal = sFrame.Substring(26, 5) : If IsNumeric(sVal) Then m_fBuffer(6) = CSng(sVal) / 100
                        sVal = sFrame.Substring(32, 5) : If IsNumeric(sVal) Then m_fBuffer(8) = CSng(sVal) / 100
                        sVal = sFrame.Substring(38, 5) : If IsNumeric(sVal) Then m_fBuffer(10) = CSng(sVal) / 100
                        sVal = sFrame.Substring(44, 5) : If IsNumeric(sVal) Then m_fBuffer(12) = CSng(sVal) / 100
                        ' Fields past index 49 are read only when the frame is long enough. This
                        ' keeps Substring from throwing on shorter frames.
                        If (sFrame.Length >= 55) Then sVal = sFrame.Substring(50, 5) : If IsNumeric(sVal) Then m_fBuffer(14) = CSng(sVal) / 100

                        If (sFrame.Length >= 61) Then sVal = sFrame.Substring(56, 5) : If IsNumeric(sVal) Then m_fBuffer(16) = CSng(sVal) / 100
                        If (sFrame.Length >= 67) Then sVal = sFrame.Substring(62, 5) : If IsNumeric(sVal) Then m_fBuffer(18) = CSng(sVal) / 100
                        If (sFrame.Length >= 73) Then sVal = sFrame.Substring(68, 5) : If IsNumeric(sVal) Then m_fBuffer(20) = CSng(sVal) / 100
                        If (sFrame.Length >= 79) Then sVal = sFrame.Substring(74, 5) : If IsNumeric(sVal) Then m_fBuffer(22) = CSng(sVal) / 100

                    End If
                End If 'if 50 or more chars
            End If
        Loop
    End Sub
    Sub WriteAsync(ByRef Data2Write As String)
        Dim sData2Write As String = Data2Write
        If Not m_SerialPort.IsOpen Then Exit Sub
        ' Each call starts its own thread. The mutex stops writes from interleaving, but commands
        ' sent close together may go out in any order.
        Dim ThreadToSend As New Thread(Sub()
                                            m_WaitMutex.WaitOne()
                                            ' A port closed or lost meanwhile drops the write,
                                            ' and the mutex is still released.
                                            Try
                                                m_SerialPort.Write(sData2Write)
                                            Catch ex As Exception
                                            End Try
                                            m_WaitMutex.ReleaseMutex()
                                        End Sub)
        ThreadToSend.IsBackground = True
        ThreadToSend.Start()
    End Sub
End Class
End Namespace
