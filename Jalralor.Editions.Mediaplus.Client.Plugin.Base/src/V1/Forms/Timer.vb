' Counts down whole one-second steps on a background thread and reports progress through events.
' Init must run first: it sets the remaining time, works out how many steps pass between Tick
' events, and creates the wait handle and the thread. Start then launches the thread or wakes it
' from a pause, Pause sets a flag the thread checks once per step, and _Stop or Dispose abort the
' thread. Tick carries the percentage of time left and Finished fires when the countdown reaches
' zero. Both are raised on the worker thread, so handlers that touch controls must marshal to the
' UI thread.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Common.V1
Imports Jalralor.Editions.Common.Exceptions

Namespace V1.Forms

    Public Class Timer
        Implements IDisposable

#Region " Declarations "

        ''' <summary>
        ''' Receives ProgressBarValue, which is the remaining time as a percentage of the allocated
        ''' time.
        ''' </summary>
        Public Delegate Sub TickDelegate(ByVal ProgressValue As Integer)

        Public Event Tick As TickDelegate
        Public Event Finished()

        ''' <summary>
        ''' Length in milliseconds of one countdown step; each step removes one unit from
        ''' TimeRemaining.
        ''' </summary>
        Private Const _interval As Integer = 1000

        Private _timeAllocated As Integer
        Private _timeRemaining As Integer
        ''' <summary>
        ''' Used only to space the Tick events; it does not scale the reported value.
        ''' </summary>
        Private _progressBarMaxValue As Integer
        Private _tickValue As Integer

        ''' <summary>
        ''' Blocks the worker while paused; Start signals it to resume.
        ''' </summary>
        Private _threadARE As System.Threading.AutoResetEvent
        Private _isPaused As Boolean
        Private _workerThread As Threading.Thread

        Private disposedValue As Boolean = False        ' Pour détecter les appels redondants

        ' Définition des exceptions
        Private Enum enuExceptionNumber
            Init_Error = 2001622
            Start_Error = 2001623
            ThreadStart_Error = 2001624
        End Enum

#End Region

        Public Sub New(ByVal progressBarMaxValue As Integer)
            _progressBarMaxValue = progressBarMaxValue
        End Sub

        Public Sub Init(ByVal timeAllocated As Integer)
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.ToString))
            Trace.Indent()
            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "timeAllocated", timeAllocated))

            Try
                Me.TimeAllocated = timeAllocated
                Me.TimeRemaining = timeAllocated
                _isPaused = False

                ' Number of steps between Ticks, so that roughly progressBarMaxValue Ticks span
                ' the countdown. 300 over 100 gives 3. 250 over 100 gives 2.5, which Math.Round's
                ' default round-to-even turns into 2. 40 over 100 rounds to 0 and is raised to 1
                ' so the counter can match. A zero progressBarMaxValue gives a non-finite quotient
                ' whose conversion to Integer throws, and that surfaces as Init_Error.
                _tickValue = System.Math.Round(_timeAllocated / _progressBarMaxValue)
                If _tickValue = 0 Then
                    _tickValue = 1
                End If

                ' Closing the previous handle lets Init be called again to reset the timer.
                If _threadARE IsNot Nothing Then
                    _threadARE.Close()
                End If
                _threadARE = New System.Threading.AutoResetEvent(False)

                ' The thread is only created here and Start launches it. A thread whose run has
                ' ended cannot be started again, so Init must be repeated before restarting a
                ' finished countdown; otherwise Start reports Start_Error.
                _workerThread = New Threading.Thread(AddressOf ThreadStart)

            Catch ex As Exception
                Dim winEx = New WindowsApplicationException("Une erreur est survenue durant l'initialisation du timer", ex)
                winEx.Data.Add("timeAllocated", timeAllocated)

                winEx.ErrorNumber = enuExceptionNumber.Init_Error

                Trace.TraceError("Error : " & winEx.ToString)

                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.ToString))

                Throw winEx
            End Try

            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.ToString))
        End Sub

        Public Sub Start()
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.ToString))
            Trace.Indent()

            ' Without a prior Init, or after _Stop has cleared the thread, Start only logs and
            ' returns.
            If _workerThread Is Nothing Then
                Trace.TraceInformation("Timer non actif")

                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.ToString))

                Return
            End If

            Try
                ' Cleared before signalling, so the woken worker does not go straight back to
                ' waiting.
                _isPaused = False

                ' A thread that is not alive is treated as not yet started. One that is alive is
                ' either counting or blocked in WaitOne, and Set wakes it if it is blocked.
                If Not _workerThread.IsAlive Then
                    With _workerThread
                        .IsBackground = True
                        .Priority = Threading.ThreadPriority.Normal
                        .Name = "Timer worker thread"
                        .Start()
                    End With

                Else
                    _threadARE.Set()

                End If
            Catch ex As Exception
                Dim winEx = New WindowsApplicationException("Une erreur est survenue durant le (re)démarrage du timer", ex)
                winEx.ErrorNumber = enuExceptionNumber.Start_Error

                Trace.TraceError("Error : " & winEx.ToString)

                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.ToString))

                Throw winEx
            End Try

            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.ToString))

        End Sub

        Public Sub Pause()
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.ToString))
            Trace.Indent()

            ' Takes effect at the next step boundary: the worker finishes its current one-second
            ' sleep, then blocks before decrementing.
            _isPaused = True

            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.ToString))
        End Sub

        Public Sub _Stop()
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.ToString))
            Trace.Indent()

            Try
                ' Any exception is swallowed, including the NullReferenceException raised when
                ' _Stop is called before Init. Afterwards Start does nothing until Init runs
                ' again.
                _workerThread.Abort()
                _workerThread = Nothing
                _threadARE.Close()
                _threadARE = Nothing
            Catch ex As Exception
            End Try

            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, Reflection.MethodBase.GetCurrentMethod.ToString))
        End Sub

#Region " Worker thread "

        Private Sub ThreadStart()

            Dim counter As Integer

            ' The condition is read once per step, so if TimeRemaining is at or below zero when
            ' the thread starts, Finished is raised at once without any Tick.
            While Me.TimeRemaining > 0

                System.Threading.Thread.Sleep(_interval)

                ' Reset discards a Set left by a Start issued while not paused, so a later Pause
                ' really blocks instead of passing straight through.
                _threadARE.Reset()
                If Me.IsPaused Then
                    _threadARE.WaitOne()
                End If

                Me.TimeRemaining -= 1
                counter += 1

                ' With _tickValue 3 and 300 units allocated, Tick fires after steps 3, 6, 9 and so
                ' on, reporting 99, 98, 97.
                If counter = _tickValue Then
                    counter = 0
                    RaiseEvent Tick(Me.ProgressBarValue)
                End If
            End While

            ' Raised on the worker thread once the loop exits; the thread then ends.
            RaiseEvent Finished()
        End Sub

#End Region

#Region " Properties "

        Public Property TimeAllocated() As Integer
            Get
                Return _timeAllocated
            End Get
            Set(ByVal value As Integer)
                _timeAllocated = value
            End Set
        End Property

        Public Property TimeRemaining() As Integer
            Get
                Return _timeRemaining
            End Get
            Set(ByVal value As Integer)
                _timeRemaining = value
            End Set
        End Property

        Public ReadOnly Property ProgressBarValue() As Integer
            Get
                ' The / operator on Integer operands gives a Double, which is converted back on
                ' return: 45 left of 60 gives 0.75 * 100 = 75.
                Return (Me.TimeRemaining / Me.TimeAllocated) * 100
            End Get
        End Property

        Public ReadOnly Property IsPaused() As Boolean
            Get
                Return _isPaused
            End Get
        End Property

#End Region

#Region " IDisposable "

        ' Ce code est ajouté par Visual Basic afin de permettre l'implémentation correcte du modèle Dispose.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' Once the flag is set, repeated calls do nothing; the managed cleanup runs only when
            ' disposing is True.
            If Not Me.disposedValue Then
                If disposing Then
                    ' Libérer d'autres états (objets gérés).
                    If _workerThread IsNot Nothing AndAlso _workerThread.IsAlive Then
                        _workerThread.Abort()
                    End If

                    If _threadARE IsNot Nothing Then
                        _threadARE.Close()
                    End If
                End If

                ' Libérer vos propres états (objets non gérés).
                _workerThread = Nothing
                _threadARE = Nothing

            End If
            Me.disposedValue = True
        End Sub

        ' Ce code est ajouté par Visual Basic afin de permettre l'implémentation correcte du modèle Dispose.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Ne changez pas ce code. Mettez le code de nettoyage dans Dispose(ByVal disposing As Boolean).
            Dispose(True)
            ' Tells the runtime that no finalizer work remains for this instance.
            GC.SuppressFinalize(Me)
        End Sub

#End Region

    End Class

End Namespace
