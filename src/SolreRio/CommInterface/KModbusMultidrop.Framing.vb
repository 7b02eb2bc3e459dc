' Builds device frames and checksums them for the multidrop interface. BuildFrame checks the slave
' address and length, writes address, function code and payload into the caller's buffer, then
' calls ComputeCrc over those bytes and appends the two checksum bytes. ComputeCrc is table
' driven, so _crcHighTable and _crcLowTable must be filled before any frame is built. SplitValue
' and CombineBytes convert between 16-bit values and byte pairs. Every offset, limit, step and
' error code here comes from ConstantReader.ReadInt.
Imports System.Threading
Imports Device.Native

Namespace SolreRio.CommInterface
Partial Public Class KModbusMultidrop
    ''' <summary>
    ''' CRC lookup tables, indexed by a Byte, so each needs at least 256 entries to avoid an index
    ''' exception.
    ''' </summary>
    Private _crcHighTable As Byte()
    Private _crcLowTable As Byte()

    Private Function BuildFrame(ByVal slaveAddress As Byte, ByVal functionCode As Byte, ByRef data() As Byte,
                                ByVal dataLength As Integer, ByRef frame() As Byte) As Integer
        Dim result As Integer
        ' Two guards run before anything is written: an address above the limit, then a payload
        ' too long once header and checksum overhead are added. Each returns its own error code,
        ' and the frame is left untouched.
        If slaveAddress > ConstantReader.ReadInt(5872) Then
            result = ConstantReader.ReadInt(5876)
        ElseIf dataLength + ConstantReader.ReadInt(5880) > ConstantReader.ReadInt(5884) Then
            result = ConstantReader.ReadInt(5888)
        Else
            frame(ConstantReader.ReadInt(5892)) = slaveAddress
            frame(ConstantReader.ReadInt(5896)) = functionCode
            Dim index As Integer
            index = ConstantReader.ReadInt(5900)
            While index < dataLength
                ' Payload byte i lands at a fixed offset past the header, so the caller's frame
                ' must hold the header, dataLength bytes and two checksum bytes.
                frame(index + ConstantReader.ReadInt(5904)) = data(index)
                index += ConstantReader.ReadInt(5908)
            End While
            Dim crc() As Byte = ByteArrayFactory.Create(ConstantReader.ReadInt(5912))
            ' The CRC covers header plus payload only. Its two bytes are then written right after
            ' them, and the returned length includes them.
            ComputeCrc(frame, dataLength + ConstantReader.ReadInt(5916), crc)
            frame(dataLength + ConstantReader.ReadInt(5920)) = crc(ConstantReader.ReadInt(5924))
            frame(dataLength + ConstantReader.ReadInt(5928)) = crc(ConstantReader.ReadInt(5932))
            result = dataLength + ConstantReader.ReadInt(5936)
        End If
        Return result
    End Function

    Private Sub ComputeCrc(ByRef buffer() As Byte, ByVal length As Integer, ByRef crc() As Byte)
        Dim crcLow, crcHigh, tableIndex As Byte
        Dim remaining As Integer = length
        ' The buffer position is a Byte, so CByte raises OverflowException once the position
        ' passes 255. That caps the bytes this loop can cover.
        Dim index As Byte = CByte(ConstantReader.ReadInt(5940))
        crcLow = CByte(ConstantReader.ReadInt(5944))
        crcHigh = CByte(ConstantReader.ReadInt(5948))
        While remaining > ConstantReader.ReadInt(5960)
            ' Each step XORs the running high byte with the next buffer byte to pick a table slot.
            ' The old low byte, mixed with the high table, becomes the new high byte, and the low
            ' table supplies the new low byte.
            tableIndex = crcHigh Xor buffer(index)
            index = CByte(index + ConstantReader.ReadInt(5952))
            crcHigh = crcLow Xor _crcHighTable(tableIndex)
            crcLow = _crcLowTable(tableIndex)
            remaining -= ConstantReader.ReadInt(5956)
        End While
        ' Return the crc value
        crc(ConstantReader.ReadInt(5964)) = crcLow
        crc(ConstantReader.ReadInt(5968)) = crcHigh
    End Sub

    Private Sub SplitValue(ByVal value As UShort, ByRef highByte As Byte, ByRef lowByte As Byte)
        Try
            Dim work As Integer
            ' Values below the threshold are stored offset from a constant, with a flag bit OR'ed
            ' into the high byte. Other values are split by plain division and remainder. Any
            ' exception is swallowed, so the ByRef outputs keep whatever they held at that point.
            If value < ConstantReader.ReadInt(5972) Then
                work = ConstantReader.ReadInt(5976) - Math.Abs(CInt(value))
                highByte = CByte(work \ ConstantReader.ReadInt(5980))
                highByte = CByte(highByte Or ConstantReader.ReadInt(5984))
                lowByte = CByte(work Mod ConstantReader.ReadInt(5988))
            Else
                work = value
                highByte = CByte(work \ ConstantReader.ReadInt(5992))
                lowByte = CByte(work Mod ConstantReader.ReadInt(5996))
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Function CombineBytes(ByVal highByte As Byte, ByVal lowByte As Byte) As UShort
        Dim result As UShort
        Dim combined As Integer = highByte * ConstantReader.ReadInt(6000) + lowByte
        ' A combined value above the limit is replaced by a fixed result instead of being
        ' converted, which keeps CUShort from overflowing.
        If combined > ConstantReader.ReadInt(6004) Then
            result = CUShort(ConstantReader.ReadInt(6008))
        Else
            result = CUShort(combined)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Per-slave state: transfer counters, timeout, register view, and read and write buffers, each
    ''' paired with its own Mutex and busy flag.
    ''' </summary>
    Private Structure Slave
        Public ErrorCode As Short
        Public ReceiveCount As UShort
        Public TransmitCount As UShort
        Public RetryCount As UShort
        Public Timeout As UShort
        Public IsOpen As Boolean
        Public BufferSize As UShort
        Public BufferOffset As UShort
        Public Registers As __REGTYPE
        Public ReadBuffer() As UShort
        Public ReadLock As Mutex
        Public WriteBuffer() As UShort
        Public WriteLock As Mutex
        Public IsReading As Boolean
        Public IsWriting As Boolean
        Public SlaveAddress As UShort
        Public FunctionCode As UShort
        Public IsConnected As Boolean
        Public IsEnabled As Boolean
        Public StartAddress As UShort
        Public Quantity As UShort
        Public IsBroadcast As Boolean
    End Structure

    ''' <summary>
    ''' Tracks progress through one incoming frame: the current stage, the offset and length
    ''' received so far, and the checksum.
    ''' </summary>
    Private Structure ModbusFrame
        Public Sequence As Short
        Public Stage As FrameStage
        Public Offset As Short
        Public Length As UShort
        Public Crc As UShort
    End Structure

    ''' <summary>
    ''' Stages are numbered in the order a frame's parts arrive, from idle through address, function
    ''' code and data to checksum.
    ''' </summary>
    Private Enum FrameStage As Integer
        Idle = 0
        Address = 1
        [Function] = 2
        Data = 3
        Checksum = 4
    End Enum

End Class
End Namespace
