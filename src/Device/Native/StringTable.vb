' Loads a byte blob from an embedded assembly resource once, in the shared constructor, and serves
' length-prefixed UTF-16 strings out of it by byte offset. ReadString needs that constructor to
' have filled _resourceData.
Namespace Device.Native
Friend Class StringTable
    Friend Shared ReadOnly _resourceData As Byte()

    Shared Sub New()
        If _resourceData Is Nothing Then
            Dim resourceName As String = "S0FSTFBMTGliJA=="
            Dim nameBytes As Byte() = System.Convert.FromBase64String(resourceName)
            resourceName = System.Text.Encoding.UTF8.GetString(nameBytes, 0, nameBytes.Length)
            Dim stream As System.IO.Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)
            ' The resource name is Base64-decoded from the literal above before the lookup. The
            ' resulting stream and the value 97 go to PayloadDecoder, and its output becomes the
            ' table.
            _resourceData = PayloadDecoder.DecodeWithFallback(97L, stream)
        End If
    End Sub

    Friend Shared Function ReadString(index As Integer) As String
        Dim length As Integer = 0

        ' The prefix width comes from the first byte's top bits: 0x is one byte (0–127), 10 is two
        ' bytes with 14 length bits, and 11 is four bytes with 30 length bits. For example, 0x81
        ' 0x02 gives (0x01<<8)|0x02 = 258 bytes, which is 129 characters, and index moves on by 2.
        If ((_resourceData(index) And &H80) = 0) Then
            length = _resourceData(index)
            index += 1
        ElseIf ((_resourceData(index) And &H40) = 0) Then
            length = ((_resourceData(index) And &H7F) << 8)
            length = (length Or _resourceData(index + 1))
            index += 2
        Else
            length = ((_resourceData(index) And &H3F) << 24)
            length = (length Or (CInt(_resourceData(index + 1)) << 16))
            length = (length Or (CInt(_resourceData(index + 2)) << 8))
            length = (length Or _resourceData(index + 3))
            index += 4
        End If

        If (length < 1) Then
            Return String.Empty
        End If

        ' length counts bytes, not characters, and they are read as UTF-16 little-endian.
        ' Interning makes repeated reads of the same entry share one string instance.
        Dim s As String = System.Text.Encoding.Unicode.GetString(_resourceData, index, length)
        Return String.Intern(s)
    End Function
End Class
End Namespace
