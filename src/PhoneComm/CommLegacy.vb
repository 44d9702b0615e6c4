' Turns raw hex input into a legacy command. When the port is to be written, the data is sent, the
' reply is read, and a non-empty reply becomes the output. Otherwise success is reported without
' using the port. FunctionInterface picks the command method by name at run time.
Namespace PhoneComm
Public Class CommLegacy

    Public Function RAW_DATA(ByVal HexIn As String, ByRef HexOut As String, ByRef FullSendData As String, ByRef FullReturnData As String, ByVal WritePort As Boolean) As CommP2K.TCStatusP2K
        Dim OpCode As String
        Dim CmdType As String
        OpCode = ""
        CmdType = "RawData"

        ' The input is sent unchanged, so the frame DoCommandLegacy sends is exactly HexIn.
        FullSendData = HexIn

        RAW_DATA = DoCommandLegacy("RAW_DATA", OpCode, CmdType, HexIn, HexOut, FullSendData, FullReturnData, WritePort)
    End Function

#Region "Functions Common to all/most commands and not user callable but require global variables"
    ''' <summary>
    ''' The only check is that the reply is non-empty, and CmdType plays no part. For example, a
    ''' reply of "0A1B" becomes HexOut unchanged with TCSuccess_DataP2K.
    ''' </summary>
    Public Function ValidateCmdLegacy(ByVal CmdType As String, ByRef HexIn As String, ByRef HexOut As String) As CommP2K.TCStatusP2K
        If HexIn = "" Then
            ValidateCmdLegacy = CommP2K.TCStatusP2K.Fail_ValidateCmdP2K
            Exit Function
        End If
        HexOut = HexIn
        ValidateCmdLegacy = CommP2K.TCStatusP2K.TCSuccess_DataP2K
    End Function

    Private Function DoCommandLegacy(ByVal Cmd As String, ByVal OpCode As String, ByVal CmdType As String, ByVal HexIn As String, ByRef HexOut As String, ByRef FullSendData As String, ByRef FullReturnData As String, ByVal WritePort As Boolean) As CommP2K.TCStatusP2K
        Dim Successp2k As CommP2K.TCStatusP2K

        ' Each step must return its own pass status before the next one runs. Any other status,
        ' such as a failed receive, is returned unchanged and skips validation.
        If (WritePort = True) Then
            Successp2k = SendSerial(FullSendData)
            If (Successp2k <> CommP2K.TCStatusP2K.Pass_SendSerialP2K) Then
                DoCommandLegacy = Successp2k
                Exit Function
            End If

            Successp2k = ReceiveSerialQC(FullReturnData)
            If (Successp2k <> CommP2K.TCStatusP2K.Pass_ReceiveSerialp2k) Then
                DoCommandLegacy = Successp2k
                Exit Function
            End If
            Successp2k = ValidateCmdLegacy(CmdType, FullReturnData, HexOut)
        Else
            ' With WritePort False nothing is sent, and HexOut and FullReturnData keep their
            ' incoming values.
            Successp2k = CommP2K.TCStatusP2K.GenericSuccessP2K
        End If
        DoCommandLegacy = Successp2k
    End Function


#End Region

#Region "Function Call Type Interface"
    Public Function FunctionInterface(ByVal Cmd As String, ByVal HexIn As String, ByRef HexOut As String, ByRef FullSendData As String, ByRef FullReturnData As String, ByVal WritePort As Boolean) As Integer
        ' Cmd must be the name of a public method here taking these five arguments, such as
        ' "RAW_DATA". Otherwise the call throws. The outputs are copied back through the array.
        Dim Args() As Object = {HexIn, HexOut, FullSendData, FullReturnData, WritePort}
        FunctionInterface = CompilerServices.NewLateBinding.LateCall(Me, Nothing, Cmd, Args, Nothing, Nothing, New Boolean() {False, True, True, True, False}, False)
        HexOut = Args(1) : FullSendData = Args(2) : FullReturnData = Args(3)
    End Function
#End Region

End Class
End Namespace
