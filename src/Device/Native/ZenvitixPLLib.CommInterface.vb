' Loads a byte payload once from an embedded resource and serves typed values and length-prefixed
' byte blocks out of it by offset. The shared constructor runs before any shared member is first
' used, so every reader sees the payload already filled. Readers take a byte offset chosen by the
' caller and do no range checks of their own.
Imports System.IO
Imports System.Reflection
Imports System.Text

Namespace Device.Native
    Friend Class ConstantReader
        Friend Shared ReadOnly _payload() As Byte
        Friend ReadOnly _payloadSize As Integer

        Shared Sub New()
            If _payload Is Nothing Then
                ' The resource name is kept Base64-encoded and turned back into UTF-8 text before
                ' the lookup.
                Dim resourceName As String = "S0FSTFBMTGliJQ=="
                Dim nameBytes As Byte() = Convert.FromBase64String(resourceName)
                resourceName = Encoding.UTF8.GetString(nameBytes, 0, nameBytes.Length)
                ' GetManifestResourceStream returns Nothing when no resource of that name exists,
                ' and the stream is handed straight to the decoder.
                Dim resourceStream As Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)
                _payload = PayloadDecoder.DecodeWithFallback(97L, resourceStream)
            End If
        End Sub

        ''' <summary>
        ''' BitConverter reads in the machine's byte order, so stored values must match it, and
        ''' offset plus the value's size must stay inside the payload.
        ''' </summary>
        Friend Shared Function ReadInt(ByVal offset As Integer) As Integer
            Return BitConverter.ToInt32(_payload, offset)
        End Function

        Friend Shared Function ReadLong(ByVal offset As Integer) As Long
            Return BitConverter.ToInt64(_payload, offset)
        End Function

        Friend Shared Function ReadFloat(ByVal offset As Integer) As Single
            Return BitConverter.ToSingle(_payload, offset)
        End Function

        Friend Shared Function ReadDouble(ByVal offset As Integer) As Double
            Return BitConverter.ToDouble(_payload, offset)
        End Function

        ''' <summary>
        ''' The first one, two or four bytes at offset give the block length, and the top two bits
        ''' of the first byte choose which form. For example, bytes 81 02 give (81 And 7F) = 1,
        ''' shifted to 256, Or 2 = 258 bytes, copied from offset + 2.
        ''' </summary>
        Friend Shared Sub CopyPrefixedBlock(ByVal destination As [Array], ByVal offset As Integer)
            Dim blockLength As Integer = 0
            If (_payload(offset) And &H80) = &H0 Then
                blockLength = _payload(offset)
                offset += 1
            ElseIf (_payload(offset) And &H40) = &H0 Then
                blockLength = (_payload(offset) And &HFFFFFF7F) << 8
                blockLength = blockLength Or _payload(offset + 1)
                offset += 2
            Else
                blockLength = (_payload(offset) And &HFFFFFF3F) << 24
                blockLength = blockLength Or (CInt(_payload(offset + 1)) << 16)
                blockLength = blockLength Or (CInt(_payload(offset + 2)) << 8)
                blockLength = blockLength Or _payload(offset + 3)
                offset += 4
            End If
            ' A zero length copies nothing and leaves destination unchanged. BlockCopy counts
            ' bytes, so destination must hold at least blockLength bytes.
            If blockLength >= 1 Then
                Buffer.BlockCopy(_payload, offset, destination, 0, blockLength)
            End If
        End Sub
    End Class
End Namespace
