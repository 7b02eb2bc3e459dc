Imports SolreRio.CommInterface

''' <summary>
''' Reads frames of three values separated by ";" and ending in CR LF from the serial port named on
''' the command line, and prints each new frame's values for 30 seconds.
''' Usage: dotnet run --project example -- PORT [LICENCE-FILE]
''' </summary>
Module Program
    Function Main(ByVal args As String()) As Integer
        If args.Length < 1 Then
            Console.WriteLine("Usage: Example PORT [LICENCE-FILE]")
            Return 2
        End If
        Dim reader As New AsciiFrameReader(If(args.Length > 1, args(1), "licence.lic"))
        reader.ConfigureASCII(__DATADIR.INPUT, vbCrLf, 0, 3, ";"c)
        Dim result As Integer = reader.OpenPort(args(0), 9600)
        If result <> __ErrorCodes.NoError Then
            Console.WriteLine("OpenPort failed: " & CType(result, __ErrorCodes).ToString())
            Return 1
        End If
        Dim watch As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        While watch.Elapsed.TotalSeconds < 30
            If reader.NewFrameAvailable Then
                reader.NewFrameAvailable = False
                Console.WriteLine("Values: " & reader.GetValue(0) & " | " & reader.GetValue(1) & " | " & reader.GetValue(2))
            End If
            Threading.Thread.Sleep(50)
        End While
        reader.ClosePort()
        Return 0
    End Function
End Module
