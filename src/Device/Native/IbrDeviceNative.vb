' Declares the managed entry points into the native IBR_DDK.DLL library so the rest of the
' assembly can call it through platform invoke. Each Shared function has an empty body. The
' runtime loads the DLL on the first call and sends each call to the export named in EntryPoint.
' Scalar results come back through ByRef parameters, which are passed as pointers that the native
' code writes into. The Integer return value is handed back to the caller as the native code gives
' it. Several exports take no handle or module number, so the library itself keeps state between
' calls.
Option Explicit On

Imports System.Runtime.InteropServices

Namespace Device.Native
''' <summary>
''' Friend limits these declarations to this assembly. Every member is Shared, so callers never
''' create an instance.
''' </summary>
Friend Class IbrDeviceNative

    ' Device setup and status functions
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_Setup")> _
    Public Shared Function Device_Setup(ByVal deviceType As Integer, ByVal fileName As String, ByVal hWnd As IntPtr, ByVal title As String) As Integer
    End Function
    ''' <summary>
    ''' The EntryPoint string must match the export name exactly, but the VB method name can be
    ''' changed freely. No CharSet is set, so String arguments are marshalled as ANSI. The library
    ''' writes the name into the buffer of name, so the caller gives it the capacity to hold it.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_GetName")> _
    Public Shared Function Device_GetName(ByVal deviceType As Integer, ByVal fileName As String, ByVal moduleNo As Integer, ByVal subChannel As Integer, ByVal port As Integer, ByVal name As System.Text.StringBuilder) As Integer
    End Function
    ''' <summary>
    ''' Device_CloseSetup takes no argument, so any state this call creates is kept inside the
    ''' library.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_OpenSetup")> _
    Public Shared Function Device_OpenSetup(ByVal fileName As String) As Integer
    End Function
    ''' <summary>
    ''' A Sub maps to a void export, so no status reaches the caller.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_CloseSetup")> _
    Public Shared Sub Device_CloseSetup()
    End Sub
    ''' <summary>
    ''' index is a VB Long, which is 64 bits wide. The single byte that is read is written through
    ''' the ByRef pointer.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_GetChar")> _
    Public Shared Function Device_GetChar(ByVal index As Long, ByRef value As Byte) As Integer
    End Function
    ''' <summary>
    ''' Same shape as Device_GetChar, but it fills a 32-bit Integer.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_GetInt")> _
    Public Shared Function Device_GetInt(ByVal index As Long, ByRef value As Integer) As Integer
    End Function
    ''' <summary>
    ''' Single maps to a 4-byte float.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_GetFloat")> _
    Public Shared Function Device_GetFloat(ByVal index As Long, ByRef value As Single) As Integer
    End Function
    ''' <summary>
    ''' The setters pass value by value, so nothing comes back except the Integer result.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_SetChar")> _
    Public Shared Function Device_SetChar(ByVal index As Long, ByVal value As Byte) As Integer
    End Function
    ''' <summary>
    ''' Same shape as Device_SetChar, with a 32-bit Integer value.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_SetInt")> _
    Public Shared Function Device_SetInt(ByVal index As Long, ByVal value As Integer) As Integer
    End Function
    ''' <summary>
    ''' Same shape as Device_SetChar, with a 4-byte Single value.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_SetFloat")> _
    Public Shared Function Device_SetFloat(ByVal index As Long, ByVal value As Single) As Integer
    End Function
    ''' <summary>
    ''' hWnd and hInstance are raw handles passed as IntPtr, so their width follows the bitness of
    ''' the process.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_Init")> _
    Public Shared Function Device_Init(ByVal deviceType As Integer, ByVal fileName As String, ByVal hWnd As IntPtr, ByVal hInstance As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' Takes the same arguments as Device_Init plus flags, which is 64 bits wide because it is
    ''' declared Long.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_InitEx")> _
    Public Shared Function Device_InitEx(ByVal deviceType As Integer, ByVal fileName As String, ByVal hWnd As IntPtr, ByVal hInstance As IntPtr, ByVal flags As Long) As Integer
    End Function
    ''' <summary>
    ''' Takes no arguments, so it acts on whatever state the init calls left inside the library.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_DeInit")> _
    Public Shared Function Device_DeInit() As Integer
    End Function
    ''' <summary>
    ''' Passes seven Integer options by value and returns nothing.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_PreInit")> _
    Public Shared Sub Device_PreInit(ByVal option1 As Integer, ByVal option2 As Integer, ByVal option3 As Integer, ByVal option4 As Integer, ByVal option5 As Integer, ByVal option6 As Integer, ByVal option7 As Integer)
    End Sub
    ''' <summary>
    ''' moduleNo selects the module, and the Integer result is returned as the native code gives it.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_CheckInitCal")> _
    Public Shared Function Device_CheckInitCal(ByVal moduleNo As Integer) As Integer
    End Function
    ''' <summary>
    ''' Both parts of the version come back through ByRef Integers. There is no return value.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_GetVersion")> _
    Public Shared Sub Device_GetVersion(ByRef major As Integer, ByRef minor As Integer)
    End Sub

    ' Device operations
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_Trigger")> _
    Public Shared Function Device_Trigger(ByVal moduleNo As Integer, ByVal triggerType As Integer, ByVal subChannel As Integer) As Integer
    End Function
    ''' <summary>
    ''' The value that is read is written into the ByRef Double.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_Value")> _
    Public Shared Function Device_Value(ByVal moduleNo As Integer, ByVal index As Integer, ByRef value As Double) As Integer
    End Function
    ''' <summary>
    ''' Besides the return value, three outputs come back by reference: value, state and errorCode.
    ''' mode and timeout go in by value.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_ValueEx")> _
    Public Shared Function Device_ValueEx(ByVal moduleNo As Integer, ByVal index As Integer, ByVal mode As Integer, ByRef value As Double, ByRef state As Integer, ByVal timeout As Integer, ByRef errorCode As Integer) As Integer
    End Function
    ''' <summary>
    ''' Unlike in Device_Value, index is ByRef here, so the native code can write back an index
    ''' along with the value.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_Collect")> _
    Public Shared Function Device_Collect(ByVal moduleNo As Integer, ByRef index As Integer, ByRef value As Double) As Integer
    End Function
    ''' <summary>
    ''' Takes only the module number.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_Latch")> _
    Public Shared Function Device_Latch(ByVal moduleNo As Integer) As Integer
    End Function
    ''' <summary>
    ''' Same signature as Device_Value.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_Read")> _
    Public Shared Function Device_Read(ByVal moduleNo As Integer, ByVal index As Integer, ByRef value As Double) As Integer
    End Function
    ''' <summary>
    ''' state is passed by value as an Integer.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_AdressOnOff")> _
    Public Shared Function Device_AdressOnOff(ByVal moduleNo As Integer, ByVal index As Integer, ByVal state As Integer) As Integer
    End Function
    ''' <summary>
    ''' nominal goes in as a Double, while the result comes back in factor as a 4-byte Single.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_AdjInput")> _
    Public Shared Function Device_AdjInput(ByVal moduleNo As Integer, ByVal index As Integer, ByVal subChannel As Integer, ByVal nominal As Double, ByRef factor As Single) As Integer
    End Function
    ''' <summary>
    ''' All arguments go in by value, so only the Integer result comes back.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_DigFilter")> _
    Public Shared Function Device_DigFilter(ByVal moduleNo As Integer, ByVal index As Integer, ByVal value As Double, ByVal filterType As Integer, ByVal filterDepth As Integer) As Integer
    End Function
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_Inp")> _
    Public Shared Function Device_Inp(ByVal moduleNo As Integer, ByVal inputPort As Integer, ByVal data As Integer) As Integer
    End Function
    ''' <summary>
    ''' port and data are 32-bit Integers passed by value.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_Out")> _
    Public Shared Function Device_Out(ByVal moduleNo As Integer, ByVal port As Integer, ByVal data As Integer) As Integer
    End Function
    ''' <summary>
    ''' The three parameters are VB Longs, so each one is passed as a 64-bit value.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_SendCommand")> _
    Public Shared Function Device_SendCommand(ByVal moduleNo As Integer, ByVal index As Integer, ByVal command As Integer, ByVal param1 As Long, ByVal param2 As Long, ByVal param3 As Long) As Integer
    End Function
    ''' <summary>
    ''' The limits are Doubles, and mode and limitMode are separate Integer selectors.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_LimitCheck")> _
    Public Shared Function Device_LimitCheck(ByVal moduleNo As Integer, ByVal index As Integer, ByVal mode As Integer, ByVal lowerLimit As Double, ByVal upperLimit As Double, ByVal limitMode As Integer) As Integer
    End Function
    ''' <summary>
    ''' A String is passed in only, so any changes the native code makes do not flow back.
    ''' Device_Input uses a StringBuilder for that.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_Print")> _
    Public Shared Function Device_Print(ByVal moduleNo As Integer, ByVal text As String) As Integer
    End Function
    ''' <summary>
    ''' maxLength is a Byte, so it cannot exceed 255. The text read is written into the buffer of
    ''' text, which needs room for maxLength characters.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_Input")> _
    Public Shared Function Device_Input(ByVal moduleNo As Integer, ByVal position As Long, ByVal maxLength As Byte, ByVal options As Long, ByVal text As System.Text.StringBuilder) As Integer
    End Function

    ' Gage functions
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_GageValue")> _
    Public Shared Function Device_GageValue(ByVal gage As Integer, ByRef value As Double) As Integer
    End Function
    ''' <summary>
    ''' Takes no arguments, unlike the other gage calls, which each take a gage number.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_GageLatch")> _
    Public Shared Function Device_GageLatch() As Integer
    End Function
    ''' <summary>
    ''' Same signature as Device_GageValue.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_GageRead")> _
    Public Shared Function Device_GageRead(ByVal gage As Integer, ByRef value As Double) As Integer
    End Function
    ''' <summary>
    ''' masterValue goes in, and the resulting offset is written into the ByRef Double.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_ZeroAdj")> _
    Public Shared Function Device_ZeroAdj(ByVal gage As Integer, ByVal masterValue As Double, ByRef offset As Double) As Integer
    End Function
    ''' <summary>
    ''' Only the gage number is passed.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_ResetAdj")> _
    Public Shared Function Device_ResetAdj(ByVal gage As Integer) As Integer
    End Function
    ''' <summary>
    ''' The Win_ calls pass a window handle as IntPtr and a title string, both by value.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_Win_MechAdj")> _
    Public Shared Function Device_Win_MechAdj(ByVal gage As Integer, ByVal hWnd As IntPtr, ByVal title As String) As Integer
    End Function
    ''' <summary>
    ''' Same signature as Device_Win_MechAdj.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_Win_ZeroAdj")> _
    Public Shared Function Device_Win_ZeroAdj(ByVal gage As Integer, ByVal hWnd As IntPtr, ByVal title As String) As Integer
    End Function
    ''' <summary>
    ''' Same signature as Device_Win_MechAdj.
    ''' </summary>
    <DllImport("IBR_DDK.DLL", EntryPoint:="Device_Win_Cal")> _
    Public Shared Function Device_Win_Cal(ByVal gage As Integer, ByVal hWnd As IntPtr, ByVal title As String) As Integer
    End Function

End Class
End Namespace
