' A wait form that stays hidden for a delay and then shows itself on top, with a marquee progress
' bar or a block bar walking toward a percentage. ShowSplashScreen starts the clock and arms the
' timer with the wait delay; the first tick shows the form and switches to a 200 ms pace, and
' later ticks raise the bar by one toward the target set by UpdateStatusTextWithStatus.
' CloseSplashScreen holds a shown form until the minimal display time has passed. Calls from other
' threads are reposted to the form's thread through BeginInvoke.
Imports System.Configuration.Assemblies
Imports System.Threading.Thread
Namespace V1.Forms
Partial Public Class WaitDialog67
    Inherits System.Windows.Forms.Form

    Private Delegate Sub SplashShowCloseDelegate()
    ''' <summary>
    ''' Pace of the bar after showing: one step per 200 ms, so reaching 49 from 0 takes about 9.8
    ''' seconds.
    ''' </summary>
    Private Const CONST_TIMER_PROGRESS = 200

#Region " Methodes "

    Private Sub New()
        InitializeComponent()
    End Sub

    Friend Sub New(ByVal Title As String, ByVal Text As String, ByVal WaitTimeToDisplay As Integer, ByVal MinimalDisplayTime As Integer)
        MyClass.New()
        Me.LabelTitle.Text = Title
        Me.LabelProgressInfo.Text = Text
        Me.iMinimalDisplay = MinimalDisplayTime
        Me.iWaitTimeToDisplay = WaitTimeToDisplay
    End Sub


    Friend Sub ShowSplashScreen()

        If InvokeRequired Then
            BeginInvoke(New SplashShowCloseDelegate(AddressOf ShowSplashScreen))

        Else
            ' Once the form is marked closed, a late call does not restart the clock or the timer.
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

            ' If the form was never shown, it is marked closed, so later ticks keep it hidden,
            ' and is closed below without the wait.
            If Not Me.Visible Then bCloseSplashScreen = True

            If Not bCloseSplashScreen Then
                ' Counts from ShowSplashScreen: with a 2000 ms minimum and a close requested at
                ' 1500 ms, it pumps messages every 100 ms for about 500 ms more.
                While Not IsMinimalDisplayTimeFinished()
                    Threading.Thread.Sleep(100)
                    Application.DoEvents()
                End While
                ' The bar is filled only when a percentage was given at some point.
                If Me.iGoToValue > 0 Then
                    Me.ProgressBarLoad.Value = 100
                End If
                bCloseSplashScreen = True
                Me.Close()
            End If
            ' Closing the form, shown or not, ends the message loop of its thread.
            If Not Me.IsDisposed Then Me.Close()

        End If
    End Sub

    Friend Sub UpdateStatusText(ByVal Text As String)

        If Me.InvokeRequired Then
            Me.BeginInvoke(New StringParameterDelegate(AddressOf UpdateStatusText), Text)

        Else
            Me.LabelProgressInfo.Text = Text
        End If

    End Sub

    Friend Sub UpdateStatusTextWithStatus(ByVal Text As String, Optional ByVal Pourcent As Integer = -1)

        If Me.InvokeRequired Then
            Me.BeginInvoke(New StringParameterWithStatusDelegate(AddressOf UpdateStatusTextWithStatus), Text, Pourcent)

        Else
            Me.LabelProgressInfo.Text = Text

            ' -1 means no known progress, so the bar switches to a marquee animation.
            If Pourcent = -1 Then
                Me.ProgressBarLoad.Style = ProgressBarStyle.Marquee

            Else
                If Me.Visible Then
                    Me.ProgressBarLoad.Style = ProgressBarStyle.Blocks
                    ' Values above 100 are kept at 99, leaving 100 for the close.
                    If Pourcent > 100 Then Pourcent = 99
                    ' A walk still in progress is completed at once, so the bar is never left
                    ' behind the previous target.
                    If Me.TimerProgress.Enabled Then
                        Me.ProgressBarLoad.Value = Me.iGoToValue
                        Me.TimerProgress.Stop()
                    End If
                    Me.iGoToValue = Pourcent

                    Me.TimerProgress.Start()
                Else
                    ' While hidden, the target is only stored; the ticks that follow show the form
                    ' and walk the bar to it.
                    Me.ProgressBarLoad.Style = ProgressBarStyle.Blocks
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
        ' The timer stays stopped unless the bar is still more than one below the target, so it
        ' idles at target minus one.
        Me.TimerProgress.Stop()
        If Me.InvokeRequired Then
            Me.BeginInvoke(New TimerTicksDelegate(AddressOf TimerProgress_Tick), sender, e)

        Else
            ' The first tick shows the form, unless it was closed meanwhile, and switches to the
            ' stepping pace.
            If Not Me.Visible And Not bCloseSplashScreen Then
                Me.Show()
                Me.TopMost = True
                Me.TimerProgress.Interval = CONST_TIMER_PROGRESS
            End If

            If Me.ProgressBarLoad.Value < Me.iGoToValue - 1 Then
                Me.ProgressBarLoad.Value += 1
                Me.TimerProgress.Enabled = True
            End If


        End If
    End Sub

    Private Delegate Sub TimerTicksDelegate(ByVal sender As Object, ByVal e As EventArgs)


    Private Sub WaitDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The form stays hidden as it loads; the timer, restarted with the wait delay, decides
        ' when it appears.
        Me.Hide()
        Me.Refresh()
        Me.TimerProgress.Interval = Me.iWaitTimeToDisplay
        Me.TimerProgress.Start()
    End Sub


#End Region

#Region " Declarations "

    Private bCloseSplashScreen As Boolean = False
    ''' <summary>
    ''' Target the timer walks the bar toward; 0 until a percentage is given.
    ''' </summary>
    Private iGoToValue As Integer = 0

    Private timeDisplay As Date

    Private iMinimalDisplay As Integer
    Private iWaitTimeToDisplay As Integer

    Private Delegate Sub StringParameterDelegate(ByVal Text As String)
    Private Delegate Sub StringParameterWithStatusDelegate(ByVal Text As String, ByVal Pourcent As Integer)
#End Region

End Class
End Namespace
