''' <summary>
''' Starts the handset stand-in on COM7 in the folder the tests run from, and stops it.
''' </summary>
Public Class Handset
    Implements IDisposable

    Private ReadOnly Phone As Diagnostics.Process

    Public Sub New()
        Dim Script As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/phone/phone.py")
        Phone = Diagnostics.Process.Start("python3", """" & IO.Path.GetFullPath(Script) & """ . 7")
        Dim Deadline As Date = Now.AddSeconds(10)
        Do Until IO.File.Exists("COM7") Or Now > Deadline
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ModuleGlobalVariables.CommQC.CloseComPort()
        Phone.Kill()
        Phone.WaitForExit()
        IO.File.Delete("COM7")
    End Sub

End Class

''' <summary>
''' Stands in for the engine's utility object, keeping the serial-spy messages.
''' </summary>
Public Class Spy
    Public ReadOnly Messages As New List(Of String)

    Public Sub DisplaySerialSpyMessage(ByVal Message As String)
        Messages.Add(Message)
    End Sub
End Class
