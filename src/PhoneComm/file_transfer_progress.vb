Namespace PhoneComm
''' <summary>
''' Progress dialog that runs on its own thread with its own message loop. Other threads must use
''' the Async methods, which pass the work to that thread.
''' </summary>
Public Class file_transfer_progress

    Private m_Thread As System.Threading.Thread
    Private m_StartTicks As Integer
    Private m_AnimationControl As AnimationControl
    Private m_CloseByCode As Boolean

    Public Sub New()
        Me.InitializeComponent()
        Me.m_StartTicks = Environment.TickCount
        Me.m_AnimationControl = New AnimationControl
        Me.Controls.Add(Me.m_AnimationControl)
        Me.m_AnimationControl.Dock = DockStyle.Bottom
        Me.m_AnimationControl.Height = 100
    End Sub

    ' Call AsyncShow to launch the progress dialog in 
    ' its own thread.
    Public Sub AsyncShow()
        ' Application.Run(Me) in ThreadMain makes the new thread own the form's handle and message
        ' loop, not the caller's thread.
        Me.m_Thread = New System.Threading.Thread(AddressOf ThreadMain)
        Me.m_Thread.Start()
        ' Returns once the window exists, so that AsyncClose and AsyncShowProgress can pass their
        ' work to that thread.
        Do Until Me.IsHandleCreated Or Not Me.m_Thread.IsAlive
            System.Threading.Thread.Sleep(10)
        Loop
    End Sub

    ' This function is the entry point of the new thread.
    Private Sub ThreadMain()
        Tmr.Enabled = True
        Application.Run(Me)
    End Sub

    ' Call AsyncClose to close this same progress dialog
    ' in a thread-safe way, regardless of what thread
    ' created it.
    Public Sub AsyncClose()
        ' BeginInvoke does not wait, so a call from another thread returns before the form has
        ' closed.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New System.Windows.Forms.MethodInvoker(AddressOf Me.AsyncClose))
        Else
            ' m_CloseByCode is true only while this Close call runs.
            Me.m_CloseByCode = True
            Me.Close()
            Me.m_CloseByCode = False
        End If
    End Sub

    Private Delegate Sub ShowProgressDelegate(ByVal _
    Progress As Integer, ByVal Total As Integer)
    Public Sub AsyncShowProgress(ByVal Progress As Integer, ByVal Total As Integer)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New ShowProgressDelegate(AddressOf AsyncShowProgress), _
            New Object() {Progress, Total})
        Else
            txtProgress.Text = Progress & " / " & Total & " Bytes Transmitted"
            ' Maximum is set before Value so that Progress = Total stays in range. Progress must
            ' lie between 0 and Total.
            Me.ProgressBar1.Maximum = Total
            Me.ProgressBar1.Value = Progress
        End If
    End Sub

    Private Sub tmr_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Tmr.Tick
        ' Integer "/" gives a Double, so this is seconds since construction with fractions, e.g.
        ' 2500 ms gives 2.5.
        Me.m_AnimationControl.TimeStamp = _
        (Environment.TickCount - Me.m_StartTicks) / 1000
    End Sub

    ' This control paints an icon whose movement
    ' is driven by a TimeStamp property; when this property is
    ' set, the control repaints itself.
    Private Class AnimationControl
        Inherits System.Windows.Forms.Control

        Private m_TimeStamp As Double

        Public Sub New()
            ' Double buffering with all painting in WM_PAINT stops flicker. Because the background
            ' paint does nothing, OnPaint must clear the whole area.
            SetStyle(ControlStyles.AllPaintingInWmPaint, True)
            SetStyle(ControlStyles.UserPaint, True)
            SetStyle(ControlStyles.DoubleBuffer, True)
            SetStyle(ControlStyles.ResizeRedraw, True)
        End Sub

        Protected Overrides Sub OnPaintBackground(ByVal pevent As System.Windows.Forms.PaintEventArgs)
            ' do nothing, we do all the painting in the OnPaint event
        End Sub
        Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
            With e.Graphics
                .Clear(Color.Black)
                ' |sin(t*pi)| repeats every second: with Height 100, t = 0 gives IconTop = 85 (bottom)
                ' and t = 0.5 gives IconTop = 0 (top).
                Dim IconTop As Integer = (Me.Height - 15) * _
                (1 - Math.Abs(Math.Sin(Me.m_TimeStamp * Math.PI)))
                Dim IconStream As System.IO.Stream = Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("PhoneComm.BlueRoom.ico")
                Dim AnimationIcon As System.Drawing.Icon = New System.Drawing.Icon(IconStream)

                ' Subtracting 15 centres an icon about 30 pixels wide.
                .DrawIcon(AnimationIcon, Me.Width \ 2 - 15, IconTop)
                AnimationIcon.Dispose()
                IconStream.Dispose()
            End With
        End Sub

        Public Property TimeStamp() As Double
            Get
                Return Me.m_TimeStamp
            End Get
            Set(ByVal Value As Double)
                Me.m_TimeStamp = Value
                ' Invalidate queues a repaint, so every timer tick moves the icon.
                Me.Invalidate()
            End Set
        End Property
    End Class

End Class
End Namespace
