' Stand-in: StringTable and ConstantReader keep the library's own strings and constants hidden in
' embedded resources that this build does not carry, and this project writes no decoder for them.
' DecodeWithFallback always returns its fallback, an empty array, so every StringTable.ReadString
' and ConstantReader.ReadInt call throws.
Imports System.IO

Namespace Device.Native
    Friend Class PayloadDecoder
        ''' <summary>
        ''' Returns the fallback, an empty array, whatever the key and the stream.
        ''' </summary>
        Friend Shared Function DecodeWithFallback(ByVal key As Long, ByVal stream As Stream) As Byte()
            Return New Byte() {}
        End Function
    End Class
End Namespace
