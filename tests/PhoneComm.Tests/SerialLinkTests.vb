''' <summary>
''' Runs CommQC against the handset, which starts once for the whole class on COM7, with real frames
''' going over the port. xUnit makes a new instance for each test, so the constructor reopens the
''' port every time, in RS232 mode at 115200 baud with a 1 second command timeout; tests that close
''' the port or change buffer state rely on this. The link object and its settings are shared, so
''' tests put back what they change before asserting. For most commands here the frame read back
''' matches the frame sent, so FullReturnData repeats FullSendData.
''' </summary>
Public Class SerialLinkTests
    Implements IClassFixture(Of Handset)

    Private ReadOnly QC As CommQC = ModuleGlobalVariables.CommQC

    Public Sub New(ByVal Phone As Handset)
        Dim out As String = Nothing
        ModuleGlobalVariables.CommMode = "RS232"
        QC.FunctionInterface("Function=SETCMDTIMEOUT|TimeOut=1", out)
        Assert.Equal(1, QC.FunctionInterface("Function=SETUPCOMPORT|PortNumber=7|BaudRate=115200", out))
    End Sub

    Private Function Run(ByVal StringIn As String, ByRef StringOut As String) As Integer
        Return QC.FunctionInterface(StringIn, StringOut)
    End Function

    <Fact>
    Public Sub ThePortOpensReadsDSRTogglesDTRAndCloses()
        Dim out As String = Nothing
        Run("Function=COM_DSRSTATE", out)
        Assert.Equal("COM_DSRSTATE=-1", out)
        Assert.Equal(1, Run("Function=TOGGLEDTRLINE", out))
        Run("Function=COM_PORTNUMBER", out)
        Assert.Equal("COM_PORTNUMBER=7", out)
        ' Closing returns 0; after that TOGGLEDTRLINE gets -1, and opening port 9 fails with -1
        ' because the handset was started for 7 only.
        Assert.Equal(0, Run("Function=CLOSECOMPORT", out))
        Assert.Equal(-1, Run("Function=TOGGLEDTRLINE", out))
        Assert.Equal(-1, Run("Function=SETUPCOMPORT|PortNumber=9|BaudRate=115200", out))
    End Sub

    <Fact>
    Public Sub TestCommandsGoOutFramedAndComeBackValidated()
        Dim out As String = Nothing
        Assert.Equal(8, Run("Function=TESTCMD|Cmd=version_info|WritePort=TRUE", out))
        ' version_info has opcode 00 and no data, so the frame is 00, its CRC 78F0, then 7E.
        Assert.Equal("Cmd=version_info|HexIn=|HexOut=|FullSendData=0078F07E|FullReturnData=0078F07E", out)
        Assert.Equal(8, Run("Function=TESTCMD|Cmd=OPCODE=4B|HexIn=0F7D7E00|WritePort=TRUE", out))
        ' The 7D and 7E in HexIn go out escaped as 7D5D and 7D5E, followed by CRC 33EE and 7E, and
        ' HexOut gives the data unescaped again.
        Assert.Equal("Cmd=OPCODE=4B|HexIn=0F7D7E00|HexOut=0F7D7E00|FullSendData=4B0F7D5D7D5E0033EE7E|FullReturnData=4B0F7D5D7D5E0033EE7E", out)
        Assert.Equal(8, Run("Function=TESTCMD|Cmd=RAWDATA|HexIn=4B0F0000|WritePort=TRUE", out))
        ' RAWDATA sends HexIn as the whole payload and adds CRC and 7E, giving the same BB60 frame
        ' as the CRC test.
        Assert.Contains("|FullSendData=4B0F0000BB607E|", out)
        Assert.Equal(8, Run("Function=TESTCMD|Cmd=DIAGMODE|WritePort=TRUE", out))
        ' DIAGMODE's opcode string goes out with no CRC or 7E, and its reply runs past the bytes
        ' sent.
        Assert.EndsWith("|FullSendData=4154245143444D470D|FullReturnData=4154245143444D470D0D0A4F4B0D0A", out)
        Assert.Equal(-100, Run("Function=TESTCMD|Cmd=NO_SUCH|WritePort=TRUE", out))
        ' -100 marks a command missing from the table; WritePort FALSE returns 1 instead of the 8
        ' of a sent and validated command.
        Assert.Equal(1, Run("Function=TESTCMD|Cmd=STATUS|WritePort=FALSE", out))
    End Sub

    <Fact>
    Public Sub LoggingSpyAndScriptBufferRecordTheCommand()
        Dim out As String = Nothing
        Dim spy As New Spy
        ' A Spy put in EngineUtil collects the DisplaySerialSpyMessage calls the link makes while
        ' spy logging is on.
        ModuleGlobalVariables.EngineUtil = spy
        QC.SerialSpyLogging(True)
        QC.SetScriptBufferState(True)
        ModuleGlobalVariables.ScriptBuffer = ""
        Run("Function=TESTCMD|Cmd=STATUS|WritePort=TRUE|Log=YES", out)
        QC.AddtoScriptBuffer("NOTE")
        ' Both recorders are switched off before the asserts, so a failing assert cannot leave
        ' them on for later tests.
        QC.SetScriptBufferState(False)
        QC.SerialSpyLogging(False)
        ' The script buffer joins, with pipes, the command name, its empty HexIn, the frame sent,
        ' and then the NOTE added by hand.
        Assert.Equal("STATUS||0C143A7E|NOTE", QC.GetScriptBuffer())
        Assert.Equal(New String() {"Data Sent to Radio: 0C143A7E", "Data Received from Radio: 0C143A7E", "Command Successfully Validated", " "}, spy.Messages.ToArray())
        Dim log As String = IO.File.ReadAllText("PhoneCommLogQC.txt")
        Assert.Contains("FunctionInterface called with StringIn = Function=TESTCMD|Cmd=STATUS|WritePort=TRUE|Log=YES", log)
        Assert.Contains("Function return value: 8", log)
    End Sub

    <Fact>
    Public Sub WriteOnlyThenReadOnlyOrPolling()
        Dim out As String = Nothing, hexOut As String = Nothing, sent As String = Nothing, back As String = Nothing
        ' TESTCMD_WRITEONLY returns Pass_SendSerialQC once the frame is out, and leaves the reply
        ' in the port for TESTCMD_READONLY to read and validate.
        Assert.Equal(CommQC.TCStatusQC.Pass_SendSerialQC, QC.TESTCMD_WRITEONLY("STATUS", "", sent, True))
        Assert.Equal("0C143A7E", sent)
        Assert.Equal(CommQC.TCStatusQC.TCSuccess_DataQC, QC.TESTCMD_READONLY(hexOut, back, True))
        Assert.Equal("0C143A7E", back)
        QC.TESTCMD_WRITEONLY("ESN", "", sent, True)
        ' ESN is written with no read after it, so PORT_POLLING finds its reply 01F1E17E still
        ' waiting.
        Assert.Equal(1, Run("Function=PORT_POLLING", out))
        Assert.Equal("PolledData=01F1E17E", out)
    End Sub

    <Fact>
    Public Sub WithClearBufferOffAReadCutsItsFrameFromWhatWaits()
        Dim out As String = Nothing, hexOut As String = Nothing, back As String = Nothing
        Run("Function=SETCLEARBUFFERSTATE|State=FALSE", out)
        ' The replies to STATUS, to 00 00 and to STATUS again wait in the port.
        Dim Frames As Byte() = {&HC, &H14, &H3A, &H7E, 0, 0, &H47, &HF, &H7E, &HC, &H14, &H3A, &H7E}
        ' COM7 is a file in the test folder; bytes written here wait at the open port as replies.
        Using Line As New IO.FileStream("COM7", IO.FileMode.Open, IO.FileAccess.Write)
            Line.Write(Frames, 0, Frames.Length)
        End Using
        Threading.Thread.Sleep(500)
        ' With clear-buffer off, the read returns the second of the three waiting frames,
        ' 0000470F7E.
        Dim Status As CommQC.TCStatusQC = QC.TESTCMD_READONLY(hexOut, back, True)
        ' The buffer state and the temp buffer are reset before asserting, so a failure cannot
        ' carry them into later tests.
        Run("Function=SETCLEARBUFFERSTATE|State=TRUE", out)
        Run("Function=CLEARGLOBALTEMPBUFFER", out)
        Assert.Equal(CommQC.TCStatusQC.TCSuccess_DataQC, Status)
        Assert.Equal("0000470F7E", back)
    End Sub

    <Fact>
    Public Sub InitializeOpensTheLinkAndUnInitializeClosesIt()
        Dim out As String = Nothing
        Run("Function=CLOSECOMPORT", out)
        Assert.Equal(1, QC.Initialize("Mode=RS232|PortNumber=7|BaudRate=115200", out))
        Assert.True(ModuleGlobalVariables.CommQCPortOpened)
        Assert.Equal(8, Run("Function=TESTCMD|Cmd=ESN|WritePort=TRUE", out))
        QC.UnInitialize("", out)
        ' After UnInitialize, TESTCMD is refused with -10 until the next test's constructor opens
        ' the port again.
        Assert.Equal(-10, Run("Function=TESTCMD|Cmd=ESN|WritePort=TRUE", out))
    End Sub

    <Fact>
    Public Sub LegacyRawDataReturnsTheModemAnswer()
        Dim hexOut As String = Nothing, sent As String = Nothing, back As String = Nothing
        Dim legacy As CommLegacy = ModuleGlobalVariables.CommLegacy
        ' The legacy link's RAW_DATA sends the hex as it stands, with no CRC or 7E added, and
        ' returns TCSuccess_DataP2K, whose value 8 FunctionInterface also returns; hexOut holds
        ' the sent bytes followed by the modem's answer.
        Assert.Equal(CommP2K.TCStatusP2K.TCSuccess_DataP2K, legacy.RAW_DATA("41540D", hexOut, sent, back, True))
        Assert.Equal("41540D0D0A4F4B0D0A", hexOut)
        Assert.Equal(8, legacy.FunctionInterface("RAW_DATA", "415449300D", hexOut, sent, back, True))
        Assert.Equal("415449300D0D0A4F4B0D0A", back)
        Assert.Equal("415449300D", sent)
    End Sub

End Class
