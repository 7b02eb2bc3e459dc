' Stand-in for a serial device, to try the library by hand: it opens a pseudo-terminal, prints the
' port path for the program under test, sends each line typed here to that port followed by CR LF,
' and prints what the program sends back.
Imports System.Text

Namespace VirtualSerial
    Module Program
        Sub Main()
            Using terminal As New PseudoTerminal()
                Console.WriteLine("Port: " & terminal.PortName)
                Dim reader As New Threading.Thread(
                    Sub()
                        Dim buffer(255) As Byte
                        Try
                            Do
                                Dim count As Integer = terminal.Device.Read(buffer, 0, buffer.Length)
                                If count <= 0 Then Exit Do
                                Console.WriteLine("Received: " & Encoding.Latin1.GetString(buffer, 0, count).Replace(vbCr, "\r").Replace(vbLf, "\n"))
                            Loop
                        Catch ex As IO.IOException
                            ' The program closed its port.
                        End Try
                    End Sub)
                reader.IsBackground = True
                reader.Start()
                Dim line As String = Console.ReadLine()
                While line IsNot Nothing
                    Dim data As Byte() = Encoding.Latin1.GetBytes(line & vbCrLf)
                    terminal.Device.Write(data, 0, data.Length)
                    line = Console.ReadLine()
                End While
            End Using
        End Sub
    End Module
End Namespace
