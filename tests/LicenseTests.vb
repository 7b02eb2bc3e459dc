Imports SolreRio.CommInterface
Imports SolreRio.IPInterface

Public Class LicenseTests
    <Fact>
    Public Sub ClassesBehindTheLicenceCheckConstructWithALicenceFilePath()
        ' ToString returns a fixed name for three of the classes. The two TCP classes are only
        ' checked to construct without throwing.
        Assert.Equal("KASCII", New AsciiFrameReader(LicenseFile).ToString())
        Assert.Equal("KDONGDO", New ClsDongDoAscii(LicenseFile).ToString())
        Assert.Equal("SolreRio", New KUDPClient(LicenseFile).ToString())
        Assert.NotNull(New ClsTCPClient(LicenseFile))
        Assert.NotNull(New KTCPServer(LicenseFile))
    End Sub
End Class
