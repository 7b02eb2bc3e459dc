' Makes construction of this server class depend on a license-file check under the code
' "KTCPSERVER".
Imports Device.Native

Namespace SolreRio.IPInterface
Public Class KTCPServer
    Private Const LICENSE_CODE As String = "KTCPSERVER"
    Private LicenseOK As Boolean

    Public Sub New(ByVal LicenseFile As String)
        ' A failed check throws, so no instance is returned.
        If LicenseChecker.ValidateLicenseFile(LicenseFile, LICENSE_CODE) = False Then
            LicenseOK = False
            Throw New Exception("Missing License File!")
        End If

        LicenseOK = True
    End Sub

End Class
End Namespace
