''' <summary>
''' Tests the phone communication layer through the shared CommQC command interface, which takes
''' strings such as "Function=NAME|Key=Value" and returns an integer status. Every test works on
''' process-wide state in ModuleGlobalVariables: the communication objects, the driver-initialized
''' flags, the timeouts and the script buffer. Each test checks those globals after its calls.
''' Dispose runs after each test, so each one starts back in RS232 mode with the MLink flag cleared.
''' </summary>
Public Class UsbDriverTests
    Implements IDisposable

    ''' <summary>
    ''' This is the global instance, not a private copy, so a mode set here stays in force for later
    ''' tests until Dispose resets it.
    ''' </summary>
    Private ReadOnly QC As CommQC = ModuleGlobalVariables.CommQC

    ''' <summary>
    ''' StringOut is passed ByRef so that query functions such as COM_MODE can hand back their
    ''' "KEY=value" text. Callers that only want the status can leave it out.
    ''' </summary>
    Private Function Run(ByVal StringIn As String, Optional ByRef StringOut As String = Nothing) As Integer
        Return QC.FunctionInterface(StringIn, StringOut)
    End Function

    ''' <summary>
    ''' This runs even when an assertion fails partway through a test. That way a test left in USB
    ''' or PSTUSB mode, or with MLink marked started, cannot affect the next test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Run("Function=SETCOMMMODE|Mode=RS232")
        ModuleGlobalVariables.MLinkDriverInitialized = False
    End Sub

    <Fact>
    Public Sub CommModesStartAndStopTheDrivers()
        Dim out As String = Nothing
        Assert.Equal(1, Run("Function=SETCOMMMODE|Mode=RS232"))
        Run("Function=COM_IP_PORT", out)
        Assert.Equal("COM_IP_PORT=", out)
        Assert.Equal(1, Run("Function=SETCOMMMODE|Mode=USB"))
        Assert.True(ModuleGlobalVariables.GNPODriverInitialized)
        ' While BEGINTCSTOHS is active, COM_MODE reports RS232, and ENDTCSTOHS brings back the USB
        ' mode that was set before it.
        Assert.Equal(1, Run("Function=SETCOMMMODE|Mode=BEGINTCSTOHS"))
        Run("Function=COM_MODE", out)
        Assert.Equal("COM_MODE=RS232", out)
        Run("Function=SETCOMMMODE|Mode=ENDTCSTOHS")
        Run("Function=COM_MODE", out)
        Assert.Equal("COM_MODE=USB", out)
        Assert.Equal(1, Run("Function=USB_GETINTERFACEHANDLE|DoRetry=FALSE"))
        Assert.Equal(-1, Run("Function=USB_SETUPMODEM"))
        Assert.Equal(99999D, New ClassCommBoot().ExecTime())
        ' The USB data path is joined, but its driver call takes a string Mono cannot pass.
        Assert.Equal(-2, Run("Function=TESTCMD|Cmd=ESN|WritePort=TRUE"))

        ' Switching to PSTUSB is expected to clear the GNPO driver flag and set the PST flag.
        ' After USB_SHUTDOWN, the handle request fails with -1. An unknown mode name returns 0,
        ' not 1.
        Assert.Equal(1, Run("Function=SETCOMMMODE|Mode=PSTUSB"))
        Assert.False(ModuleGlobalVariables.GNPODriverInitialized)
        Assert.True(ModuleGlobalVariables.PSTDriverInitialized)
        Assert.Equal(1, Run("Function=USB_GETINTERFACEHANDLE|DoRetry=TRUE"))
        Assert.Equal(1, Run("Function=USB_SETUPMODEM"))
        Assert.Equal(1, Run("Function=USB_SHUTDOWN"))
        Assert.False(ModuleGlobalVariables.PSTDriverInitialized)
        Assert.Equal(-1, Run("Function=USB_GETINTERFACEHANDLE|DoRetry=FALSE"))
        Assert.Equal(0, Run("Function=SETCOMMMODE|Mode=NOSUCHMODE"))
    End Sub

    <Fact>
    Public Sub MLinkCallsWithNumbersReachTheDriver()
        Dim out As String = Nothing
        Dim mlink As CommMLink = ModuleGlobalVariables.CommMLink
        Assert.ThrowsAny(Of Exception)(Function() mlink.FunctionInterface("Function=M_LINKSTART|ums=0", out))
        ' Input with no Function key returns -2 whether or not logging is turned on.
        Assert.Equal(-2, mlink.FunctionInterface("Log=NO", out))
        Assert.Equal(-2, mlink.FunctionInterface("Log=YES", out))
        Assert.Equal(-3, mlink.FunctionInterface("Function=M_LINKPOLLSTATE|timeout=5|iState=1|Log=YES", out))
        Assert.Equal("MLink not started yet", out)
        ' The flag is set directly here instead of through M_LINKSTART, because the start call
        ' above throws.
        ModuleGlobalVariables.MLinkDriverInitialized = True
        Assert.Equal(0, mlink.FunctionInterface("Function=M_LINKPOLLSTATE|timeout=5|iState=1", out))
        Assert.Equal(0, mlink.FunctionInterface("Function=M_LINKSIGEXCEP", out))
        Assert.Equal("pErrCode=0|pExcepStr=Error 0: no signal exception", out)
        Assert.Equal(0, mlink.FunctionInterface("Function=M_LINKGETUSBTRANSPORT|reqDevType=15|devCnt=2", out))
        Assert.Equal("pDevTransp=0|pSeqID=2|pTcProt=0", out)
        ' Stopping is expected to clear the flag that was set by hand above.
        Assert.Equal(0, mlink.FunctionInterface("Function=M_LINKSTOP", out))
        Assert.False(ModuleGlobalVariables.MLinkDriverInitialized)
    End Sub

    <Fact>
    Public Sub BootTableAndSettings()
        Dim boot As New ClassCommBoot
        Dim names As New List(Of String)
        ' The loop copies names in enumeration order, so the assertion also checks the order of
        ' the boot table, not just its contents.
        For Each c As ClassBootCommand In boot.BootCommandList
            names.Add(c.name)
        Next
        Assert.Equal(New String() {"PING", "VERSION", "ERASE", "JUMP"}, names.ToArray())
        Assert.Equal("VER", boot.BootCommandList("VERSION").expected_response)
        Assert.Equal(5, boot.BootCommandList("VERSION").timeout)
        Assert.Equal(30, boot.BootCommandList("ERASE").timeout)
        Assert.Equal(-1, boot.BootCommandList("PING").timeout)
        ' The timeout is stored as a Single global. It and the device number are put back to 15
        ' and 1 afterward because later code reads the same globals.
        Assert.Equal(1, boot.SetCmdTimeout(3))
        Assert.Equal(3.0!, ModuleGlobalVariables.CmdTimeout)
        boot.SetCmdTimeout(15)
        boot.USB_SetDeviceNumber(2)
        Assert.Equal(2, ModuleGlobalVariables.DeviceNumber)
        boot.USB_SetDeviceNumber(1)
        Assert.Equal(0D, boot.ExecTime())
        ModuleGlobalVariables.SaveCommandtoScriptBuffer = True
        ' Clearing the buffer first means the assertion sees only the entry this one PING call
        ' records.
        ModuleGlobalVariables.ScriptBuffer = ""
        Dim result As String = "none"
        boot.CMD("PING", "", result)
        ModuleGlobalVariables.SaveCommandtoScriptBuffer = False
        Assert.Equal("PING|none", ModuleGlobalVariables.ScriptBuffer)
    End Sub

    <Fact>
    Public Sub ObexTableLoadsAndCommandsReachTheUsbLink()
        Dim obex As New ClassCommObex
        Dim result As String = Nothing
        Dim names As New List(Of String)
        For Each c As ClassTestCommand In obex.OBEXCommandList
            names.Add(c.name)
        Next
        Assert.Equal(New String() {"OPEN_OBEX", "CLOSE_OBEX", "READ_DIRECTORY", "SET_DIRECTORY", "PUT_FILE", "GET_FILE", "DELETE_FILE"}, names.ToArray())
        Assert.Equal("Change folder, .. goes up", obex.OBEXCommandList("SET_DIRECTORY").data_size)
        ' An unknown OBEX command name is expected to return GenericSuccessP2K, not a failure
        ' code.
        Assert.Equal(ClassCommObex.TCStatusP2K.GenericSuccessP2K, obex.CMD("NOSUCH", "", result))
        ' No driver takes the data here, so SendUSB fails (-2) and no answer comes.
        Assert.Equal(ClassCommObex.TCStatusP2K.Fail_NoOKResponse, obex.CMD("OPEN_OBEX", "", result))
        Assert.Equal(ClassCommObex.TCStatusP2K.Fail_SendSerialP2K, obex.CMD("DELETE_FILE", "filename=a.txt", result))
        Assert.Equal(ClassCommObex.TCStatusP2K.Fail_SendSerialP2K, obex.CMD("READ_DIRECTORY", "", result))
        ' A GET that gets no successful reply leaves the local file as it was.
        IO.File.WriteAllText("kept.txt", "local")
        Assert.Equal(ClassCommObex.TCStatusP2K.Fail_SendSerialP2K, obex.CMD("GET_FILE", "filename=" & IO.Path.GetFullPath("kept.txt"), result))
        Assert.Equal("local", IO.File.ReadAllText("kept.txt"))
    End Sub

End Class
