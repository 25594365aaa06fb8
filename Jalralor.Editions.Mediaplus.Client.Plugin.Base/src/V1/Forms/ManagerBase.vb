' Defines the abstract contract a plugin form manager fulfils: showing and hiding the main form
' and HTML player, displaying answers, initializing a timer and exposing the timer and a message
' box manager. It also owns the public events and the Overridable click handlers a subclass wires
' to its form buttons; each handler just raises its matching event between traced BEGIN/END lines.
' The delegates declared here let subclasses pass their timer handlers to Invoke.
Namespace V1.Forms

	Public MustInherit Class ManagerBase
		Implements IDisposable

		''' <summary>
		''' TimerFinished and UpdateProgressBar match the signatures of the subclass timer handlers
		''' so those handlers can pass themselves to Control.Invoke.
		''' </summary>
		Public Delegate Sub TimerFinished()
		Public Delegate Sub UpdateProgressBar(ProgressValue As Integer)
		''' <summary>
		''' Named delegate type for OnHtmlPlayerQuit; the other events use the implicit
		''' parameterless form.
		''' </summary>
		Public Delegate Sub HtmlPlayerQuitEventHandler()

		''' <summary>
		''' Private, so a subclass that overrides Dispose(Boolean) keeps its own separate flag.
		''' </summary>
		Private disposedValue As Boolean

	  ' Available methods :

	   Public MustOverride Sub PreInitForms()
	   Public MustOverride Sub InitForms(args As Parameters.MainFormArgs, IsStartAgain As Boolean)
	   Public MustOverride Sub ShowAnswer(responseHtml As String, score As Integer)
	   Public MustOverride Sub ShowPlayer(path As String)
	   Public MustOverride Sub HidePlayer()
	   Public MustOverride Sub ShowMainForm()
	   Public MustOverride Sub HideMainForm()

	   ' Available properties :
	   Public MustOverride ReadOnly Property Timer As Timer
	   Public MustOverride ReadOnly Property MessageBox As MessageBoxManagerBase

	   Public MustOverride Sub InitTimer(timeAllocated As Integer)

		''' <summary>
		''' Subscribers get no sender or arguments; each event is raised by one handler below,
		''' except OnNext, which both the Next and Test handlers raise.
		''' </summary>
		Public Event OnHelp()
		Public Event OnQuit()
		Public Event OnNext()
		Public Event OnStartAgain()
		Public Event OnLessonVideo()
		Public Event OnHtmlPlayerQuit As HtmlPlayerQuitEventHandler
		Public Event OnSolutionVideo()
		Public Event OnTimerFinished()

	   ''' <summary>
	   ''' The assembly is accepted but not stored here; subclasses build their own managers and
	   ''' resources from it.
	   ''' </summary>
	   Public Sub New(resourceAssembly As Reflection.Assembly)
	   End Sub

		''' <summary>
		''' Handlers are Protected Overridable with the standard click signature so a subclass can
		''' attach them with AddHandler and change what they raise; RaiseEvent with no subscribers
		''' does nothing.
		''' </summary>
		Protected Overridable Sub piMainForm_cmdQuitOnClick(sender As Object, e As EventArgs)
				Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
				Trace.Indent()
				RaiseEvent OnQuit()
				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
		End Sub

	  Protected Overridable Sub piMainForm_cmdNextOnClick(sender As Object, e As EventArgs)
				Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
				Trace.Indent()
				RaiseEvent OnNext()
				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
		End Sub

	  ''' <summary>
	  ''' Raises OnNext, the same event as the Next button, so subscribers cannot tell the two
	  ''' buttons apart.
	  ''' </summary>
	  Protected Overridable Sub piMainForm_cmdTestOnClick(sender As Object, e As EventArgs)
				Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
				Trace.Indent()
				RaiseEvent OnNext()
				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
		End Sub

	   Protected Overridable Sub piMainForm_cmdStartAgainOnClick(sender As Object, e As EventArgs)
				Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
				Trace.Indent()
				RaiseEvent OnStartAgain()
				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
		End Sub

	 Protected Overridable Sub piMainForm_cmdLessonOnClick(sender As Object, e As EventArgs)
				Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
				Trace.Indent()
				RaiseEvent OnLessonVideo()
				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
		End Sub


	 Protected Overridable Sub piMainForm_cmdSolutionOnClick(sender As Object, e As EventArgs)
				Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
				Trace.Indent()
				RaiseEvent OnSolutionVideo()
				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
		End Sub

	  ''' <summary>
	  ''' Meant for the HTML player form's quit button, not the main form's, and raises its own
	  ''' event.
	  ''' </summary>
	  Protected Overridable Sub piHtmlPlayerForm_cmdQuitOnClick(sender As Object, e As EventArgs)
				Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
				Trace.Indent()
				RaiseEvent OnHtmlPlayerQuit()
				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
		End Sub

		Protected Overridable Sub piMainForm_cmdHelpOnClick(sender As Object, e As EventArgs)
				Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
				Trace.Indent()
				RaiseEvent OnHelp()
				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
		End Sub

	   ''' <summary>
	   ''' Called by the subclass after it updates its UI, so OnTimerFinished runs on whatever
	   ''' thread calls this; in Manager67 that is the main form's thread.
	   ''' </summary>
	   Protected Overridable Sub pioTimer_Finished()
			 RaiseEvent OnTimerFinished()
	   End Sub

		''' <summary>
		''' The base class owns nothing to release; it only records that disposal happened.
		''' </summary>
		Protected Overridable Sub Dispose(disposing As Boolean)
	   If Not (Me.disposedValue) Then
	   End If
	   Me.disposedValue = True
   End Sub

   ' Ce code a été ajouté par Visual Basic pour bien implémenter le modèle Disposable.
   Public Sub Dispose() Implements IDisposable.Dispose
	   ' Dispose(True) is dispatched virtually, so a subclass override runs in its place; no
	   ' finalizer is declared in this class.
	   Dispose(True)
	   System.GC.SuppressFinalize(Me)
   End Sub


	End Class

End Namespace
