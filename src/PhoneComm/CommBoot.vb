Option Explicit On
Namespace PhoneComm
''' <summary>
''' One row of the boot command table. Values are fixed at construction and only exposed through
''' read-only properties.
''' </summary>
Public Class ClassBootCommand
    Private command As String
    Private rx_response As String
    Private options_fields As String
    Private options_defaults As String
    Private read As Boolean
    Private description As String

    Public Sub New(ByVal command_inp As String, ByVal rx_response_inp As String, ByVal options_fields_inp As String, ByVal options_defaults_inp As String, ByVal description_inp As String, ByVal read_inp As Boolean)
        command = command_inp
        rx_response = rx_response_inp
        options_fields = options_fields_inp
        options_defaults = options_defaults_inp
        read = read_inp
        description = description_inp
    End Sub

    Public ReadOnly Property name() As String
        Get
            name = command
        End Get
    End Property
    Public ReadOnly Property descr() As String
        Get
            descr = description
        End Get
    End Property
    Public ReadOnly Property options_names() As String
        Get
            options_names = options_fields
        End Get
    End Property
    Public ReadOnly Property options_values() As String
        Get
            options_values = options_defaults
        End Get
    End Property
    Public ReadOnly Property expected_response() As String
        Get
            expected_response = rx_response
        End Get
    End Property
    ''' <summary>
    ''' Finds "TIMEOUT" in the comma list of option names and reads the default at the same
    ''' position. For names "ADDR,TIMEOUT" and values "0,5000" this gives 5000. It gives -1 when
    ''' there is no TIMEOUT name. If the name appears twice, the last one wins.
    ''' </summary>
    Public ReadOnly Property timeout() As Integer
        Get
            Dim timeout_val As Integer
            Dim timeout_found As Boolean
            Dim str_options_fields() As String
            Dim str_options_values() As String
            Dim i As Integer

            str_options_fields = Split(options_fields, ",")
            str_options_values = Split(options_values, ",")
            i = 0
            For Each field_name As String In str_options_fields
                If field_name = "TIMEOUT" Then
                    timeout_found = True
                    ' A TIMEOUT name with no value at its position gives -1 rather than 0.
                    If i > str_options_values.Length - 1 Then
                        timeout_val = -1
                    Else
                        ' Val reads only a leading number, so "250ms" gives 250, and blank or
                        ' non-numeric text gives 0, not -1.
                        timeout_val = Val(str_options_values(i))
                    End If
                End If
                i = i + 1
            Next
            If timeout_found = True Then
                timeout = timeout_val
            Else
                timeout = -1
            End If
        End Get
    End Property

End Class

Public Class ClassCommBoot
#Region "Enum Declarations"
    '//these next groups are all the possible error codes
    Enum TCStatusP2K
        '!!!Note that SendSerial and ReceiveSerial need help.  The values assigned to fail types are already out of sync!!! -> It was decided that
        'the add-an-print-later code would actually add to the value, no matter what the fail_value was.  So I can't use TCStatus_DataP2K to
        'tag a command as having 8 bytes of data to print it in a script.
        'These are the communication errors
        SerialPortNotOpenP2K = -1
        Fail_SendSerialP2K = -2 '//the serial send failed
        Fail_ReceiveSerialP2K = -3 '//the serial read failed (ie - return was not as expected, timed out, etc...) 
        Fail_ValidateCmdP2K = -4 '//The command failed to validate
        Fail_NoOKResponse = -5 '//The command responded with an error, but it was not something we could handle.  This applies to timeouts, so call these fails
        Fail_NotEnoughReturnData = -6 '//The return data did not contain enough bytes for a given command
        Fail_SequenceTagMismatch = -7 '//The command and response tag don't match
        'this is a last resort catch return;
        UnknownErrorP2K = -999 '//function has crashed or the command doesn't exist in the supported command list


        'There are no warnings for TC

        'these are even more successful US... , but !=0 for ease of logic
        '*****Note that these successes lead to three different numbers.  0 when they are equal, +pass when they are not equal, but still work, +fail when they
        '   return data back that isn't expected, but is still a success (ie - fixed value at startup doesn't match, then the response equals the fail value, but
        '   it is a success in the sense of no errors)
        '//successes/status' goes here
        NoErrorP2K = 0
        GenericSuccessP2K = 1 '//a command succeeded (but with no data inputs or outputs)
        Pass_SendSerialP2K = 2
        Pass_ReceiveSerialp2k = 3 '//The full command did work, as far as reading/writing goes.  All of the pieces did something.  This is only an interesting status if DataP2K or DataP2KNoPrint are set
        TCSuccess_NoDataP2K = 6
        TCSuccess_DataP2K = 8 '//this is like the generic success, but something (rx data) came back
        TCSuccess_DataPresentBitNotSet = 9
        TCSuccess_FailBitSet = 10
    End Enum
#End Region

    ''' <summary>
    ''' Keyed by command name, so a duplicate name in the file makes Add throw. That ends loading at
    ''' that row and keeps the earlier rows.
    ''' </summary>
    Public BootCommandList As Collection 'List of commands for MDDT

    Public Sub New()
        Initialize_CommBoot()
    End Sub

    Private Sub Initialize_CommBoot()
        Dim cmd_info As String
        Dim description As String
        Dim fields() As String
        Dim name As String
        Dim read As Boolean
        Dim boot_command As ClassBootCommand

        Dim file_name As String = "Boot.bci"

        ' Created before the file is opened, so a missing file leaves an empty list rather than
        ' Nothing.
        BootCommandList = New Collection

        Try
            'File contains tab-delimited information where the first element is the command name,
            'second element is the command description, the third element is the response to the command,
            'the fourth element is the default option list, the fifth element is default option values, and, 
            'the sixth element indicates whether already loaded into MDDT

            If (InStr(1, My.Application.Info.DirectoryPath, "\\view\", CompareMethod.Binary) Or InStr(1, My.Application.Info.DirectoryPath, "pteg_test", CompareMethod.Binary) Or InStr(1, My.Application.Info.DirectoryPath, "source_code", CompareMethod.Binary)) Then
                ' Runs from a development location read the table from the fixed drive path. Other
                ' runs read it from the application folder.
                FileOpen(1, "Z:\pteg_test\generic_test_tools\drivers\Releases\" & file_name, OpenMode.Input)
            Else
                FileOpen(1, My.Application.Info.DirectoryPath & "\" & file_name, OpenMode.Input)
            End If
        Catch ex As Exception
            Try
                ' Last fallback. If this also fails, the constructor returns with BootCommandList
                ' empty and no exception.
                FileOpen(1, My.Application.Info.DirectoryPath & "\..\..\vis\test_vis\drivers\driver_files\bci_files\" & file_name, OpenMode.Input)
            Catch ex1 As Exception
                Exit Sub
            End Try
        End Try

        Try
            Do While 1
                ' LineInput throws at end of file. The Catch below treats that as the normal end
                ' when no EOF line is present.
                cmd_info = LineInput(1)
                ' The text is matched anywhere in the line, so any row containing "SEQ" is
                ' skipped. A line with both "SEQ" and "EOF" is skipped rather than ending the
                ' load.
                If InStr(1, cmd_info, "SEQ") > 0 Then
                    Continue Do
                End If
                If InStr(1, cmd_info, "EOF") > 0 Then
                    Exit Do
                End If
                ' Columns used: 1 name, 2 response, 3 option names, 4 option defaults, 5 read
                ' flag, 6 description. Column 0 is ignored. A row with fewer than 7 columns throws
                ' and ends loading there.
                fields = Split(cmd_info, vbTab)
                ' Double quotes are removed everywhere in the field, not only at its ends.
                description = Trim(fields(6)).Replace("""", "")
                name = Trim(fields(1)).Replace("""", "")
                ' Any non-empty fifth column, even "0", sets read to True.
                If (fields(5) = "") Then
                    read = False
                Else
                    read = True
                End If
                boot_command = New ClassBootCommand(name, _
                                       Trim(fields(2)).Replace("""", ""), _
                                       Trim(fields(3)).Replace("""", ""), _
                                       Trim(fields(4)).Replace("""", ""), _
                                       description, read)
                BootCommandList.Add(boot_command, name)
            Loop
        Catch ex As Exception
            'Exit of while when end of file has reached is considered normal
        End Try

        ' File 1 is the number used by every FileOpen above.
        FileClose(1)
    End Sub

    'ExecTime:
    '    returns command execution time.
    '    INA:
    '        None
    '    OUTA:
    '        -True
    '    OUTRETURN:
    '        Command execution time

    Public Function ExecTime() As Decimal
        ' NUL-filled buffer that the driver writes the time into as text.
        Dim CmdExecTimeStr As String = New String(vbNullChar, 1000)

        If (GNPODriverInitialized = True) Then
            ' Assigned as the text "99999", so ExecTime returns 99999 under GNPO.
            CmdExecTimeStr = 99999
        ElseIf (PSTDriverInitialized = True) Then
            PSTGetCmdExecTime(CmdExecTimeStr)
        ElseIf (MLinkDriverInitialized = True) Then
            M_LinkGetTCExecTime(CmdExecTimeStr)
        End If
        ' Val stops at the first NUL. With no driver initialized the buffer is all NUL and the
        ' result is 0.
        ExecTime = CType(Val(CmdExecTimeStr), Decimal)
    End Function

    'USB_SetDeviceNumber:
    '    This function sets the device number for 
    '      USB communication.
    '    INA:
    '        DeviceNum - device number
    '    OUTA:
    '    OUTRETURN:
    Public Function USB_SetDeviceNumber(ByVal DeviceNum As Integer) As Long
        DeviceNumber = DeviceNum

    End Function

    Public Function SetCmdTimeout(ByVal TimeOut As Single) As Integer
        ' The spy message reports this value in seconds. It is passed unchanged to the driver
        ' reads.
        CmdTimeout = TimeOut
        If (SerialSpyState = True) Then
            Call EngineUtil.DisplaySerialSpyMessage("Command Timeout set to " & CmdTimeout & " seconds.")
        End If
        Return 1
    End Function

#Region "Generic Command Interface"
    Public Function CMD(ByVal Command As String, ByVal parameters As String, ByRef result As String) As TCStatusP2K
        ' 30000 characters is the most one read can return on PST, because its length is passed as
        ' the read size.
        Dim ResponseString As String = New String(vbNullChar, 30000)
        Dim Count As Integer
        Dim ReadType As Integer

        Try
            If (GNPODriverInitialized = True) Then
            ElseIf (PSTDriverInitialized = True) Then

                ReadType = 2
                'PST 6.0.2 driver supports multiple devices but requires the device number during initialization
                AnsGeneral = PSTGetUSBTransport(TransportType, DeviceNumber, TCProtocolType, 15)

                ' Frames the command with STX (2) and ETX (3) unless it already starts with STX.
                ' An empty command throws here and ends in the -100 return.
                If Command(0) <> ChrW(2) Then
                    Command = ChrW(2) & Command & ChrW(3)
                End If

                AnsGeneral = PSTWriteData(Command, Command.Length, DeviceNumber)

                ' Count goes in as the buffer capacity and comes back as the number of characters
                ' read.
                Count = Len(ResponseString)

                AnsGeneral = PSTReadData(ResponseString, Count, CmdTimeout, ReadType, DeviceNumber)
                ' When nothing is read, result keeps the whole NUL-filled buffer.
                If (Count > 0) Then
                    ResponseString = ResponseString.Substring(0, Count)
                End If
                result = ResponseString
            ElseIf (MLinkDriverInitialized = True) Then
                ' M-Link takes a zero-based device index, while PST takes DeviceNumber as is.
                AnsGeneral = M_LinkGetUSBTransport(TransportType, SequenceID, 15, DeviceNumber - 1, TCProtocolType)
                AnsGeneral = M_LinkOpenBinHandle(DeviceNumber - 1)
                AnsGeneral = M_LinkSendBinData(Command, Command.Length, DeviceNumber - 1)
                ' Unlike PST, M-Link starts the count at 0 rather than the capacity.
                Count = 0

                AnsGeneral = M_LinkRecvBinData(ResponseString, Count, CmdTimeout, DeviceNumber - 1)

                ResponseString = ResponseString.Substring(0, Count)
                ' The binary handle is opened and closed around every command.
                M_LinkCloseBinHandle(DeviceNumber - 1)
                result = ResponseString
            End If

            ' Entries are the command sent and its reply, joined with "|". The first entry gets no
            ' leading separator.
            If (SaveCommandtoScriptBuffer = True) Then
                If (ScriptBuffer = "") Then
                    ScriptBuffer = Command & "|" & result
                Else
                    ScriptBuffer = ScriptBuffer & "|" & Command & "|" & result
                End If
            End If
            ' The driver's return code is cast directly. 0 maps to NoErrorP2K, and codes with no
            ' enum member pass through as plain numbers.
            CMD = CType(AnsGeneral, TCStatusP2K)

        Catch ex As Exception
            result = "Command not found in supported command list"
            ' -100 has no named member in TCStatusP2K.
            CMD = CType(-100, TCStatusP2K)
        End Try
    End Function

    Public Function BOOTCMD_WRITEONLY(ByVal Command As String, ByVal parameters As String, ByRef result As String) As TCStatusP2K
        If (GNPODriverInitialized = True) Then
        ElseIf (PSTDriverInitialized = True) Then

            'PST 6.0.2 driver supports multiple devices but requires the device number during initialization
            AnsGeneral = PSTGetUSBTransport(TransportType, DeviceNumber, TCProtocolType, 15)
            ' Sent exactly as given, without the STX/ETX framing that CMD adds.
            AnsGeneral = PSTWriteData(Command, Command.Length, DeviceNumber)
            ' As in CMD, the driver's return code is cast directly.
            BOOTCMD_WRITEONLY = CType(AnsGeneral, TCStatusP2K)
        ElseIf (MLinkDriverInitialized = True) Then
            AnsGeneral = M_LinkGetUSBTransport(TransportType, SequenceID, 15, DeviceNumber - 1, TCProtocolType)
            AnsGeneral = M_LinkOpenBinHandle(DeviceNumber - 1)
            AnsGeneral = M_LinkSendBinData(Command, Command.Length, DeviceNumber - 1)
            M_LinkCloseBinHandle(DeviceNumber - 1)
            BOOTCMD_WRITEONLY = CType(AnsGeneral, TCStatusP2K)
        End If
    End Function

    Public Function BOOTCMD_READONLY(ByRef HexOut As String, ByRef RxDatSizeRet As Integer) As TCStatusP2K
        Dim ResponseString As String = New String(vbNullChar, 30000)
        Dim Count As Integer
        Dim ReadType As Integer

        ReadType = 2

        If (GNPODriverInitialized = True) Then
        ElseIf (PSTDriverInitialized = True) Then

            'PST 6.0.2 driver supports multiple devices but requires the device number during initialization
            AnsGeneral = PSTGetUSBTransport(TransportType, DeviceNumber, TCProtocolType, 15)

            ' RxDatSizeRet goes in as the capacity and comes back as the count read, so the caller
            ' sees the reply length.
            RxDatSizeRet = Len(ResponseString)

            AnsGeneral = PSTReadData(ResponseString, RxDatSizeRet, CmdTimeout, ReadType, DeviceNumber)
            ResponseString = ResponseString.Substring(0, RxDatSizeRet)
        ElseIf (MLinkDriverInitialized = True) Then
            AnsGeneral = M_LinkGetUSBTransport(TransportType, SequenceID, 15, DeviceNumber - 1, TCProtocolType)

            ' Each M-Link step runs only if the previous one returned 0. The handle is closed only
            ' when the transport step succeeded.
            If (AnsGeneral = 0) Then
                AnsGeneral = M_LinkOpenBinHandle(DeviceNumber - 1)
                If (AnsGeneral = 0) Then
                    Count = 0

                    AnsGeneral = M_LinkRecvBinData(ResponseString, Count, CmdTimeout, DeviceNumber - 1)
                    ResponseString = ResponseString.Substring(0, Count)
                End If
                M_LinkCloseBinHandle(DeviceNumber - 1)
            End If
        End If
        ' Set on failure too. A failed M-Link read leaves the full NUL-filled buffer here.
        HexOut = ResponseString

        ' Any nonzero driver code becomes Fail_NoOKResponse, so the specific code is not returned.
        If (AnsGeneral <> 0) Then
            BOOTCMD_READONLY = TCStatusP2K.Fail_NoOKResponse
        Else
            BOOTCMD_READONLY = TCStatusP2K.GenericSuccessP2K
        End If
    End Function

#End Region


End Class
End Namespace
