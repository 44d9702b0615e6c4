''' <summary>
''' Drives CommQC's string interface: StringIn holds pipe-separated Name=Value tokens led by
''' Function, and StringOut receives NAME=value text or an error message. Every test goes through
''' the shared ModuleGlobalVariables.CommQC, so a setting made in one test stays for the next. For
''' that reason the tests put back what they change, such as the 15 second timeout, clear-buffer
''' TRUE and RS232 mode, and the assembly runs no tests in parallel. Setters return 1 and are
''' checked by reading the value back through the matching status call. A bad value, as Mode=maybe,
''' returns 0 and keeps the earlier setting. Refusals have fixed codes: -2 with no Function token,
''' -1 for an unknown one, and for TESTCMD -3 without Cmd and -4 without WritePort; the logging test
''' repeats these exits and an exception with Log=YES, then expects a later logged call to succeed
''' and the log to hold the -2.
''' </summary>
Public Class FunctionInterfaceTests

    Private Shared Function Call_(ByVal StringIn As String, ByRef StringOut As String) As Integer
        Return ModuleGlobalVariables.CommQC.FunctionInterface(StringIn, StringOut)
    End Function

    <Fact>
    Public Sub SettingsAreReadBackThroughTheStatusCalls()
        Dim out As String = Nothing
        Assert.Equal(1, Call_("Function=SetCmdTimeout|TimeOut=2.5", out))
        Call_("Function=COM_CMDTIMEOUT", out)
        Assert.Equal("COM_CMDTIMEOUT=2.5", out)
        Assert.Equal(1, Call_("Function=SETSOCKETSINFO|IP=127.0.0.1|Port=12000", out))
        Call_("Function=SOCKETS_IP", out)
        Assert.Equal("SOCKETS_IP=127.0.0.1", out)
        Call_("Function=SOCKETS_PORT", out)
        Assert.Equal("SOCKETS_PORT=12000", out)
        Assert.Equal(1, Call_("Function=SETCOMMANDFORMAT|Format=P2K05", out))
        Call_("Function=COMMAND_FORMAT", out)
        Assert.Equal("COMMAND_FORMAT=P2K05", out)
        Call_("Function=VIRTUAL_PORT", out)
        Assert.Equal("VIRTUAL_PORT=" & ModuleGlobalVariables.VirtualPortQC, out)
        Assert.Equal(1, Call_("Function=COMMAND_EXECUTION_TIME", out))
        Assert.StartsWith("COMMAND_EXECUTION_TIME=", out)
        Assert.Equal(1, Call_("Function=PCVERSION", out))
        Assert.Matches("^PCVERS=\d+\.\d+\.\d+$", out)
        Assert.Equal(1, Call_("Function=SETFTM6050MODE|Mode=true", out))
        Assert.True(ModuleGlobalVariables.FTM6050Mode)
        Assert.Equal(0, Call_("Function=SETFTM6050MODE|Mode=maybe", out))
        Assert.True(ModuleGlobalVariables.FTM6050Mode)
        Assert.Equal(1, Call_("Function=SETPHONECOMMLOGGINGMODE|LogMode=ENABLED", out))
        Call_("Function=SETCMDTIMEOUT|TimeOut=15", out)
    End Sub

    <Fact>
    Public Sub TheGlobalTempBufferKeepsDataUntilCleared()
        Dim out As String = Nothing
        ModuleGlobalVariables.CommMode = "USB"
        Assert.Equal(1, Call_("Function=SETCLEARBUFFERSTATE|State=FALSE", out))
        Assert.False(ModuleGlobalVariables.ClearBuffer)
        ModuleGlobalVariables.TempBufferData = "0102"
        Call_("Function=GETGLOBALTEMPBUFFER", out)
        Assert.Equal("GetGlobalTempBuffer=0102", out)
        Assert.Equal(1, Call_("Function=CLEARGLOBALTEMPBUFFER", out))
        Call_("Function=GETGLOBALTEMPBUFFER", out)
        Assert.Equal("GetGlobalTempBuffer=", out)
        Call_("Function=SETCLEARBUFFERSTATE|State=TRUE", out)
        ModuleGlobalVariables.CommMode = "RS232"
    End Sub

    <Fact>
    Public Sub AMissingOrUnknownFunctionIsRefused()
        Dim out As String = Nothing
        Assert.Equal(-2, Call_("Cmd=VERSION_INFO", out))
        Assert.Equal("Function not specified in input string", out)
        Assert.Equal(-1, Call_("Function=NO_SUCH_CALL", out))
        Assert.Equal("Unknown or unsupported function", out)
        Assert.Equal(-3, Call_("Function=TESTCMD|WritePort=TRUE", out))
        Assert.Equal(-4, Call_("Function=TESTCMD|Cmd=STATUS", out))
    End Sub

    <Fact>
    Public Sub ALoggedCallClosesItsLogOnEveryWayOut()
        Dim out As String = Nothing
        Assert.Equal(-2, Call_("Log=YES", out))
        Assert.Equal(-3, Call_("Function=TESTCMD|WritePort=TRUE|Log=YES", out))
        Assert.ThrowsAny(Of InvalidCastException)(Function() Call_("Function=SETSOCKETSINFO|IP=127.0.0.1|Port=abc|Log=YES", out))
        Assert.Equal(1, Call_("Function=COM_MODE|Log=YES", out))
        Assert.Contains("Function return value: -2", IO.File.ReadAllText("PhoneCommLogQC.txt"))
    End Sub

End Class
