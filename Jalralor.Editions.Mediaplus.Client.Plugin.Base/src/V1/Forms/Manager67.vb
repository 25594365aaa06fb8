' Coordinates three form managers (main form, HTML player, message box) and a Timer behind the
' ManagerBase contract, turning their button clicks and timer events into the base class events.
' The constructor builds the managers, sizes the timer from the main form's time bar and wires ten
' handlers; Dispose(True) unhooks the same ten and tears everything down. PreInitForms loads the
' per-user configuration from an XML file in the user's application data folder and pushes it to
' the main form, and disposal writes the main form's current configuration back to the same path.
' Timer callbacks check InvokeRequired and, when needed, re-run themselves on the main form's
' thread before touching the time bar.
Imports System.Reflection
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.Parameters
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

Namespace V1.Forms

	Public Class Manager67
		Inherits ManagerBase
		Implements IDisposable

		  ''' <summary>
		  ''' Its Form supplies the buttons, the time bar and the control whose thread the timer
		  ''' handlers marshal onto; disposal reads its configuration before closing it.
		  ''' </summary>
		  Private pioMainFormManager As MainFormManager67
		  Private pioHtmlPlayerManager As HtmlPlayerManager67
		  Private pioMessageBoxManager As MessageBoxManager67
		  Private pioResources As Resources.ResourceManager
		  ''' <summary>
		  ''' Its Tick and Finished events are handled by pioTimer_Tick and pioTimer_Finished, which
		  ''' drive the main form's time bar.
		  ''' </summary>
		  Private pioTimer As Timer
		  ''' <summary>
		  ''' Stays Nothing until PreInitForms runs, then holds either a default instance or the one
		  ''' read from the user's file.
		  ''' </summary>
		  Private pioUserConfiguration As Configuration.UserConfiguration
		  ' IDisposable
		  Private disposedValue As Boolean = False ' Pour détecter les appels redondants

		  ' Available methods:

		  Public Sub New(ByVal resourceAssembly As Assembly)
				MyBase.New(resourceAssembly)
				Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
				Trace.Indent()
				Trace.TraceInformation(String.Format("Parameter {0} : {1}", "resourceAssembly.FullName", resourceAssembly.FullName))

				   ' The managers are created before the timer because the timer is built from the
				   ' main form's time bar, which must already exist.
				   pioHtmlPlayerManager = New HtmlPlayerManager67(resourceAssembly)
					 pioMainFormManager = New MainFormManager67(resourceAssembly)
					 pioMessageBoxManager = New MessageBoxManager67(resourceAssembly)

	  '  Création du timer avec déjà la bonne valeur
				pioTimer = New Timer(pioMainFormManager.Form.usrTimeBar.TickCount)
				' The bar is reset only once the timer exists, so both start together.
				pioMainFormManager.Form.usrTimeBar.Reset()

				   ' Each of these ten subscriptions is removed one for one in Dispose(True); a
				   ' handler added here without its RemoveHandler there leaves the form's control
				   ' holding a reference to this manager.
				   AddHandler pioMainFormManager.Form.cmdQuit.Click, AddressOf piMainForm_cmdQuitOnClick
					 AddHandler pioMainFormManager.Form.cmdNext.Click, AddressOf piMainForm_cmdNextOnClick
					 AddHandler pioMainFormManager.Form.cmdTest.Click, AddressOf piMainForm_cmdTestOnClick
					 AddHandler pioMainFormManager.Form.cmdStartAgain.Click, AddressOf piMainForm_cmdStartAgainOnClick
					 AddHandler pioMainFormManager.Form.cmdLesson.Click, AddressOf piMainForm_cmdLessonOnClick
					 AddHandler pioMainFormManager.Form.cmdSolution.Click, AddressOf piMainForm_cmdSolutionOnClick
					 AddHandler pioMainFormManager.Form.cmdHelp.Click, AddressOf piMainForm_cmdHelpOnClick
					 AddHandler pioHtmlPlayerManager.Form.cmdQuit.Click, AddressOf piHtmlPlayerForm_cmdQuitOnClick
					 AddHandler pioTimer.Finished, AddressOf pioTimer_Finished
					 AddHandler pioTimer.Tick, AddressOf pioTimer_Tick
				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
		  End Sub

		  Public Overrides Sub PreInitForms()
				Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
				Trace.Indent()


		  ' Récupération de la configuration de l'utilisateur
			Dim lioFullUserConfigurationFileName As String = System.IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData, My.Resources.V1.UserConfigurationFileName)

		  ' Création d'une instance avec des valeurs par défaut
				pioUserConfiguration = New Configuration.UserConfiguration()

	  ' Any exception in this block, whether from reading a corrupt file or from SetConfiguration,
	  ' lands in the Catch, which deletes the file so the next start begins from defaults.
	  Try
				If (System.IO.File.Exists(lioFullUserConfigurationFileName)) Then
								  ' If deserialization throws, this assignment never happens, so
								  ' pioUserConfiguration keeps the defaults created just above.
								  pioUserConfiguration = Jalralor.Editions.Common.Runtime.Serialization.XmlFormatter.Deserialize(Of Configuration.UserConfiguration)(lioFullUserConfigurationFileName)
				End If

				   pioMainFormManager.SetConfiguration(pioUserConfiguration.MainForm)

			Catch ex As Exception

				   ' Si le fichier est corrompu => On le supprime
			      If (System.IO.File.Exists(lioFullUserConfigurationFileName)) Then
					 Try
									  ' Only an IOException from the delete is logged and
									  ' swallowed; any other exception from Delete leaves this
									  ' method.
									  System.IO.File.Delete(lioFullUserConfigurationFileName)
				 Catch ioex As IO.IOException
									     Trace.TraceInformation("Impossible de supprimer le fichier UserConfiguration.xml corrompu. Chemin : " & lioFullUserConfigurationFileName)
				 End Try
		      End If

				   ' Applies whatever pioUserConfiguration holds now: the defaults if the file
				   ' failed to load, or the loaded values if it was SetConfiguration that threw.
				   pioMainFormManager.SetConfiguration(pioUserConfiguration.MainForm)
		  End Try

				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
		  End Sub

		  Public Overrides Sub InitForms(args As MainFormArgs, IsStartAgain As Boolean)
				Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
				Trace.Indent()
				' Control states are set from args before the values are filled in.
				pioMainFormManager.SetControlsState(args)
				pioMainFormManager.SetControlsValues()

				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
		  End Sub

		  Public Overrides Sub ShowAnswer(responseHtml As String, score As Integer)
				Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
				Trace.Indent()
				Trace.TraceInformation(String.Format("Parameter {0} : {1}", "responseHtml", responseHtml))
				pioMainFormManager.ShowAnswer(responseHtml)

				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
		  End Sub

		  ''' <summary>
		  ''' ShowPlayer, HidePlayer, ShowMainForm and HideMainForm are pass-throughs to the
		  ''' matching form manager, each bracketed by indented BEGIN/END trace lines.
		  ''' </summary>
		  Public Overrides Sub ShowPlayer(path As String)
				Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
				Trace.Indent()
				Trace.TraceInformation(String.Format("Parameter {0} : {1}", "path", path))
				pioHtmlPlayerManager.Show(path)
				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
		  End Sub

		  Public Overrides Sub HidePlayer()
				Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
				Trace.Indent()
				pioHtmlPlayerManager.Hide()
				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
		  End Sub


		  Public Overrides Sub ShowMainForm()
				Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
				Trace.Indent()
				pioMainFormManager.ShowForm()
				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
		  End Sub

		  Public Overrides Sub HideMainForm()
				Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
				Trace.Indent()
				pioMainFormManager.Hide()
				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
		  End Sub

		  ' Available properties:

		  Public Sub SetResource(resourceAssembly As Assembly)
				' The resource set is named after the runtime type, so a subclass would look up
				' resources under its own type name rather than Manager67.
				pioResources = New Resources.ResourceManager(Me.GetType().Name, resourceAssembly)
		  End Sub


		  ''' <summary>
		  ''' Returns the instance built in the constructor, typed as the base
		  ''' MessageBoxManagerBase.
		  ''' </summary>
		  Public Overrides ReadOnly Property MessageBox As MessageBoxManagerBase
				Get
					 Return pioMessageBoxManager
				End Get
		  End Property

		  Public Overrides ReadOnly Property Timer As Timer
				Get
					 Return pioTimer
				End Get
		  End Property


		  ''' <summary>
		  ''' Re-initializes the existing timer instead of creating one, so the handlers wired in
		  ''' the constructor stay attached; the bar is then reset to match.
		  ''' </summary>
		  Public Overrides Sub InitTimer(timeAllocated As Integer)
				Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
				Trace.Indent()
		 		Trace.TraceInformation(String.Format("Parameter {0} : {1}", "timeAllocated", timeAllocated))

				pioTimer.Init(timeAllocated)
				pioMainFormManager.Form.usrTimeBar.Reset()
				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
		  End Sub


		  ''' <summary>
		  ''' Copies the main form's current settings into pioUserConfiguration, then serializes the
		  ''' whole object to the same path PreInitForms reads; it is called from Dispose(True)
		  ''' before the form managers are closed.
		  ''' </summary>
		  Private Sub SaveUserConfiguration()
				Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
				Trace.Indent()


		  Dim lioFullUserConfigurationFileName As String = System.IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData, My.Resources.V1.UserConfigurationFileName)

				Try
					 ' If PreInitForms never ran, pioUserConfiguration is Nothing; the resulting
					 ' exception is caught below and nothing is written.
					 pioUserConfiguration.MainForm = pioMainFormManager.GetConfiguration()
					 Jalralor.Editions.Common.Runtime.Serialization.XmlFormatter.Serialize(Of Configuration.UserConfiguration)(pioUserConfiguration, lioFullUserConfigurationFileName)

				Catch ex As Exception
		      ' L'erreur n'empêche pas de quitter.
		  End Try

				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
		  End Sub

		  ''' <summary>
		  ''' Off the UI thread the method re-enters itself on the main form's thread through a
		  ''' synchronous Invoke, so its BEGIN/END traces appear twice; only the UI-thread pass
		  ''' fills the bar and calls the base method, so OnTimerFinished subscribers run on the
		  ''' form's thread.
		  ''' </summary>
		  Protected Overrides Sub pioTimer_Finished()
				Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
				Trace.Indent()

		  If (pioMainFormManager.Form.InvokeRequired) Then

				Dim lioDeleg As New Manager67.TimerFinished(AddressOf pioTimer_Finished)
				pioMainFormManager.Form.Invoke(lioDeleg)
		  Else
				  pioMainFormManager.Form.usrTimeBar.SetFullProgress()
				  MyBase.pioTimer_Finished()
		  End If


				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType().ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))
		  End Sub

		  ''' <summary>
		  ''' Same marshalling as pioTimer_Finished; ProgressValue is carried through Invoke to fit
		  ''' the UpdateProgressBar delegate, while the bar advances through its own UpdateProgress.
		  ''' </summary>
		  Private Sub pioTimer_Tick(ProgressValue As Integer)

				If (pioMainFormManager.Form.InvokeRequired) Then
					 Dim lioDeleg As New Manager67.UpdateProgressBar(AddressOf pioTimer_Tick)
					 pioMainFormManager.Form.Invoke(lioDeleg, ProgressValue)
		  Else
					 pioMainFormManager.Form.usrTimeBar.UpdateProgress()
				End If
		  End Sub

		  ' IDisposable
		  Protected Overrides Sub Dispose(disposing As Boolean)
				' The flag turns repeated Dispose calls into no-ops; it is set whether or not
				' disposing is True.
				If Not (Me.disposedValue) Then
					 If (disposing) Then

						  ' Saved first, because saving reads the configuration from the main form
						  ' manager that is closed below.
						  SaveUserConfiguration()

						  RemoveHandler pioMainFormManager.Form.cmdQuit.Click, AddressOf piMainForm_cmdQuitOnClick
						  RemoveHandler pioMainFormManager.Form.cmdNext.Click, AddressOf piMainForm_cmdNextOnClick
						  RemoveHandler pioMainFormManager.Form.cmdTest.Click, AddressOf piMainForm_cmdTestOnClick
						  RemoveHandler pioMainFormManager.Form.cmdStartAgain.Click, AddressOf piMainForm_cmdStartAgainOnClick
						  RemoveHandler pioMainFormManager.Form.cmdLesson.Click, AddressOf piMainForm_cmdLessonOnClick
						  RemoveHandler pioMainFormManager.Form.cmdSolution.Click, AddressOf piMainForm_cmdSolutionOnClick
						  RemoveHandler pioMainFormManager.Form.cmdHelp.Click, AddressOf piMainForm_cmdHelpOnClick
						  RemoveHandler pioHtmlPlayerManager.Form.cmdQuit.Click, AddressOf piHtmlPlayerForm_cmdQuitOnClick
						  RemoveHandler pioTimer.Finished, AddressOf pioTimer_Finished
						  RemoveHandler pioTimer.Tick, AddressOf pioTimer_Tick
						  ' The timer is disposed after its handlers are gone so no late Tick or
						  ' Finished reaches a closing form; each manager is closed before it is
						  ' disposed.
						  pioTimer.Dispose()
						  pioHtmlPlayerManager.Close()
						  pioMainFormManager.Close()
						  pioHtmlPlayerManager.Dispose()
						  pioMainFormManager.Dispose()

				End If

					 ' These references are cleared for both values of disposing.
					 pioHtmlPlayerManager = Nothing
					 pioMainFormManager = Nothing
					 pioUserConfiguration = Nothing
					 pioTimer = Nothing
			End If
				 Me.disposedValue = True
		  End Sub

		  ' Ce code a été ajouté par Visual Basic pour bien implémenter le modèle Disposable.
		  Public Overloads Sub Dispose() Implements IDisposable.Dispose
				' Overloads hides the base Dispose(); both routes end in this class's
				' Dispose(True).
				Dispose(True)
				System.GC.SuppressFinalize(Me)
		  End Sub

	End Class
End Namespace
