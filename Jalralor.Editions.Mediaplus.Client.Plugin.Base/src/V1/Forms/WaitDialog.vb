' A wait dialog that stays hidden for a delay, then shows itself on top with either an animated
' waiting indicator or a percentage bar. One timer drives it: ShowSplashScreen records the start
' time and arms the timer with the wait delay, the first tick shows the form and switches to a 200
' ms pace, and later ticks walk the bar one percent at a time toward the target set by
' UpdateStatusTextWithStatus. CloseSplashScreen keeps a shown form up until the minimal display
' time has passed. Each public method reposts itself through BeginInvoke when called off the
' form's thread.
Imports System.Configuration.Assemblies
Imports System.Threading.Thread

Namespace V1.Forms
Partial Public Class WaitDialog
    Inherits Controls.FlatForm

    Private Delegate Sub SplashShowCloseDelegate()
    ''' <summary>
    ''' Milliseconds between one-percent steps once shown; a walk from 0 toward a target of 50 stops
    ''' at 49 after 49 ticks, about 9.8 seconds.
    ''' </summary>
    Private Const CONST_TIMER_PROGRESS = 200

#Region " Methodes "

    Private Sub New()
        InitializeComponent()
    End Sub

    Friend Sub New(ByVal Title As String, ByVal Text As String, ByVal WaitTimeToDisplay As Integer, ByVal MinimalDisplayTime As Integer)
        MyClass.New()
        Me.Text = Title
        Me.LabelMessage.Text = Text
        Me.iMinimalDisplay = MinimalDisplayTime
        Me.iWaitTimeToDisplay = WaitTimeToDisplay
        Me.progressBlock.Visible = False
        Me.LabelProgress.Visible = False
        ' Centres the waiting indicator in the bar's place so the two swap in one spot; a 400-wide
        ' form and a 200-wide indicator give Left 100.
        Me.progressWaiting.Left = Me.Width / 2 - Me.progressWaiting.Width / 2
        Me.progressWaiting.Top = Me.progressBlock.Top
        Me.progressWaiting.StartWaiting()
    End Sub

    Friend Sub ShowSplashScreen()

        If InvokeRequired Then
            BeginInvoke(New SplashShowCloseDelegate(AddressOf ShowSplashScreen))

        Else
            ' After a close, a late call neither restarts the clock nor re-arms the timer.
            If Not bCloseSplashScreen Then
                Me.timeDisplay = Now
                Application.EnableVisualStyles()
                Me.TimerProgress.Interval = Me.iWaitTimeToDisplay
                Me.TimerProgress.Start()

            End If
        End If
    End Sub

    Friend Sub CloseSplashScreen()

        If InvokeRequired Then
            BeginInvoke(New SplashShowCloseDelegate(AddressOf CloseSplashScreen))

        Else
            Me.TimerProgress.Stop()

            ' A form that never appeared is only marked closed, so the timer will not show it
            ' later.
            If Not Me.Visible Then bCloseSplashScreen = True

            If Not bCloseSplashScreen Then
                ' The wait counts from ShowSplashScreen, not from the moment the form appeared;
                ' with a 2000 ms minimum and a close at 1200 ms it pumps messages for about 800 ms
                ' more.
                While Not IsMinimalDisplayTimeFinished()
                    Threading.Thread.Sleep(100)
                    Application.DoEvents()
                End While
                If Me.iGoToValue > 0 Then
                    Me.progressBlock.Value1 = 100
                    Me.LabelProgress.Text = "100 %"
                End If
                bCloseSplashScreen = True
                Me.Close()
            End If

        End If
    End Sub

    Friend Sub UpdateStatusText(ByVal Text As String)

        If Me.InvokeRequired Then
            Me.BeginInvoke(New StringParameterDelegate(AddressOf UpdateStatusText), Text)

        Else
            Me.LabelMessage.Text = Text
        End If

    End Sub

    Friend Sub UpdateStatusTextWithStatus(ByVal Text As String, Optional ByVal Pourcent As Integer = -1)

        If Me.InvokeRequired Then
            Me.BeginInvoke(New StringParameterWithStatusDelegate(AddressOf UpdateStatusTextWithStatus), Text, Pourcent)

        Else
            Me.LabelMessage.Text = Text

            ' -1, the default, means unknown progress: the animated indicator replaces the bar and
            ' its label.
            If Pourcent = -1 Then
                Me.progressBlock.Visible = False
                Me.LabelProgress.Visible = False
                Me.progressWaiting.Visible = True
                Me.progressWaiting.StartWaiting()

            Else
                Me.progressBlock.Visible = True
                Me.progressWaiting.Visible = False
                Me.LabelProgress.Visible = True
                Me.progressWaiting.StopWaiting()
                If Me.Visible Then
                    ' Any value above 100 is stored as 99, so only the close shows 100 %.
                    If Pourcent > 100 Then Pourcent = 99
                    ' If the walk toward the previous target is still running, the bar jumps to
                    ' that target first, so it never lags behind an earlier update.
                    If Me.TimerProgress.Enabled Then
                        Me.progressBlock.Value1 = Me.iGoToValue
                        Me.LabelProgress.Text = Me.iGoToValue.ToString + " %"
                        Me.TimerProgress.Stop()
                    End If
                    Me.iGoToValue = Pourcent

                    Me.TimerProgress.Start()
                Else
                    If Pourcent > 100 Then Pourcent = 99
                    Me.iGoToValue = Pourcent
                End If

            End If
        End If
    End Sub

    Private Function IsMinimalWaitTimeToDisplayFinished() As Boolean
        Return (Now - Me.timeDisplay).TotalMilliseconds > Me.iWaitTimeToDisplay
    End Function

    Private Function IsMinimalDisplayTimeFinished() As Boolean
        Return (Now - Me.timeDisplay).TotalMilliseconds > Me.iMinimalDisplay
    End Function

    Private Sub TimerProgress_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TimerProgress.Tick
        ' The timer goes idle once the bar is one below the target; with a target of 40 it stops
        ' at 39.
        Me.TimerProgress.Stop()
        If Me.InvokeRequired Then
            Me.BeginInvoke(New TimerTicksDelegate(AddressOf TimerProgress_Tick), sender, e)

        Else
            If Not Me.Visible And Not bCloseSplashScreen Then
                Me.Show()
                Me.TopMost = True
                Me.TimerProgress.Interval = CONST_TIMER_PROGRESS
            End If

            If Me.progressBlock.Value1 < Me.iGoToValue - 1 Then
                Me.progressBlock.Value1 += 1
                Me.LabelProgress.Text = Me.progressBlock.Value1.ToString + " %"
                Me.TimerProgress.Enabled = True
            End If


        End If
    End Sub

    Private Delegate Sub TimerTicksDelegate(ByVal sender As Object, ByVal e As EventArgs)

    Private Sub WaitDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Keeps the form hidden while it loads and leaves showing it to the timer's first tick.
        Me.Hide()
        Me.Refresh()
        Me.TimerProgress.Interval = Me.iWaitTimeToDisplay
        Me.TimerProgress.Start()
    End Sub


#End Region

#Region " Declarations "

    ''' <summary>
    ''' Once true, the timer never shows the form and CloseSplashScreen does nothing more.
    ''' </summary>
    Private bCloseSplashScreen As Boolean = False
    Private iGoToValue As Integer = 0

    Private timeDisplay As Date

    Private iMinimalDisplay As Integer
    Private iWaitTimeToDisplay As Integer

    Private Delegate Sub StringParameterDelegate(ByVal Text As String)
    Private Delegate Sub StringParameterWithStatusDelegate(ByVal Text As String, ByVal Pourcent As Integer)

#End Region

End Class
End Namespace
