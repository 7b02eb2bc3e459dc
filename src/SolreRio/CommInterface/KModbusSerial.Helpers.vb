' Checks a received serial frame by recomputing its checksum over all but the last two bytes and
' comparing the result with those two trailing bytes.
Imports System.IO.Ports

Namespace SolreRio.CommInterface

    Partial Public Class KModbusSerial

#Region "ModbusSerial_Helper_Functions"

        Private Function CheckResponse(ByRef DataArray As Byte(), ByVal ResponseLen As Short) As Boolean
            Dim CRC As Byte() = {Nothing, Nothing}

            If ResponseLen < 4 Then
                Return False 'A minimum response is 4 byte 
            End If

            GetCRC(DataArray, ResponseLen - 2, CRC)

            ' For ResponseLen 8, the checksum of bytes 0 to 5 must match bytes 6 and 7.
            If CRC(0) = DataArray(ResponseLen - 2) And CRC(1) = DataArray(ResponseLen - 1) Then
                Return True
            Else
                Return False
            End If

        End Function 'CheckResponse
#End Region

    End Class

End Namespace
