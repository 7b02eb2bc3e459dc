Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports SolreRio.IPInterface

''' <summary>
''' The board is played by a UdpClient on 127.0.0.1; the client under test listens on a free port.
''' </summary>
Public Class KUDPClientTests
    ''' <summary>
    ''' This is the prefix of the periodic message carrying the output states, which several tests
    ''' skip.
    ''' </summary>
    Private Const Outputs As String = "KUDPSERVERDUT<,"

    Private Function FreePort() As Integer
        ' Binding to port 0 lets the system pick a free port. The socket is closed on return so
        ' the client can bind that port itself.
        Using probe As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Return CType(probe.Client.LocalEndPoint, IPEndPoint).Port
        End Using
    End Function

    ''' <summary>
    ''' Starts a client on a free port and a board that has sent it one message, so the client
    ''' answers that board.
    ''' </summary>
    Private Function StartWithBoard(ByRef board As UdpClient, ByRef port As Integer) As KUDPClient
        port = FreePort()
        Dim client As New KUDPClient(LicenseFile)
        client.StartServer(port)
        board = New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
        ' A three-second timeout makes a missing datagram fail the test with a SocketException
        ' instead of hanging.
        board.Client.ReceiveTimeout = 3000
        ' Every test then sends and receives on this same socket, the endpoint the client talks
        ' to.
        Send(board, port, "HELLO" & vbCr)
        Return client
    End Function

    Private Sub Send(ByVal board As UdpClient, ByVal port As Integer, ByVal text As String)
        Dim data As Byte() = Encoding.ASCII.GetBytes(text)
        board.Send(data, data.Length, New IPEndPoint(IPAddress.Loopback, port))
    End Sub

    Private Function Receive(ByVal board As UdpClient) As String
        Dim sender As New IPEndPoint(IPAddress.Any, 0)
        ' Receive fills sender with the source endpoint, which the tests ignore. Text is decoded
        ' as ASCII.
        Return Encoding.ASCII.GetString(board.Receive(sender))
    End Function

    ''' <summary>
    ''' The next datagram that is not the periodic output message.
    ''' </summary>
    Private Function ReceiveOtherThanOutputs(ByVal board As UdpClient) As String
        Dim text As String = Receive(board)
        ' This loops past any number of output messages. With the receive timeout set, it throws
        ' if no other datagram comes.
        While text.StartsWith(Outputs)
            text = Receive(board)
        End While
        Return text
    End Function

    <Fact>
    Public Sub StopServerReleasesThePortAndStopsSending()
        Dim board As UdpClient = Nothing, port As Integer
        Dim client As KUDPClient = StartWithBoard(board, port)
        ' The first datagram proves the client is sending before it is stopped.
        Assert.StartsWith(Outputs, Receive(board))
        client.StopServer()
        Threading.Thread.Sleep(100)
        ' Binding the same loopback port succeeds only once the client has released it. A failed
        ' bind throws and fails the test.
        Using rebound As New UdpClient(New IPEndPoint(IPAddress.Loopback, port))
        End Using
        ' Datagrams sent before the stop are drained first. A further receive must then time out,
        ' showing the periodic sending has ended.
        While board.Available > 0
            Receive(board)
        End While
        board.Client.ReceiveTimeout = 1500
        Assert.Throws(Of SocketException)(Function() Receive(board))
        board.Dispose()
    End Sub

    <Fact>
    Public Sub BoardMessagesUpdateInputsGaugesAndTemperatures()
        Dim board As UdpClient = Nothing, port As Integer
        Dim client As KUDPClient = StartWithBoard(board, port)
        ' One datagram: an empty message, then two messages; the second one's TMP is taken last.
        Send(board, port, vbCr & "DIN<1001000000000001>APG<1.5,-2.25,3,4,5,6,7,8,9>" & vbCr & "TMP<21.5,22,23,24,25>ENC<100,200>ADC<0.5,0.6>MOD<50,60>" & vbCr)
        ' TMP index 3 is the fourth value, 24, from the last message, so waiting on it means the
        ' whole datagram has been parsed.
        Assert.True(WaitFor(Function() CSng(client.GetTemperatureValue(3)) = 24.0F))
        ' Inputs are numbered from 1, and input n takes the n-th digit. The 1s at digits 1, 4 and
        ' 16 set inputs 1, 4 and 16, while 0 and 17 fall outside the range and read False.
        Assert.Equal({False, True, False, False, True, False, True, False},
                     {client.GetDigitalInput(0), client.GetDigitalInput(1), client.GetDigitalInput(2), client.GetDigitalInput(3), client.GetDigitalInput(4), client.GetDigitalInput(15), client.GetDigitalInput(16), client.GetDigitalInput(17)})
        ' Gauges are zero-based: index 0 is 1.5 and index 7 is the eighth value, 8. Index 8
        ' returns -1 even though a ninth value was sent.
        Assert.Equal({-1.0F, 1.5F, -2.25F, 8.0F, -1.0F}, {CSng(client.GetAPGValue(-1)), CSng(client.GetAPGValue(0)), CSng(client.GetAPGValue(1)), CSng(client.GetAPGValue(7)), CSng(client.GetAPGValue(8))})
        ' Temperatures also start at 0. Index 4 returns -1 even though a fifth value, 25, was
        ' sent.
        Assert.Equal({-1.0F, 21.5F, 22.0F, 24.0F, -1.0F}, {CSng(client.GetTemperatureValue(-1)), CSng(client.GetTemperatureValue(0)), CSng(client.GetTemperatureValue(1)), CSng(client.GetTemperatureValue(3)), CSng(client.GetTemperatureValue(4))})
        client.StopServer()
        board.Dispose()
    End Sub

    <Fact>
    Public Sub SendsTheOutputStatesEvery500Ms()
        Dim board As UdpClient = Nothing, port As Integer
        Dim client As KUDPClient = StartWithBoard(board, port)
        Assert.Equal(0, client.OperateDout(1, True))
        Assert.Equal(0, client.OperateDout(16, True))
        Assert.Equal(0, client.OperateDout(3, True))
        Assert.Equal(0, client.OperateDout(3, False))
        ' Outputs 0, 17, 27 and 28 are refused with 1. Output 3, set and then cleared, leaves its
        ' digit at 0.
        Assert.Equal({1, 1, 1, 1}, {client.OperateDout(0, True), client.OperateDout(17, True), client.OperateDout(27, True), client.OperateDout(28, True)})
        ' Output n takes digit n, so outputs 1 and 16 give the first and last 1s.
        Dim expected As String = Outputs & "1000000000000001" & vbCr
        ' Earlier periodic messages may predate the changes, so the test skips to the first one
        ' with the expected states. The next message must match as well, showing the states are
        ' sent again.
        Dim text As String = Receive(board)
        While text <> expected
            text = Receive(board)
        End While
        Assert.Equal(expected, Receive(board))
        client.StopServer()
        board.Dispose()
    End Sub

    <Fact>
    Public Sub SetFilterDepthSendsDepthsFrom4To32()
        Dim board As UdpClient = Nothing, port As Integer
        Dim client As KUDPClient = StartWithBoard(board, port)
        ' The first output message is read so the client has surely started its periodic sending.
        Receive(board)
        ' Depths 3 and 33 send nothing, so the only other messages are for 4 and 32, in that
        ' order.
        client.SetFilterDepth(3)
        client.SetFilterDepth(4)
        client.SetFilterDepth(33)
        client.SetFilterDepth(32)
        Assert.Equal("KUDPSERVERSPF<4" & vbCr, ReceiveOtherThanOutputs(board))
        Assert.Equal("KUDPSERVERSPF<32" & vbCr, ReceiveOtherThanOutputs(board))
        client.StopServer()
        board.Dispose()
    End Sub

    <Fact>
    Public Sub SendStringOnUDPSendsToTheBoard()
        Dim board As UdpClient = Nothing, port As Integer
        Dim client As KUDPClient = StartWithBoard(board, port)
        Receive(board)
        ' The text arrives exactly as given, without the prefix the client puts on its own
        ' messages.
        client.SendStringOnUDP("MOD<50>" & vbCr)
        Assert.Equal("MOD<50>" & vbCr, ReceiveOtherThanOutputs(board))
        client.StopServer()
        board.Dispose()
    End Sub
End Class
