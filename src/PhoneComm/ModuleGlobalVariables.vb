' Holds the process-wide state for the phone communication layer and declares the native entry
' points it calls. Every field is Public in a Module, so any code in the program reads and writes
' the same single copy, with no locking. Field initializers run in the order written when the
' module is first touched, which creates the form and the four comm objects at that point. The
' Declare blocks bind three sequencer and link DLLs, a dial-up library and the kernel32 INI-file
' functions. Those calls return Integer status codes and pass text back through ByRef String
' buffers.
Namespace PhoneComm
Public Module ModuleGlobalVariables

#Region " Common Variables "

    ''' <summary>
    ''' Read from Application.StartupPath once, when the module initializes, and never refreshed
    ''' afterwards.
    ''' </summary>
    Public PhoneCommAppPath As String = Application.StartupPath
    ''' <summary>
    ''' Creating the form here means it exists before any code asks for it, as a side effect of the
    ''' first access to anything in this module.
    ''' </summary>
    Public FormMainPtr As New FormMain
    ''' <summary>
    ''' VB bounds are inclusive, so this holds 256 slots indexed 0 to 255. CRC_Array_Loaded starts
    ''' False, so code can tell whether the table has been filled yet.
    ''' </summary>
    Public CRC_Array(255) As String
    Public CRC_Array_Loaded As Boolean = False
    Public GarbageVariable As Integer = DefaultLogFiles
    Public IncludeSPPT As Boolean = True
    Public RSDLitePath As String = ""
    ''' <summary>
    ''' Stored as Single, not Integer, so fractional values can be assigned.
    ''' </summary>
    Public CmdTimeout As Single = 15
    ''' <summary>
    ''' Declared As Object, so member calls on these two are late-bound and are only checked at run
    ''' time.
    ''' </summary>
    Public EngineUtil As Object
    Public EngineGlobalStorage As Object
    Public SerialSpyState As Boolean
    Public GlobalDUNExceptionMessage As String
    Public SentATCommand As Boolean
    Public AnsGeneral As Integer

#End Region

#Region " Comm-Specific "

    Public CommP2K As New CommP2K
    Public CommQC As New CommQC
    Public CommQCPtr = CommQC
    Public CommMLink As New CommMLink
    Public CommLegacy As New CommLegacy

#End Region

#Region " Communication Variables "

    ''' <summary>
    ''' Carries no initializer, so it is 0 until assigned. The same holds for the other Integer
    ''' fields in this region that have no value after them.
    ''' </summary>
    Public mCOM_BaudRate As Integer
    Public mCOM_PortNumber As Integer
    Public DeviceNumber As Integer = 1
    Public SocketsIP As String = "192.168.0.254"
    ''' <summary>
    ''' USBInitializeSockets takes its port as Short, so any Integer port handed to it must stay
    ''' within Short's limit of 32767. The default of 11000 fits.
    ''' </summary>
    Public SocketsPort As Integer = 11000
    Public RestartPostDUN As Boolean = False
    Public RS232Override As Boolean = False
    Public FTM6050Mode As Boolean = False
    Public VirtualPort As Integer
    Public VirtualPortQC As Integer
    Public VirtualPortP2K As Integer
#End Region

#Region " Comm Variables "
    Public FlashResponse As String
    Public CommP2KPortOpened As Boolean = False
    Public CommQCPortOpened As Boolean = False
    Public ClearBuffer As Boolean = True
    Public TempBufferData As String = ""
    Public CommandFormat As String = "P2K"
#End Region

#Region " Logging Variables "

    Public PhoneCommLogging As Boolean = False

#End Region

#Region " Sequence Tag Variables "

    Public SequenceTagSent As String
    ''' <summary>
    ''' Starts at -1, not 0, so a value that was never assigned differs from a real zero.
    ''' </summary>
    Public SequenceTag As Integer = -1

#End Region

#Region " RSD Variables "

    Public WindowState As Integer = 0
    Public GNPODriverInitialized As Boolean = False
    ''' <summary>
    ''' Long is 64-bit in VB.NET, matching the Long Handle parameter of PSTInitialize.
    ''' </summary>
    Public WindowHandle As Long = 0
    Public PSTDriverInitialized As Boolean = False
    Public MLinkDriverInitialized As Boolean = False
    ''' <summary>
    ''' Starts as an empty string, not Nothing, so text can be appended to it without a null check.
    ''' </summary>
    Public ScriptBuffer As String = ""
    Public SaveCommandtoScriptBuffer As Boolean = False
    Public P2KViaQC As Boolean = False

#End Region

#Region " Version Variables "
    ''' <summary>
    ''' Each version string starts as "Unknown", so readers get printable text instead of Nothing
    ''' until a real version is stored.
    ''' </summary>
    Public GNPODriverVersion As String = "Unknown"
    Public PSTDriverVersion As String = "Unknown"
    Public MLinkDriverVersion As String = "Unknown"
    Public TorlalioDriverInstallerVersion As String = "Unknown"
    Public DataCardTorlalioDriverInstallerVersion As String = "Unknown"
    Public PhonecommVersion As String = "Unknown"
    Public PSTWrapperVersion As String = "Unknown"
    Public BRPhoneCommVersion As String = "Unknown"
#End Region

#Region " Conversion Variables "

    ''' <summary>
    ''' Left without initializers, so both strings are Nothing until first assigned.
    ''' </summary>
    Public CommMode As String
    Public OldCommMode As String
    ''' <summary>
    ''' The three timing fields are Single and carry no initializer, so they start at 0.
    ''' </summary>
    Public CommandExecutionTime As Single
    Public CommandStartTime As Single
    Public CommandEndTime As Single
    Public IntResponse As Integer
    Public CommandTypeSent As String
    Public UseReadFunction As Integer
    Public TriggerMCUDSPLogBuf As String
    Public TriggerMCUDSPLogBufSize As Integer
    Public DesiredDeviceType As Integer
    Public SequenceID As Integer
    Public TransportType As Integer
    Public TCProtocolType As Integer

#End Region

#Region " RSD Functions "

    '------------------- GNPO interface --------------------
    Declare Function USBInitialize Lib "cusbcsequencer.dll" (ByVal Mode As Short, ByVal WindowState As Short) As Integer
    ''' <summary>
    ''' Declare passes ByRef String as ANSI text, and the native side can write back into it. nPort
    ''' and WindowState are Short, so they take narrower ranges than the Integer fields that feed
    ''' them.
    ''' </summary>
    Declare Function USBInitializeSockets Lib "cusbcsequencer.dll" (ByRef szIP As String, ByVal nPort As Short, ByVal nMode As Short, ByVal WindowState As Short) As Integer
    Declare Function USBShutdown Lib "cusbcsequencer.dll" () As Integer
    Declare Function USBGetInterfaceHandle Lib "cusbcsequencer.dll" () As Integer
    Declare Function USBWriteData Lib "cusbcsequencer.dll" (ByRef szData As String) As Integer
    ''' <summary>
    ''' BufferSize and TimeOut are Short here, while the PST and M-Link read calls below use Integer
    ''' for the same roles.
    ''' </summary>
    Declare Function USBReadData Lib "cusbcsequencer.dll" (ByRef szData As String, ByVal BufferSize As Short, ByVal TimeOut As Short, ByRef szStop As String) As Integer
    Declare Function USBFlashFile Lib "cusbcsequencer.dll" (ByRef szFilePath As String) As Integer
    Declare Function USBClearInputBuffer Lib "cusbcsequencer.dll" () As Integer
    Declare Function GetIPandPort Lib "cusbcsequencer.dll" (ByRef szIP As String, ByRef szPort As String) As Integer

    '------------------- PST interface --------------------
    Declare Function PSTInitialize Lib "pstinterface.dll" (ByVal Mode As Integer, ByVal Handle As Long) As Integer
    Declare Function PSTShutdown Lib "pstinterface.dll" () As Integer
    Declare Function PSTWriteData Lib "pstinterface.dll" (ByRef szData As String, ByVal CommandLength As Integer, ByVal DeviceID As Integer) As Integer
    ''' <summary>
    ''' BufferSize is ByRef, so the DLL can report how much it actually returned through the same
    ''' variable.
    ''' </summary>
    Declare Function PSTReadData Lib "pstinterface.dll" (ByRef szData As String, ByRef BufferSize As Integer, ByVal TimeOut As Integer, ByVal ReadType As Integer, ByVal DeviceID As Integer) As Integer
    Declare Function PSTGetIPandPort Lib "pstinterface.dll" (ByRef szIP As String, ByRef szPort As String, ByVal DeviceID As Integer) As Integer
    Declare Function PSTGetDeviceDescriptor Lib "pstinterface.dll" (ByRef szDescr As String, ByVal DeviceID As Integer) As Integer
    Declare Function PSTGetUSBDeviceDescriptor Lib "pstinterface.dll" (ByRef szDescr As String, ByVal iSize As Integer, ByVal DeviceID As Integer) As Integer
    Declare Function PSTSetupModem Lib "pstinterface.dll" (ByVal DeviceID As Integer) As Integer
    Declare Function PSTSwitchUSBConfig Lib "pstinterface.dll" (ByVal DeviceID As Integer, ByVal Mode As Integer) As Integer
    Declare Function PSTGetDeviceListString Lib "pstinterface.dll" (ByRef devListStr As String, ByVal iSize As Integer) As Integer
    Declare Function PSTGetCmdExecTime Lib "pstinterface.dll" (ByRef cmdTime As String) As Integer
    Declare Function PSTGetUSBTransport Lib "pstinterface.dll" (ByRef Transport As Integer, ByVal devId As Integer, ByRef Protocol As Integer, ByVal devType As Integer) As Integer
    Declare Function PSTChangeCommMode Lib "pstinterface.dll" (ByVal mode As Integer) As Integer
    Declare Function PSTGetInterfaceNumber Lib "pstinterface.dll" (ByRef interface_number As Integer) As Integer

    ''' <summary>
    ''' Maps a numeric status returned by the PST calls to text written into ErrorDescription.
    ''' M_LinkGetErrorStr below does the same for M-Link.
    ''' </summary>
    Declare Function PSTGetErrorStr Lib "pstinterface.dll" (ByVal ErrorNumber As Integer, ByRef ErrorDescription As String) As Integer
    Declare Function PSTSetATCommandDestination Lib "pstinterface.dll" (ByVal Destination As Integer) As Integer

    '------------------- M-Link interface --------------------
    Declare Function M_LinkStart Lib "M-Link.dll" (ByVal UsbModSw As Integer, ByVal lgState As Integer, ByVal logBufSz As Integer, ByRef lgFileNm As String, ByVal lgFilSz As Integer, ByRef trgDatS As String, ByVal trgDatSz As Integer) As Integer
    Declare Function M_LinkStop Lib "M-Link.dll" () As Integer
    Declare Function M_LinkSendTestCmd Lib "M-Link.dll" (ByRef tcDataIn As String, ByVal DeviceID As Integer, ByVal CommandType As Integer) As Integer
    ''' <summary>
    ''' tcDataSz and tcDatQueue are ByRef, so the call reports the received size and the queue value
    ''' back to the caller.
    ''' </summary>
    Declare Function M_LinkRecvTestCmd Lib "M-Link.dll" (ByRef tcDataRec As String, ByRef tcDataSz As Integer, ByVal TimeOut As Integer, ByRef tcDatQueue As Integer, ByVal DeviceID As Integer, ByVal CommandType As Integer) As Integer
    ''' <summary>
    ''' Its ByRef outputs match the TransportType, SequenceID and TCProtocolType fields above, so
    ''' those fields can be passed straight in.
    ''' </summary>
    Declare Function M_LinkGetUSBTransport Lib "M-Link.dll" (ByRef TransportType As Integer, ByRef SequenceID As Integer, ByVal DeviceType As Integer, ByVal DeviceID As Integer, ByRef TCProtocolType As Integer) As Integer
    Declare Function M_LinkGetCurrentBLANInfo Lib "M-Link.dll" (ByRef IP As String, ByRef Port As String, ByVal SeqID As Integer) As Integer
    Declare Function M_LinkGetErrorStr Lib "M-Link.dll" (ByVal ErrorNumber As Integer, ByRef ErrorDescription As String) As Integer
    Declare Function M_LinkGetDevStringDescr Lib "M-Link.dll" (ByVal DeviceID As Integer, ByRef Description As String, ByVal DescrType As Integer) As Integer
    Declare Function M_LinkGetVersParm Lib "M-Link.dll" (ByRef VERSION As String) As Integer
    Declare Function M_LinkGetDeviceList Lib "M-Link.dll" (ByRef List As String) As Integer
    Declare Function M_LinkGetLoggerConfig Lib "M-Link.dll" () As Integer
    Declare Function M_LinkSigExcepSetFile Lib "M-Link.dll" (ByRef Filename As String) As Integer
    ''' <summary>
    ''' Unlike the other declarations, this one returns a String instead of an Integer status code.
    ''' </summary>
    Declare Function M_LinkSigExcep Lib "M-Link.dll" (ByVal ErrorNumber As Integer) As String
    Declare Function M_LinkPollState Lib "M-Link.dll" (ByVal TimeOut As Integer, ByVal DesiredState As Integer) As Integer
    Declare Function M_LinkResetTCLogTimer Lib "M-Link.dll" () As Integer
    Declare Function M_LinkSetTCLogger Lib "M-Link.dll" (ByRef Filename As String, ByVal LoggerState As Integer) As Integer
    Declare Function M_LinkAddBLANIntfc Lib "M-Link.dll" (ByRef IP As String, ByRef Port As String, ByVal DeviceType As Integer) As Integer

    ' Old M-Link function calls
    Declare Function M_LinkTICommInit Lib "M-Link.dll" (ByRef WrapperPath As String, ByVal Port As Integer, ByVal BaudRate As Integer, ByVal TimeOut As Integer) As Integer
    Declare Function M_LinkTIExecCmd Lib "M-Link.dll" (ByRef CommandName As String, ByVal Param1 As Integer, ByVal Param2 As Integer, ByVal Param3 As Integer, ByRef Receivedata As String) As Integer
    Declare Function M_LinkTICommClose Lib "M-Link.dll" () As Integer
    Declare Function M_LinkGetTCExecTime Lib "M-Link.dll" (ByRef tcExecTime As String) As Integer

    Declare Function M_LinkSwitchUSBConfig Lib "M-Link.dll" (ByVal DeviceID As Integer, ByVal [type] As Integer) As Integer

    Declare Function DUNRequest Lib "DialUpNetworkAPI.dll" (ByVal DeviceId As Integer, ByVal iReqType As Integer, ByRef parms As String) As Integer
    Declare Function M_LinkPollForUSBRFTray Lib "M-Link.dll" (ByRef data As String, ByVal timeout As Integer) As Integer
    Declare Function M_LinkGetConfigDescriptor Lib "M-Link.dll" (ByVal DeviceID As Integer, ByRef descr As Integer, ByVal iparm As Integer, ByVal itype As Integer) As Integer

    ''' <summary>
    ''' The byte count is passed explicitly with the data. On receive, len is ByRef so the DLL
    ''' returns how many bytes arrived.
    ''' </summary>
    Declare Function M_LinkSendBinData Lib "M-Link.dll" (ByRef data As String, ByVal Len As Integer, ByVal DeviceID As Integer) As Integer
    Declare Function M_LinkRecvBinData Lib "M-Link.dll" (ByRef data As String, ByRef len As Integer, ByVal timeout As Integer, ByVal DeviceID As Integer) As Integer
    ''' <summary>
    ''' Takes only a DeviceID and has a matching close call. Nothing in this module tracks whether a
    ''' handle is open.
    ''' </summary>
    Declare Function M_LinkOpenBinHandle Lib "M-Link.dll" (ByVal DeviceID As Integer) As Integer
    Declare Function M_LinkCloseBinHandle Lib "M-Link.dll" (ByVal DeviceID As Integer) As Integer

    Declare Function M_LinkDUNRequest Lib "M-Link.dll" (ByVal DeviceId As Integer, ByVal iReqType As Integer, ByRef parms As String) As Integer

#End Region

#Region " API Calls "

    ''' <summary>
    ''' The A aliases select the ANSI Win32 versions. The caller must pre-size sReturnedString to
    ''' lSize characters. The Short return is the number of characters copied, which is limited to
    ''' 32767.
    ''' </summary>
    Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByRef sSectionName As String, ByRef sKeyName As String, ByRef sDefault As String, ByRef sReturnedString As String, ByVal lSize As Short, ByRef sFileName As String) As Short
    Declare Function GetPrivateProfileSection Lib "kernel32" Alias "GetPrivateProfileSectionA" (ByRef sSectionName As String, ByRef sReturnedString As String, ByVal lSize As Short, ByRef sFileName As String) As Short

    ''' <summary>
    ''' The Win32 contract for these two returns nonzero on success and zero on failure.
    ''' </summary>
    Declare Function WritePrivateProfileSection Lib "kernel32" Alias "WritePrivateProfileSectionA" (ByRef sSectionName As String, ByRef sString As String, ByRef sFileName As String) As Short
    Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByRef sSectionName As String, ByRef sKeyName As String, ByRef sString As String, ByRef sFileName As String) As Short

#End Region

End Module
End Namespace
