Imports System.IO
Imports System.Text

' The classes under test poll from their own threads; run one test at a time so that their timing
' does not depend on the other tests' threads.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Helpers for tests that play a device: waiting for a condition and exchanging bytes on the
''' device end of a pseudo-terminal.
''' </summary>
Module DeviceHelpers
    Public Const LicenseFile As String = "no-such-licence.lic"

    ''' <summary>
    ''' Polls condition every 20 ms for up to five seconds; True once it holds.
    ''' </summary>
    Public Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        Dim watch As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        While watch.ElapsedMilliseconds < 5000
            If condition() Then Return True
            Threading.Thread.Sleep(20)
        End While
        Return condition()
    End Function

    Public Sub WriteText(ByVal device As Stream, ByVal text As String)
        Dim data As Byte() = Encoding.Latin1.GetBytes(text)
        device.Write(data, 0, data.Length)
        device.Flush()
    End Sub

    ''' <summary>
    ''' Reads exactly count bytes from the device end, failing after five seconds.
    ''' </summary>
    Public Function ReadBytes(ByVal device As Stream, ByVal count As Integer) As Byte()
        Dim data(count - 1) As Byte
        Dim reading As Task = Task.Run(Sub() device.ReadExactly(data, 0, count))
        Assert.True(reading.Wait(5000), "the device received fewer than " & count & " bytes")
        Return data
    End Function

    Public Function ReadText(ByVal device As Stream, ByVal count As Integer) As String
        Return Encoding.Latin1.GetString(ReadBytes(device, count))
    End Function
End Module
