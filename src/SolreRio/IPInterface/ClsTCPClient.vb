' Holds the state of a TCP client to a device: fixed-size buffers for encoder counts, digital and
' frequency-switch inputs with edge flags, destination IDs, PRBS values, peak gains, temperatures
' and ADC voltages, each group paired with a constant string such as "ENC<". Connection fields,
' Mutex fields and a timer sit beside them. The constructor is the one method with code. It checks
' a license file and throws on failure, so no instance exists unless that check passes.
Imports System.Net.Sockets
Imports System.Threading
Imports System.IO
Imports Device.Native

Namespace SolreRio.IPInterface
Public Class ClsTCPClient
    Private Const LICENSE_CODE As String = "KTCPCLIENT"
    Private LicenseOK As Boolean

    'Encode Data
    Private Const CMD_ENC_STRING As String = "ENC<"
    Private Const MAX_CODER_NUM As Integer = 16
    ''' <summary>
    ''' VB array declarations give the upper index, so MAX_CODER_NUM - 1 yields exactly 16 elements,
    ''' 0 to 15. The other fixed arrays follow the same pattern, for example 64 DIN entries.
    ''' </summary>
    Private CODER(MAX_CODER_NUM - 1) As Int64
    Private CMD_ENC_MUTEX As Mutex

    'DIN
    Private Const CMD_DIN_STRING As String = "DIN<"
    Private Const MAX_DIN_NUM As Integer = 64
    Private DIN_NUM As Int16
    Private DIN(MAX_DIN_NUM - 1) As Int16
    Private DIN_STATUS As Byte
    Private din_rising(MAX_DIN_NUM - 1) As Int32
    Private din_falling(MAX_DIN_NUM - 1) As Boolean

    ''' <summary>
    ''' Public fields with 64 entries each, so callers can read and overwrite these edge flags
    ''' directly.
    ''' </summary>
    Public DINRisingEdge(MAX_DIN_NUM - 1) As Boolean
    Public DINFallingEdge(MAX_DIN_NUM - 1) As Boolean

    'Freq SW
    Private Const CMD_FSW_STRING As String = "FSW<"
    Private Const MAX_FSW_NUM As Integer = 6
    Private FSW_NUM As Int16
    Private FSW(MAX_FSW_NUM - 1) As Int16
    Private FSW_STATUS As Byte
    Private fsw_rising(MAX_FSW_NUM - 1) As Int32

    'Destination ID
    Private Const CMD_DUT_STRING As String = "DUT<"
    Private Const MAX_DUT_NUM As Integer = 64
    Private dut_rising(MAX_DUT_NUM - 1) As Int32
    Private DUT_ID As Int16
    Private dut_action As Boolean

    'PRBS
    Private Const CMD_PRB_STRING As String = "PRB<"
    Private Const MAX_PRBS_NUM As Integer = 32
    Private PRBS(MAX_PRBS_NUM - 1) As Single
    Private PRBS_CONTROL As Int16
    Private tag(MAX_PRBS_NUM - 1) As Int16
    Private PRB_STATUS As Byte
    Private CMD_PRB_MUTEX As Mutex

    'ADPeak Gain Record
    Private Const CMD_APG_STRING As String = "APG<"
    Private Const MAX_APG_NUM As Integer = 32
    Private ADPEAK_GAIN(MAX_APG_NUM - 1) As Single
    Private APEAK_GAIN_CONTROL As Int16
    Private apg_tag(MAX_APG_NUM - 1) As Int16
    Private APG_STATUS As Byte
    Private CMD_APG_MUTEX As Mutex

    'Temp Record
    Private Const CMD_TMP_STRING As String = "TMP<"
    Private Const MAX_TMP_NUM As Integer = 32
    Private TEMP(MAX_TMP_NUM - 1) As Single
    Private CMD_TEMP_MUTEX As Mutex
    'ADC Value
    Private Const CMD_ADC_STRING As String = "ADC<"
    Private Const MAX_ADC_NUM As Integer = 32
    Private VOLT(MAX_ADC_NUM - 1) As Single
    Private CMD_ADC_MUTEX As Mutex
    'General Parameters
    Private udpmsg As String
    Private Const BUF_LEN As Integer = 25000


    ''' <summary>
    ''' Declared with two dimensions but no bounds, so it stays Nothing until a ReDim sizes it, and
    ''' indexing it before then throws.
    ''' </summary>
    Private VECTOR_DATA(,) As Single
    Private VECTOR_TAG_POINT(,) As Int32

    Private VECTOR_TAG As Int16
    Private VECTOR_MAX_LEN As Int16
    Private VECTOR_DATA_CONTROL As Boolean = False
    Private IS_LOG_ENABLED As Boolean
    Private VECTOR_TAG_POINT_CNT As Int16
    Private DEV_ID As String
    Private IS_SOCKET_BUFFERING As Boolean = False
    Private IS_CS_STREAMING As Boolean = False
    Private CS_STREAM_FREQUENCY As Int16

    '/// <summary>
    '/// TCP Client socket.
    '/// </summary>
    Private tcpClient As TcpClient
    Private TCPListerningThread As Thread
    Private ServerIPAddress As String = ""
    Private ServerPort As String
    Private ConnectionMutex As Mutex
    Private IsTCPClientReadyToUse As Boolean = False
    Private curDevID As Int16 = 0
    Private IS_CS_CONNECTION_OK As Boolean = False

    ''' <summary>
    ''' WithEvents lets a method of this class handle the timer's Elapsed event through a Handles
    ''' clause; it stays Nothing until assigned.
    ''' </summary>
    Private WithEvents BaseTimer As Timers.Timer

    Public Sub New(ByVal LicenseFile As String)

        ' A False result aborts construction with an exception, so the caller gets no object, and
        ' LicenseOK = True is reached only after validation succeeds.
        If LicenseChecker.ValidateLicenseFile(LicenseFile, LICENSE_CODE) = False Then
            LicenseOK = False
            Throw New Exception("Missing License File!")
        End If

        LicenseOK = True
    End Sub

End Class
End Namespace
