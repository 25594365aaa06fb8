' Runs a wait dialog on a background thread and lets the working thread start it, advance it and
' close it. StartSplashScreen launches DisplaySplashScreen, which builds the form, starts its
' clock, signals the caller through an AutoResetEvent and runs the thread's message loop until the
' form closes. UpdateStatusText turns a step count into a percentage, and CloseSplashScreen closes
' only for the matching show state or ForceClose. A shared reference to the last manager that
' displayed a dialog lets CloseWaitDialog force it closed from elsewhere in the assembly, and
' Dispose force-closes too.
Imports Jalralor.Editions.Common.Exceptions

Namespace V1.Forms
''' <summary>
''' Runs a WaitDialog67 on its own background thread with its own message loop, so the dialog keeps
''' animating while the calling thread works.
''' </summary>
Public Class WaitDialogManager
    Implements IDisposable

#Region " Declarations "

    ''' <summary>
    ''' The state given to StartSplashScreen acts as a key: CloseSplashScreen closes only for that
    ''' same state or for ForceClose.
    ''' </summary>
    Public Enum WaitDialogShowState
        None
        InitPoint
        TestPoint
        ReloadPoint
        QuitPoint
        ForceClose
    End Enum

    ''' <summary>
    ''' Error numbers set on the wrapped exception, one per failing public method.
    ''' </summary>
    Private Enum enuExceptionNumber
        StartSplashScreen_Error = 2001628
        CloseSplashScreen_Error = 2001629
        UpdateStatusText_Error = 2001630
    End Enum

#End Region

#Region " Methods "

    Private pioWaitDialog As WaitDialog67 = Nothing
    Private pioCurrentThread As System.Threading.Thread = Nothing

    Private sTitle As String
    Private stext As String

    Private iStepCount As Integer = 0
    Private iCurrentStep As Integer = 0

    ''' <summary>
    ''' Defaults for the delay before showing and the minimal display time, in milliseconds; each
    ''' start overwrites them.
    ''' </summary>
    Private iTimeToDisplay As Integer = 1000
    Private iMinimumDisplayTime As Integer = 2000
    Private iShowState As WaitDialogShowState = WaitDialogShowState.None

    ''' <summary>
    ''' Set once per display by the dialog thread and reset automatically when the caller's wait
    ''' returns, so each start waits for its own thread.
    ''' </summary>
    Private areThread As New System.Threading.AutoResetEvent(False)

    ''' <summary>
    ''' Never set back to False, so after the first start the polling loop ends at once and only the
    ''' event wait holds the caller.
    ''' </summary>
    Private isStarted As Boolean = False

    Public Sub StartSplashScreen(ShowState As WaitDialogShowState, Title As String, Text As String, Optional TimeToDisplay As Integer = 1000, Optional MinimalDisplayTime As Integer = 2000)

        System.Diagnostics.Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType().ToString, Reflection.MethodBase.GetCurrentMethod.ToString()))
        System.Diagnostics.Trace.Indent()

        Try

            If Not (pioCurrentThread Is Nothing) Then
                If pioCurrentThread.IsAlive Then

                    ' A live thread without a dialog, such as one still in a close wait after
                    ' CloseSplashScreen cleared the field, is aborted before a new one starts.
                    If pioWaitDialog Is Nothing Then
                        Try
                            pioCurrentThread.Abort()
                        Catch ex As Threading.ThreadAbortException

                        End Try
                    Else

                        ' A dialog already showing is kept; the new title, text, timings and show
                        ' state are all ignored.
                        Exit Sub
                    End If

                End If
            End If

            iShowState = ShowState
            sTitle = Title
            stext = Text
            iTimeToDisplay = TimeToDisplay
            iMinimumDisplayTime = MinimalDisplayTime

            pioCurrentThread = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf DisplaySplashScreen))
            pioCurrentThread.IsBackground = True
            pioCurrentThread.Name = "waitDialog"
            pioCurrentThread.Start()

            ' Pumps the caller's messages until the dialog thread has begun, then blocks until the
            ' form exists and its clock has started.
            Do
                Application.DoEvents()
            Loop Until isStarted

            areThread.WaitOne()

        Catch ex As Exception

            ' Wraps any failure with the call's parameters in Data, and unindents the trace before
            ' rethrowing so BEGIN and END stay balanced.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue lors de l'affichage de la fenêtre d'attente", ex)
            oEx.ErrorNumber = enuExceptionNumber.StartSplashScreen_Error
            oEx.Data.Add("ShowState", ShowState.ToString())
            oEx.Data.Add("Title", Title)
            oEx.Data.Add("Text", Text)
            oEx.Data.Add("TimeToDisplay", TimeToDisplay)
            oEx.Data.Add("MinimalDisplayTime", MinimalDisplayTime)

            Trace.TraceError("Error : " & oEx.ToString)
            System.Diagnostics.Trace.Unindent()

            System.Diagnostics.Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType().ToString, Reflection.MethodBase.GetCurrentMethod.ToString()))

            Throw oEx
        End Try

        System.Diagnostics.Trace.Unindent()
        System.Diagnostics.Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType().ToString, Reflection.MethodBase.GetCurrentMethod.ToString()))
    End Sub

    Public ReadOnly Property Form As WaitDialog67
        Get
            Return pioWaitDialog
        End Get
    End Property

    Private Sub DisplaySplashScreen()

        If pioWaitDialog Is Nothing Then

            ' Set before the form is built so the caller's polling ends; the caller then stays on
            ' the event until the Set below.
            isStarted = True
            pioWaitDialog = New Forms.WaitDialog67(sTitle, stext, iTimeToDisplay, iMinimumDisplayTime)
            ' The handle is made on this thread, so every call from another thread, a close before
            ' the form shows included, is posted here.
            Dim hDialog As IntPtr = pioWaitDialog.Handle
            ' The form becomes the loop's main form only as it closes (one given at the start
            ' would be shown at once), so that its closing ends the loop.
            Dim oLoopContext As New System.Windows.Forms.ApplicationContext
            AddHandler pioWaitDialog.FormClosing, Sub(sender, e) oLoopContext.MainForm = CType(sender, Form)
            ' Records this manager as the one CloseWaitDialog closes; a later display by another
            ' manager replaces it.
            InternalWaitManager = Me
            pioWaitDialog.ShowSplashScreen()
            areThread.Set()
            ' The thread's message loop, which the form's timer and the calls posted to this
            ' thread need; it ends as the form closes.
            If Not pioWaitDialog Is Nothing Then System.Windows.Forms.Application.Run(oLoopContext)

        End If

    End Sub

    Public Function CloseSplashScreen(ShowState As WaitDialogShowState) As Boolean

        System.Diagnostics.Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType().ToString, Reflection.MethodBase.GetCurrentMethod.ToString()))
        System.Diagnostics.Trace.Indent()

        Try
            ' Started with InitPoint, a close with TestPoint returns False and leaves the dialog
            ' up, while InitPoint or ForceClose closes it.
            If Not pioWaitDialog Is Nothing AndAlso (ShowState = iShowState Or ShowState = WaitDialogShowState.ForceClose) Then
                ' The form posts this call to the dialog thread, so the minimal display wait runs
                ' there and does not block this call.
                pioWaitDialog.CloseSplashScreen()
                ' The manager forgets the dialog at once, so later status updates are ignored even
                ' while the dialog thread is still in its minimal display wait.
                pioWaitDialog = Nothing

                Return True
            End If
            Return False
        Catch ex As Exception

            Dim oEx As New WindowsApplicationException("Une erreur est survenue lors de la fermeture de la fenêtre d'attente", ex)
            oEx.ErrorNumber = enuExceptionNumber.CloseSplashScreen_Error
            oEx.Data.Add("ShowState", ShowState.ToString())

            Trace.TraceError("Error : " & oEx.ToString)
            System.Diagnostics.Trace.Unindent()

            System.Diagnostics.Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType().ToString, Reflection.MethodBase.GetCurrentMethod.ToString()))

            Throw oEx
        End Try

    End Function

    Public Sub SetStepCount(StepCount As Integer)
        System.Diagnostics.Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType().ToString, Reflection.MethodBase.GetCurrentMethod.ToString()))
        System.Diagnostics.Trace.Indent()

        ' Restarts step counting; a count of 0 or less makes UpdateStatusText show text only.
        Me.iStepCount = StepCount
        Me.iCurrentStep = 0

        System.Diagnostics.Trace.Unindent()
        System.Diagnostics.Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType().ToString, Reflection.MethodBase.GetCurrentMethod.ToString()))

    End Sub

    Public Sub UpdateStatusText(Text As String)

        System.Diagnostics.Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType().ToString, Reflection.MethodBase.GetCurrentMethod.ToString()))
        System.Diagnostics.Trace.Indent()

        Try
            ' The step advances even with no dialog, so skipped updates still count toward the
            ' percentage.
            iCurrentStep += 1
            If Not pioWaitDialog Is Nothing Then
                If iStepCount > 0 Then
                    ' CInt rounds 100 / StepCount before multiplying: with 3 steps each adds 33
                    ' and the third shows 99; with 8 steps 12.5 rounds to even 12, so the eighth
                    ' shows 96; a fourth step of 3 gives 132, which the dialog stores as 99.
                    pioWaitDialog.UpdateStatusTextWithStatus(Text, CInt(100 / iStepCount) * iCurrentStep)
                Else
                    pioWaitDialog.UpdateStatusText(Text)
                End If
            End If
        Catch ex As Exception

            Dim oEx As New WindowsApplicationException("Une erreur est survenue lors de la mise à jour du texte de la fenêtre d'attente", ex)
            oEx.ErrorNumber = enuExceptionNumber.UpdateStatusText_Error
            oEx.Data.Add("Text", Text)

            Trace.TraceError("Error : " & oEx.ToString)
            System.Diagnostics.Trace.Unindent()

            System.Diagnostics.Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType().ToString, Reflection.MethodBase.GetCurrentMethod.ToString()))

            Throw oEx
        End Try

        System.Diagnostics.Trace.Unindent()
        System.Diagnostics.Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType().ToString, Reflection.MethodBase.GetCurrentMethod.ToString()))

    End Sub

    Private disposedValue As Boolean ' Pour détecter les appels redondants

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Closing the dialog on its thread ends that thread's message loop.
                Me.CloseSplashScreen(WaitDialogShowState.ForceClose)
                If Not pioWaitDialog Is Nothing Then pioWaitDialog.Dispose()

            End If

            pioWaitDialog = Nothing
        End If
        ' Set even when disposing is False, so any further call returns at once.
        Me.disposedValue = True
    End Sub

    ' Ce code a été ajouté par Visual Basic pour bien implémenter le modèle Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ne modifiez pas ce code. Placez le code de nettoyage dans Dispose(disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Closes and disposes the last manager that displayed a dialog, then clears the reference so a
    ''' repeated call does nothing.
    ''' </summary>
    Friend Shared Sub CloseWaitDialog()
        If Not InternalWaitManager Is Nothing Then
            InternalWaitManager.CloseSplashScreen(WaitDialogShowState.ForceClose)
            InternalWaitManager.Dispose()
            InternalWaitManager = Nothing
        End If
    End Sub

#End Region

    Private Shared InternalWaitManager As WaitDialogManager = Nothing

End Class
End Namespace
