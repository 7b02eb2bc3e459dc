Option Explicit On
Option Strict On

Imports System.IO.Ports

Namespace SolreRio.CommInterface
Partial Public Class KModbusSerial

#Region " Enumerations "
    ''' <summary>
    '''  Messages stored in the request queue for execution have a request type, identifying whether the
    '''  request is reading one or more registers or coils, or writing registers or coils.
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum __MBREQUESTTYPE
        ''' <summary>
        ''' __NOREQUEST is the first member and so has the value 0; a default __REQUESTDINFO
        ''' therefore has RequestType __NOREQUEST and zero counts.
        ''' </summary>
        __NOREQUEST
        __READMULTIPLEREGISTERS
        __WRITEMULTIPLEREGISTERS
        __READMULTIPLECOILS
        __WRITEMULTIPLECOILS
    End Enum

    ''' <summary>
    '''  The standard Modbus function codes that the requests use.
    ''' </summary>
    Private Enum __MBFUNCCODES As Byte
        __ReadMultipleCoils = 1
        __ReadMultipleRegisters = 3
        __WriteMultipleCoils = 15
        __WriteMultipleRegisters = 16
    End Enum

#End Region

#Region " Private - Structures "
    Private Structure __REQUESTDINFO
        ''' <summary>
        '''  The type of information requested by the message
        ''' </summary>
        ''' <remarks></remarks>
        Dim RequestType As __MBREQUESTTYPE
        ''' <summary>
        '''  The number of bytes returned by the slave
        ''' </summary>
        ''' <remarks></remarks>
        Dim ExpectedResponseBytes As Int16
        ''' <summary>
        '''  The first integer register reported changed, valid only for read requests
        ''' </summary>
        ''' <remarks></remarks>
        Dim DestinationRegStart As UInt16
        ''' <summary>
        '''  The register count returned by the request, valid only for read requests
        ''' </summary>
        ''' <remarks></remarks>
        Dim DestinationRegCount As UInt16
    End Structure
#End Region

#Region " Private - MODBUS table "
    'Two bytes constitute the 16-bit CRC: The low byte (LSB) is the first byte and the high byte (MSB) the last.

    ' Table of CRC values for high-order byte 
    Private auchCRCHi As Byte()

    ' Table of CRC values for low-order byte 
    Private auchCRCLo As Byte()

#End Region

#Region " Private - CRC "
    ''' <summary>
    ''' Creates an RTU format Modbus Request Frame and places it into the framebuffer...
    ''' </summary>
    ''' <param name="SlaveAddress">
    '''  The slave address of the slave device to which data will be transmitted.  Broadcast address
    '''  is 0.
    ''' </param>
    ''' <param name="Fcode">
    '''  The Modbus function code for the message
    ''' </param>
    ''' <param name="DataArray">
    '''  The array containing the data fields of the Modbus message, laid out from index 2 as they
    '''  stand in the frame; indexes 0 and 1 are left for the address and function code.
    ''' </param>
    ''' <param name="DataArraySize">
    '''  The frame length before the CRC, counted from index 0
    ''' </param>
    ''' <param name="RequestArray">
    '''  The framed Modbus Request suitable for transmission.  Broken down by field, the array
    '''  contains the following:
    ''' 
    '''  1 byte: Modbus Serial line node address
    '''  1 byte: Modbus function code
    '''  0 - 252 bytes: Data as defined by the function code
    '''  2 bytes: CRC
    ''' </param>
    ''' <returns>
    '''  The number of bytes in the request.  A return value of "-1" indicates that DataArraySize is too
    '''  large - the number of bytes in a Modbus message is restricted to 256.  A return value of "-2"
    '''  indicates that SlaveAddress is out of range.
    ''' </returns>
    ''' <remarks></remarks>
    Private Function BuildRTURequestFrame(ByVal SlaveAddress As Byte, ByVal Fcode As Byte, _
            ByRef DataArray() As Byte, ByVal DataArraySize As Integer, ByRef RequestArray() As Byte) _
            As Integer
        Dim ReturnMe As Integer
        Dim Count As Integer

        ' Modbus serial addresses stop at 247; 0 (broadcast) passes this check.
        If SlaveAddress > 247 Then
            ReturnMe = -2
        ElseIf (DataArraySize + 2) > 256 Then
            ReturnMe = -1
        Else
            ' RequestArray is not resized here, so it must hold at least DataArraySize + 2 bytes.
            ' On either error return it is left untouched.
            RequestArray(0) = SlaveAddress
            RequestArray(1) = Fcode
            For Count = 2 To DataArraySize - 1
                RequestArray(Count) = DataArray(Count)
            Next
            ' A new two-byte array meets GetCRC's minimum size for its result.
            Dim CrcArray() As Byte = New Byte() {0, 0}
            ' The CRC covers the address, function code and data, which is DataArraySize bytes.
            ' For example, a DataArraySize of 6 gives a CRC over 6 bytes, stored at indices 6 and
            ' 7, and a frame length of 8.
            GetCRC(RequestArray, DataArraySize, CrcArray)
            RequestArray(DataArraySize) = CrcArray(0)
            RequestArray(DataArraySize + 1) = CrcArray(1)
            ReturnMe = DataArraySize + 2
        End If

        Return ReturnMe
    End Function

    ''' <summary>
    '''  Given a data array (DataArray), calculates the CRC by the MODBUS algorithm and returns it in
    '''  CRC.
    ''' </summary>
    ''' <param name="DataArray">
    '''  Contains the data to calculate the CRC value for.  Data values beyond DataArraySize are not
    '''  accessed.
    ''' </param>
    ''' <param name="DataArraySize">
    '''  The number of bytes in DataArray to use in calculating the CRC value.
    ''' </param>
    ''' <param name="CRC">
    '''  Receives the calculated CRC value on exit; it must be at least two bytes in size.
    '''  For example:
    '''  
    '''   Dim MyCRC(1) as byte
    ''' </param>
    ''' <remarks>
    '''  Source code for this algorithm is located at
    '''  http://www.csimn.com/CSI_pages/Modbus101.html (accessed 6/7/07).
    '''  
    '''  Reference...
    '''  
    '''                            Start
    '''                                      
    '''                       Initialize CRC Word          <----------------+
    '''                          (FFFF Hex)                                | 
    '''                                   |                                | 
    '''                        Exclusive OR the             <----------+   | 
    '''                    First 8-Bit Byte of Message         Number  |   | 
    '''                     with the CRC Word Low Order         of     |   |      Yes
    '''                              Byte                       Bytes |   |    More    
    '''                                   |                       in  |   +--  Bytes  
    '''                   Shift CRC Word One Bit         ----+     Msg  |  /       
    '''                     to the Right                     |            |  \     No
    '''                         |                            |            |   +--       
    '''           Yes     MSB = 1   ?     <-----+            |            | 
    '''                   /                     |            |            | 
    '''            No.Exclusive OR CRC          |            +-----------+ 
    '''               Word with Polynomial      |                       | 
    '''                        .                |                       | 
    '''                   (A001 Hex)          No                         | 
    '''                        |                                        | 
    '''                         \                                       | 
    '''                          \                                      | 
    '''                           +----->   Loop n-Times                |
    '''                                     Once (n=Bit Count               
    '''                                      of the 8-Bit Data)
    ''' 
    ''' </remarks>
    Private Sub GetCRC(ByRef DataArray() As Byte, ByVal DataArraySize As Integer, ByRef CRC As Byte())
        'Initialize CRC Word (FFFF HEX) 
        Dim n8, nCRCHi, nCRCLo As Byte
        Dim nByteCount As Integer = DataArraySize

        Dim nAddress As Byte = 0
        nCRCHi = CType(255, Byte)
        nCRCLo = CType(255, Byte)

        ' A DataArraySize of zero or less skips the loop and leaves the initial value, so CRC(0) =
        ' 255 and CRC(1) = 255.
        While nByteCount > 0
            'Exclusive OR 
            n8 = CType((CType(nCRCHi, Integer) Xor _
                CType(DataArray(nAddress), Integer)), Byte)

            ' nAddress is a Byte, so at most 255 bytes can be summed before the increment
            ' overflows; BuildRTURequestFrame passes at most 254 (address, function code and up to
            ' 252 data bytes).
            nAddress += CType(1, Byte)
            'Shift CRC to the right 
            nCRCHi = CType((CType(nCRCLo, Integer) Xor _
                CType(auchCRCHi(n8), Integer)), Byte)

            nCRCLo = auchCRCLo(n8)

            nByteCount -= 1
        End While

        ' CRC(0) is the byte BuildRTURequestFrame places first after the data, CRC(1) the last
        ' byte of the frame. With these tables nCRCHi holds the low-order byte, which goes first.
        CRC(0) = nCRCHi
        CRC(1) = nCRCLo
    End Sub
#End Region

#Region " Private - Misc "
    ''' <summary>
    '''  Converts an unsigned integer value to a bytewise format, specifically to two bytes processed
    '''  as high byte and low byte values.
    ''' </summary>
    ''' <param name="InputData">
    '''  The ushort (unsigned 16 bit integer) value to convert
    ''' </param>
    ''' <param name="HiByte">
    '''  The high byte value of the conversion
    ''' </param>
    ''' <param name="LoByte">
    '''  The low byte value of the conversion
    ''' </param>
    ''' <remarks>
    '''  THIS FUNCTION ONLY ALLOWS FOR CONVERSION OF POSITIVE AND 0 VALUES IN THE RANGE 0 - 65535
    ''' </remarks>
    Private Sub Convert_Int_To_bytes(ByVal InputData As UInt16, ByRef HiByte As Byte, _
        ByRef LoByte As Byte)
        Try
            Dim DataToProcess As Int32

            If InputData < 0 Then
                '65535-UInt(Input)+1 <-- Below is that value less one.
                DataToProcess = (65535 - Math.Abs(CType(InputData, Int32)))
                'we take the greater byte rounded to the integer - low value - high value
                '8 bit conversion specific:
                HiByte = CType((CType(DataToProcess, Integer) \ 256), Byte)
                'We take the least byte (what was left over) - high value - low value
                HiByte = CType(HiByte Or 128, Byte)

                LoByte = CType((DataToProcess Mod 256), Byte)
            Else
                ' For example, 1000 gives HiByte = 1000 \ 256 = 3 and LoByte = 1000 Mod 256 = 232.
                DataToProcess = CType(InputData, Int32)
                'we take the greater byte rounded to the integer - high value - low value
                '8 bit conversion specific:
                HiByte = CType((DataToProcess \ 256), Byte)
                'We take the least byte (what was left over) - high value - low value
                LoByte = CType((DataToProcess Mod 256), Byte)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    '''  Converts two bytes into a 16 bit unsigned integer
    ''' </summary>
    ''' <param name="HiByte">
    '''  The high byte to be converted
    ''' </param>
    ''' <param name="LoByte">
    '''  The low byte to be converted
    ''' </param>
    ''' <returns>
    '''  The resulting converted U16 value
    ''' </returns>
    ''' <remarks>
    '''  All values are stored in their unsigned form in byte pairs as follows...
    ''' 
    '''  Value = High Byte * 256 + Low Byte
    ''' </remarks>
    Private Function Convert_Bytes_To_Int(ByVal HiByte As Byte, ByVal LoByte As Byte) As UInt16
        Const Int256 As Int32 = 256

        ' The Int32 constant widens the product, so 255 * 256 does not overflow a Byte. For
        ' example, HiByte 3 and LoByte 232 give 3 * 256 + 232 = 1000.
        Dim Register As Int32 = HiByte * Int256 + LoByte

        'The valid range of a register is 0 - 65535, anything above it is truncated
        If Register > 65535 Then
            Convert_Bytes_To_Int = 65535
        Else
            Convert_Bytes_To_Int = CType(Register, UInt16)
        End If
    End Function
#End Region

End Class
End Namespace
