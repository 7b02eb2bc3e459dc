Namespace Device.Native
    Friend Class ByteArrayFactory
        ''' <summary>
        ''' Returns a new array of size bytes, all zero.
        ''' </summary>
        Friend Shared Function Create(ByVal size As Integer) As Byte()
            Return New Byte(size - 1) {}
        End Function
    End Class
End Namespace
