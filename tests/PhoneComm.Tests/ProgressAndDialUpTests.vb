Imports System.Windows.Forms

Public Class ProgressAndDialUpTests

    ''' <summary>
    ''' Polls Condition every 50 ms for up to 10 seconds, then asserts it once more, so a condition
    ''' that never comes true fails the test instead of hanging it.
    ''' </summary>
    Private Shared Sub WaitFor(ByVal Condition As Func(Of Boolean))
        Dim Deadline As Date = Now.AddSeconds(10)
        Do Until Condition() Or Now > Deadline
            Threading.Thread.Sleep(50)
        Loop
        Assert.True(Condition())
    End Sub

    <Fact>
    Public Sub TheProgressDialogShowsMovesAndCloses()
        Dim form As New file_transfer_progress
        form.AsyncShow()
        WaitFor(Function() form.IsHandleCreated AndAlso form.Visible)
        form.AsyncShowProgress(50, 100)
        Threading.Thread.Sleep(300)
        ' After AsyncShow the form runs on its own UI thread, so its controls are read through
        ' Invoke; the 300 ms sleep gives the 50-of-100 update time to reach both the label and the
        ' bar.
        Dim shown As String = form.Invoke(Function() form.Controls.OfType(Of Label)().First().Text & "|" & form.Controls.OfType(Of ProgressBar)().First().Value)
        Assert.Equal("50 / 100 Bytes Transmitted|50", shown)
        ' Painting the animation draws the embedded icon; a failure there is raised here.
        form.Invoke(Sub()
                        Dim picture As New Drawing.Bitmap(form.Width, form.Height)
                        form.DrawToBitmap(picture, New Drawing.Rectangle(0, 0, form.Width, form.Height))
                    End Sub)
        form.AsyncClose()
        WaitFor(Function() form.IsDisposed)
    End Sub

    <Fact>
    Public Sub DialUpConnectsKnownEntriesAndHangsUp()
        Dim dun As New ClassRASDIAL
        ' The entry's name holds a space, so it must reach rasdial as one argument.
        dun.InterfaceName = "Test DUN"
        dun.PhoneNumber = "*99#"
        dun.DUNCallType = ClassRASDIAL.DUNType.DUN_CALL
        ' DUNRequest has finished by the time it returns, since CallStatus is checked straight
        ' after.
        dun.DUNRequest()
        Assert.Equal(ClassRASDIAL.DUNCallStatus.DUN_CONNECTED, dun.CallStatus)
        Assert.Contains("Successfully connected to Test DUN", dun.ReturnString)
        dun.DUNCallType = ClassRASDIAL.DUNType.DUN_TERMINATE
        dun.DUNRequest()
        Assert.Equal(ClassRASDIAL.DUNCallStatus.DUN_DISCONNECTED, dun.CallStatus)
        ' An entry name the dial-up setup does not know makes the call fail, leaving error 623 and
        ' no call in process.
        dun.InterfaceName = "Nowhere"
        dun.DUNCallType = ClassRASDIAL.DUNType.DUN_CALL
        dun.DUNRequest()
        Assert.Equal(ClassRASDIAL.DUNCallStatus.DUN_CONNECTION_FAILED, dun.CallStatus)
        Assert.Equal(623, dun.CallErrorNumber)
        Assert.False(dun.CallInProcess)
    End Sub

End Class
