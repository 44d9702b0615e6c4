' Runs rasdial.exe to dial or hang up a named dial-up interface, then turns its console output
' into a status and an error number that callers read from public fields. Callers set
' InterfaceName, PhoneNumber and DUNCallType, call DUNRequest, and can watch CallInProcess, which
' stays True until the whole sequence ends. Before rasdial runs, the current CommMode is saved and
' StopUSB is called. Afterwards that mode is passed back to ChooseCommMode and a test command is
' sent, with five-second pauses around these steps.
Imports System.Threading

Namespace PhoneComm
Public Class ClassRASDIAL

    Public InterfaceName As String
    Public CallInProcess As Boolean
    Public CallStatus As DUNCallStatus
    Public CallErrorNumber As Integer = 0
    Public ReturnString As String
    Public PhoneNumber As String
    Public DUNCallType As DUNType
    Private DUNCommMode As String = ""

    Public Sub DUNRequest()
        CallInProcess = True
        Dim newProcess As New Process
        Try
            ' Saved before StopUSB so the same mode can be handed back to ChooseCommMode after the
            ' call, even when rasdial fails.
            DUNCommMode = CommMode
            StopUSB()
            Application.DoEvents()
            Thread.Sleep(5000)
            Application.DoEvents()
            newProcess.StartInfo.FileName = "rasdial.exe"
            Select Case DUNCallType
                Case DUNType.DUN_CALL
                    ' The name is quoted so that a name containing spaces stays a single argument;
                    ' InterfaceName "Office Link" with PhoneNumber 123 gives "Office Link"
                    ' /PHONE:123.
                    newProcess.StartInfo.Arguments = " """ & InterfaceName & """ /PHONE:" & PhoneNumber
                Case DUNType.DUN_TERMINATE
                    newProcess.StartInfo.Arguments = " """ & InterfaceName & """ /DISCONNECT"
            End Select

            newProcess.StartInfo.UseShellExecute = False
            newProcess.StartInfo.CreateNoWindow = True
            newProcess.StartInfo.RedirectStandardOutput = True
            Select Case DUNCallType
                Case DUNType.DUN_CALL
                    ' Set before Start so that code polling CallStatus sees the in-progress state
                    ' while rasdial runs.
                    CallStatus = DUNCallStatus.DUN_CONNECTING
                Case DUNType.DUN_TERMINATE
                    CallStatus = DUNCallStatus.DUN_DISCONNECTING
            End Select
            newProcess.Start()

            ' Output is read to the end before WaitForExit, because waiting first could block
            ' forever once rasdial fills the redirected output buffer.
            ReturnString = newProcess.StandardOutput.ReadToEnd
            newProcess.WaitForExit()
            Select Case DUNCallType
                Case DUNType.DUN_CALL
                    If ReturnString.Contains("Remote Access error") = True Then
                        CallStatus = DUNCallStatus.DUN_CONNECTION_FAILED
                        ' Takes the text between the 19-character marker and the first "-" after
                        ' it. For example, "Remote Access error 691 - ..." gives 691. A failed
                        ' conversion goes to the Catch.
                        CallErrorNumber = Mid(ReturnString, InStr(1, ReturnString, "Remote Access error") + 19, InStr(InStr(1, ReturnString, "Remote Access error"), ReturnString, "-") - InStr(1, ReturnString, "Remote Access error") - 19)
                    Else
                        CallStatus = DUNCallStatus.DUN_CONNECTED
                        CallErrorNumber = 0
                    End If

                Case DUNType.DUN_TERMINATE
                    If ReturnString.Contains("Remote Access error") = True Then
                        CallStatus = DUNCallStatus.DUN_DISCONNECTION_FAILED
                        CallErrorNumber = Mid(ReturnString, InStr(1, ReturnString, "Remote Access error") + 19, InStr(InStr(1, ReturnString, "Remote Access error"), ReturnString, "-") - InStr(1, ReturnString, "Remote Access error") - 19)
                    Else
                        CallStatus = DUNCallStatus.DUN_DISCONNECTED
                        CallErrorNumber = 0
                    End If

            End Select
        Catch ex As Exception
            Select Case DUNCallType
                Case DUNType.DUN_CALL
                    CallStatus = DUNCallStatus.DUN_CONNECTION_FAILED
                Case DUNType.DUN_TERMINATE
                    CallStatus = DUNCallStatus.DUN_DISCONNECTION_FAILED
            End Select
            ' -999 marks a thrown exception. This includes output where no "-" follows the error
            ' marker, which makes the Mid length negative.
            CallErrorNumber = -999
        End Try

        ' The empty Catch keeps a failure while restoring the mode from skipping the Dispose and
        ' the reset of CallInProcess.
        Try
            RestartPostDUN = True
            ChooseCommMode(DUNCommMode)
            Application.DoEvents()
            Thread.Sleep(5000)
            Application.DoEvents()
            RestartPostDUN = False
            GetInterfaceHandle(False, 0, "TEST COMMAND")
            Thread.Sleep(5000)
            Application.DoEvents()
        Catch ex1 As Exception
        End Try

        newProcess.Dispose()
        CallInProcess = False
    End Sub

    Public Enum DUNCallStatus
        DUN_CONNECTING
        DUN_CONNECTED
        DUN_CONNECTION_FAILED
        DUN_DISCONNECTING
        DUN_DISCONNECTED
        DUN_DISCONNECTION_FAILED
    End Enum

    Public Enum DUNType
        DUN_CALL
        DUN_TERMINATE
    End Enum

End Class

End Namespace
