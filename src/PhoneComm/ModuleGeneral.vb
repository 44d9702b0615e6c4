Option Strict Off
Option Explicit On

Namespace PhoneComm
Module ModuleGeneral

    ''' <summary>
    ''' Returns the value of Name=Value among the Delimiter-separated parts of Text, taken after
    ''' the first "=", so "Cmd=OPCODE=4B" gives "OPCODE=4B" for Cmd. Names match in any case.
    ''' Returns "" when the name is absent.
    ''' </summary>
    Public Function GetTokenValue(ByVal Text As String, ByVal Name As String, ByVal Delimiter As String) As String
        Dim Token As String
        For Each Token In Split(Text, Delimiter)
            If InStr(Token, "=") > 0 AndAlso UCase(Trim(Left(Token, InStr(Token, "=") - 1))) = UCase(Name) Then
                Return Mid(Token, InStr(Token, "=") + 1)
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Waits Seconds of Timer time while UI events keep running.
    ''' </summary>
    Public Sub Wait_Monitor(ByVal Seconds As Single)
        Dim StartTime As Single = CSng(Timer)
        ' Timer restarts at 0 at midnight, which also ends the wait.
        Do While Timer - StartTime < Seconds And Timer >= StartTime
            Application.DoEvents()
            System.Threading.Thread.Sleep(1)
        Loop
    End Sub

    ''' <summary>
    ''' Starts this session's log files in the application folder, the ones the links append to.
    ''' Returns 1, or 0 when a file cannot be written.
    ''' </summary>
    Public Function DefaultLogFiles() As Integer
        Dim FileNumber As Integer
        Try
            For Each LogFile As String In New String() {"PhoneCommLogQC.txt", "PhoneCommLogMLINK.txt", "PhoneCommLogOBEX.txt"}
                FileNumber = FreeFile()
                FileOpen(FileNumber, My.Application.Info.DirectoryPath & "\" & LogFile, OpenMode.Output)
                PrintLine(FileNumber, "PhoneComm session started " & Now())
                FileClose(FileNumber)
            Next
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Fills CRC_Array from the 256 hex entries of FormMain's listCRCArray.
    ''' </summary>
    Public Sub LoadCRCArray()
        For i As Integer = 0 To 255
            CRC_Array(i) = FormMainPtr.listCRCArray.Items(i)
        Next i
        CRC_Array_Loaded = True
    End Sub

    ''' <summary>
    ''' Opens the link that DataIn describes (Mode, PortNumber and BaudRate tokens, RS232 when
    ''' Mode is absent) and marks LinkName's port opened. Returns 1 on success, otherwise the
    ''' failing call's code.
    ''' </summary>
    Public Function InitializePhoneComm(ByVal DataIn As String, ByRef DataOut As String, ByVal LinkName As String) As Integer
        Dim Mode As String = UCase(GetTokenValue(DataIn, "Mode", "|"))
        Dim Result As Integer

        If Mode = "" Then Mode = "RS232"
        Result = ModuleGlobalVariables.CommQC.SetCommMode(Mode)
        If Result = 1 And Mode = "RS232" Then
            Result = SetupPort(CInt(Val(GetTokenValue(DataIn, "PortNumber", "|"))), CInt(Val(GetTokenValue(DataIn, "BaudRate", "|"))))
        End If
        If Result = 1 Then
            If UCase(LinkName) = "COMMQC" Then CommQCPortOpened = True Else CommP2KPortOpened = True
        End If
        DataOut = "COM_MODE=" & CommMode & "|COM_PORTNUMBER=" & mCOM_PortNumber & "|COM_BAUDRATE=" & mCOM_BaudRate
        Return Result
    End Function

End Module
End Namespace
