' Wraps calls into an M_Link driver and converts between .NET strings and the null-terminated,
' fixed-size buffers that the driver reads or fills. Each PC_MLink method handles one driver call.
' Outgoing strings get a trailing null. Incoming text is taken from a preallocated, null-filled
' buffer up to its first null. FunctionInterface is a text front end: it reads a function name and
' its parameters from a |-separated request, sends them to those wrappers and builds a |-separated
' reply. It shares the MLinkDriverInitialized and PhoneCommLogging flags with other code, and it
' refuses every function except M_LINKSTART until MLinkDriverInitialized is set, which happens
' here only when a start returns 0.
Imports PhoneComm.ModuleGlobalVariables

Namespace PhoneComm
    ''' <summary>
    ''' Holds no fields of its own. Shared results and flags such as MLinkDriverInitialized,
    ''' PhoneCommLogging and the trigger buffer values live in the imported globals, so two
    ''' instances act on the same state.
    ''' </summary>
    Public Class CommMLink

        Public Sub New()
        End Sub

        Public Function PC_MLinkGetVersParm(ByRef [VERSION] As String) As Integer
            ' The 100-character buffer starts as all nulls, so the driver's text is whatever lies
            ' before the first null. The method returns the driver's code unchanged.
            Dim Vers As String = New String(vbNullChar, 100)

            PC_MLinkGetVersParm = M_LinkGetVersParm(Vers)
            ' InStr gives the 1-based position of the first null, so one less than that is the
            ' length of the text. For example, "1.2" followed by nulls gives a null at position 4
            ' and keeps 3 characters, and Trim then removes any padding spaces.
            [VERSION] = Trim(Mid(Vers, 1, InStr(1, Vers, vbNullChar) - 1))
        End Function

        Public Function PC_MLinkStart(ByVal ModemSwitch As Integer, ByVal LoggerState As Integer, ByVal CircLogBufSize As Integer, ByVal LogFilename As String, ByVal LogHistorySize As Integer, _
         ByVal MCUDSPLogBuf As String, ByVal MCUDSPLogBufSize As Integer) As Integer
            Dim temp_LogFilename As String

            ' The driver reads the file name up to a null, so one is appended; the caller's string
            ' is left as it was.
            temp_LogFilename = LogFilename & vbNullChar

            PC_MLinkStart = M_LinkStart(ModemSwitch, LoggerState, CircLogBufSize, temp_LogFilename, LogHistorySize, MCUDSPLogBuf, MCUDSPLogBufSize)
            ' The trigger buffer and its size are copied to the shared globals whatever code the
            ' driver returned, so they always hold the values from the most recent start attempt,
            ' including a failed one.
            TriggerMCUDSPLogBuf = MCUDSPLogBuf
            TriggerMCUDSPLogBufSize = MCUDSPLogBufSize

        End Function

        Public Function PC_MLinkStop() As Integer
            PC_MLinkStop = M_LinkStop()
        End Function

        Public Function PC_MLinkGetDeviceList(ByRef List As String) As Integer
            ' The device list is read from a 3000-character null buffer and cut at the first null,
            ' then trimmed.
            Dim Lst As String = New String(vbNullChar, 3000)

            PC_MLinkGetDeviceList = M_LinkGetDeviceList(Lst)
            List = Trim(Mid(Lst, 1, InStr(1, Lst, vbNullChar) - 1))

        End Function
        'only used on mote so far
        '(0 or 1 for PCBA TX or RX  
        '2 = No PC-BA attached )
        'only used for ZigBee devices so far
        Public Function PC_MLinkGetUSBTransport(ByRef TransportType As Integer, ByRef SeqID As Integer, _
                                                ByVal DeviceType As Integer, ByVal DeviceCount As Integer, ByRef DeviceProtocol As Integer) As Integer


            ' Every argument passes straight through. TransportType, SeqID and DeviceProtocol are
            ' ByRef, so the driver's output values reach the caller; FunctionInterface reports
            ' them as pDevTransp, pSeqID and pTcProt.
            PC_MLinkGetUSBTransport = M_LinkGetUSBTransport(TransportType, SeqID, DeviceType, DeviceCount, DeviceProtocol)
        End Function

        Public Function PC_MLinkSendTestCmd(ByVal DataToSend As String, ByVal SeqID As Integer, ByVal CommandType As Integer) As Integer
            Dim temp_DataToSend As String

            ' The command data is null-terminated before it goes to the driver; SeqID and
            ' CommandType pass unchanged.
            temp_DataToSend = DataToSend & vbNullChar

            PC_MLinkSendTestCmd = M_LinkSendTestCmd(temp_DataToSend, SeqID, CommandType)
        End Function

        Public Function PC_MLinkRecvTestCmd(ByRef DataReceived As String, ByRef DataLength As Integer, ByVal TimeOut As Integer, ByRef NumberMessages As Integer, ByVal SeqID As Integer, ByVal CommandType As Integer) As Integer
            ' The receive buffer holds 30000 characters, and that capacity goes to the driver as
            ' temp_DataLength alongside it.
            Dim temp_DataReceived As String = New String(vbNullChar, 30000)
            Dim temp_DataLength As Integer = Len(temp_DataReceived)

            PC_MLinkRecvTestCmd = M_LinkRecvTestCmd(temp_DataReceived, temp_DataLength, TimeOut, NumberMessages, SeqID, CommandType)
            ' InStr gives 1 when the first character is still null, meaning nothing was written,
            ' and 0 when no null is left. Both cases give an empty result. Otherwise the text
            ' before the first null is upper-cased, so a buffer holding "a1b2" and then nulls
            ' yields "A1B2".
            If InStr(1, temp_DataReceived, vbNullChar) <= 1 Then
                DataReceived = ""
            Else
                DataReceived = UCase(Mid(temp_DataReceived, 1, InStr(1, temp_DataReceived, vbNullChar) - 1))
            End If
        End Function

        Public Function PC_MLinkGetDevStringDescr(ByVal SeqID As Integer, ByRef Descriptor As String, ByVal DescriptorType As Integer) As Integer
            ' The descriptor text is read from a 1000-character null buffer, cut at its first null
            ' and trimmed.
            Dim Description As String = New String(vbNullChar, 1000)

            PC_MLinkGetDevStringDescr = M_LinkGetDevStringDescr(SeqID, Description, DescriptorType)
            Descriptor = Trim(Mid(Description, 1, InStr(1, Description, vbNullChar) - 1))
        End Function

        Public Function PC_MLinkGetLoggerConfig() As Integer

            PC_MLinkGetLoggerConfig = M_LinkGetLoggerConfig()
        End Function

        Public Function PC_MLinkSigExcepSetFile(ByVal Filename As String) As Integer
            ' The file name is null-terminated for the driver.
            Dim temp_Filename As String = Filename & vbNullChar

            PC_MLinkSigExcepSetFile = M_LinkSigExcepSetFile(temp_Filename)
        End Function

        Public Function PC_MLinkSigExcep(ByRef ErrorState As Integer) As String
            ' The driver's string is returned as is. ErrorState is ByRef, so the driver's error
            ' state comes back through it, and FunctionInterface reports it as pErrCode.
            PC_MLinkSigExcep = M_LinkSigExcep(ErrorState)
        End Function


        Public Function PC_MLinkPollState(ByVal TimeOut As Integer, ByVal DesiredState As Integer) As Integer

            PC_MLinkPollState = M_LinkPollState(TimeOut, DesiredState)
        End Function

        Public Function PC_MLinkResetTCLogTimer() As Integer

            PC_MLinkResetTCLogTimer = M_LinkResetTCLogTimer()
        End Function

        Public Function PC_MLinkSetTCLogger(ByVal Filename As String, ByVal LoggerState As Integer) As Integer
            ' The log file name is null-terminated, and LoggerState passes unchanged.
            Dim temp_Filename As String = Filename & vbNullChar

            PC_MLinkSetTCLogger = M_LinkSetTCLogger(temp_Filename, LoggerState)
        End Function

        Public Function PC_MLinkAddBLANIntfc(ByVal IP As String, ByVal Port As Integer, ByVal DeviceType As Integer) As Integer
            Dim temp_Port As String
            Dim temp_IP As String

            temp_IP = IP & vbNullChar
            ' Port arrives as an Integer and is sent as its decimal text plus a null, so 5000
            ' becomes "5000" followed by a null.
            temp_Port = Port & vbNullChar

            PC_MLinkAddBLANIntfc = M_LinkAddBLANIntfc(temp_IP, temp_Port, DeviceType)
        End Function

        Public Function PC_MLinkGetErrorStr(ByVal ErrorNumber As Integer, ByRef ErrorString As String) As Integer
            ' The text buffer holds 65535 characters. FunctionInterface also calls this method to
            ' append pStrErr for every nonzero result, so its text appears in most error replies.
            Dim temp_str As String = New String(vbNullChar, 65535)

            PC_MLinkGetErrorStr = M_LinkGetErrorStr(ErrorNumber, temp_str)
            ErrorString = Trim(Mid(temp_str, 1, InStr(1, temp_str, vbNullChar) - 1))
        End Function

        Public Function PC_MLinkGetCurrentBLANInfo(ByRef IP As String, ByRef Port As String, ByVal SeqID As Integer) As Integer
            Dim temp_IP As String = New String(vbNullChar, 50)
            Dim temp_Port As String = New String(vbNullChar, 50)

            PC_MLinkGetCurrentBLANInfo = M_LinkGetCurrentBLANInfo(temp_IP, temp_Port, SeqID)
            ' Unlike the other string results, the IP and port text are not trimmed. Each is cut
            ' at the first null of its own 50-character buffer.
            IP = Mid(temp_IP, 1, InStr(1, temp_IP, vbNullChar) - 1)
            Port = Mid(temp_Port, 1, InStr(1, temp_Port, vbNullChar) - 1)
        End Function

        Public Function PC_MLinkTICommInit(ByVal Port As Integer, ByVal BaudRate As Integer, ByVal TimeOut As Integer) As Integer
            ' The path given to the driver is the application's own directory, null-terminated,
            ' with the port, baud rate and timeout passed unchanged.
            Dim temp_DriverPath As String = My.Application.Info.DirectoryPath & vbNullChar

            PC_MLinkTICommInit = M_LinkTICommInit(temp_DriverPath, Port, BaudRate, TimeOut)
        End Function

        Public Function PC_MLinkTIExecCmd(ByVal CommandName As String, ByVal Parameter1 As Integer, ByVal Parameter2 As Integer, ByVal Parameter3 As Integer, ByRef ReadData As String) As Integer
            ' Data read back goes into a 5000-character null buffer and is cut at its first null
            ' without trimming. The command name is null-terminated, and the three integer
            ' parameters pass unchanged.
            Dim temp_ReadData As String = New String(vbNullChar, 5000)
            Dim temp_Command As String = CommandName & vbNullChar

            PC_MLinkTIExecCmd = M_LinkTIExecCmd(temp_Command, Parameter1, Parameter2, Parameter3, temp_ReadData)
            ReadData = Mid(temp_ReadData, 1, InStr(1, temp_ReadData, vbNullChar) - 1)
        End Function

        Public Function PC_MLinkTICommClose() As Integer

            PC_MLinkTICommClose = M_LinkTICommClose()
        End Function

        Public Function FunctionInterface(ByVal StringIn As String, ByRef StringOut As String) As Integer

            Dim SeqID As Integer
            Dim TempErrStr As String = ""

            Dim temp_Filename As String
            Dim temp_IP As String = ""
            Dim temp_LogState As Integer
            Dim temp_Port As String = ""
            Dim temp_Type As Integer

            'temporary strings and integers, used for required parameters
            Dim temp_devId As Integer
            Dim temp_iparm As Integer
            Dim temp_iState As Integer
            Dim temp_ExcepStr As String
            Dim temp_DatIn As String
            Dim temp_DatRet As String = ""
            Dim temp_ErrState = 0
            Dim temp_errCode As Integer
            Dim ErrCode As Integer

            'set logging mode based on flag in input string
            Dim temp_flag As String = UCase(GetTokenValue(StringIn, "Log", "|"))
            ' Any value other than YES, in any letter case, turns logging off, so the shared flag
            ' is set again on every request rather than kept from the last one.
            If temp_flag = "YES" Then
                PhoneCommLogging = True
            Else
                PhoneCommLogging = False
            End If

            'formatted log information
            If PhoneCommLogging Then
                ' File number 1 is opened for appending in the application directory. Each path
                ' that opens it also closes it, either after the missing-function message or at
                ' the end of the request, so the number is free for the next call.
                FileOpen(1, My.Application.Info.DirectoryPath & "\PhoneCommLogMLINK.txt", OpenMode.Append)
                PrintLine(1, "")
                PrintLine(1, "FunctionInterface called with StringIn = " & StringIn)
            End If

            ' The name is upper-cased, so matching ignores case: m_LinkStop matches M_LINKSTOP.
            Dim temp_Function As String = UCase(GetTokenValue(StringIn, "Function", "|"))
            Dim temp_VersParm As String = ""
            Dim temp_DeviceList As String = ""
            Dim temp_StrBuf As String = ""

            Dim TimeOut As Integer
            Dim temp_pLen As Integer
            Dim temp_pNMsg As Integer

            Dim temp_iDevType As Integer
            Dim temp_DevCnt As Integer
            Dim temp_pDevTransp As Integer
            Dim temp_pSeqId As Integer
            Dim temp_pTcProt As Integer
            Dim temp_DevIndex As Integer
            Dim temp_CmdType As Integer

            ' An empty name returns -2 at once, without calling the driver and without a pStrErr
            ' field.
            If temp_Function = "" Then
                StringOut = "Function not specified in input string"
                ErrCode = -2
                If PhoneCommLogging Then
                    PrintLine(1, "Function not specified in input string")
                    FileClose(1)
                End If
            Else
                ' M_LINKSTART is the only name exempt from this check. Even ANNABOBTEST and
                ' PCVERSION return -3 until the driver has been started.
                If (temp_Function <> "M_LINKSTART") Then
                    If (MLinkDriverInitialized = False) Then
                        StringOut = "MLink not started yet"
                        ErrCode = -3
                        If PhoneCommLogging Then
                            PrintLine(1, "MLink not started yet")
                        End If
                    End If
                End If


                If PhoneCommLogging Then
                    PrintLine(1, "Calling Function: " & temp_Function)
                End If

                ' Nothing reaches the driver until it is started; -3 is then returned as it is.
                If ErrCode <> -3 Then
                Select Case temp_Function
                    Case "ANNABOBTEST"
                        ' The two built-in test functions return 1. Because that is nonzero, their
                        ' reply also gets a pStrErr field holding the driver's text for code 1.
                        ErrCode = 1
                        StringOut = "ANNABOBTEST=BECAUSEWEWANTTO"
                    Case "PCVERSION"
                        ErrCode = 1
                        StringOut = "PCVERS=" & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision
                    Case "M_LINKSTOP"
                        ErrCode = PC_MLinkStop()
                        ' The started flag is cleared whatever the stop call returns, so every
                        ' later request except M_LINKSTART gets -3.
                        MLinkDriverInitialized = False
                        StringOut = ""

                    Case "M_LINKGETVERSPARM"
                        ErrCode = PC_MLinkGetVersParm(temp_VersParm)
                        StringOut = "pVers=" & temp_VersParm

                    Case "M_LINKGETDEVICELIST"
                        ErrCode = PC_MLinkGetDeviceList(temp_DeviceList)
                        StringOut = "pDevLst=" & temp_DeviceList

                    Case "M_LINKGETLOGGERCONFIG"
                        ErrCode = PC_MLinkGetLoggerConfig()
                        StringOut = ""

                    Case "M_LINKSIGEXCEPSETFILE"
                        temp_Filename = GetTokenValue(StringIn, "pFileName", "|")
                        ErrCode = PC_MLinkSigExcepSetFile(temp_Filename)
                        StringOut = ""

                    Case "M_LINKSIGEXCEP"

                        ' The driver returns the exception text, which follows the error code.
                        temp_ExcepStr = PC_MLinkSigExcep(temp_ErrState)
                        ' ErrCode is not set in this branch, so it stays 0 and no pStrErr is
                        ' added. The driver's error state is reported in pErrCode instead.
                        StringOut = "pErrCode=" & temp_ErrState & "|pExcepStr=" & temp_ExcepStr

                    Case "M_LINKGETDEVSTRINGDESCR"
                        ' Numeric tokens go through Val, so text with no leading number gives 0. A
                        ' fractional value is rounded when the Double is assigned to an Integer.
                        temp_devId = Val(GetTokenValue(StringIn, "devId", "|"))
                        temp_iparm = Val(GetTokenValue(StringIn, "descType", "|"))
                        ErrCode = PC_MLinkGetDevStringDescr(temp_devId, temp_StrBuf, temp_iparm)
                        StringOut = "pStrBuf=" & temp_StrBuf

                    Case "M_LINKPOLLSTATE"
                        ' The timeout and the desired state pass unchanged to the driver's poll,
                        ' and the reply carries only the return code.
                        TimeOut = Val(GetTokenValue(StringIn, "timeout", "|"))
                        temp_iState = Val(GetTokenValue(StringIn, "iState", "|"))
                        ErrCode = PC_MLinkPollState(TimeOut, temp_iState)
                        StringOut = ""

                    Case "M_LINKRESETTCLOGTIMER"
                        ErrCode = PC_MLinkResetTCLogTimer()
                        StringOut = ""

                    Case "M_LINKGETERRORSTR"
                        temp_errCode = Val(GetTokenValue(StringIn, "errCode", "|"))
                        ErrCode = PC_MLinkGetErrorStr(temp_errCode, TempErrStr)
                        StringOut = "pStrErr=" & TempErrStr

                    Case "M_LINKGETCURRENTBLANINFO"
                        SeqID = Val(GetTokenValue(StringIn, "seqId", "|"))
                        ErrCode = PC_MLinkGetCurrentBLANInfo(temp_IP, temp_Port, SeqID)
                        StringOut = "pIp=" & temp_IP & "|pPort=" & temp_Port

                    Case "M_LINKADDBLANINTFC"
                        ' pPort is read as text and converted to an Integer by the call.
                        ' PC_MLinkAddBLANIntfc then turns it back into text for the driver, and
                        ' mode becomes the device type.
                        temp_IP = GetTokenValue(StringIn, "pIp", "|")
                        temp_Port = GetTokenValue(StringIn, "pPort", "|")
                        temp_Type = Val(GetTokenValue(StringIn, "mode", "|"))
                        ErrCode = PC_MLinkAddBLANIntfc(temp_IP, temp_Port, temp_Type)
                        StringOut = ""

                    Case "M_LINKSETTCLOGGER"
                        Dim temp_Path As String
                        temp_Path = GetTokenValue(StringIn, "pPath", "|")
                        temp_LogState = Val(GetTokenValue(StringIn, "logState", "|"))
                        ErrCode = PC_MLinkSetTCLogger(temp_Path, temp_LogState)
                        StringOut = ""

                    Case "M_LINKSTART"
                        Dim temp_ModemSwitch As Integer
                        Dim temp_LoggerState As Integer
                        Dim temp_CircLogBufSize As Integer
                        Dim temp_LogFilename As String
                        Dim temp_LogHistorySize As Integer
                        Dim temp_TrigDat As String
                        Dim temp_TrigDatSz As Integer

                        ' Each start setting comes from its own token. The trigger data is passed
                        ' as text with the separate size token pTDatSz, which is not taken from
                        ' the text's length.
                        temp_ModemSwitch = Val(GetTokenValue(StringIn, "ums", "|"))
                        temp_LoggerState = Val(GetTokenValue(StringIn, "Lg", "|"))
                        temp_CircLogBufSize = Val(GetTokenValue(StringIn, "lgBufSz", "|"))
                        temp_LogFilename = GetTokenValue(StringIn, "logFilPth", "|")
                        temp_LogHistorySize = Val(GetTokenValue(StringIn, "logFilSz", "|"))
                        temp_TrigDat = GetTokenValue(StringIn, "trigDat", "|")
                        temp_TrigDatSz = Val(GetTokenValue(StringIn, "pTDatSz", "|"))

                        ErrCode = PC_MLinkStart(temp_ModemSwitch, temp_LoggerState, temp_CircLogBufSize, temp_LogFilename, temp_LogHistorySize, temp_TrigDat, temp_TrigDatSz)
                        ' Only a start that returns 0 marks the driver started.
                        MLinkDriverInitialized = (ErrCode = 0)
                        StringOut = ""


                    Case "M_LINKGETUSBTRANSPORT"
                        temp_iDevType = Val(GetTokenValue(StringIn, "reqDevType", "|"))
                        temp_DevCnt = Val(GetTokenValue(StringIn, "devCnt", "|"))
                        ErrCode = PC_MLinkGetUSBTransport(temp_pDevTransp, temp_pSeqId, temp_iDevType, temp_DevCnt, temp_pTcProt)
                        ' The three ByRef outputs from the transport query are written into the
                        ' reply in this order, each as a name=value pair.
                        StringOut = "pDevTransp=" & temp_pDevTransp & "|pSeqID=" & temp_pSeqId & "|pTcProt=" & temp_pTcProt

                    Case "M_LINKSENDTESTCMD"
                        temp_DevIndex = Val(GetTokenValue(StringIn, "DevIndex", "|"))
                        temp_CmdType = Val(GetTokenValue(StringIn, "cmdType", "|"))
                        ' The command data, sent with the command type.
                        temp_DatIn = GetTokenValue(StringIn, "pDatIn", "|")

                        ' DevIndex is passed as the driver's sequence id parameter.
                        ErrCode = PC_MLinkSendTestCmd(temp_DatIn, temp_DevIndex, temp_CmdType)
                        StringOut = ""

                    Case "M_LINKRECVTESTCMD"
                        TimeOut = Val(GetTokenValue(StringIn, "tmo", "|"))
                        temp_DevIndex = Val(GetTokenValue(StringIn, "DevIndex", "|"))
                        temp_CmdType = Val(GetTokenValue(StringIn, "cmdType", "|"))
                        ' The received data comes back from PC_MLinkRecvTestCmd already
                        ' upper-cased and is placed first in the reply, ahead of pLenOut and
                        ' pMsgCnt.
                        ErrCode = PC_MLinkRecvTestCmd(temp_DatRet, temp_pLen, TimeOut, temp_pNMsg, temp_DevIndex, temp_CmdType)
                        StringOut = "pDatRet=" & temp_DatRet & "|pLenOut=" & temp_pLen _
                           & "|pMsgCnt=" & temp_pNMsg

                    Case Else
                        StringOut = "Unknown or unsupported function"
                        ' -1 is nonzero, so this reply also gets a pStrErr field: "Unknown or
                        ' unsupported function|pStrErr=" followed by the driver's text for -1.
                        ErrCode = -1

                        If PhoneCommLogging Then
                            PrintLine(1, "Unknown or unsupported function")
                        End If
                End Select

                ' Any nonzero result, including -1 for an unknown function and values returned by
                ' the driver, adds a pStrErr field, the text for that result, after the normal
                ' output.
                If ErrCode <> 0 Then
                    ' Only the text from this lookup is used; its return code is discarded and
                    ' ErrCode keeps the original result.
                    PC_MLinkGetErrorStr(ErrCode, TempErrStr)
                    StringOut = StringOut & "|pStrErr=" & TempErrStr
                End If
                End If

                If PhoneCommLogging Then
                    ' The result and reply are logged before the file is closed, including the -3
                    ' case, which skips the dispatch above.
                    PrintLine(1, "Function return value: " & ErrCode)
                    PrintLine(1, "StringOut value: " & StringOut)
                    FileClose(1)
                End If
            End If

            ' The result is 0 or a driver code for driver calls, 1 for the two built-in test
            ' functions, -1 or -2 for request errors, and -3 before the driver is started.
            FunctionInterface = ErrCode
        End Function
        Public Function PC_MLinkPollForUSBRFTray(ByRef data As String, ByVal timeout As Integer) As Integer
            ' The buffer holds 30000 characters, all nulls at first.
            Dim temp_data As String = New String(vbNullChar, 30000)

            PC_MLinkPollForUSBRFTray = M_LinkPollForUSBRFTray(temp_data, timeout)

            ' data receives the whole buffer as the driver left it, trailing nulls included.
            ' Unlike the other readers, it is not cut at the first null.
            data = temp_data
        End Function

        Public Function PC_MLinkConfigDescriptor(ByVal deviceid As Integer, ByRef descr As String, ByVal iparm As Integer, ByVal itype As Integer) As Integer
            Dim _descr As Integer

            _descr = descr
            PC_MLinkConfigDescriptor = M_LinkGetConfigDescriptor(deviceid, _descr, iparm, itype)
            descr = _descr
        End Function
    End Class
End Namespace
