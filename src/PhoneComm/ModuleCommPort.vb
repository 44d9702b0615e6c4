Option Strict Off
Option Explicit On
Imports System.IO.Ports

Namespace PhoneComm
Module ModuleCommPort
	
	''' <summary>
	''' Returns 1 when the port is open and configured. It also returns 1 when another CommMode is
	''' in use with EngineUtil set, and then the port is not touched. Returns 0 for port 0, leaving
	''' the port closed, and -1 on any exception.
	''' </summary>
	Public Function SetupPort(ByVal PortNumber As Integer, ByVal BaudRate As Integer) As Integer

		Try

			If CommMode = "" Then
				CommMode = "RS232"
			ElseIf CommMode <> "RS232" Then
				If EngineUtil IsNot Nothing Then
					Return 1
				End If
			End If

			' -1 reuses the port number saved by the last successful setup.
			If PortNumber = -1 Then
				PortNumber = mCOM_PortNumber
			End If

			' PortName cannot be changed while the port is open, so any open port is closed first,
			' even when the same number is asked for again.
			If FormMainPtr.SerialPort.IsOpen Then
				FormMainPtr.SerialPort.Close()
			End If
			
			If PortNumber = 0 Then
				Return 0
			End If

			FormMainPtr.SerialPort.PortName = "COM" & PortNumber.ToString()

			If Not FormMainPtr.SerialPort.IsOpen Then
				FormMainPtr.SerialPort.Open()
			End If
			
			' 8 data bits, no parity, one stop bit and no handshake, applied to the already open
			' port.
			FormMainPtr.SerialPort.Handshake = IO.Ports.Handshake.None
			FormMainPtr.SerialPort.BaudRate = BaudRate
			FormMainPtr.SerialPort.Parity = IO.Ports.Parity.None
			FormMainPtr.SerialPort.DataBits = 8
			FormMainPtr.SerialPort.StopBits = IO.Ports.StopBits.One
			
			' DTR is held low here; ToggleDTR raises it for a pulse.
			FormMainPtr.SerialPort.DtrEnable = False
			FormMainPtr.SerialPort.RtsEnable = True

			' This drain runs before ClearBuffer is forced to True below, so on this call it
			' follows whatever ClearBuffer held before.
			Call ClearInputBuffer()

			' Saved only after open and configuration succeed, so a failed call keeps the previous
			' port and baud rate for later -1 calls.
			mCOM_BaudRate = BaudRate
			mCOM_PortNumber = PortNumber

			''forcing setting to clear buffer everytime a dut is power on
			ClearBuffer = True

			Return 1
		Catch ex As Exception
            Return -1
		End Try

	End Function

	''' <summary>
	''' With ClearBuffer True, pending input is discarded. Otherwise each pending byte is appended
	''' to TempBufferData as two hex digits, so it is kept for display instead of lost.
	''' </summary>
	Public Sub ClearInputBuffer()

		Dim i, size As Integer


		If ClearBuffer = True Then
			FormMainPtr.SerialPort.ReadExisting()
		Else
			' Only bytes pending at this moment are taken; later arrivals stay in the port.
			size = FormMainPtr.SerialPort.BytesToRead
			For i = 0 To size - 1
				TempBufferData = TempBufferData & Dec2Hex(FormMainPtr.SerialPort.ReadByte, 1)
			Next i
		End If

    End Sub
    ''' <summary>
    ''' CommandData is hex text, two digits per byte, and an odd length gets a leading zero. Returns
    ''' 2 after writing and -10 on any exception.
    ''' </summary>
    Public Function SendSerial(ByVal CommandData As String) As Integer

        Try

            ''if clear buffer is set then clear buffer will automatically disch info on com port
            ''otherwise need to disch receive bufer so we do not compare the msg with whatever is being
            ''store on com port
            Call ClearInputBuffer()

            Dim CharData As Integer
            Dim HexCommandData() As Byte
            ' ReDim takes an upper bound, so the array has one element more than the byte count,
            ' and the write below leaves that spare element out. Example: "A1B" gives 3 elements,
            ' becomes "0A1B", fills 2 bytes and writes 2.
            ReDim HexCommandData((CommandData.Length + 1) \ 2)
            If Len(CommandData) Mod 2 = 1 Then CommandData = "0" & CommandData

            For i As Integer = 1 To Len(CommandData) / 2
                CharData = Hex2Dec(Mid(CommandData, i * 2 - 1, 2))
                HexCommandData(i - 1) = CByte(CharData)
            Next i

            FormMainPtr.SerialPort.Write(HexCommandData, 0, HexCommandData.Length - 1)


            Return 2

        Catch ex As Exception

            Return -10
        End Try

    End Function
	
	''' <summary>
	''' "TestCommand" waits for a fixed header, reads the packet length from it, then waits for the
	''' rest. "RawData" and "ATCMND" wait until the pending count stops changing. Any other type
	''' fails at once. HexOut is always reset first.
	''' </summary>
	Public Function ReceiveSerialP2K(ByVal CommandType As String, ByRef HexOut As String) As CommP2K.TCStatusP2K
		
		Dim TimeOutPoint As Single
		Dim CmdWaitTime As Single
		Dim TimeCheck As Single
		Dim n As Integer
		Dim Count As Integer
		Dim BytesToRead As Integer
		Dim EntirePacketLength As Integer
		Dim BytesToReadTemp As Integer
		
		HexOut = ""
		
		' Timer counts seconds since midnight.
		TimeOutPoint = CSng(Timer)
		
		CmdWaitTime = CmdTimeout
		
		'this is a expiration time of 24 hours.  This roll over the timer,
		'meaning the timer started at 23:59 pm cmdtimeout delay went pass 0:00
		'therfore need to adjusted and sync the timeoutpoint with timer.
		' The waits below count the time since TimeOutPoint modulo a day, so they hold on either
		' side of midnight.
		If TimeOutPoint + CmdWaitTime >= 86400 Then
			'need to adjust time, roll over happen.
			TimeOutPoint = TimeOutPoint - 86400
		Else
			'no need to adjust time
		End If
		
		BytesToRead = 0
		
		' Header sizes in bytes are 8 for P2K and 12 for P2K05, each 16 more when SPPT is
		' included. With any other CommandFormat the length stays 0, the wait ends at once and the
		' call fails with nothing read.
		Select Case CommandType
			Case "TestCommand"

                If ModuleGlobalVariables.CommandFormat = "P2K" Then
                    If ModuleGlobalVariables.IncludeSPPT Then
                        EntirePacketLength = 24
                    Else
                        EntirePacketLength = 8
                    End If

                ElseIf ModuleGlobalVariables.CommandFormat = "P2K05" Then
                    If ModuleGlobalVariables.IncludeSPPT Then
                        EntirePacketLength = 28
                    Else
                        EntirePacketLength = 12
                    End If
                End If

                Do Until BytesToRead >= EntirePacketLength Or (Timer - TimeOutPoint + 86400) Mod 86400 > CmdWaitTime
                    BytesToRead = ModuleGlobalVariables.FormMainPtr.SerialPort.BytesToRead
                    System.Windows.Forms.Application.DoEvents()
                Loop
            Case "RawData", "ATCMND"
                ' Ends when two samples taken one Wait_Monitor(0.1) call apart show the same
                ' nonzero count, or at the deadline.
                Do
                    Call ModuleGeneral.Wait_Monitor(0.1)
                    BytesToReadTemp = BytesToRead
                    BytesToRead = ModuleGlobalVariables.FormMainPtr.SerialPort.BytesToRead
                    System.Windows.Forms.Application.DoEvents()
                    TimeCheck = CSng(Timer)
                Loop Until (BytesToReadTemp = BytesToRead And BytesToRead <> 0) Or (TimeCheck - TimeOutPoint + 86400) Mod 86400 >= CmdWaitTime

			Case Else
				GoTo ReceiveSerialP2K_Fail
				
		End Select
		
		If BytesToRead = 0 Then
			'nothing received in time
		Else
			' Re-read so bytes that arrived after the wait ended are included.
			BytesToRead = ModuleGlobalVariables.FormMainPtr.SerialPort.BytesToRead
			
			For n = 0 To BytesToRead - 1
				' Each byte becomes two hex characters, so byte k (counting from 0) starts at
				' character 2k+1 of HexOut.
				HexOut = HexOut & Dec2Hex(ModuleGlobalVariables.FormMainPtr.SerialPort.ReadByte, 1)
			Next n
			
			Count = BytesToRead
			
			If CommandType = "TestCommand" Then
				'assuming still first packet, data length that indicate the receiving part will
				'still be intact.
				
				'this part will fail when mutlipthread is introduce, global corruption, there
				'are multiple command transmited before a single commmand is return.

                If ModuleGlobalVariables.CommandFormat = "P2K" Then
                    If (ModuleGlobalVariables.IncludeSPPT) Then
                        ' Characters 37-40 are bytes 18-19, a 16-bit length added to the header
                        ' size.
                        EntirePacketLength = EntirePacketLength + Val("&H" & Mid(HexOut, 37, 4) & "&")
                    Else
                        ' Characters 9-12 are bytes 4-5.
                        EntirePacketLength = EntirePacketLength + Val("&H" & Mid(HexOut, 9, 4) & "&")
                    End If

                ElseIf ModuleGlobalVariables.CommandFormat = "P2K05" Then
                    If (ModuleGlobalVariables.IncludeSPPT) Then
                        ' Characters 45-52 are bytes 22-25, a 32-bit length.
                        EntirePacketLength = EntirePacketLength + Val("&H" & Mid(HexOut, 45, 8) & "&")
                    Else
                        ' Characters 17-24 are bytes 8-11.
                        EntirePacketLength = EntirePacketLength + Val("&H" & Mid(HexOut, 17, 8) & "&")

                    End If
                End If
				
				If Count < EntirePacketLength Then
					BytesToRead = 0
					' This second wait shares the first deadline and gets no fresh timeout.
					Do Until BytesToRead >= EntirePacketLength - Count Or (Timer - TimeOutPoint + 86400) Mod 86400 > CmdWaitTime
						BytesToRead = ModuleGlobalVariables.FormMainPtr.SerialPort.BytesToRead ''get new response
						System.Windows.Forms.Application.DoEvents()
					Loop
					
					BytesToRead = ModuleGlobalVariables.FormMainPtr.SerialPort.BytesToRead
					For n = 0 To BytesToRead - 1
						HexOut = HexOut & Dec2Hex(ModuleGlobalVariables.FormMainPtr.SerialPort.ReadByte, 1)
					Next n
				End If
			End If
			
			' Under Option Strict Off a nonzero length counts as True.
			If Len(HexOut) Then
				ReceiveSerialP2K = CommP2K.TCStatusP2K.Pass_ReceiveSerialp2k
				Exit Function
			Else
				'not sure when or why this would ever return no data
				GoTo ReceiveSerialP2K_Fail
			End If
		End If
		
ReceiveSerialP2K_Fail: 
		ReceiveSerialP2K = CommP2K.TCStatusP2K.Fail_ReceiveSerialP2K
		
	End Function
	
	''' <summary>
	''' Works like the raw-data wait of ReceiveSerialP2K, but with samples one Wait_Monitor(0.01)
	''' call apart. HexOut is only reset when data arrives, so on failure it keeps the caller's
	''' value.
	''' </summary>
	Public Function ReceiveSerialQC(ByRef HexOut As String) As CommQC.TCStatusQC
		
        Dim n As Integer
        Dim TimeCheck As Single
        Dim TimeOutPoint As Single
        Dim CmdWaitTime As Single
        Dim BytesToRead As Integer
        Dim BytesToReadTemp As Integer

        TimeOutPoint = CSng(Timer)
        CmdWaitTime = CmdTimeout

        'this is a expiration time of 24 hours.  This roll over the timer,
        'meaning the timer started at 23:59 pm cmdtimeout delay went pass 0:00
        'therfore need to adjusted and sync the timeoutpoint with timer.
        ' The wait below counts the time since TimeOutPoint modulo a day, so it holds on either
        ' side of midnight.
        If TimeOutPoint + CmdWaitTime >= 86400 Then
            'need to adjust time, roll over happen.
            TimeOutPoint = TimeOutPoint - 86400
        Else
            'no need to adjust time
        End If


        BytesToRead = 0

        Do
            Call ModuleGeneral.Wait_Monitor(0.01)
            BytesToReadTemp = BytesToRead
            BytesToRead = ModuleGlobalVariables.FormMainPtr.SerialPort.BytesToRead
            System.Windows.Forms.Application.DoEvents()
            TimeCheck = CSng(Timer)
        Loop Until (BytesToReadTemp = BytesToRead And BytesToRead <> 0) Or (TimeCheck - TimeOutPoint + 86400) Mod 86400 >= CmdWaitTime

        If BytesToRead = 0 Then
            'nothning to rx
        Else
            BytesToRead = ModuleGlobalVariables.FormMainPtr.SerialPort.BytesToRead
            HexOut = ""
            For n = 0 To BytesToRead - 1
                HexOut = HexOut & Dec2Hex(ModuleGlobalVariables.FormMainPtr.SerialPort.ReadByte, 1)
            Next n

            'tempbufferdata used by rawatcommand which display data
            If Not ClearBuffer Then
                ' Matches ClearInputBuffer: data is kept in TempBufferData only when ClearBuffer
                ' is False.
                TempBufferData &= HexOut
            End If

            If Len(HexOut) Then
                ReceiveSerialQC = CommQC.TCStatusQC.Pass_ReceiveSerialQC
                Exit Function
            End If
        End If
        ReceiveSerialQC = CommQC.TCStatusQC.Fail_ReceiveSerialQC
    End Function

    ''' <summary>
    ''' Raises DTR for about 3 seconds of Timer time, counted across midnight, while still pumping
    ''' UI events, then lowers it.
    ''' Returns -1 if the port is closed and 1 after the pulse.
    ''' </summary>
    Public Function ToggleDTR() As Integer
RetryToggle:
        On Error GoTo ToggleDTR_Error
        If ModuleGlobalVariables.FormMainPtr.SerialPort.IsOpen Then
            ModuleGlobalVariables.FormMainPtr.SerialPort.DtrEnable = True
            Dim StartTime As Single = CSng(Timer)
            Do
                System.Windows.Forms.Application.DoEvents()
            Loop While (Timer - StartTime + 86400) Mod 86400 < 3
            ModuleGlobalVariables.FormMainPtr.SerialPort.DtrEnable = False
        Else
            Return -1
        End If
        Return 1
ToggleDTR_Error:
        ' Error handling is switched off before reopening, so a failing Close or Open is raised to
        ' the caller. The retry arms the handler again at the top.
        On Error GoTo 0
        ModuleGlobalVariables.FormMainPtr.SerialPort.Close()
        ModuleGlobalVariables.FormMainPtr.SerialPort.Open()
        GoTo RetryToggle
    End Function
	
	''' <summary>
	''' Appends to PollData without clearing it. Returns 8 when at least one byte arrived and was
	''' read, and 0 on timeout.
	''' </summary>
	Function Serial_Polling(ByRef PollData As String) As Integer
        Dim n As Integer
        Dim TimeOutPoint As Single
        Dim CmdWaitTime As Single
        Dim TimeCheck As Single
        Dim BytesToRead As Integer = 0

        TimeOutPoint = CSng(Timer)
        CmdWaitTime = CmdTimeout

        If TimeOutPoint + CmdWaitTime >= 86400 Then
            TimeOutPoint = TimeOutPoint - 86400
        Else
        End If

        ' TimeCheck starts at 0, so the first pass always runs.
        Do Until BytesToRead >= 1 Or TimeCheck > TimeOutPoint + CmdWaitTime
            BytesToRead = ModuleGlobalVariables.FormMainPtr.SerialPort.BytesToRead
            System.Windows.Forms.Application.DoEvents()
            TimeCheck = CSng(Timer)
        Loop

        If BytesToRead = 0 And TimeCheck > TimeOutPoint + CmdWaitTime Then
            Return 0
        Else
            ' Re-read to include bytes that arrived after the first one was seen.
            BytesToRead = ModuleGlobalVariables.FormMainPtr.SerialPort.BytesToRead
            For n = 0 To BytesToRead - 1
                PollData = PollData & Dec2Hex(ModuleGlobalVariables.FormMainPtr.SerialPort.ReadByte, 1)
            Next

            Return 8
        End If

    End Function
End Module
End Namespace
