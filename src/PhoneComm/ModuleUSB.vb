Option Strict Off
Option Explicit On

Namespace PhoneComm
''' <summary>
''' The USB counterparts of the serial functions in ModuleCommPort. Each call goes to the driver
''' that is initialized: GNPO, PST or M-Link. Data goes in and comes out as hex text.
''' </summary>
Module ModuleUSB

    ''' <summary>
    ''' With RawBytes the hex text is sent as one character per byte, otherwise as the text itself.
    ''' Returns 2 after writing, -2 when no driver is initialized or the write fails.
    ''' </summary>
    Public Function SendUSB(ByVal CommandData As String, ByVal RawBytes As Boolean) As Integer
        Dim Data As String = CommandData
        Dim Result As Integer = -1

        Try
            Call ClearUSBInputBuffer(UseReadFunction)
            If RawBytes Then
                Data = ""
                For i As Integer = 1 To Len(CommandData) \ 2
                    Data &= Chr(Hex2Dec(Mid(CommandData, i * 2 - 1, 2)))
                Next i
            End If

            If GNPODriverInitialized Then
                Result = USBWriteData(Data)
            ElseIf PSTDriverInitialized Then
                Result = PSTWriteData(Data, Len(Data), DeviceNumber)
            ElseIf MLinkDriverInitialized And RawBytes Then
                Result = M_LinkSendBinData(Data, Len(Data), DeviceNumber - 1)
            ElseIf MLinkDriverInitialized Then
                Result = M_LinkSendTestCmd(Data & vbNullChar, DeviceNumber - 1, UseReadFunction)
            End If
            If Result >= 0 Then Return 2
        Catch ex As Exception
        End Try
        Return -2
    End Function

    ''' <summary>
    ''' Waits up to CmdTimeout for a reply, which the drivers give as hex text (every caller passes
    ''' RawBytes False). A QC frame read ends at 7E, except for DIAGMODE. Returns 3 with the reply
    ''' in HexOut, or -3 when nothing came.
    ''' </summary>
    Public Function ReceiveUSB(ByVal CmdType As String, ByRef HexOut As String, ByVal RawBytes As Boolean) As Integer
        Dim StopData As String = ""

        Try
            If UseReadFunction = 2 And CmdType <> "DIAGMODE" Then StopData = "7E"
            HexOut = ReadUSB(CmdTimeout, UseReadFunction, StopData)
            If Len(HexOut) Then Return 3
        Catch ex As Exception
        End Try
        Return -3
    End Function

    ''' <summary>
    ''' Appends what came within CmdTimeout to PollData. Returns 8 when data came, otherwise 0.
    ''' </summary>
    Public Function USB_Polling(ByRef PollData As String, ByVal CommandType As Integer) As Integer
        Dim Data As String = ""

        Try
            Data = ReadUSB(CmdTimeout, CommandType, "")
        Catch ex As Exception
        End Try
        PollData &= Data
        If Len(Data) Then Return 8
        Return 0
    End Function

    ''' <summary>
    ''' As ClearInputBuffer: pending input is discarded with ClearBuffer True, otherwise appended to
    ''' TempBufferData.
    ''' </summary>
    Public Sub ClearUSBInputBuffer(ByVal CommandType As Integer)
        Try
            If ClearBuffer And GNPODriverInitialized Then
                USBClearInputBuffer()
            ElseIf ClearBuffer Then
                ReadUSB(0, CommandType, "")
            Else
                TempBufferData &= ReadUSB(0, CommandType, "")
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' One read from the initialized driver, as upper-case hex text; "" with no driver.
    ''' </summary>
    Private Function ReadUSB(ByVal TimeOut As Single, ByVal CommandType As Integer, ByVal StopData As String) As String
        Dim Buffer As String = New String(vbNullChar, 30000)
        Dim Count As Integer = Len(Buffer)
        Dim Queue As Integer

        If GNPODriverInitialized Then
            USBReadData(Buffer, CShort(Count), CShort(TimeOut), StopData & vbNullChar)
        ElseIf PSTDriverInitialized Then
            PSTReadData(Buffer, Count, TimeOut, CommandType, DeviceNumber)
        ElseIf MLinkDriverInitialized Then
            M_LinkRecvTestCmd(Buffer, Count, TimeOut, Queue, DeviceNumber - 1, CommandType)
        End If
        Return UCase(Left(Buffer, InStr(Buffer & vbNullChar, vbNullChar) - 1))
    End Function

    ''' <summary>
    ''' Returns 1 when the interface is open, 0 when its handle already exists and -1 when no
    ''' matching device is found. DoRetry tries three times unless SkipLoop is set; DeviceToFind
    ''' may hold % wildcards and ANY matches every device.
    ''' </summary>
    Public Function GetInterfaceHandle(ByVal DoRetry As Boolean, ByVal SkipLoop As Integer, ByVal DeviceToFind As String) As Integer
        Dim Result As Integer = -1
        Dim InterfaceNumber As Integer
        Dim Tries As Integer = 1

        If DoRetry And SkipLoop = 0 Then Tries = 3
        For i As Integer = 1 To Tries
            If GNPODriverInitialized Then
                Result = USBGetInterfaceHandle()
            ElseIf PSTDriverInitialized Then
                If PSTGetInterfaceNumber(InterfaceNumber) = 1 Then Result = 1
            ElseIf MLinkDriverInitialized Then
                If M_LinkGetUSBTransport(TransportType, SequenceID, DesiredDeviceType, DeviceNumber - 1, TCProtocolType) = 0 Then Result = 1
            End If
            If Result >= 0 Or i = Tries Then Exit For
            Call ModuleGeneral.Wait_Monitor(1)
        Next i

        If Result >= 0 And UCase(DeviceToFind) <> "ANY" Then
            If Not UCase(GetEnumeratedDeviceName()) Like Replace(UCase(DeviceToFind), "%", "*") Then Result = -1
        End If
        Return Result
    End Function

    ''' <summary>
    ''' The device descriptor the driver reports; the GNPO driver reports none, giving "".
    ''' </summary>
    Public Function GetEnumeratedDeviceName() As String
        Dim Descr As String = New String(vbNullChar, 1000)

        If PSTDriverInitialized Then
            PSTGetDeviceDescriptor(Descr, DeviceNumber)
        ElseIf MLinkDriverInitialized Then
            M_LinkGetDevStringDescr(DeviceNumber - 1, Descr, 0)
        End If
        Return Trim(Left(Descr, InStr(Descr, vbNullChar) - 1))
    End Function

    ''' <summary>
    ''' Shuts down every initialized driver and clears its flag. Returns 1, or -1 when a driver
    ''' reported a failure.
    ''' </summary>
    Public Function StopUSB() As Integer
        Dim Result As Integer = 1

        If GNPODriverInitialized Then
            If USBShutdown() < 0 Then Result = -1
            GNPODriverInitialized = False
        End If
        If PSTDriverInitialized Then
            If PSTShutdown() < 0 Then Result = -1
            PSTDriverInitialized = False
        End If
        If MLinkDriverInitialized Then
            If M_LinkStop() <> 0 Then Result = -1
            MLinkDriverInitialized = False
        End If
        Return Result
    End Function

    ''' <summary>
    ''' "IP:Port" of the initialized driver's socket link; "" with no driver.
    ''' </summary>
    Public Function GetIPPort() As String
        Dim IP As String = New String(vbNullChar, 50)
        Dim Port As String = New String(vbNullChar, 50)

        If GNPODriverInitialized Then
            GetIPandPort(IP, Port)
        ElseIf PSTDriverInitialized Then
            PSTGetIPandPort(IP, Port, DeviceNumber)
        ElseIf MLinkDriverInitialized Then
            M_LinkGetCurrentBLANInfo(IP, Port, DeviceNumber - 1)
        Else
            Return ""
        End If
        Return Left(IP, InStr(IP, vbNullChar) - 1) & ":" & Left(Port, InStr(Port, vbNullChar) - 1)
    End Function

End Module
End Namespace
