Imports System.Net.NetworkInformation
Imports System.Security.Cryptography
Imports System.IO
Imports System.Text

Namespace Device.Native
''' <summary>
''' Decides from an encrypted license file whether this machine's network adapters and a
''' caller-supplied key fit the license, returning a Boolean. ValidateLicenseFile decrypts the file
''' with DecryptText, using key text from KeyMaterial. It then cuts named sections out of the plain
''' text with GetSection and reads fields from them with GetValue. It stores the licensee name and
''' ID in Friend fields and up to eight registered addresses in module fields. Next it fills
''' macAddresses through CollectMacAddresses, and HasMatchingMacAddress compares both sets. Only on
''' a match does it look up licenseKey in a further section.
''' </summary>
Module LicenseChecker

    ''' <summary>
    ''' Supplies the text that DecryptText uses as both the DES key and the IV.
    ''' </summary>
    Class KeyMaterial
        Private keyBytes() As Byte = {0, 0, 0, 0, 0, 0, 0, 0}

        Public Sub New()
        End Sub

        Public Function GetKeyText() As String
            ' Decodes a slice of keyBytes as ASCII. The start index comes from ConstantReader, and
            ' the length is the array's upper bound plus another read constant.
            Return Encoding.ASCII.GetString(keyBytes, ConstantReader.ReadInt(14628), keyBytes.GetUpperBound(0) + ConstantReader.ReadInt(14636))
        End Function
    End Class

    Private Const MaxAdapterCount As Integer = 25
    Friend LicenseeName As String
    Friend LicenseId As String

    ''' <summary>
    ''' Filled by CollectMacAddresses and read by HasMatchingMacAddress. Nothing clears it between
    ''' calls, so entries from an earlier call stay unless they are overwritten.
    ''' </summary>
    Private macAddresses As String() = New String(ConstantReader.ReadInt(14624) - 1) {}

    ''' <summary>
    ''' Every slot starts from the same table string. They are overwritten only when a call gets
    ''' past decryption and an empty result.
    ''' </summary>
    Private registeredMac1 As String = StringTable.ReadString(1157)
    Private registeredMac2 As String = StringTable.ReadString(1157)
    Private registeredMac3 As String = StringTable.ReadString(1157)
    Private registeredMac4 As String = StringTable.ReadString(1157)
    Private registeredMac5 As String = StringTable.ReadString(1157)
    Private registeredMac6 As String = StringTable.ReadString(1157)
    Private registeredMac7 As String = StringTable.ReadString(1157)
    Private registeredMac8 As String = StringTable.ReadString(1157)

    Friend Function ValidateLicenseFile(ByVal filePath As String, ByVal licenseKey As String) As Boolean
        Dim licenseText As String
        Dim fieldValue As String
        Dim licenseStream As FileStream
        Dim keyMaterial As New KeyMaterial

        Try
            'Open File
            licenseStream = New FileStream(filePath, FileMode.Open, FileAccess.Read)
            Dim fsReader As New StreamReader(licenseStream)
            ' The whole file is read, Base64-decoded and decrypted here. If opening, decoding or
            ' decrypting throws, the catch returns True before any field is touched, so
            ' LicenseeName, LicenseId and the address slots keep their previous values.
            licenseText = DecryptText(fsReader.ReadToEnd, keyMaterial.GetKeyText)
            fsReader.Close()
            licenseStream.Close()
        Catch ex As Exception
            Return True
        End Try
        ' An empty decrypted text also ends the check with True.
        If licenseText = "" Then
            Return True
        Else
            Dim systemSection As String = GetSection(licenseText, StringTable.ReadString(845))
            'Sys Info
            fieldValue = GetValue(systemSection, StringTable.ReadString(860))
            fieldValue = GetValue(systemSection, StringTable.ReadString(875))
            LicenseeName = fieldValue
            fieldValue = GetValue(systemSection, StringTable.ReadString(892))
            LicenseId = fieldValue
            'Hardware Info
            Dim hardwareSection As String = GetSection(licenseText, StringTable.ReadString(915))
            ' Each of the eight fields is handled the same way. A value equal to table string 955
            ' clears the slot to String.Empty, and so does a missing field, because GetValue then
            ' returns "". HasMatchingMacAddress never matches an empty slot.
            fieldValue = GetValue(hardwareSection, StringTable.ReadString(932))
            If fieldValue = StringTable.ReadString(955) Then
                registeredMac1 = String.Empty
            Else
                registeredMac1 = fieldValue
            End If

            fieldValue = GetValue(hardwareSection, StringTable.ReadString(964))
            If fieldValue = StringTable.ReadString(955) Then
                registeredMac2 = String.Empty
            Else
                registeredMac2 = fieldValue
            End If

            fieldValue = GetValue(hardwareSection, StringTable.ReadString(987))
            If fieldValue = StringTable.ReadString(955) Then
                registeredMac3 = String.Empty
            Else
                registeredMac3 = fieldValue
            End If

            fieldValue = GetValue(hardwareSection, StringTable.ReadString(1010))
            If fieldValue = StringTable.ReadString(955) Then
                registeredMac4 = String.Empty
            Else
                registeredMac4 = fieldValue
            End If

            fieldValue = GetValue(hardwareSection, StringTable.ReadString(1033))
            If fieldValue = StringTable.ReadString(955) Then
                registeredMac5 = String.Empty
            Else
                registeredMac5 = fieldValue
            End If

            fieldValue = GetValue(hardwareSection, StringTable.ReadString(1056))
            If fieldValue = StringTable.ReadString(955) Then
                registeredMac6 = String.Empty
            Else
                registeredMac6 = fieldValue
            End If

            fieldValue = GetValue(hardwareSection, StringTable.ReadString(1079))
            If fieldValue = StringTable.ReadString(955) Then
                registeredMac7 = String.Empty
            Else
                registeredMac7 = fieldValue
            End If

            fieldValue = GetValue(hardwareSection, StringTable.ReadString(1102))
            If fieldValue = StringTable.ReadString(955) Then
                registeredMac8 = String.Empty
            Else
                registeredMac8 = fieldValue
            End If

            ' The local addresses must be collected after the slots are filled and before the
            ' comparison that reads both.
            CollectMacAddresses()

            'Check Network
            If Not HasMatchingMacAddress() Then
                Return True
            Else
                'validate info
                Dim validationResult As String = GetValue(GetSection(licenseText, StringTable.ReadString(1125)), licenseKey)
                If validationResult = StringTable.ReadString(1140) Then
                    Return True
                Else
                    Return False
                End If
            End If

        End If
    End Function

    Private Sub CollectMacAddresses()
        ' The start count, start index, step and the adapter type to skip all come from
        ' ConstantReader. PhysicalAddress.ToString writes the bytes as hex digits without
        ' separators, so bytes 00-1A-2B-3C-4D-5E become "001A2B3C4D5E", and registered values must
        ' use that form to match.
        Dim addressCount As Short = CShort(ConstantReader.ReadInt(14340))
        Dim adapters() As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces

        Dim adapterIndex As Integer = ConstantReader.ReadInt(14344)
        While adapterIndex < adapters.Length

            If adapters(adapterIndex).NetworkInterfaceType <> CType(ConstantReader.ReadInt(14348), NetworkInterfaceType) Then
                macAddresses(addressCount) = adapters(adapterIndex).GetPhysicalAddress.ToString
                addressCount = CShort(addressCount + ConstantReader.ReadInt(14352))
            End If

            adapterIndex += ConstantReader.ReadInt(14356)
        End While

    End Sub

    Private Function HasMatchingMacAddress() As Boolean
        ' Walks a fixed range of indexes read from ConstantReader, not the number of adapters
        ' found. Unwritten entries hold Nothing, which VB string equality treats as "". The
        ' non-empty test on each slot is what keeps such entries from matching a cleared slot.
        For index As Integer = ConstantReader.ReadInt(14360) To ConstantReader.ReadInt(14528)
            If macAddresses(index) = registeredMac1 And "" <> registeredMac1 Then
                Return True
            ElseIf macAddresses(index) = registeredMac2 And "" <> registeredMac2 Then
                Return True
            ElseIf macAddresses(index) = registeredMac3 And "" <> registeredMac3 Then
                Return True
            ElseIf macAddresses(index) = registeredMac4 And "" <> registeredMac4 Then
                Return True
            ElseIf macAddresses(index) = registeredMac5 And "" <> registeredMac5 Then
                Return True
            ElseIf macAddresses(index) = registeredMac6 And "" <> registeredMac6 Then
                Return True
            ElseIf macAddresses(index) = registeredMac7 And "" <> registeredMac7 Then
                Return True
            ElseIf macAddresses(index) = registeredMac8 And "" <> registeredMac8 Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' The key text is ASCII-encoded twice, once as the key and once as the IV. The input is
    ''' Base64-decoded into memory before the CryptoStream, whose mode comes from ConstantReader, is
    ''' read to the end. Bad Base64 raises an exception that reaches the caller's catch.
    ''' </summary>
    Private Function DecryptText(ByVal encryptedText As String, ByVal keyText As String) As String
        Dim byKey() As Byte = Encoding.ASCII.GetBytes(keyText)
        Dim byIV() As Byte = Encoding.ASCII.GetBytes(keyText)
        Dim desProvider As New Security.Cryptography.DESCryptoServiceProvider
        Dim encryptedStream As New MemoryStream(Convert.FromBase64String(encryptedText))
        Dim decryptStream As New CryptoStream(encryptedStream, desProvider.CreateDecryptor(byKey, byIV), CType(ConstantReader.ReadInt(14536), CryptoStreamMode))
        Dim sr As New StreamReader(decryptStream)
        Return sr.ReadToEnd
    End Function

    ''' <summary>
    ''' Builds the start and end tags from the section name with table-string prefixes and a shared
    ''' suffix. InStr is 1-based and returns 0 when nothing is found. For a start tag of length 8 at
    ''' position 1 and an end tag at position 20, startPos becomes 9 and Mid returns characters 9
    ''' through 19. A missing end tag, or one before the start, gives "".
    ''' </summary>
    Private Function GetSection(ByVal text As String, ByVal sectionName As String) As String
        Dim startTag As String = StringTable.ReadString(1143) & sectionName & StringTable.ReadString(540)
        Dim startPos As Integer = InStr(text, startTag, CType(ConstantReader.ReadInt(14544), CompareMethod))
        If startPos = 0 Then
            Return ""
        Else
            startPos += Len(startTag)
            Dim endTag As String = StringTable.ReadString(1146) & sectionName & StringTable.ReadString(540)
            Dim endPos As Integer = InStr(text, endTag, CType(ConstantReader.ReadInt(14548), CompareMethod))
            If endPos = 0 Or endPos <= startPos Then
                Return ""
            End If
            Return Mid(text, startPos, endPos - startPos)
        End If
    End Function

    Private Function GetValue(ByVal text As String, ByVal fieldName As String) As String
        Dim value As String = ""
        ' Matches the first occurrence of fieldName anywhere in the text. A name that also appears
        ' inside an earlier word or field is found there first.
        Dim position As Integer = InStr(text, fieldName, CType(ConstantReader.ReadInt(14560), CompareMethod))
        If position = 0 Then
            Return ""
        Else
            Dim currentChar As String = Mid(text, position, ConstantReader.ReadInt(14564))
            ' Steps forward until one of two table characters is reached. Then it jumps ahead by a
            ' constant and collects characters until either a character with a constant code or a
            ' third table character appears. The result is trimmed.
            While currentChar <> StringTable.ReadString(1151) And currentChar <> StringTable.ReadString(254)
                position += ConstantReader.ReadInt(14568)
                currentChar = Mid(text, position, ConstantReader.ReadInt(14572))
            End While

            position += ConstantReader.ReadInt(14592)
            currentChar = Mid(text, position, ConstantReader.ReadInt(14596))
            While Asc(currentChar) <> ConstantReader.ReadInt(14608) And currentChar <> StringTable.ReadString(1154)
                value = value & currentChar
                position += ConstantReader.ReadInt(14600)
                currentChar = Mid(text, position, ConstantReader.ReadInt(14604))
            End While

            Return Trim(value)
        End If
    End Function

End Module
End Namespace
