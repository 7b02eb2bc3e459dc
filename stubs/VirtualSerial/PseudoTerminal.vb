' Stand-in for a serial device: a Linux pseudo-terminal pair. The program under test opens the
' terminal end (PortName) as its serial port; the device end (Device) is a Stream that plays the
' device, reading what the program sends and writing what the device answers.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles

Namespace VirtualSerial
    Public Class PseudoTerminal
        Implements IDisposable

        Private Const O_RDWR As Integer = 2
        Private Const O_NOCTTY As Integer = &O400

        <DllImport("libc", SetLastError:=True)>
        Private Shared Function posix_openpt(ByVal flags As Integer) As Integer
        End Function
        <DllImport("libc", SetLastError:=True)>
        Private Shared Function grantpt(ByVal fd As Integer) As Integer
        End Function
        <DllImport("libc", SetLastError:=True)>
        Private Shared Function unlockpt(ByVal fd As Integer) As Integer
        End Function
        <DllImport("libc", SetLastError:=True)>
        Private Shared Function ptsname(ByVal fd As Integer) As IntPtr
        End Function

        ''' <summary>
        ''' Path of the terminal end, e.g. /dev/pts/3, to be opened as a serial port.
        ''' </summary>
        Public ReadOnly PortName As String
        ''' <summary>
        ''' The device end: reads return what the program wrote to the port, writes reach the program.
        ''' </summary>
        Public ReadOnly Device As Stream

        Public Sub New()
            Dim fd As Integer = posix_openpt(O_RDWR Or O_NOCTTY)
            If fd < 0 OrElse grantpt(fd) <> 0 OrElse unlockpt(fd) <> 0 Then
                Throw New IOException("No pseudo-terminal: errno " & Marshal.GetLastWin32Error())
            End If
            PortName = Marshal.PtrToStringAnsi(ptsname(fd))
            Device = New FileStream(New SafeFileHandle(New IntPtr(fd), True), FileAccess.ReadWrite, 1)
        End Sub

        ''' <summary>
        ''' Closes the device end. Close the program's port first.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Device.Dispose()
        End Sub
    End Class
End Namespace
