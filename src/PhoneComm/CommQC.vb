Option Explicit On

Imports System.IO

Namespace PhoneComm
Public Class CommQC
  ''' <summary>
  ''' Keyed by the upper-cased command name from the second field of each table line.
  ''' </summary>
  Public QCCommandList As Collection

  ''' <summary>
  ''' The table is loaded here. A missing file leaves an empty collection rather than raising.
  ''' </summary>
  Public Sub New()
    Call Initialize_CommQC()
  End Sub


  Private Sub Initialize_CommQC()

    Dim TestLine, Opcode, Description As String
    Dim DelimitedParams() As String
    Dim Obj_Command_Line As ClassTestCommand
    Dim DataWidth As String
    Dim RxOpcode As String
    Dim CommandName As String

    Dim CommandExplanation As String

    QCCommandList = New Collection
    Try
      ' Each InStr result is nonzero when found, so the Or of the three selects the fixed
      ' shared-drive table. Otherwise the table is read from the application folder.
      If InStr(1, My.Application.Info.DirectoryPath, "\\view\", CompareMethod.Binary) Or _
         InStr(1, My.Application.Info.DirectoryPath, "syneto_test", CompareMethod.Binary) Or _
         InStr(1, My.Application.Info.DirectoryPath, "source_code", CompareMethod.Binary) Then 'We are executing in a test harness environment
        FileOpen(1, "Z:\syneto_test\generic_test_tools\drivers\Releases\qc.tci", OpenMode.Input)
      Else
        FileOpen(1, My.Application.Info.DirectoryPath & "\qc.tci", OpenMode.Input)
      End If
    Catch ex As Exception
      Try
        ' This is reached only when the first open raises. If this open also fails, QCCommandList
        ' stays empty, and every lookup by name in TESTCMD then ends in its error handler.
        FileOpen(1, My.Application.Info.DirectoryPath & "\..\..\vis\test_vis\drivers\driver_files\tci_files\qc.tci", OpenMode.Input)
      Catch ex2 As Exception
        Exit Sub
      End Try
    End Try

    ' The loop stops at an EOF line or when LineInput raises at end of file. A line with fewer
    ' than 8 fields, or a duplicate key, also raises, and every later line is silently skipped.
    Try
      Do
        TestLine = LineInput(1)
        ' Any line containing SEQ anywhere, in any field, is skipped.
        If InStr(1, TestLine, "SEQ") > 0 Then
          GoTo SkipLine
        End If

        If InStr(1, TestLine, "EOF") > 0 Then Exit Do

        DelimitedParams = Split(TestLine, vbTab)

        If DelimitedParams(2) = "" Then
          Opcode = ""
        Else
          ' This drops the first three characters and the last one: a 10-character field yields
          ' characters 4 to 9. A 4-character field gives "", and anything shorter raises, ending
          ' the load.
          Opcode = Mid(DelimitedParams(2), 4, Len(DelimitedParams(2)) - 4)
        End If

        If DelimitedParams(3) = "" Then
          RxOpcode = ""
        Else
          RxOpcode = Mid(DelimitedParams(3), 4, Len(DelimitedParams(3)) - 4)
        End If

        DataWidth = ""
        Description = ""
        If DelimitedParams.Length > 8 Then
          ' Fields 8 and 9 are optional, and double quotes are removed from them.
          DataWidth = Trim(DelimitedParams(8)).Replace("""", "")
        End If

        If DelimitedParams.Length > 9 Then
          Description = Trim(DelimitedParams(9)).Replace("""", "")
        End If

        ' Save command name
        Dim NameParts As String()
        ' The name is upper-cased to match the UCase lookups in TESTCMD. "Name-5" gives key NAME
        ' with "5" as the second value, and anything after a second dash is ignored.
        NameParts = Split(UCase(DelimitedParams(1)), "-")
        CommandName = Trim(NameParts(0))

        ' Save command explanation if there is one
        CommandExplanation = ""
        If NameParts.Length > 1 Then
          CommandExplanation = Trim(NameParts(1))
        End If

        Obj_Command_Line = New ClassTestCommand(CommandName, CommandExplanation, Opcode, RxOpcode, Trim(DelimitedParams(4)).Replace("""", ""), _
                                                Trim(DelimitedParams(5)).Replace("""", ""), Trim(DelimitedParams(6)).Replace("""", ""), _
                                                Trim(DelimitedParams(7)).Replace("""", ""), DataWidth, Description)


        ' Collection keys must be unique; a repeated name raises and stops loading at that line.
        QCCommandList.Add(Obj_Command_Line, CommandName)
SkipLine:
      Loop
    Catch ex3 As Exception
    End Try
    'Close the tci file
    FileClose(1)
  End Sub

  'Script Functions
  Public ReadOnly Property COM_DSRState() As Integer
    Get
      ' Returning a Boolean as Integer gives -1 for True and 0 for False.
      Return FormMainPtr.SerialPort.DsrHolding And True
    End Get
  End Property

  Public ReadOnly Property COM_IP_PORT() As String
    Get
      Return GetIPPort()
    End Get
  End Property

  Public ReadOnly Property COM_BaudRate() As Integer
    Get
      Return mCOM_BaudRate
    End Get
  End Property

  Public ReadOnly Property COM_PortNumber() As Integer
    Get
      Return mCOM_PortNumber
    End Get
  End Property

  Public ReadOnly Property COM_CmdTimeout() As Single
    Get
      Return CmdTimeout
    End Get
  End Property

  Public ReadOnly Property COM_Mode() As String
    Get
      Return CommMode
    End Get
  End Property

  Public ReadOnly Property Sockets_IP() As String
    Get
      Return SocketsIP
    End Get
  End Property

  Public ReadOnly Property Sockets_Port() As Integer
    Get
      Return SocketsPort
    End Get
  End Property

  Public ReadOnly Property Virtual_Port() As Integer
    Get
      Return VirtualPortQC
    End Get
  End Property

  Public ReadOnly Property Command_Format() As String
    Get
      Return CommandFormat
    End Get
  End Property

  Public ReadOnly Property Command_Execution_Time() As String
    Get
      Return CommandExecutionTime
    End Get
  End Property

  '**************************************
  'FUNCTION: SetupComPort
  'DESCRIPTION: Initializes the serial port with the selected port number and baud rate.  Displays the communication setup form.
  'INPUT PARAMETERS:  int PortNumber - the COM port number to setup
  '                   int BaudRate - the desired baud rate
  'RETURN VALUES: always returns 1
  '***************************************
  Public Function SetupComPort(ByVal PortNumber As Integer, ByVal BaudRate As Integer) As Integer

    SetupComPort = SetupPort(PortNumber, BaudRate)

  End Function

  '**************************************
  'FUNCTION: CloseComPort
  'DESCRIPTION: closes the serial port.  Need to call this if SetupComPort called.
  'INPUT PARAMETERS:  None
  'RETURN VALUES: always returns 1
  '***************************************
  Public Function CloseComPort() As Integer

    ' Port 0 with baud rate 0 is how the port is closed.
    CloseComPort = SetupPort(0, 0)

  End Function

  '**************************************
  'FUNCTION: SetCmdTimeout
  'DESCRIPTION: load data into the global timeout variable
  'INPUT PARAMETERS:  - new timeout value in seconds
  'RETURN VALUES: always returns 1
  '***************************************
  Public Function SetCmdTimeout(ByVal TimeOut As Single) As Integer

    CmdTimeout = TimeOut
    SetCmdTimeout = 1

    If SerialSpyState Then
      EngineUtil.DisplaySerialSpyMessage("Command Timeout set to " & CmdTimeout & " seconds.")
    End If

  End Function

  '**************************************
  'FUNCTION: ToggleDTRLine
  'DESCRIPTION: Added due to SC5000 DTR Mode change.
  'INPUT PARAMETERS: None
  'RETURN VALUES: always returns 1
  '***************************************
  Public Function ToggleDTRLine() As Integer

    ToggleDTRLine = ToggleDTR()
  End Function
  '**************************************
  'FUNCTION: SetClearBufferState
  'DESCRIPTION: load data into the global clear buffer variable
  'INPUT PARAMETERS:  - True or False
  'RETURN VALUES: always returns 1
  '***************************************
  Public Function SetClearBufferState(ByVal State As Boolean) As Integer

    ClearBuffer = State
    SetClearBufferState = 1

  End Function

  '**************************************
  'FUNCTION: ClearGlobalTempBuffer
  'DESCRIPTION: clears global buffer
  'INPUT PARAMETERS: None
  'RETURN VALUES: always returns 1
  '***************************************
  Public Function ClearGlobalTempBuffer() As Integer
    TempBufferData = ""
    ClearGlobalTempBuffer = 1
  End Function
  '**************************************
  'FUNCTION: GetGlobalTempBuffer
  'DESCRIPTION: returns global buffer
  'INPUT PARAMETERS: None
  '***************************************
  Public Function GetGlobalTempBuffer() As String
    If CommMode = "RS232" Then
      ClearInputBuffer()
      GetGlobalTempBuffer = TempBufferData
    Else
      ClearUSBInputBuffer(2)
      GetGlobalTempBuffer = TempBufferData
    End If

  End Function
  '**************************************
  'FUNCTION: SetCommMode
  'INPUT PARAMETERS:  - mode to use
  '***************************************
  Public Function SetCommMode(ByVal Mode As String) As Integer
    ' BEGIN saves the current mode and forces RS232, and END restores it; neither shuts down USB.
    ' A second BEGIN before END saves RS232, so END then restores RS232.
    If Mode = "BEGINTCSTOHS" Then
      OldCommMode = CommMode
      CommMode = "RS232"
      SetCommMode = 1
      Exit Function
    ElseIf Mode = "ENDTCSTOHS" Then
      CommMode = OldCommMode
      SetCommMode = 1
      Exit Function
    End If

    ' Any initialized USB driver is shut down before a new mode is chosen.
    If GNPODriverInitialized = True Or PSTDriverInitialized = True Or MLinkDriverInitialized Then
      USB_Shutdown()
    End If
    SetCommMode = ChooseCommMode(Mode)
  End Function

  '**************************************
  'FUNCTION: SetUSBANYWindowState
  'DESCRIPTION: To hide especially the MLink window
  '  and apparently this setting does not always
  '  work when setting it with ClscomDef unless
  '  the window state is explicitly set here with
  '  the FirstConnectNow or AddRemoveUsbDevice functions
  'INPUT PARAMETERS: int Mode (0=Normal Screen visible,
  '  1=minimized, 2=maximized, 3=invisible)
  'RETURN VALUES: 1 (always)
  '***************************************
  Public Function SetUSBANYWindowState(ByVal Mode As Integer) As Integer
    WindowState = Mode
    SetUSBANYWindowState = 1
  End Function

  '**************************************
  'FUNCTION: USB_GetInterfaceHandle
  'DESCRIPTION:This function will call the GetInterfaceHandle function with the DoRetry parameter as
  ' counterpart to primary Polling method of Comm function
  'useage rvalue = USB_GetInterfaceHandle (DoRetry, DeviceToFind)
  'INPUT PARAMETERS:DoRetry       boolean     Flag (True/False)
  'Whether to retry opening each USB interface or
  'to quit at first failure.
  '
  'DeviceToFind    string      Device descriptor
  'wildcard ‘%’ character.
  'RETURN VALUES: 1 = All succeeded
  '             0 = Interface handle already exists in table
  '             -1 = No matching device found
  '**************************************
  Public Function USB_GetInterfaceHandle(ByVal DoRetry As Boolean, Optional ByVal SkipLoop As Integer = 0, Optional ByRef DeviceToFind As String = "ANY") As Integer

    If GNPODriverInitialized Or PSTDriverInitialized Or MLinkDriverInitialized Then
      USB_GetInterfaceHandle = GetInterfaceHandle(DoRetry, SkipLoop, DeviceToFind)
    Else
      USB_GetInterfaceHandle = -1
    End If
  End Function
  Public Function USB_GetDeviceDescriptor(ByRef Descriptor As String) As Integer
    'get generic device description (will always be different for different drivers)
    Descriptor = GetEnumeratedDeviceName()
    USB_GetDeviceDescriptor = 1
  End Function

  '***************************************************************************
  'Purpose: Enumerates the USB GNPO devices.
  'Notes: -device list will be in the form "name1"+vbTab+"name2"+vbTab+...
  'Outputs: -device list
  'Returns: -See %TARGET_MFG%_GetDeviceList
  '***************************************************************************
  Public Function USB_GetDeviceList(ByRef List As String) As Long
    Dim TempList As String
    ' The list is read up to the first null. The buffer must keep at least one null, since InStr
    ' returning 0 gives a length of -1 and Mid raises.
    TempList = New String(vbNullChar, 3000)
    USB_GetDeviceList = M_LinkGetDeviceList(TempList)
    List = Trim(Mid(TempList, 1, InStr(1, TempList, vbNullChar) - 1))
  End Function

  '***************************************************************************
  'Purpose: Sets the device number to use. Probably want to use this
  '   if multiple phones will be connected simultaneously to the PC
  'Notes: -Do not use this function to SWITCH between different phones
  'Inputs: the device number
  '***************************************************************************
  Public Function USB_SetDeviceNumber(ByVal DeviceNum As Integer) As Long
    DeviceNumber = DeviceNum
    ' Returning Nothing from a Long function gives 0.
    Return Nothing
  End Function

  '***************************************************************************
  'Purpose: Gets the error string for the passed error
  'Notes: -An alternate common use is to force linkage of the DLL
  '  for the instances where it is nto linked automatically -
  '  usually when QEXIT will malfunction because the application does
  '  not recognize use of this external library call
  'Inputs: ErrorNumber
  'Outputs: The error string
  '***************************************************************************
  Public Function USB_GetCommError(ByVal ErrorNumber As Integer) As String
    Dim ErrorStr As String

    ' With the PST or GNPO driver no lookup is made and "Unknown" is returned. Otherwise the
    ' M_Link call fills a 130-character buffer that is cut at its first null.
    If (PSTDriverInitialized Or GNPODriverInitialized) Then
      USB_GetCommError = "Unknown"
    Else

      ErrorStr = New String(vbNullChar, 130)
      Call M_LinkGetErrorStr(ErrorNumber, ErrorStr)
      USB_GetCommError = Trim(Mid(ErrorStr, 1, InStr(1, ErrorStr, vbNullChar) - 1))
    End If
  End Function

  Public Function USB_SetupModem() As Integer

    If PSTDriverInitialized = True Then
      USB_SetupModem = PSTSetupModem(DeviceNumber)
    Else
      USB_SetupModem = -1
    End If

  End Function

  Public Function USB_Shutdown() As Integer
    USB_Shutdown = StopUSB()
  End Function

  Public Function Port_Polling(ByRef PolledData As String) As Integer

    Dim TempString As String
    Dim FinalString As String
    Dim StartTime As Single
    Dim TimeOut As Single

    TempString = ""
    ' Starting at -1 ensures the first pass polls rather than returning at once.
    AnsGeneral = -1 'this is an intermediate value - temporarily ignore it
    FinalString = ""
    ' Timer counts seconds since midnight and restarts at 0 after 86400. When the deadline would
    ' pass that point, the start is moved back one day. For example, start 86390 with timeout 20
    ' becomes start -10 and deadline 10. The time since the start is counted modulo a day, so the
    ' check holds on either side of midnight.
    StartTime = Timer
    TimeOut = CmdTimeout
    If StartTime + TimeOut >= 86400 Then StartTime = StartTime - 86400

NoDataReceived:

    ' The loop ends only when AnsGeneral is 0. On RS232 that depends entirely on Serial_Polling,
    ' since CmdTimeout is applied only on USB. Either way the function returns 1 with everything
    ' collected so far.
    If AnsGeneral = 0 Then
      Port_Polling = 1
      PolledData = FinalString
      Exit Function
    ElseIf CommMode = "RS232" Then
      AnsGeneral = Serial_Polling(TempString)
    Else
      AnsGeneral = USB_GetInterfaceHandle(False)
      ' Losing the USB interface ends polling at once, returning 1 with the data gathered so far.
      If AnsGeneral <> 1 Then 'we only poll one port at a time - if that port has been disconnected then
        'we will come here if the user has unplugged a USB phone/scanner
        Port_Polling = 1
        PolledData = FinalString
        Exit Function
      End If
      AnsGeneral = USB_Polling(TempString, 2)
      ' On USB, 8 keeps the loop going until the timeout sets 0.
      If ((Timer - StartTime + 86400) Mod 86400 > TimeOut) Then AnsGeneral = 0 Else AnsGeneral = 8
    End If

    FinalString = FinalString & TempString
    TempString = ""
    GoTo NoDataReceived

  End Function

  '***************************************************************************
  'Purpose: Recieves a string formatted with the related function name and parameters
  '      calls the appropriate function and returns non-numeric values.
  'Inputs: parameters specific to the called function.
  'Outputs: parameters specific to the called function.
  'Returns: Numeric return value specific to the called function.
  '***************************************************************************
  Public Function FunctionInterface(ByVal StringIn As String, ByRef StringOut As String) As Integer

    Dim PortNumber As Integer
    Dim BaudRate As Integer
    Dim TimeOut As Single
    Dim Funct As String
    Dim IP As String
    Dim PortText As String
    Dim CmdFormat As String
    Dim LogMode As String
    Dim WindowState As Integer
    Dim SkipLoop As Integer
    Dim DeviceToFind As String
    Dim Descriptor As String
    Dim PolledData As String
    Dim Mode As String
    Dim State As String
    Dim LogState As String

    ' Response from phone
    Dim PhoneCmd As String
    Dim PhoneCmdWritePortToken As String
    Dim PhoneCmdHexIn As String
    Dim PhoneCmdDataOut As String
    Dim PhoneCmdSendData As String
    Dim PhoneCmdReceiveData As String
    Dim PhoneCmdWritePort As Boolean

    ' Every call overwrites PhoneCommLogging from the Log token. A mode set by
    ' SetPhoneCommLoggingMode therefore lasts only until the next FunctionInterface call.
    LogState = UCase(GetTokenValue(StringIn, "Log", "|"))
    If LogState = "YES" Then
      PhoneCommLogging = True
    Else
      PhoneCommLogging = False
    End If

    If (PhoneCommLogging) Then
      FileOpen(1, My.Application.Info.DirectoryPath & "\PhoneCommLogQC.txt", OpenMode.Append)
      PrintLine(1, "")
      PrintLine(1, "FunctionInterface called with StringIn = " & StringIn)
    End If

    ' Every way out, an early return or an exception included, passes the Finally that closes
    ' the log.
    Try
    'Get the function name from the packet
    Funct = UCase(GetTokenValue(StringIn, "Function", "|"))

    ' Init response parameters
    Descriptor = ""
    PolledData = ""
    PhoneCmdDataOut = ""
    PhoneCmdSendData = ""
    PhoneCmdReceiveData = ""

    'Check the function name. Note functions are not case specific.
    If Funct = "" Then
      StringOut = "Function not specified in input string"
      FunctionInterface = -2
      If (PhoneCommLogging) Then
        PrintLine(1, "Function not specified in input string")
      End If
      Exit Function
    End If

    If (PhoneCommLogging) Then
      PrintLine(1, "Calling Function: " & Funct)
    End If

    ' Funct was upper-cased, so function names match in any case.
    Select Case Funct
      Case "ALEXSAMTEST"
        FunctionInterface = 1
        StringOut = "ALEXSAMTEST=BECAUSEWEWANTTO"

      Case "PCVERSION"
        FunctionInterface = 1
        StringOut = "PCVERS=" & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision

      Case "COM_DSRSTATE"
        StringOut = "COM_DSRSTATE=" & COM_DSRState
        FunctionInterface = 1

      Case "COM_IP_PORT"
        StringOut = "COM_IP_PORT=" & COM_IP_PORT
        FunctionInterface = 1

      Case "COM_BAUDRATE"
        StringOut = "COM_BAUDRATE=" & COM_BaudRate
        FunctionInterface = 1

      Case "COM_PORTNUMBER"
        StringOut = "COM_PORTNUMBER=" & COM_PortNumber
        FunctionInterface = 1

      Case "COM_CMDTIMEOUT"
        StringOut = "COM_CMDTIMEOUT=" & COM_CmdTimeout
        FunctionInterface = 1

      Case "COM_MODE"
        StringOut = "COM_MODE=" & COM_Mode
        FunctionInterface = 1

      Case "COMMAND_FORMAT"
        StringOut = "COMMAND_FORMAT=" & Command_Format
        FunctionInterface = 1

      Case "SOCKETS_IP"
        StringOut = "SOCKETS_IP=" & Sockets_IP
        FunctionInterface = 1

      Case "SOCKETS_PORT"
        StringOut = "SOCKETS_PORT=" & Sockets_Port
        FunctionInterface = 1

      Case "VIRTUAL_PORT"
        StringOut = "VIRTUAL_PORT=" & Virtual_Port
        FunctionInterface = 1

      Case "COMMAND_EXECUTION_TIME"
        StringOut = "COMMAND_EXECUTION_TIME=" & Command_Execution_Time
        FunctionInterface = 1

      Case "SETUPCOMPORT"
        ' Val gives 0 for a missing or non-numeric value, which is the same port number
        ' CloseComPort passes.
        PortNumber = CInt(Val(GetTokenValue(StringIn, "PortNumber", "|")))
        BaudRate = CInt(Val(GetTokenValue(StringIn, "BaudRate", "|")))
        FunctionInterface = SetupComPort(PortNumber, BaudRate)
        StringOut = ""

      Case "CLOSECOMPORT"
        FunctionInterface = CloseComPort()
        StringOut = ""

      Case "SETCMDTIMEOUT"
        TimeOut = CSng(Val(GetTokenValue(StringIn, "TimeOut", "|")))
        FunctionInterface = SetCmdTimeout(TimeOut)
        StringOut = ""

      Case "TOGGLEDTRLINE"
        FunctionInterface = ToggleDTRLine()
        StringOut = ""

      Case "SETCOMMMODE"
        Mode = GetTokenValue(StringIn, "Mode", "|")
        FunctionInterface = SetCommMode(Mode)
        StringOut = ""

      Case "USB_GETINTERFACEHANDLE"
        State = UCase(GetTokenValue(StringIn, "DoRetry", "|"))
        SkipLoop = CInt(Val(GetTokenValue(StringIn, "SkipLoop", "|")))
        DeviceToFind = GetTokenValue(StringIn, "DeviceToFind", "|")
        If (DeviceToFind = "") Then
          DeviceToFind = "ANY"
        End If
        ' A DoRetry value other than TRUE or FALSE makes no call, and the function returns 0.
        If State = "TRUE" Then
          FunctionInterface = USB_GetInterfaceHandle(True, SkipLoop, DeviceToFind)
        ElseIf State = "FALSE" Then
          FunctionInterface = USB_GetInterfaceHandle(False, SkipLoop, DeviceToFind)
        End If
        StringOut = ""

      Case "USB_GETDEVICEDESCRIPTOR"
        FunctionInterface = USB_GetDeviceDescriptor(Descriptor)
        StringOut = "Descriptor=" & Descriptor

      Case "USB_SETUPMODEM"
        FunctionInterface = USB_SetupModem()
        StringOut = ""

      Case "USB_SHUTDOWN"
        FunctionInterface = USB_Shutdown()
        StringOut = ""

      Case "PORT_POLLING"
        FunctionInterface = Port_Polling(PolledData)
        StringOut = "PolledData=" & PolledData

      Case "SETSOCKETSINFO"
        IP = GetTokenValue(StringIn, "IP", "|")
        PortText = GetTokenValue(StringIn, "Port", "|")
        ' Unlike the Val-based parses, CInt raises on a missing or non-numeric Port. The exception
        ' leaves this function, since it has no handler.
        FunctionInterface = SetSocketsInfo(IP, CInt(PortText))
        StringOut = ""

      Case "SETCOMMANDFORMAT"
        CmdFormat = GetTokenValue(StringIn, "Format", "|")
        FunctionInterface = SetCommandFormat(CmdFormat)
        StringOut = ""

      Case "SETPHONECOMMLOGGINGMODE"
        LogMode = GetTokenValue(StringIn, "LogMode", "|")
        FunctionInterface = SetPhoneCommLoggingMode(LogMode)
        StringOut = ""

      Case "SETUSBANYWINDOWSTATE"
        ' CInt raises on a missing or non-numeric Mode, as with Port above.
        WindowState = CInt(GetTokenValue(StringIn, "Mode", "|"))
        FunctionInterface = SetUSBANYWindowState(WindowState)
        StringOut = ""

      Case "SETCLEARBUFFERSTATE"
        State = UCase(GetTokenValue(StringIn, "State", "|"))
        ' A State other than TRUE or FALSE leaves ClearBuffer unchanged and returns 0.
        If State = "TRUE" Then
          FunctionInterface = SetClearBufferState(True)
        ElseIf State = "FALSE" Then
          FunctionInterface = SetClearBufferState(False)
        End If
        StringOut = ""

      Case "CLEARGLOBALTEMPBUFFER"
        FunctionInterface = ClearGlobalTempBuffer()
        StringOut = ""

      Case "GETGLOBALTEMPBUFFER"
        StringOut = "GetGlobalTempBuffer=" & GetGlobalTempBuffer()
        FunctionInterface = 1

      Case "SETFTM6050MODE"
        Mode = UCase(GetTokenValue(StringIn, "Mode", "|"))
        ' A Mode other than TRUE or FALSE leaves FTM6050Mode unchanged and returns 0.
        If Mode = "TRUE" Then
          FunctionInterface = SetFTM6050Mode(True)
        ElseIf Mode = "FALSE" Then
          FunctionInterface = SetFTM6050Mode(False)
        End If
        StringOut = ""

      Case "TESTCMD"
        PhoneCmd = GetTokenValue(StringIn, "Cmd", "|")
        PhoneCmdHexIn = GetTokenValue(StringIn, "HexIn", "|")
        PhoneCmdWritePortToken = UCase(GetTokenValue(StringIn, "WritePort", "|"))
        If (PhoneCmd = "") Then
          StringOut = "Cmd parameter not specified in StringIn"
          FunctionInterface = -3
          Exit Function
        End If
        If (PhoneCmdWritePortToken = "") Then
          StringOut = "WritePort parameter not specified in StringIn"
          FunctionInterface = -4
          Exit Function
        Else
          ' A WritePort value other than TRUE or FALSE leaves PhoneCmdWritePort False, so nothing
          ' is sent.
          If (PhoneCmdWritePortToken = "TRUE") Then
            PhoneCmdWritePort = True
          ElseIf (PhoneCmdWritePortToken = "FALSE") Then
            PhoneCmdWritePort = False
          End If
        End If
        FunctionInterface = TESTCMD(PhoneCmd, PhoneCmdHexIn, PhoneCmdDataOut, PhoneCmdSendData, PhoneCmdReceiveData, PhoneCmdWritePort)
        ' The reply is pipe-delimited name=value pairs, with HexOut, FullSendData and
        ' FullReturnData taken as filled by TESTCMD.
        StringOut = "Cmd=" & PhoneCmd & "|HexIn=" & PhoneCmdHexIn & "|HexOut=" & PhoneCmdDataOut & "|FullSendData=" & PhoneCmdSendData & "|FullReturnData=" & PhoneCmdReceiveData

      Case Else
        StringOut = "Unknown or unsupported function"
        FunctionInterface = -1
        If (PhoneCommLogging) Then
          PrintLine(1, "Unknown or unsupported function")
        End If
    End Select

    Finally
    ' Closed by the Log token that opened it, as SETPHONECOMMLOGGINGMODE may change the mode.
    If (LogState = "YES") Then
      PrintLine(1, "Function return value: " & FunctionInterface)
      PrintLine(1, "StringOut value: " & StringOut)
      FileClose(1)
    End If
    End Try

  End Function
  '**************************************
  'FUNCTION: SetSocketsInfo
  'DESCRIPTION: Save the desired socket
  'INPUT PARAMETERS: string IP, integer Port
  'RETURN VALUES: always returns 1
  '***************************************
  Public Function SetSocketsInfo(ByVal IP As String, ByVal Port As Integer) As Integer

    SocketsIP = IP
    SocketsPort = Port
    SetSocketsInfo = 1

  End Function
  '**************************************
  'FUNCTION: SetCommandFormat
  'DESCRIPTION: Save the command format
  'INPUT PARAMETERS: string Format
  'RETURN VALUES: always returns 1
  '***************************************
  Public Function SetCommandFormat(ByVal CmdFormat As String) As Integer
    CommandFormat = CmdFormat
    SetCommandFormat = 1
  End Function

  Public Function SetPhoneCommLoggingMode(ByVal Mode As String) As Integer
    If (UCase(Mode) = "ENABLED") Then
      PhoneCommLogging = True
    ElseIf (UCase(Mode) = "DISABLED") Then
      PhoneCommLogging = False
    End If
    SetPhoneCommLoggingMode = 1
  End Function

  Public Function SetFTM6050Mode(ByVal Mode As Boolean) As Integer
    FTM6050Mode = Mode
    SetFTM6050Mode = 1
  End Function

  '**************************************
  'FUNCTION: TESTCMD
  'DESCRIPTION: Sends a command with data and compares the response data to observed.
  'INPUT PARAMETERS: string Cmd, byref string HexIn
  'string  Cmd       Command Name
  'string  HexIn     Command packet filled with data
  ' return parameters :
  'string  HexOut    Packet returned from phone with escape sequences and CRC removed
  'string  FullSendData   Command packet sent to phone with escape sequences and CRC
  'string  FullReturnData    Command packet returned from phone with escape sequences and CRC
  'Message     String      Status Message
  'RETURN VALUES:
  'CmdFail
  'NoErrorQC,GenericSuccessQC
  'UnknownErrorQC
  '
  '***************************************
  '************************************************
  '*  module name: TESTCMD
  '*  Functional Description of the Module:
  '*    This function sends a command with some data with command name and data as parameter
  '      and recieve response from the phone and alidate the commmand
  '*
  '*************************************
  Public Function TESTCMD(ByVal Cmd As String, ByVal HexIn As String, ByRef HexOut As String, ByRef FullSendData As String, ByRef FullReturnData As String, ByVal WritePort As Boolean) As TCStatusQC
    Dim CmdCode As String
    Dim CmdType As String

    On Error GoTo ERROR_HANDLER

    HexOut = ""
    FullSendData = ""
    FullReturnData = ""
    'store the cmd code and type
    CmdCode = GetTokenValue(Cmd, "OPCODE", "|")

    If CmdCode = "" Then
      CmdCode = QCCommandList(UCase(Cmd)).opcode
      CmdType = "NORMAL"
    Else
      CmdType = "NORMAL"
    End If

    ' Either of these two HexIn prefixes switches the command to DIAGMODE, whatever Cmd says.
    If (Mid(HexIn, 1, 4) = "4154") Or (Mid(HexIn, 1, 4) = "6174") Then
      CmdType = "DIAGMODE"
    End If

    ' Special case for diag mode - don't prefix AT to input message
    ' the diag command is already formatted for QC.
    If UCase(Cmd) = "DIAGMODE" Then
      CmdType = "DIAGMODE"
      ' DoCommandQC builds no frame for DIAGMODE, so this opcode is sent exactly as given.
      FullSendData = CmdCode
    End If

    ' Special case for Raw Data
    ' the command is already formatted since the inputdata holder is empty
    If UCase(Cmd) = "RAWDATA" Then
      ' RAW is still framed with CRC and escaping in DoCommandQC. It differs from NORMAL only in
      ' how the reply is validated.
      CmdType = "RAW"
    End If

    TESTCMD = DoCommandQC(CmdCode, CmdType, HexIn, HexOut, FullSendData, FullReturnData, WritePort, True, True)

    ' The entry is recorded whatever the result, as Cmd|HexIn|FullSendData triples joined by
    ' pipes.
    If SaveCommandtoScriptBuffer = True Then
      If ScriptBuffer = "" Then
        ScriptBuffer = Cmd & "|" & HexIn & "|" & FullSendData
      Else
        ScriptBuffer = ScriptBuffer & "|" & Cmd & "|" & HexIn & "|" & FullSendData
      End If
    End If

    Exit Function

ERROR_HANDLER:
    On Error GoTo 0
    FullReturnData = "Command not found in supported command list"
    ' -100 is not a named TCStatusQC member. CType still passes it through, so callers must handle
    ' raw values.
    TESTCMD = CType(-100, TCStatusQC)
    Exit Function

  End Function

  Private Function DoCommandQC(ByVal CmdCode As String, ByVal CmdType As String, ByVal HexIn As String, _
                             ByRef HexOut As String, ByRef FullSendData As String, ByRef FullReturnData As String, ByVal WritePort As Boolean, ByVal PerformWrite As Boolean, ByVal PerformRead As Boolean) As TCStatusQC

    Dim CRCData As String
    Dim ReturnStatus As TCStatusQC
    Dim LogCommandtoFile As Boolean
    Dim MatchLocation As Integer
    Dim FrameEndLocation As Integer
    Dim PacketData As String
    CRCData = ""

    'Setup the information for sending this command
    LogCommandtoFile = PhoneCommLogging
    FullReturnData = ""
    HexOut = ""


    Try 'Catch block added to avoid error when PhoneCommLogging is true but file is not present in current directory
      If (PhoneCommLogging) Then
        Try
          ' When reached from FunctionInterface with logging on, file number 1 is already open
          ' there. This FileOpen then raises, and per-step logging is switched off for this call.
          FileOpen(1, My.Application.Info.DirectoryPath & "\PhoneCommLogQC.txt", OpenMode.Append)
          PrintLine(1, "")
        Catch ex As Exception
          LogCommandtoFile = False
        End Try
      End If

      VirtualPortQC = VirtualPort
      UseReadFunction = 2

      ' DIAGMODE and "TestCommand" get no framing, so whatever FullSendData already holds is sent
      ' as it is.
      Select Case CmdType
        Case "NORMAL", "RAW"
          ' The frame is built in a fixed order. The CRC covers only the unescaped opcode and
          ' data. Escaping then runs over data plus CRC, so CRC bytes equal to 7D or 7E are
          ' escaped too. The closing 7E is appended last so it is never escaped.
          PacketData = CmdCode & HexIn

          If (LogCommandtoFile) Then
            PrintLine(1, Now() & "  About to call CalculateCRC with  " & PacketData)
          End If

          Call CalculateCRC(PacketData, CRCData, False)

          PacketData = PacketData & CRCData

          If (LogCommandtoFile) Then
            PrintLine(1, Now() & "  About to call Convert_To_Escape with  " & PacketData)
          End If

          Call Convert_To_Escape(PacketData, FullSendData)

          FullSendData = FullSendData & "7E"
      End Select

      ' With WritePort False nothing is sent or read, and the result is GenericSuccessQC.
      If WritePort = True Then
        If SerialSpyState = True Then
          EngineUtil.DisplaySerialSpyMessage("Data Sent to Radio: " & FullSendData)
        End If

        'initialize timing info.  We could also get the time directly from the scope, but for now use the WinNT machine time
        CommandTypeSent = "QC"
        CommandStartTime = CSng(Timer)

        'SEND THE COMMAND
        If PerformWrite = True Then
          If CommMode = "RS232" Then
            If (LogCommandtoFile) Then
              PrintLine(1, Now() & "  About to call SendSerial with  " & FullSendData)
            End If

            ReturnStatus = CType(SendSerial(FullSendData), TCStatusQC)

            If (LogCommandtoFile) Then
              PrintLine(1, Now() & "  Status of SendSerial is " & ReturnStatus)
            End If
          Else
            If (LogCommandtoFile) Then
              PrintLine(1, Now() & "  About to call SendUSB with  " & FullSendData)
            End If

            ReturnStatus = CType(SendUSB(FullSendData, False), TCStatusQC)

            If (LogCommandtoFile) Then
              PrintLine(1, Now() & "  Status of SendUSB is " & ReturnStatus)
            End If
          End If
        Else
          ' A read-only call skips the send but is treated as a successful send so that reading
          ' proceeds.
          ReturnStatus = TCStatusQC.Pass_SendSerialQC
        End If

        ' A failed send is returned unchanged, without reading or validation.
        If ReturnStatus <> TCStatusQC.Pass_SendSerialQC Then
          GoTo PackageData
        End If

        'READ ANY RESPONSE
        If PerformRead = True Then
          If CommMode = "RS232" Then
            FullReturnData = ""
            If (LogCommandtoFile) Then
              PrintLine(1, Now() & "  About to call ReceiveSerialQC")
            End If

            ReturnStatus = CType(ReceiveSerialQC(FullReturnData), TCStatusQC)
            If (LogCommandtoFile) Then
              PrintLine(1, Now() & "  Status of ReceiveSerialQC is " & ReturnStatus)
              If ReturnStatus <> TCStatusQC.Pass_ReceiveSerialQC Then
                'error condition - dump unexpected (or no) data to log file
                PrintLine(1, Now() & "  Data returned from radio " & FullReturnData)
              End If
            End If
          Else
            FullReturnData = ""
            If (LogCommandtoFile) Then
              PrintLine(1, Now() & " About to call ReceiveUSB")
            End If

            ReturnStatus = CType(ReceiveUSB(CmdType, FullReturnData, False), TCStatusQC)

            If (LogCommandtoFile) Then
              PrintLine(1, Now() & "  Status of ReceiveUSB is " & ReturnStatus)
              If ReturnStatus <> TCStatusQC.Pass_ReceiveSerialQC Then
                'error condition - dump unexpected (or no) data to log file
                PrintLine(1, Now() & "  Data returned from radio " & FullReturnData)
              End If
            End If
          End If
        Else
          ' For a write-only call this status fails the check below. The caller therefore receives
          ' Pass_SendSerialQC (2) and the reply is never validated.
          ReturnStatus = TCStatusQC.Pass_SendSerialQC
        End If

        'record info for overall functional timing test
        CommandEndTime = CSng(Timer)
        CommandExecutionTime = CommandEndTime - CommandStartTime

        If SerialSpyState = True Then
          EngineUtil.DisplaySerialSpyMessage("Data Received from Radio: " & FullReturnData)
        End If

        ' The USB path must also report success as Pass_ReceiveSerialQC. Any other status is
        ' returned without validation.
        If ReturnStatus <> TCStatusQC.Pass_ReceiveSerialQC Then
          GoTo PackageData
        End If

        ' With ClearBuffer off, USB replies accumulate in TempBufferData. The reply is then cut to
        ' the frame from the first match to its closing 7E: the match is the opcode on RS232, or
        ' the full escaped frame on USB.
        If Not ClearBuffer Then
          If CommMode <> "RS232" Then
            If TempBufferData <> "" Then
              TempBufferData = TempBufferData & FullReturnData
            Else
              TempBufferData = FullReturnData
            End If
          End If
          ' Comm port buffer may contain mulitple messages; take the latest given the command.
          If CommMode = "RS232" Then
            MatchLocation = InStr(1, FullReturnData, CmdCode)
          Else
            MatchLocation = InStr(1, FullReturnData, FullSendData)
          End If
          If MatchLocation Then
            'If the match is found, locate the closing 7E.
            FrameEndLocation = InStr(MatchLocation, FullReturnData, "7E")
            If FrameEndLocation Then
              FullReturnData = Mid(FullReturnData, MatchLocation, FrameEndLocation - MatchLocation + 2)
            End If
          End If
        End If

        If (LogCommandtoFile) Then
          PrintLine(1, Now() & "  About to call ValidateCmdQC with  " & FullReturnData)
        End If

        ReturnStatus = ValidateCmdQC(CmdType, CmdCode, FullSendData, FullReturnData, HexOut)

        If (LogCommandtoFile) Then
          PrintLine(1, Now() & "  Status of ValidateCmdQC is " & ReturnStatus)
        End If

        If (SerialSpyState) Then
          If ReturnStatus = TCStatusQC.TCSuccess_DataQC Then
            EngineUtil.DisplaySerialSpyMessage("Command Successfully Validated")
          Else
            EngineUtil.DisplaySerialSpyMessage("Command Failed Validation")
          End If

          EngineUtil.DisplaySerialSpyMessage(" ")

        End If

      Else
        'don't send this command to the radio
        ReturnStatus = TCStatusQC.GenericSuccessQC
      End If

' This is also reached by GoTo from the failure paths above, so it is where the log file gets
' closed.
PackageData: 'Set Return values

      DoCommandQC = ReturnStatus

      If (LogCommandtoFile) Then
        FileClose(1)
      End If
    Catch ex As Exception
      If (LogCommandtoFile) Then
        PrintLine(1, Now() & "  Error occured while sending command " & CmdCode & " with data " & HexIn & "Error Number Is " & Err.Number & ".  Error Description Is " & Err.Description)
        FileClose(1)
      End If

      ' Any exception in sending, reading or validating is reported as UnknownErrorQC (-999).
      DoCommandQC = TCStatusQC.UnknownErrorQC
    End Try

  End Function

  '***************************************************************************
  'Purpose: Calculates the 16-bit CRC of the inputted hex string.
  'Inputs: Hex Input String
  'Outputs: The CRC as a hex string
  '***************************************************************************
  Public Sub CalculateCRC(ByVal HexIn As String, ByRef HexOut As String, ByVal ErrorCheck As Boolean)
    Dim CRCIndex As Integer
    Dim BinIn As String
    Dim BinOut As String
    Dim CRCLeft As String
    Dim HexString As String
    Dim CRCData As String
    Dim CRCResult As String
    Dim SeedResult As String
    Dim NumberOfBytes As Integer
    Dim LoopIndex As Integer
    Dim CharHex As String
    Dim i As Integer

    NumberOfBytes = Len(HexIn)

    ' An odd digit count with ErrorCheck set only shows a message box. HexOut keeps whatever the
    ' caller passed in.
    If NumberOfBytes Mod 2 <> 0 And ErrorCheck Then
      IntResponse = MsgBox("Not a Valid Frame - Incorrect Number of Bytes", MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Error")

    Else

      ' Assigning to an Integer rounds half to even. When ErrorCheck is False, a 5-digit input is
      ' therefore treated as 2 bytes and a 7-digit input as 4 bytes.
      NumberOfBytes = NumberOfBytes / 2
      HexString = "FFFF"

      'Initialize SeedResult (Bit-wise XOR of the Initialization
      'String and 'FF00 represented as a binary string), and the
      'CRCData (Initialization String represented as a binary string)

      '**************************************************************************
      '* Enhancement ID : 22915
      '* The data conversion logic has been modified in such a way that it
      '* can map the data intself into 1 of the 4 data structures supported by
      '* QC.
      '************************************************************************
      SeedResult = "1111111111111111"
      ' CRCData is set to the 00FF mask for each byte and then holds that byte's table entry.
      ' SeedResult is the 16-bit running register, all ones at the start. The bit loops read
      ' positions 1 to 16 of each string, with position 1 as the most significant bit.

      'Load the table if necessary
      If Not CRC_Array_Loaded Then Call LoadCRCArray()
      ' Load the first two hex numbers of the InputString into CharHex
      For LoopIndex = 1 To NumberOfBytes
        CRCData = Dec2Bin((CLng(Val("&H" + "00FF" + "&H"))))
        BinIn = ""

        ' Prefixing "00" makes each input byte a 16-bit value with a zero upper byte. The XOR with
        ' the register therefore changes only its low 8 bits.
        CharHex = "00" & Mid(HexIn, 2 * LoopIndex - 1, 2)

        BinOut = Dec2Bin((CLng(Val("&H" + CharHex + "&H"))))

        'XOR the BinIn with the old SeedResult
        For i = 1 To 16
          BinIn = BinIn & (Mid(SeedResult, i, 1) Xor Mid(BinOut, i, 1))
        Next

        'AND the BinIn with the CRCData
        BinOut = ""

        For i = 1 To 16
          ' ANDing with the 00FF mask keeps the low 8 bits, so the table index is always 0 to 255.
          ' CRC_Array must cover all 256 entries.
          BinOut = BinOut & (Mid(BinIn, i, 1) And Mid(CRCData, i, 1))
        Next

        'The table has each element represented in hex; convert
        'HexOut back to a 10 bit binary with two zero's padded on left
        CRCIndex = Bin2Dec(BinOut)
        CRCResult = CRC_Array(CRCIndex)

        'Remainder is CRCResult in hex; convert to binary and then XOR with
        'the HexOut
        CRCData = Dec2Bin((CLng(Val("&H" + CRCResult + "&H"))))

        'Validate that the binary string is only 16 bits
        If Len(CRCData) > 16 Then
          ' This keeps characters 17 to 32, which are the low 16 bits when the binary string is 32
          ' characters long.
          CRCData = Mid(CRCData, 17, 16)

        End If

        'Result from binary XOR of the current binary remainder result
        'and the next position

        'Pad the low end with zero's
        'HexOut (which hold the current remainder) is already a 16 bit
        'number.

        CRCLeft = "00000000" & Mid(SeedResult, 1, 8)
        SeedResult = ""

        For i = 1 To 16
          SeedResult = SeedResult & (Mid(CRCLeft, i, 1) Xor Mid(CRCData, i, 1))
        Next
      Next
      'The above binary result is the remainder, its complement is
      'the CRC equivalent in binary.  Convert the remainder to an
      'integer and form its complement then convert to hex value

      'Seed result 1st pass starting bytes 1 to 8 (Mcad depicts bytes 1 - 16, so
      'could call SeedResult variable array subscript 1 - 16; note that vb notation
      'is 0 based so SeedResult ranges from 0 to 15)

      For LoopIndex = 1 To 16
        CharHex = Mid(SeedResult, LoopIndex, 1)
        If CharHex = "0" Then
          Mid(SeedResult, LoopIndex, 1) = "1"
        ElseIf CharHex = "1" Then
          Mid(SeedResult, LoopIndex, 1) = "0"
        End If
      Next

      'Convert the zero padded complement binary to an equivalent integer
      'realize that the following call does not "add" leading zero's
      Dim BinString As String
      BinString = "00000000" & SeedResult
      HexString = Hex(Bin2Dec(BinString))

      If Len(HexString) < 4 Then
        HexString = New String("0"c, 4 - Len(HexString)) & HexString
      End If

      ' The two bytes are swapped so the low byte comes first, e.g. a complement of 0x1234 gives
      ' "3412". Hex drops leading zeros, so 0x3F is first padded to "003F" and becomes "3F00".
      ' ValidateCmdQC compares the reply's CRC in this same order.
      HexString = Mid(HexString, 3, 2) & Mid(HexString, 1, 2)
      HexOut = HexString
    End If

  End Sub

  '***************************************************************************
  'Purpose: Checks the validity of a response from the phone. This function
  '   is used for both serial port and USB interface.
  '   the cmdtype is used to check for a diag mode case, the HexIn
  '   is checked on the basis of cmdtype
  '
  'Inputs: Command Code,command type, command Data,Data return from the phone
  'Outputs: Data pacakge for Comand from Return Data
  'Returns: NumericEq
  '
  '***************************************************************************

  Public Function ValidateCmdQC(ByVal CmdType As String, ByVal CmdCode As String, ByVal CmdData As String, ByVal HexIn As String, ByRef HexOut As String) As TCStatusQC
    Dim CmdInLocation As Integer
    Dim CRCData As String
    Dim CRCPhone As String

    CRCData = ""
    HexOut = ""

    Select Case CmdType
      Case "DIAGMODE"
        'need to return TCSuccess_DataQC if a validation is not performed
        'but not to display any data
        If InStr(1, HexIn, Mid(CmdData, 1, 8)) Then
          ValidateCmdQC = TCStatusQC.TCSuccess_DataQC
        Else
          ValidateCmdQC = TCStatusQC.Fail_ValidateCmdQC
        End If

      Case "RAW" 'cmd code not prepended to input string so search for data portion only
        'Check that the received data does not begin with RES.  ACK is all zeros
        If Mid(HexIn, 1, 2) = "13" Or Mid(HexIn, 1, 2) = "14" Or Mid(HexIn, 1, 2) = "15" Or Mid(HexIn, 1, 2) = "18" Then
          ValidateCmdQC = TCStatusQC.Fail_ValidateCmdQC
          Exit Function
        End If

        'Check that the received data has the expected response data
        If InStr(1, HexIn, Mid(CmdData, 1, 2)) Then
          Call Convert_From_Escape(HexIn, HexOut)
          ValidateCmdQC = TCStatusQC.TCSuccess_DataQC
        Else
          ValidateCmdQC = TCStatusQC.Fail_ValidateCmdQC
        End If


      Case Else 'either use the response func case or the regular "else".
        ' The reply must end in 7E and must not start with any of the four listed bytes. Each test
        ' runs on the escaped form, before Convert_From_Escape.
        If Mid(HexIn, Len(HexIn) - 1, 2) <> "7E" Or Mid(HexIn, 1, 2) = "13" Or Mid(HexIn, 1, 2) = "14" Or Mid(HexIn, 1, 2) = "15" Or Mid(HexIn, 1, 2) = "18" Then
          ValidateCmdQC = TCStatusQC.Fail_ValidateCmdQC
          Exit Function
        End If
        Call Convert_From_Escape(HexIn, HexOut)
        ' Unescaping happens first so that escaped CRC bytes are restored. The CRC is the four hex
        ' digits just before the final 7E. For example, "0102ABCD7E" gives CRCPhone "ABCD" and
        ' payload "0102".
        CRCPhone = Mid(HexOut, Len(HexOut) - 5, 4)

        HexOut = Mid(HexOut, 1, Len(HexOut) - 6)
        Call CalculateCRC(HexOut, CRCData, False)


        ' When the opcode is found, HexOut keeps only what follows it. A matching CRC alone still
        ' succeeds, and HexOut then holds the whole payload.
        If InStr(1, HexOut, CmdCode) And (CRCData = CRCPhone) Then
          CmdInLocation = InStr(1, HexOut, CmdCode)
          HexOut = Mid(HexOut, CmdInLocation + Len(CmdCode))
          ValidateCmdQC = TCStatusQC.TCSuccess_DataQC
        ElseIf CRCData = CRCPhone Then
          ValidateCmdQC = TCStatusQC.TCSuccess_DataQC
        Else
          ValidateCmdQC = TCStatusQC.Fail_ValidateCmdQC

        End If

    End Select


  End Function

  '***************************************************************************
  'Purpose: Converts a string to the format with the escape sequence(s) needed to be recognized by the phone for QC only
  'Inputs: Command String
  'Outputs: Command String
  'Returns: Nothing
  '   lc  This function comes from the CRS code
  '***************************************************************************
  Public Sub Convert_To_Escape(ByVal HexIn As String, ByRef HexOut As String)
    Dim i As Integer
    Dim CharHex As String

    HexOut = ""
    For i = 1 To Len(HexIn) / 2
      CharHex = Mid(HexIn, 2 * i - 1, 2)
      ' Matching is case-sensitive and follows 2-digit boundaries, so input must be uppercase hex
      ' for 7D and 7E to be escaped.
      Select Case CharHex
        Case "7D"
          CharHex = "7D5D"
        Case "7E"
          CharHex = "7D5E"
      End Select
      HexOut = HexOut + CharHex
    Next
  End Sub


  '***************************************************************************
  'Purpose: Converts a string with the escape sequence to the format with the return recognized by the phone for QC only
  'Inputs: Command String
  'Outputs: Command String
  'Returns: Nothing
  '   lc  This function comes from the CRS code
  '***************************************************************************
  Public Sub Convert_From_Escape(ByVal HexIn As String, ByRef HexOut As String)
    Dim i As Integer
    Dim CharHex As String

    HexOut = ""
    For i = 1 To Len(HexIn) / 2
      CharHex = Mid(HexIn, 2 * i - 1, 2)
      Select Case CharHex
        Case "7D"
          ' Only 7D5D and 7D5E collapse to one byte. Advancing i skips the second byte of the
          ' pair. A 7D followed by anything else is copied unchanged.
          If Mid(HexIn, 2 * i + 1, 2) = "5D" Then
            CharHex = "7D"
            i = i + 1
          ElseIf Mid(HexIn, 2 * i + 1, 2) = "5E" Then
            CharHex = "7E"
            i = i + 1
          End If
      End Select
      HexOut = HexOut + CharHex
    Next
  End Sub
  'NOTE: This function is depricated. Please use UnInitialize2 function.
  Public Function UnInitialize(ByVal DataIn As String, ByRef DataOut As String) As Integer

    ' Nothing is closed unless the port was opened, and 1 is returned either way.
    If CommQCPortOpened = True Then
      If CommMode = "RS232" Then
        UnInitialize = SetupPort(0, 0)
      Else
        USB_Shutdown()
        UnInitialize = 1
      End If
    Else
      UnInitialize = 1
    End If


  End Function

  Public Function SerialSpyLogging(ByVal State As Boolean) As Integer
    SerialSpyState = State
    SerialSpyLogging = 1
  End Function

  'NOTE: This function is depricated. Please use Initialize2 function.
  Public Function Initialize(ByVal DataIn As String, ByRef DataOut As String) As Integer
    Initialize = InitializePhoneComm(DataIn, DataOut, "COMMQC")
  End Function

  '
  '**************************************
  'FUNCTION: SetScriptBufferState
  'DESCRIPTION: load data into the global script buffer state variable
  'INPUT PARAMETERS: - True or False
  '***************************************
  Public Function SetScriptBufferState(ByVal State As Boolean) As Integer

    ' No return value is assigned, so this always returns 0, as AddtoScriptBuffer does.
    SaveCommandtoScriptBuffer = State

  End Function
  '
  '**************************************
  'FUNCTION: GetScriptBuffer
  'DESCRIPTION: Get data from the global command script variable
  'INPUT PARAMETERS: None
  'RETURN VALUES: Always returns the data from the global scipt variable
  '***************************************
  Public Function GetScriptBuffer() As String

    GetScriptBuffer = ScriptBuffer

  End Function
  '
  '**************************************
  'FUNCTION: AddtoScriptBuffer
  'DESCRIPTION: Add external data into the global command script variable
  'INPUT PARAMETERS: - Data string with accordance to the command script format
  '***************************************
  Public Function AddtoScriptBuffer(ByVal StringtoAdd As String) As Integer

    If ScriptBuffer = "" Then
      ScriptBuffer = StringtoAdd
    Else
      ScriptBuffer = ScriptBuffer & "|" & StringtoAdd
    End If

  End Function
  '**************************************
  'FUNCTION: CmdCodeLists_Read_Only
  'Function name -changed from    'CmdCodeLists_Read_Only
  'Function is TESTCMD_READONLY   'CmdCodeLists_Read_Only
  'DESCRIPTION: Sends a command with data and compares the response data to observed.
  'INPUT PARAMETERS:  byref string HexIn
  'return parameters :
  'string  HexOut    Packet returned from phone with escape sequences and CRC removed
  'string  FullReturnData    Command packet returned from phone with escape sequences and CRC
  'Message     String      Status Message
  'RETURN VALUES: CmdFail, NoErrorQC,GenericSuccessQC,UnknownErrorQC
  '***************************************
  Public Function TESTCMD_READONLY(ByRef HexOut As String, ByRef FullReturnData As String, ByVal WritePort As Boolean) As TCStatusQC
    Dim Cmd As String
    Dim HexIn As String
    Cmd = Nothing
    HexIn = Nothing
    On Error GoTo ERROR_HANDLER
    HexOut = ""
    HexIn = ""
    FullReturnData = ""

    ' Cmd lands in the HexIn slot and the local HexIn in the FullSendData slot. "TestCommand"
    ' matches no framing case and falls through to the default validation.
    TESTCMD_READONLY = DoCommandQC("0000", "TestCommand", Cmd, HexOut, HexIn, FullReturnData, WritePort, False, True)
    If SaveCommandtoScriptBuffer = True Then
      If ScriptBuffer = "" Then
        ' Cmd is never assigned and no frame is built, so the entry is READ_ONLY followed by two
        ' empty fields.
        ScriptBuffer = "READ_ONLY" & "|" & Cmd & "|" & HexIn
      Else
        ScriptBuffer = ScriptBuffer & "|" & "READ_ONLY|" & Cmd & "|" & HexIn
      End If
    End If
    Exit Function

ERROR_HANDLER:
    On Error GoTo 0
    FullReturnData = "Command not found in supported command list"
    TESTCMD_READONLY = CType(-100, TCStatusQC)
    Exit Function

  End Function
  '**************************************
  'FUNCTION: CmdCodeLists_Write_Only
  'Function name -changed from    'CmdCodeLists_Write_Only
  'Function is TESTCMD_WRITEONLY   'CmdCodeLists_Write_Only
  'DESCRIPTION: Sends a command with data and compares the response data to observed.
  'INPUT PARAMETERS: string Cmd, byref string HexIn
  'string  Cmd       Command Name
  'string  HexIn     Command packet filled with data
  'return parameters :
  'string  FullSendData   Command packet sent to phone with escape sequences and CRC
  'Message     String      Status Message
  'RETURN VALUES: CmdFail, NoErrorQC,GenericSuccessQC
  '***************************************
  Public Function TESTCMD_WRITEONLY(ByVal Cmd As String, ByVal HexIn As String, ByRef FullSendData As String, ByVal WritePort As Boolean) As TCStatusQC
    Dim CmdCode As String
    Dim CmdType As String
    Dim HexOut As String
    Dim FullReturnData As String
    HexOut = Nothing
    FullReturnData = Nothing
    On Error GoTo ERROR_HANDLER
    HexOut = ""
    FullSendData = ""
    FullReturnData = ""
    'store the cmd code and type
    CmdCode = GetTokenValue(Cmd, "OPCODE", "|")

    If CmdCode = "" Then
      CmdCode = QCCommandList(UCase(Cmd)).opcode
      CmdType = "NORMAL"
    Else
      CmdType = "NORMAL"
    End If

    If (Mid(HexIn, 1, 4) = "4154") Or (Mid(HexIn, 1, 4) = "6174") Then
      CmdType = "DIAGMODE"
    End If

    ' Special case for diag mode - don't prefix AT to input message
    ' the diag command is already formatted for QC.
    If UCase(Cmd) = "DIAGMODE" Then
      CmdType = "DIAGMODE"
      FullSendData = CmdCode
    End If

    ' Special case for Raw Data
    ' the command is already formatted since the inputdata holder is empty
    If UCase(Cmd) = "RAWDATA" Then
      CmdType = "RAW"
    End If

    ' PerformRead is False, so success comes back as Pass_SendSerialQC and the reply is never
    ' read.
    TESTCMD_WRITEONLY = DoCommandQC(CmdCode, CmdType, HexIn, HexOut, FullSendData, FullReturnData, WritePort, True, False)
    If SaveCommandtoScriptBuffer Then
      If ScriptBuffer = "" Then
        ScriptBuffer = Cmd & "|" & HexIn & "|" & FullSendData
      Else
        ScriptBuffer = ScriptBuffer & "|" & Cmd & "|" & HexIn & "|" & FullSendData
      End If
    End If

    Exit Function

ERROR_HANDLER:
    On Error GoTo 0
    FullReturnData = "Command not found in supported command list"
    TESTCMD_WRITEONLY = CType(-100, TCStatusQC)
    Exit Function

  End Function

  ''' <summary>
  ''' TESTCMD and its variants can also return -100, which is not a member.
  ''' </summary>
  Public Enum TCStatusQC As Integer
    SerialPortNotOpenQC = -1
    Fail_SendSerialQC = -2
    Fail_ReceiveSerialQC = -3
    Fail_ValidateCmdQC = -4
    UnknownErrorQC = -999
    NoErrorQC = 0
    GenericSuccessQC = 1
    Pass_SendSerialQC = 2
    Pass_ReceiveSerialQC = 3
    TCSuccess_DataQC = 8
  End Enum

End Class
End Namespace
