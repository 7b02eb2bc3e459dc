Imports SolreRio.CommInterface
Imports SolreRio.IPInterface

Public Class LicenseTests
    <Fact>
    Public Sub ClassesBehindTheLicenceCheckConstructWithALicenceFilePath()
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "no-such-licence.lic")
        Assert.Equal("KASCII", New AsciiFrameReader(path).ToString())
        Assert.Equal("KDONGDO", New ClsDongDoAscii(path).ToString())
        Assert.Equal("SolreRio", New KUDPClient(path).ToString())
        Assert.NotNull(New ClsTCPClient(path))
        Assert.NotNull(New KTCPServer(path))
    End Sub
End Class
