' Wraps a native measuring-device library behind a license check made at construction. A valid
' license sets the language and key that Setup and Init pass to the native calls, and each of
' those calls Device_DeInit before setting the device up again. ReadValue fetches one probe
' reading and keeps the latest successful value per probe number in a dictionary that callers can
' read or replace.
Imports Device.Native

Namespace SolreRio.CommInterface
    Public Class KIBR


        Private Const ModuleName As String = "KIBR"

        ' Declare Private Member
        Private LicenseActivated As Boolean
        Private ProbeValue As Double
        Private LastProbeValues As New Dictionary(Of Int16, Double)
        Private LicenseKey As String
        Private IBRLang As IBRLanguage = IBRLanguage.English

        ' Constructor
        Public Sub New(ByVal LicenseFile As String, Optional ByVal Language As IBRLanguage = CommInterface.IBRLanguage.English)
            ' A failed check throws, so no instance is returned. Only a passing check stores the
            ' language and license key.
            If LicenseChecker.ValidateLicenseFile(LicenseFile, StringTable.ReadString(257)) = False Then
                LicenseActivated = False

                Throw New System.Exception(StringTable.ReadString(86))

            Else
                LicenseActivated = True

                IBRLang = Language
                LicenseKey = StringTable.ReadString(266)
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return StringTable.ReadString(257)
        End Function

        ''' <summary>
        ''' Returns the same dictionary object that ReadValue updates, not a copy. A replacement set
        ''' here must not be Nothing, or the next successful ReadValue throws on ContainsKey.
        ''' </summary>
        Public Property LastProbeValue As Dictionary(Of Int16, Double)
            Get
                Return LastProbeValues
            End Get
            Set(value As Dictionary(Of Int16, Double))
                LastProbeValues = value
            End Set
        End Property

        Public Sub Setup(ByVal parentWindowHandle As IntPtr)
            If LicenseActivated = False Then Exit Sub

            Try
                IbrDeviceNative.Device_DeInit()

                IbrDeviceNative.Device_Setup(CInt(IBRLang), LicenseKey, parentWindowHandle, "")
            Catch ex As Exception
                ' Throw on its own rethrows the exception with its original stack trace intact.
                Throw
            End Try

        End Sub

        Public Sub Init(ByVal parentWindowHandle As IntPtr)
            If LicenseActivated = False Then Exit Sub

            Try
                IbrDeviceNative.Device_DeInit()

                ' Init passes the parent window handle for both handle arguments, while Setup
                ' passes it once, followed by an empty string.
                IbrDeviceNative.Device_Init(CInt(IBRLang), LicenseKey, parentWindowHandle, parentWindowHandle)
            Catch ex As Exception
                Throw
            End Try

        End Sub

        Public Function ReadValue(ByVal probeNo As Int16) As Double
            If LicenseActivated = False Then Return 0.0

            Dim ret As Double = 0.0

            ' On success the ProbeValue field is stored under probeNo, overwriting any earlier
            ' reading, and returned. On failure 0.0 is returned and the dictionary is left
            ' unchanged, so 0.0 alone does not tell a failed read from a real zero.
            If IbrDeviceNative.Device_Value(0, probeNo, ProbeValue) Then
                If LastProbeValues.ContainsKey(probeNo) Then
                    LastProbeValues(probeNo) = ProbeValue
                Else
                    LastProbeValues.Add(probeNo, ProbeValue)
                End If
                ret = ProbeValue
            End If

            Return ret
        End Function

        Public Sub ZeroSetting(ByVal parentWindowHandle As IntPtr)
            ' Unlike the other device calls, this one is not gated on LicenseActivated.
            IbrDeviceNative.Device_Win_MechAdj(0, parentWindowHandle, "")
        End Sub

    End Class
End Namespace
