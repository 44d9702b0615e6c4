Imports System.Data
Imports System.IO
Imports System.Xml

Namespace PhoneComm
Public Class ClassCommObex

    Private Const obex_id As String = "4A000B424c5545524f4f4d"

    Private max_packet_size As Integer

    'This has been added to store the Command Lists as class
    Public OBEXCommandList As Collection

    Private xmlDS As DataSet
    Private dataset_valid As Boolean
    Private con_id As Integer

    'Class Constructor.
    Public Sub New()
        Initialize_CommObex()

        dataset_valid = False
    End Sub  'New


    'This subroutine initializes the OBEX Command List
    Private Sub Initialize_CommObex()
        Dim currentrow As String
        Dim command_explanation As String
        Dim name_parts() As String
        Dim command_name As String
        Dim file_name As String = "obex.tci"

        OBEXCommandList = New Collection

        Try
            'Verify if relative or absolute path is given for the Driver Files folder
            If InStr(1, My.Application.Info.DirectoryPath, "\\view\") Or InStr(1, My.Application.Info.DirectoryPath, "syneto_test") Or InStr(1, My.Application.Info.DirectoryPath, "source_code") Then
                'Open TCI file using absolute path
                FileOpen(1, "Z:\syneto_test\generic_test_tools\drivers\Releases\" & file_name, OpenMode.Input)
            Else
                'Open the DEF file using relative path
                FileOpen(1, My.Application.Info.DirectoryPath & "\" & file_name, OpenMode.Input)
            End If
        Catch ex As Exception
            Try
                ' This third location is tried after either of the first two opens fails. If it
                ' fails too, the list stays empty.
                FileOpen(1, My.Application.Info.DirectoryPath & "\..\..\vis\test_vis\drivers\driver_files\tci_files\" & file_name, OpenMode.Input)
            Catch ex2 As Exception
                Exit Sub
            End Try

        End Try

        Try
            'Get the information for each Command
            While True
                currentrow = LineInput(1)

                'Terminate loop if 'EOF' is found
                If InStr(1, currentrow, "SEQ") > 0 Then
                    ' SEQ rows are skipped, and the first row containing EOF ends reading.
                    Continue While
                ElseIf InStr(1, currentrow, "EOF") > 0 Then
                    Exit While
                End If


                Dim fields() As String = Split(currentrow, vbTab)

                Dim temp_cmd_params As String
                If fields(2) = "" Then
                    temp_cmd_params = ""
                Else
                    ' Mid from 4 for Len - 4 drops the first 3 characters and the last one.
                    ' Example: a 7-character field keeps characters 4 to 6.
                    temp_cmd_params = Mid(fields(2), 4, Len(fields(2)) - 4)
                End If

                Dim temp_cmd_return As String
                If fields(3) = "" Then
                    temp_cmd_return = ""
                Else
                    temp_cmd_return = Mid(fields(3), 4, Len(fields(3)) - 4)
                End If

                Dim temp_cmd_desc As String = ""
                Dim temp_retval As String = ""
                If fields.Length > 8 Then
                    temp_cmd_desc = Trim(fields(8)).Replace("""", "")
                End If
                If fields.Length > 9 Then
                    temp_retval = Trim(fields(9)).Replace("""", "")
                End If
                ' Column 1 is upper-cased and split at "-": the part before is the key, and the
                ' part after, if any, is command_explanation.
                name_parts = Split(UCase(fields(1)), "-")
                command_name = Trim(name_parts(0))
                command_explanation = ""
                If name_parts.Length > 1 Then
                    command_explanation = Trim(name_parts(1))
                End If

                Dim Command As New ClassTestCommand(command_name, command_explanation, _
                                                    temp_cmd_params, temp_cmd_return, Trim(fields(4)).Replace("""", ""), Trim(fields(5)).Replace("""", ""), _
                                                    Trim(fields(6)).Replace("""", ""), Trim(fields(7)).Replace("""", ""), temp_cmd_desc, temp_retval)

                ' command_name is the Collection key. A duplicate key throws, and the catch
                ' below then ends loading, so later rows are not added.
                OBEXCommandList.Add(Command, command_name)

            End While
        Catch ex As Exception
            'DO Nothing. This is a Hack. 
            'Some TCI files have a different organization so any attempt to put Vb.tab in 
            'array variable will fail when tab character is not present for such TCI files.
        End Try


        FileClose(1)
    End Sub  'Initialize_CommObex

    Public Shared Function ChooseCommMode(ByVal Mode As String) As Integer
        'This variable will decide which driver to initilize (currently GNPO, PST & MLVI are only drivers supporting P2K)

        'This will help to initilize the GNPO driver (Libary GNPO Usage)
        Select Case Mode
            Case "USB"
                VirtualPort = 0
                'hide or show the Generic Phone Driver window depending on its current state
                If WindowState = 0 Then
                    AnsGeneral = USBInitialize(0, 0)
                Else
                    AnsGeneral = USBInitialize(0, 1)
                End If

                ' USBInitialize reports success as 2, PSTInitialize as 1 and M_LinkStart as 0. All
                ' three are mapped to 1; any other value is passed back unchanged.
                If AnsGeneral = 2 Then ChooseCommMode = 1 Else ChooseCommMode = AnsGeneral
                CommMode = Mode
                GNPODriverInitialized = True

                'This will help to initilize the PST Driver (Libary PSTP2K Usage)
            Case "PSTUSB"
                VirtualPort = 0
                AnsGeneral = PSTInitialize(1, WindowHandle)
                If AnsGeneral = 1 Then ChooseCommMode = 1 Else ChooseCommMode = AnsGeneral
                CommMode = Mode
                PSTDriverInitialized = True

            Case "MLINKUSB"
                VirtualPort = 0
                AnsGeneral = M_LinkStart(0, 0, 0, "", 0, "", 0)
                If AnsGeneral = 0 Then ChooseCommMode = 1 Else ChooseCommMode = AnsGeneral
                CommMode = Mode
                MLinkDriverInitialized = True

            Case "MLINKTCPIPUSB"
                Dim IPAddress As String
                Dim IPPort As String
                VirtualPort = 0
                AnsGeneral = M_LinkStart(0, 0, 0, "", 0, "", 0)
                ' The M_Link calls get the address and port with a trailing null character.
                IPAddress = SocketsIP & vbNullChar
                IPPort = SocketsPort & vbNullChar
                ' Only this add-interface result decides the return value; the M_LinkStart result
                ' just above is overwritten.
                AnsGeneral = M_LinkAddBLANIntfc(IPAddress, IPPort, 0)
                If AnsGeneral = 0 Then ChooseCommMode = 1 Else ChooseCommMode = AnsGeneral
                CommMode = Mode
                MLinkDriverInitialized = True

            Case "USB5", "USB6", "USB7", "USB8", "USB9", "USB10", "USB11", "USB12", "USB13", "USB14", _
                 "USB15", "USB16", "USB17", "USB18", "USB19", "USB20", "USB21", "USB22", "USB23", "USB24", _
                  "USB25", "USB26", "USB27", "USB28", "USB29", "USB30", "USB31", "USB32", "USB33", "USB34", _
                   "USB35", "USB36", "USB37", "USB38", "USB39", "USB40", "USB41", "USB42", "USB43", "USB44", _
                    "USB45", "USB46", "USB47", "USB48", "USB49", "USB50", "USB51", "USB52", "USB53", "USB54", _
                  "USB55", "USB56", "USB57", "USB58", "USB59", "USB60", "USB61", "USB62", "USB63", "USB64", _
                  "USB65", "USB66", "USB67", "USB68", "USB69", "USB70", "USB71", "USB72", "USB73", "USB74", _
                  "USB75", "USB76", "USB77", "USB78", "USB79", "USB80", "USB81", "USB82", "USB83", "USB84", _
                    "USB85", "USB86", "USB87", "USB88", "USB89", "USB90", "USB91", "USB92", "USB93", "USB94", _
                    "USB95", "USB96", "USB97", "USB98", "USB99"

                ' The port number is the text after "USB". Example: "USB17" gives 17, which is
                ' also copied to the QC and P2K port settings.
                VirtualPort = CInt(Val(Mid(Mode, InStr(1, Mode, "USB") + 3)))
                VirtualPortQC = VirtualPort
                VirtualPortP2K = VirtualPort
                If WindowState = 0 Then
                    AnsGeneral = USBInitialize(VirtualPort, 0)
                Else
                    AnsGeneral = USBInitialize(VirtualPort, 0)
                End If

                If AnsGeneral = 2 Then ChooseCommMode = 1 Else ChooseCommMode = AnsGeneral
                CommMode = Mode
                GNPODriverInitialized = True

            Case "USBMODEM"
                VirtualPort = 0
                'hide or show the Generic Phone Driver window depending on its current state
                If WindowState = 0 Then
                    AnsGeneral = USBInitialize(1, 0)
                Else
                    AnsGeneral = USBInitialize(1, 0) ' -when merging we moved this to windowstate 0 from 1 since 'minimized' shows up as a window to the user
                End If
                If AnsGeneral = 2 Then ChooseCommMode = 1 Else ChooseCommMode = AnsGeneral
                CommMode = Mode
                GNPODriverInitialized = True

            Case "PSTUSBMODEM"
                VirtualPort = 0
                AnsGeneral = PSTInitialize(2, WindowHandle)
                If AnsGeneral = 1 Then ChooseCommMode = 1 Else ChooseCommMode = AnsGeneral
                CommMode = Mode
                PSTDriverInitialized = True

            Case "MLINKUSBMODEM"
                VirtualPort = 0
                AnsGeneral = M_LinkStart(1, 0, 0, "", 0, "", 0)
                If AnsGeneral = 0 Then ChooseCommMode = 1 Else ChooseCommMode = AnsGeneral
                CommMode = Mode
                MLinkDriverInitialized = True

            Case "TCPIPUSB"
                VirtualPort = 0
                If WindowState = 0 Then
                    AnsGeneral = USBInitializeSockets(SocketsIP, CShort(SocketsPort), 0, 0)
                Else
                    AnsGeneral = USBInitializeSockets(SocketsIP, CShort(SocketsPort), 0, 1)
                End If
                If AnsGeneral = 2 Then ChooseCommMode = 1 Else ChooseCommMode = AnsGeneral
                CommMode = Mode
                GNPODriverInitialized = True

            Case "PSTTCPIPUSB"
                VirtualPort = 0
                AnsGeneral = PSTInitialize(3, WindowHandle)
                If AnsGeneral = 1 Then ChooseCommMode = 1 Else ChooseCommMode = AnsGeneral
                CommMode = Mode
                PSTDriverInitialized = True


            Case "TCPIP"
                VirtualPort = 0
                'hide or show the Generic Phone Driver window depending on its current state
                If WindowState = 0 Then
                    AnsGeneral = USBInitializeSockets(SocketsIP, CShort(SocketsPort), 1, 0)
                Else
                    AnsGeneral = USBInitializeSockets(SocketsIP, CShort(SocketsPort), 1, 1)
                End If

                If AnsGeneral = 2 Then ChooseCommMode = 1 Else ChooseCommMode = AnsGeneral
                CommMode = Mode
                GNPODriverInitialized = True

            Case "MLINKTCPIP"
                Dim IPAddress As String
                Dim IPPort As String
                VirtualPort = 0
                AnsGeneral = M_LinkStart(0, 0, 0, "", 0, "", 0)
                IPAddress = SocketsIP & vbNullChar
                IPPort = SocketsPort & vbNullChar
                AnsGeneral = M_LinkAddBLANIntfc(IPAddress, IPPort, 1)
                If AnsGeneral = 0 Then ChooseCommMode = 1 Else ChooseCommMode = AnsGeneral
                CommMode = Mode
                MLinkDriverInitialized = True

            Case "RS232"
                VirtualPort = 0
                CommMode = Mode
                ChooseCommMode = 1
                GNPODriverInitialized = False
                PSTDriverInitialized = False
                CommandFormat = "P2K"
            ' An unrecognised mode returns 0 and changes no driver state.
            Case Else
                ChooseCommMode = 0
        End Select

        'All done!
    End Function 'ChooseCommMode

    Public Enum TCStatusP2K
        NoErrorP2K = 0
        GenericSuccessP2K = 1

        SerialPortNotOpenP2K = -1
        Fail_SendSerialP2K = -2
        Fail_ReceiveSerialP2K = -3
        Fail_ValidateCmdP2K = -4
        Fail_NoOKResponse = -5
        Fail_NotEnoughReturnData = -6
        Fail_SequenceTagMismatch = -7

        'Generic Return values
        Pass_SendSerialP2K = 2
        Pass_ReceiveSerialp2k = 3

        TCSuccess_NoDataP2K = 6
        TCSuccess_DataP2K = 8

        TCSuccess_DataPresentBitNotSet = 9
        TCSuccess_FailBitSet = 10

        UnknownErrorP2K = -999

    End Enum 'TCStatusP2K

    'will take commands in peer's format.
    Public Function CMD(ByVal Command As String, ByVal parameters As String, ByRef result As String) As TCStatusP2K
        Dim Return_Val As ClassCommObex.TCStatusP2K

        Select Case UCase(Command)
            Case "OPEN_OBEX"
                Return_Val = open_obex()
            Case "CLOSE_OBEX"
                Return_Val = close_obex()
            Case "READ_DIRECTORY"
                Return_Val = read_directory(result)
            Case "SET_DIRECTORY"
                ' These return the status as a String, which is converted back to TCStatusP2K
                ' here.
                Return_Val = set_directory(parameters)
            Case "PUT_FILE"
                Return_Val = put_file(parameters)
            Case "GET_FILE"
                Return_Val = get_file(parameters)
            Case "DELETE_FILE"
                Return_Val = delete_file(parameters)
            Case Else
                ' Unknown commands report GenericSuccessP2K without sending anything. Only
                ' READ_DIRECTORY fills result.
                Return_Val = TCStatusP2K.GenericSuccessP2K
        End Select

        CMD = Return_Val
    End Function 'cmd

    ' Minimal implementation, more could be done later
    Private Function open_obex() As ClassCommObex.TCStatusP2K
        Dim response As String = Nothing
        Dim result As ClassCommObex.TCStatusP2K
        Dim data As String
        Dim command As String = Nothing

        'connect, at an at level
        result = DoCommandOBEX(Ascii2Hex("AT+MODE=22") & "0D", response)
        data = Hex2Ascii(response, False)
        If data.Contains("AT+MODE=22") AndAlso data.Contains("OK") Then
            'if its good then connect obex to bluetooth
            command = "80002510000400460013F9EC7BC4953C11D2984E525400DC9E09" & obex_id
            result = DoCommandOBEX(command, response)
            ' In the connect reply, hex chars 10 to 13 are bytes 5 and 6. Everything from char 14
            ' on is the header list that strip_con_id scans.
            max_packet_size = Hex2Dec(response.Substring(10, 4))
            con_id = strip_con_id(response.Substring(14))
            'ATP2K simply modifies some bluetooth registry values in windows, then changes the com ports to the bluetooth port by talking to the phone/modem itself                                                                                  
        Else
            open_obex = TCStatusP2K.Fail_NoOKResponse
            Exit Function
        End If

        open_obex = result
    End Function 'open_obex


    Private Function strip_con_id(ByVal input As String) As String
        Dim con_id As Integer = 0
        Dim length As String
        Try
            ' Each pass drops a 1-byte header id, then reads a 2-byte length that includes that id
            ' byte, and skips the rest. Example: "420005AABBCB00000001" skips "42" and "0005AABB",
            ' then reads con_id = 1. With no CB header the substring throws and 0 is returned.
            While Not input.StartsWith("CB")
                input = input.Substring(2) 'cut off c0/c1/c3 with length
                length = Hex2Dec(input.Substring(0, 4)) - 1
                input = input.Substring(length * 2)
            End While
            If input.StartsWith("CB") Then con_id = Convert.ToInt32(input.Substring(2, 8), 16)
        Catch ex As Exception

        End Try
        Return con_id

    End Function

    ' Minimal implementation, more could be done later
    Private Function close_obex() As ClassCommObex.TCStatusP2K
        Dim command As String
        Dim response As String = Nothing

        'disconnect obex
        command = "810013CB" & con_id.ToString("X8") & obex_id
        close_obex = DoCommandOBEX(command, response)
    End Function 'close_obex

    Private Function DoCommandOBEX(ByVal FullSendData As String, ByRef FullReturnData As String) As TCStatusP2K

        Dim result As ClassCommObex.TCStatusP2K
        Dim logging_enabled As Boolean = PhoneCommLogging

        FullReturnData = ""
        Try
            If PhoneCommLogging Then

                Try
                    ' The log uses file number 1, the same number Initialize_CommObex uses for the
                    ' TCI file.
                    FileOpen(1, My.Application.Info.DirectoryPath & "\" & "PhoneCommLogOBEX.txt", OpenMode.Append)
                    PrintLine(1, "")
                Catch ex As Exception
                    ' A log file that cannot be opened only turns logging off for this call; the
                    ' command is still sent.
                    logging_enabled = False
                End Try

            End If
            VirtualPortP2K = VirtualPort
            UseReadFunction = 1
            'Save the starting time when sending command
            CommandStartTime = Microsoft.VisualBasic.Timer()
            If logging_enabled Then PrintLine(1, Now & "  About to call SendUSB with " & FullSendData)
            result = SendUSB(FullSendData, True)
            If logging_enabled Then PrintLine(1, Now & "  Status of SendUSB is " & result)

            ' Reception is attempted only after a passing send. Otherwise FullReturnData stays "".
            If result = TCStatusP2K.Pass_SendSerialP2K Then

                If logging_enabled Then PrintLine(1, Now & "  About to call ReceiveUSB")
                result = CType(ReceiveUSB("", FullReturnData, False), TCStatusP2K)
                If logging_enabled Then PrintLine(1, Now & "  Status of ReceiveUSB is " & result)
                If Not result = TCStatusP2K.Pass_ReceiveSerialp2k Then

                    If logging_enabled Then PrintLine(1, Now & "  Data returned from radio " & FullReturnData)
                End If
                'THIS IS ONLY FOR THE SPY.

                'Save time for command execution 
                CommandEndTime = Microsoft.VisualBasic.Timer()

                'calculate the time it takes for command execution in number of seconds 
                CommandExecutionTime = CommandEndTime - CommandStartTime
                'If the serial spy is ON
                If SerialSpyState Then
                    EngineUtil.DisplaySerialSpyMessage("Data Received from Radio: " & FullReturnData)
                End If
            End If
            DoCommandOBEX = result
            If logging_enabled Then FileClose(1)
        Catch ErrorVariable As Exception
            If logging_enabled Then
                PrintLine(1, Now & "  Error occured while sending command with data " & "Error Number Is " & Err.Number & ".  " & "Error Description Is " & Err.Description)
                FileClose(1)
            End If
            ' Any exception becomes UnknownErrorP2K, and the reply is whatever was received before
            ' it.
            DoCommandOBEX = TCStatusP2K.UnknownErrorP2K

        End Try
    End Function  ' DoCommand

    Private Function read_directory(ByRef data As String) As ClassCommObex.TCStatusP2K
        Dim result As ClassCommObex.TCStatusP2K
        Dim command As String
        Dim response As String = Nothing

        command = "83002CCB" & con_id.ToString("X8") & "420019782D6F6265782F666F6C6465722D6C697374696E67004A000B424c5545524f4f4d"
        data = ""
        ' Only the first request carries the listing type header. Follow-ups send just the
        ' connection id and obex_id, and the loop repeats while the reply starts with 90 (continue).
        Do
            result = DoCommandOBEX(command, response)
            ' Mid from 7 skips the 3-byte reply header: 1 response code and 2 length bytes. An
            ' empty reply gives "".
            data &= strip_data(Mid(response, 7))
            command = "830013CB" & con_id.ToString("X8") & obex_id
        Loop While response.StartsWith("90")
        data = ConvertXMLTostringsheet(data)
        ' The listing is valid only when it converted. A reply that does not convert fails
        ' validation, unless the transfer itself already failed.
        dataset_valid = data IsNot Nothing
        If Not dataset_valid And result > 0 Then result = TCStatusP2K.Fail_ValidateCmdP2K

        Return result
    End Function 'read_directory

    Private Function strip_data(ByVal input As String) As String
        Dim data As String = ""
        Dim length As Integer
        Dim chars As Integer
        While input <> ""
            ' A 48 length counts its own 3 header bytes. Example: length 6 gives (6 - 3) * 2 = 6
            ' hex chars of data, and the next header starts 12 chars on.
            If input.Substring(0, 2) = "48" Then
                length = Hex2Dec(input.Substring(2, 4))
                chars = (length - 3) * 2
                data &= input.Substring(6, chars)
                input = input.Substring(length * 2)
            ElseIf input.Substring(0, 2) = "49" Then
                ' The 49 (end of body) header carries the last chunk, sized as a 48. Parsing stops
                ' after it.
                data &= input.Substring(6, (Hex2Dec(input.Substring(2, 4)) - 3) * 2)
                input = ""
            Else
                ' Any other header is skipped whole, as its id tells: C0 to FF carry 4 bytes, 80 to
                ' BF 1 byte, and the rest a 2-byte length that counts the id and itself, so at
                ' least 3.
                length = Hex2Dec(input.Substring(0, 2)) And &HC0
                If length = &HC0 Then
                    input = input.Substring(10)
                ElseIf length = &H80 Then
                    input = input.Substring(4)
                Else
                    input = input.Substring(Math.Max(Hex2Dec(input.Substring(2, 4)), 3) * 2)
                End If
            End If
        End While
        Return data
    End Function

    ' returns size of file (used for GET)
    ' will attempt to update directory list if it has not been loaded
    ' returns 0 if file does not exist (or any other error, that is still very likely)
    Private Function get_remote_filesize(ByVal filename As String) As Integer
        If dataset_valid = False Then
            Dim temp As String = Nothing
            read_directory(temp)
        End If
        If Not xmlDS Is Nothing AndAlso xmlDS.Tables.Count > 1 Then

            Dim table As DataTable = xmlDS.Tables(1)
            With table
                ' Find matches the exact "name" value. A missing file, or a missing listing,
                ' returns 0.
                .PrimaryKey = New DataColumn() {table.Columns("name")} 'changed from "Name" TO "name" - the TCI file attribute (UMTS AEC) is case sensitive
            End With
            Dim myrow As DataRow = table.Rows.Find(filename)
            If Not myrow Is Nothing Then
                Dim size As String = myrow.Item("size").ToString
                Return Val(size)
            End If

        End If
        Return 0
    End Function

    Private Function ConvertXMLTostringsheet(ByVal xmlData As String) As String
        Dim tmpStream As StringReader = Nothing
        Dim tmpXmlReader As XmlTextReader = Nothing
        Dim str_return As String = ""

        Try
            Dim Location As String = System.Windows.Forms.Application.StartupPath
            Location = Location & "\" & "\"
            ' xmlDS is replaced before parsing, so a failed parse leaves a new DataSet rather than
            ' the previous listing.
            xmlDS = New DataSet()
            xmlData = Hex2Ascii(xmlData, False)

            tmpStream = New StringReader(xmlData)
            tmpXmlReader = New XmlTextReader(Location, tmpStream)
            xmlDS.ReadXml(tmpXmlReader)
            Dim str_header As String = ""
            ' Only the second inferred table, Tables(1), is used as the file rows. Every cell,
            ' including the last in a row, is followed by a tab.
            For Each column As DataColumn In xmlDS.Tables(1).Columns
                str_header = str_header & column.ColumnName & vbTab
            Next
            str_return = str_header + vbCrLf
            For Each rw As DataRow In xmlDS.Tables(1).Rows
                Dim value As Object
                For Each value In rw.ItemArray
                    str_return = str_return & value & vbTab
                Next
                str_return = str_return + vbCrLf
            Next

            Return Ascii2Hex(str_return)
        Catch ex As Exception
            ConvertXMLTostringsheet = Nothing
        Finally
            If tmpXmlReader IsNot Nothing Then
                tmpXmlReader.Close()
            End If
        End Try

    End Function

    Private Function set_directory(ByVal ctrl As String) As String
        Dim command As String
        Dim packet_length As Integer = 0
        Dim name As String
        Dim flags As String = "02"
        Dim response As String = Nothing

        name = GetTokenValue(ctrl, "directory", "|")
        ' Any name containing ".." sends flags 03 and no name at all, so it can only move one
        ' level up.
        If name.Contains("..") Then flags = "03" 'dont create a subdir   -if we aren't asking to create a directory (or return) then dont create it

        ' Layout is opcode, flags, a 00 byte, then the CB header with the 4-byte connection id.
        ' The length is inserted after the opcode further down. For "..", no name header is added,
        ' so the packet is 19 + 2 = 21 bytes.
        command = "85" & flags & "00CB" & con_id.ToString("X8")
        If Not name.Contains("..") Then
            command &= "01"
            Dim filename_chars As String = ""
            For Each c As Char In name
                filename_chars &= Asc(c).ToString("X4")
                packet_length = packet_length + 2
            Next
            filename_chars &= "0000"
            ' The name header length is 2 bytes per character plus 5 (1 header byte, 2 length
            ' bytes, 2 terminator bytes). Example: "a.txt" gives 5 * 2 + 5 = 15, written "000F".
            packet_length = packet_length + 5
            command &= packet_length.ToString("X4") & filename_chars
        End If

        command &= obex_id
        ' The length field counts the whole packet, including its own 2 bytes. It goes in after
        ' the 1-byte opcode. Example: 38 hex chars is 19 bytes, plus 2 gives 21, so "0015" is
        ' inserted.
        Dim length As Integer = command.Length / 2 + 2
        command = command.Insert(2, length.ToString("X4"))

        Dim Obex_resp As Integer = DoCommandOBEX(command, response)
        If response.StartsWith("A0") Then Obex_resp = TCStatusP2K.GenericSuccessP2K

        dataset_valid = False 'invalidate the directory listing data

        Return CType(Obex_resp, String)
    End Function

    ' writes a file to the radio
    Private Function put_file(ByVal ctrl As String) As String
        Dim response As String = Nothing
        Dim filename As String = GetTokenValue(ctrl, "filename", "|")
        Dim packets As New packetizer(filename, max_packet_size)
        Dim packetflags As String = Nothing
        Dim command As String
        Dim length As Integer

        Dim i As Integer = 1

        command = "02CB" & con_id.ToString("X8")
        command &= packets.filenameheader
        command &= packets.lengthheader
        command &= packets.timeheader
        command &= obex_id
        length = command.Length / 2 + 2
        command = command.Insert(2, length.ToString("X4"))
        Dim Obex_resp As Integer = DoCommandOBEX(command, response)
        Dim progress_form As New file_transfer_progress
        progress_form.AsyncShow()
        progress_form.BringToFront()


        ' The first packet carries name, length and time but no body. Body packets are sent only
        ' while the phone keeps replying with 90, and i counts from 1 because Collection is
        ' 1-based.
        While response.StartsWith("90") AndAlso packets.numpackets >= i
            packetflags = "02"
            ' The last packet uses 82 instead of 02. It is the empty buffer, which buildpacket
            ' marks with 49.
            If packets.numpackets = i Then packetflags = "82"
            command = packetflags & "CB" & con_id.ToString("X8") & obex_id
            command &= packets.buildpacket(i)
            length = command.Length / 2 + 2
            command = command.Insert(2, length.ToString("X4"))
            Obex_resp = DoCommandOBEX(command, response)
            i = i + 1
            progress_form.AsyncShowProgress(packets.bytesreceived, packets.size)
        End While
        progress_form.AsyncClose()
        packets = Nothing

        dataset_valid = False 'invalidate the directory listing
        Return CType(Obex_resp, String)
    End Function

    ' reads a file from the radio
    Private Function get_file(ByVal ctrl As String) As String


        Dim response As String = Nothing

        Dim filename As String = GetTokenValue(ctrl, "filename", "|")
        ' Only the name part is sent and looked up on the phone. The local file is written to the
        ' full path given.
        Dim packets As New packetizer(filename)
        Dim totalsize As String = get_remote_filesize(packets.filename)
        Dim command As String = "83CB" & con_id.ToString("X8")
        Dim length As Integer

        command &= packets.filenameheader
        command &= obex_id

        length = command.Length / 2 + 2
        command = command.Insert(2, length.ToString("X4"))
        Dim Obex_resp As Integer
        Dim progress_form As New file_transfer_progress
        progress_form.AsyncShow()
        progress_form.BringToFront()
        ' A request with no name is repeated while the reply starts with 90. Every reply's body
        ' data is kept in memory, and the file is written only after the last reply.
        Do
            Obex_resp = DoCommandOBEX(command, response)


            packets.append_data(strip_data(Mid(response, 7)))
            command = "83CB" & con_id.ToString("X8")

            command &= obex_id


            length = command.Length / 2 + 2
            command = command.Insert(2, length.ToString("X4"))
            ' Adding 1 keeps the total above zero when the size is unknown and get_remote_filesize
            ' returned 0.
            progress_form.AsyncShowProgress(packets.bytesreceived, totalsize + 1)
        Loop While response.StartsWith("90")
        progress_form.AsyncClose()
        ' The local file is written only when the phone ends the transfer with A0 (success).
        If response.StartsWith("A0") Then packets.write_file()

        packets = Nothing

        Return CType(Obex_resp, String)

    End Function

    Private Function delete_file(ByVal ctrl As String) As String
        Dim response As String = Nothing
        Dim command As String
        Dim name As String = GetTokenValue(ctrl, "filename", "|")
        Dim packet_length As Integer = 0
        Dim length As Integer
        Dim filename_chars As String

        command = "82CB" & con_id.ToString("X8")
        filename_chars = ""
        For Each c As Char In name
            filename_chars &= Asc(c).ToString("X4")
            packet_length = packet_length + 2
        Next
        filename_chars &= "0000"
        ' Same sizing as the name header in set_directory: 2 bytes per character plus 5.
        packet_length = packet_length + 5
        filename_chars = packet_length.ToString("X4") & filename_chars
        filename_chars = "01" & filename_chars

        command &= filename_chars
        command &= obex_id
        length = command.Length / 2 + 2

        command = command.Insert(2, length.ToString("X4"))
        Dim Obex_resp As Integer = DoCommandOBEX(command, response)
        dataset_valid = False 'invalidate the directory listing data


        Return CType(Obex_resp, String)
    End Function


    'an itterable object for preparing data for transfer
    Private Class packetizer
        Private data As Collection
        Private fileinfo As System.IO.FileInfo
        Private bytes_so_far As Double
        Private filesize As Double

        ' used for writing a file. does all packetizing before starting
        Public Sub New(ByRef filename As String, ByVal max_packet_size As Integer)
            ' Each body packet carries 22 bytes besides the file data: 1 opcode, 2 length, 5 for
            ' the CB connection header, 11 for obex_id and 3 for the 48/49 header. Taking them off
            ' here keeps every packet within the size the phone gave at connect.
            max_packet_size = max_packet_size - 22 'char count is one too much

            data = New Collection
            fileinfo = New System.IO.FileInfo(filename)
            Dim filestream As System.IO.FileStream
            Dim buffer() As Byte
            Dim length As Integer
            Dim read As Integer

            filestream = New System.IO.FileStream(filename, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            filesize = 0
            ' A final read of 0 bytes still adds an empty buffer, so the last packet never has
            ' data. Example: 2500 bytes with 978 per packet gives buffers of 978, 978, 544 and 0,
            ' so numpackets is 4. An empty file gives one empty packet.
            Do
                length = filestream.Length - filestream.Position
                If length > max_packet_size Then length = max_packet_size
                ReDim buffer(length - 1)
                read = filestream.Read(buffer, 0, length)
                filesize += read
                If read < max_packet_size Then ReDim Preserve buffer(read - 1)
                data.Add(buffer)
            Loop While read > 0
            filestream.Close()
            bytes_so_far = 0

        End Sub

        ' used for reading files. starts a null packetizor that gets appended as new data comes in
        Public Sub New(ByRef filename As String)
            fileinfo = New System.IO.FileInfo(filename)
            data = New Collection
            bytes_so_far = 0
        End Sub


        ' used when reading, adds to the local list. (doesnt actually write a packet, just puts it in memory)
        Public Sub append_data(ByVal new_data As String)
            If new_data.Length > 0 Then
                Dim buffer(new_data.Length / 2 - 1) As Byte
                For i As Integer = 1 To new_data.Length / 2
                    ' Hex pairs become bytes in order. Example: "4142" gives bytes 65 and 66.
                    buffer(i - 1) = Hex2Dec(Mid(new_data, i * 2 - 1, 2))
                Next
                data.Add(buffer)
                bytes_so_far = bytes_so_far + buffer.Length
            End If
        End Sub

        'writes all data to the file.
        Public Sub write_file()
            Dim fileStream As System.IO.FileStream
            ' FileMode.Create overwrites any existing local file of that name.
            fileStream = New System.IO.FileStream(fileinfo.FullName, System.IO.FileMode.Create)
            For Each buffer() As Byte In data
                fileStream.Write(buffer, 0, buffer.Length)
            Next
            fileStream.Close()
        End Sub

#Region "headers"
        Public ReadOnly Property timeheader() As String
            Get
                Dim time As String
                time = Ascii2Hex(fileinfo.LastWriteTimeUtc.Year.ToString("D4"))
                time &= Ascii2Hex(fileinfo.LastWriteTimeUtc.Month.ToString("D2"))
                time &= Ascii2Hex(fileinfo.LastWriteTimeUtc.Day.ToString("D2"))
                time &= "54"
                time &= Ascii2Hex(fileinfo.LastWriteTimeUtc.Hour.ToString("D2"))
                time &= Ascii2Hex(fileinfo.LastWriteTimeUtc.Minute.ToString("D2"))
                time &= Ascii2Hex(fileinfo.LastWriteTimeUtc.Second.ToString("D2"))
                time &= "5A"
                ' Header length 19 (0013) is the 3 header bytes plus 16 single-byte characters: 8
                ' date digits, 1 separator, 6 time digits and 1 closing byte. The time is the local
                ' file's last write time in UTC, which the closing Z marks.
                time = "440013" & time
                Return time
            End Get
        End Property
        Public ReadOnly Property lengthheader() As String
            Get
                Dim length As String
                length = "C3"
                ' The length field is fixed at 4 bytes, so sizes up to FFFFFFFF fill exactly 8 hex
                ' digits.
                length &= fileinfo.Length.ToString("X8")
                Return length
            End Get
        End Property
        Public ReadOnly Property filenameheader() As String
            Get
                Dim filename_chars As String
                Dim packet_length As Integer = 0
                filename_chars = ""
                For Each c As Char In fileinfo.Name
                    filename_chars &= Asc(c).ToString("X4")
                    packet_length = packet_length + 2
                Next
                filename_chars &= "0000"
                ' Characters are written as 4 hex digits each, so "ab" becomes "00610062" and the
                ' header length is 2 * 2 + 5 = 9.
                packet_length = packet_length + 5
                filename_chars = packet_length.ToString("X4") & filename_chars
                filename_chars = "01" & filename_chars
                Return filename_chars
            End Get
        End Property
#End Region

        'returns the name of the file being transfered
        Public ReadOnly Property filename() As String
            Get
                Return fileinfo.Name
            End Get
        End Property

        ' returns the total number of packets
        Public ReadOnly Property numpackets() As Integer
            Get
                Return data.Count
            End Get
        End Property

        Public ReadOnly Property bytesreceived() As Double
            Get
                Return bytes_so_far
            End Get
        End Property

        Public ReadOnly Property size() As Double
            Get
                Return filesize
            End Get
        End Property

        ' returns a packet based on the index
        Public Function buildpacket(ByVal index As Integer) As String
            Dim packet As String = "48"  'by default, always assume more data is coming 
            If index = data.Count Then packet = "49" 'if its the last bit of data, set the last bytes flag
            ' index is 1-based, matching Collection. Reading a buffer also advances bytesreceived,
            ' so each index should be built once.
            Dim buffer() As Byte = data(index)
            packet &= (buffer.Length + 3).ToString("X4") 'add length flag
            Dim b As Byte
            For Each b In buffer
                packet &= b.ToString("X2")
            Next
            ' For uploads this counts bytes sent, which the progress form compares with size.
            bytes_so_far = bytes_so_far + buffer.Length
            Return packet
        End Function
    End Class

End Class 'ClassCommObex
End Namespace
