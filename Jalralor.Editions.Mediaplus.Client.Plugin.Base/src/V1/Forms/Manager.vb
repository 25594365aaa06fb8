Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Configuration
Imports Jalralor.Editions.Common.Runtime.Serialization

Namespace V1.Forms
	''' <summary>
	''' Classe de création et de gestion de formulaires
	''' </summary>
	''' <remarks></remarks>
	Public Class Manager
		Inherits ManagerBase
		Implements IDisposable

#Region " Private Attributes "
		Private disposedValue As Boolean = False        ' Pour détecter les appels redondants

		' Gestionnaire(s) de formulaire(s)
		Private pioMainFormManager As MainFormManager
		Private pioHtmlPlayerManager As HtmlPlayerManager67
		Private pioMessageBoxManager As MessageBoxManager
		Private pioResources As ResourceManager
		Private pioTimer As Timer
		Private pioUserConfiguration As UserConfiguration
#End Region

		''' <summary>
		''' Constructeur
		''' </summary>
		''' <param name="resourceAssembly">Assembly contenant les ressources</param>
		''' <remarks></remarks>
		Public Sub New(ByVal resourceAssembly As System.Reflection.Assembly)
			MyBase.new(resourceAssembly)
			' Each BEGIN and Indent pairs with an Unindent and END at the bottom. An exception in
			' between leaves the trace indentation one level deeper.
			Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString))
			Trace.Indent()
			Trace.TraceInformation(String.Format("Parameter {0} : {1}", "resourceAssembly.FullName", resourceAssembly.FullName))

			' Instantiate managers
			pioHtmlPlayerManager = New HtmlPlayerManager67(resourceAssembly)
			' The managers must exist before the AddHandler calls below, which attach to their
			' forms' buttons.
			pioMainFormManager = New MainFormManager(resourceAssembly)
			pioMessageBoxManager = New MessageBoxManager(resourceAssembly)
			pioTimer = New Timer(100)

			' Add event handling
			pioMainFormManager.Form.ResetProgress()
			AddHandler pioMainFormManager.Form.BtnQuitter.Click, AddressOf piMainForm_cmdQuitOnClick
			AddHandler pioMainFormManager.Form.btnSuivant.Click, AddressOf piMainForm_cmdNextOnClick
			AddHandler pioMainFormManager.Form.btnValidate.Click, AddressOf piMainForm_cmdTestOnClick
			AddHandler pioMainFormManager.Form.btnRestart.Click, AddressOf piMainForm_cmdStartAgainOnClick
			AddHandler pioMainFormManager.Form.btnRestartResponse.Click, AddressOf piMainForm_cmdStartAgainOnClick
			AddHandler pioMainFormManager.Form.btnLecon.Click, AddressOf piMainForm_cmdLessonOnClick
			AddHandler pioMainFormManager.Form.btnSolution.Click, AddressOf piMainForm_cmdSolutionOnClick
			AddHandler pioHtmlPlayerManager.Form.cmdQuit.Click, AddressOf piHtmlPlayerForm_cmdQuitOnClick
			AddHandler pioTimer.Finished, AddressOf pioTimer_Finished
			AddHandler pioTimer.Tick, AddressOf pioTimer_Tick

			Trace.Unindent()
			Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString))
		End Sub

		''' <summary>
		''' Verrouille tous les contrôles contenant un click event handler
		''' </summary>
		''' <remarks></remarks>
		Private Sub LockAllButtons()
			' Removing the handlers, rather than disabling the controls, makes clicks that arrive
			' while a handler is still running do nothing. Every RemoveHandler here must mirror an
			' AddHandler in UnlockAllButtons.
			RemoveHandler pioMainFormManager.Form.btnSuivant.Click, AddressOf piMainForm_cmdNextOnClick
			RemoveHandler pioMainFormManager.Form.btnValidate.Click, AddressOf piMainForm_cmdTestOnClick
			RemoveHandler pioMainFormManager.Form.BtnQuitter.Click, AddressOf piMainForm_cmdQuitOnClick
			RemoveHandler pioMainFormManager.Form.btnRestart.Click, AddressOf piMainForm_cmdStartAgainOnClick
			RemoveHandler pioMainFormManager.Form.btnRestartResponse.Click, AddressOf piMainForm_cmdStartAgainOnClick
			RemoveHandler pioMainFormManager.Form.btnSolution.Click, AddressOf piMainForm_cmdSolutionOnClick
			RemoveHandler pioMainFormManager.Form.btnLecon.Click, AddressOf piMainForm_cmdLessonOnClick
		End Sub

		''' <summary>
		''' Déverrouille tous les contrôles contenant un click event handler
		''' </summary>
		''' <remarks></remarks>
		Private Sub UnlockAllButtons()
			' AddHandler does not check for duplicates. Calling this without a preceding
			' LockAllButtons would make each click run its handler twice. btnRestart and
			' btnRestartResponse share one handler, but each button holds its own registration.
			AddHandler pioMainFormManager.Form.btnSuivant.Click, AddressOf piMainForm_cmdNextOnClick
			AddHandler pioMainFormManager.Form.btnValidate.Click, AddressOf piMainForm_cmdTestOnClick
			AddHandler pioMainFormManager.Form.BtnQuitter.Click, AddressOf piMainForm_cmdQuitOnClick
			AddHandler pioMainFormManager.Form.btnRestart.Click, AddressOf piMainForm_cmdStartAgainOnClick
			AddHandler pioMainFormManager.Form.btnRestartResponse.Click, AddressOf piMainForm_cmdStartAgainOnClick
			AddHandler pioMainFormManager.Form.btnSolution.Click, AddressOf piMainForm_cmdSolutionOnClick
			AddHandler pioMainFormManager.Form.btnLecon.Click, AddressOf piMainForm_cmdLessonOnClick
		End Sub

		''' <summary>
		''' Gère l'événement Click du bouton btnSuivant du MainForm
		''' </summary>
		''' <param name="sender"></param>
		''' <param name="e"></param>
		''' <remarks></remarks>
		Protected Overrides Sub piMainForm_cmdNextOnClick(ByVal sender As Object, ByVal e As EventArgs)
			LockAllButtons()
			MyBase.piMainForm_cmdNextOnClick(sender, e)
			' If Dispose ran during the base handler, this field is Nothing. Returning here keeps
			' UnlockAllButtons from reaching released forms, and the buttons stay detached.
			If pioMainFormManager Is Nothing Then
				Return
			End If
			UnlockAllButtons()
		End Sub

		''' <summary>
		''' Gère l'événement Click du bouton btnValidate du MainForm
		''' </summary>
		''' <param name="sender"></param>
		''' <param name="e"></param>
		''' <remarks></remarks>
		Protected Overrides Sub piMainForm_cmdTestOnClick(ByVal sender As Object, ByVal e As EventArgs)
			LockAllButtons()
			MyBase.piMainForm_cmdTestOnClick(sender, e)
			If pioMainFormManager Is Nothing Then
				Return
			End If
			UnlockAllButtons()
		End Sub

		''' <summary>
		''' Gère l'événement Click du bouton BtnQuitter du MainForm
		''' </summary>
		''' <param name="sender"></param>
		''' <param name="e"></param>
		''' <remarks></remarks>
		Protected Overrides Sub piMainForm_cmdQuitOnClick(ByVal sender As Object, ByVal e As EventArgs)
			LockAllButtons()
			MyBase.piMainForm_cmdQuitOnClick(sender, e)
			If pioMainFormManager Is Nothing Then
				Return
			End If
			UnlockAllButtons()
		End Sub

		''' <summary>
		''' Gère l'événement Click du bouton btnRestart du MainForm
		''' </summary>
		''' <param name="sender"></param>
		''' <param name="e"></param>
		''' <remarks></remarks>
		Protected Overrides Sub piMainForm_cmdStartAgainOnClick(ByVal sender As Object, ByVal e As EventArgs)
			LockAllButtons()
			MyBase.piMainForm_cmdStartAgainOnClick(sender, e)
			If pioMainFormManager Is Nothing Then
				Return
			End If
			UnlockAllButtons()
		End Sub

		''' <summary>
		''' Gère l'événement Click du bouton btnSolution du MainFrom
		''' </summary>
		''' <param name="sender"></param>
		''' <param name="e"></param>
		''' <remarks></remarks>
		Protected Overrides Sub piMainForm_cmdSolutionOnClick(ByVal sender As Object, ByVal e As EventArgs)
			LockAllButtons()
			MyBase.piMainForm_cmdSolutionOnClick(sender, e)
			If pioMainFormManager Is Nothing Then
				Return
			End If
			UnlockAllButtons()
		End Sub

		''' <summary>
		''' Gère l'événement Click du bouton btnLecon du MainFrom
		''' </summary>
		''' <param name="sender"></param>
		''' <param name="e"></param>
		''' <remarks></remarks>
		Protected Overrides Sub piMainForm_cmdLessonOnClick(ByVal sender As Object, ByVal e As EventArgs)
			LockAllButtons()
			MyBase.piMainForm_cmdLessonOnClick(sender, e)
			If pioMainFormManager Is Nothing Then
				Return
			End If
			UnlockAllButtons()
		End Sub

		''' <summary>
		''' Initialise un ensemble de contrôles qui doivent l'être avant le chargement en mémoire des formulaires
		''' </summary>
		''' <remarks></remarks>
		Public Overrides Sub PreInitForms()
			Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString))
			Trace.Indent()

			' Charger le fichier de configuration utilisateur
			Dim piSavePath As String

			piSavePath = System.IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData, My.Resources.V1.UserConfigurationFileName)
			pioUserConfiguration = New UserConfiguration()
			' The default instance is created before the Try. If deserialization fails, the Catch
			' still hands default settings to the main form.
			Try
				If System.IO.File.Exists(piSavePath) = True Then
					pioUserConfiguration = XmlFormatter.Deserialize(Of UserConfiguration)(piSavePath)
				End If

				' Indiquer à chaque formulaire comment ils doivent restaurer leur état
				pioMainFormManager.SetConfiguration(pioUserConfiguration.MainForm)
			Catch ex As Exception
				' Si une erreur se produit, supprimer le fichier
				If System.IO.File.Exists(piSavePath) = True Then
					Try
						' Deleting the unreadable file keeps it from being read again on the next
						' start. Only an IOException is logged and ignored; any other exception
						' from the delete propagates out of PreInitForms.
						System.IO.File.Delete(piSavePath)
					Catch ioe As IO.IOException
						Trace.TraceInformation("Impossible de supprimer le fichier UserConfiguration.xml corrompu. Chemin : " & piSavePath)
					End Try
				End If

				' Passer la configuration aux forms afin qu'ils restaurent un état par défaut
				pioMainFormManager.SetConfiguration(pioUserConfiguration.MainForm)
			End Try

			Trace.Unindent()
			Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString))
		End Sub

		''' <summary>
		''' Initialise les formulaires.
		''' FICHIER D'ASSEMBLY EXTERNE
		''' </summary>
		''' <param name="args">valeurs à initialiser dans les formulaires</param>
		''' <remarks></remarks>
		Public Overrides Sub InitForms(ByVal args As Parameters.MainFormArgs, ByVal IsStartAgain As Boolean)
			Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString))
			Trace.Indent()

			' Configurer le comportement des contrôles en fonction du stade de la question
			pioMainFormManager.SetControlsState(args)
			pioMainFormManager.SetControlsValues()

			If IsStartAgain = True Then
				' Only a restart forces the display back to the exercise step.
				pioMainFormManager.Form.InitDisplay(MainForm.enumDisplayStep.ShowExercice)
			End If

			Trace.Unindent()
			Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString))
		End Sub

		''' <summary>
		''' Affiche le résultat fourni dans le formulaire principal.
		''' FICHIER D'ASSEMBLY EXTERNE
		''' </summary>
		''' <param name="responseHtml"></param>
		''' <remarks></remarks>
		Public Overrides Sub ShowAnswer(ByVal responseHtml As String, ByVal score As Integer)
			Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString))
			Trace.Indent()
			Trace.TraceInformation(String.Format("Parameter {0} : {1}", "responseHtml", responseHtml))

			pioMainFormManager.ShowAnswer(responseHtml, score)

			Trace.Unindent()
			Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString))
		End Sub

		''' <summary>
		''' Instancie et exécute le lecteur HTML avec les paramètres nécessaire à son bon fonctionnement
		''' FICHIER D'ASSEMBLY EXTERNE
		''' </summary>
		''' <param name="path">Chemin de la page à charger dans le lecteur</param>
		''' <remarks></remarks>
		Public Overrides Sub ShowPlayer(ByVal path As String)
			Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString))
			Trace.Indent()
			Trace.TraceInformation(String.Format("Parameter {0} : {1}", "path", path))

			pioHtmlPlayerManager.Show(path)

			Trace.Unindent()
			Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString))
		End Sub

		''' <summary>
		''' Cache le lecteur
		''' FICHIER D'ASSEMBLY EXTERNE
		''' </summary>
		''' <remarks></remarks>
		Public Overrides Sub HidePlayer()
			Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString))
			Trace.Indent()

			pioHtmlPlayerManager.Hide()

			Trace.Unindent()
			Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString))
		End Sub

		''' <summary>
		''' Affiche le formulaire principal
		''' FICHIER D'ASSEMBLY EXTERNE
		''' </summary>
		''' <remarks></remarks>
		Public Overrides Sub ShowMainForm()
			Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString))
			Trace.Indent()

			pioMainFormManager.ShowForm()

			Trace.Unindent()
			Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString))
		End Sub

		''' <summary>
		''' Cache le formulaire principal
		''' FICHIER D'ASSEMBLY EXTERNE
		''' </summary>
		''' <remarks></remarks>
		Public Overrides Sub HideMainForm()
			Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString))
			Trace.Indent()

			pioMainFormManager.Hide()

			Trace.Unindent()
			Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString))
		End Sub

		''' <summary>
		''' Set l'assembly le path des ressources (. après le nom d'assembly)
		''' </summary>
		''' <param name="resourceAssembly"></param>
		''' <remarks></remarks>
		Public Sub SetResource(ByVal resourceAssembly As System.Reflection.Assembly)
			' The base name is the bare runtime type name with no namespace, for example "Manager"
			' for this class. A derived class therefore looks up resources under its own name.
			pioResources = New ResourceManager(Me.GetType.Name, resourceAssembly)
		End Sub

		''' <summary>
		''' Retourne le gestionnaire de MessageBox.
		''' FICHIER D'ASSEMBLY EXTERNE
		''' </summary>
		''' <value></value>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Overrides ReadOnly Property MessageBox() As MessageBoxManagerBase
			Get
				Return pioMessageBoxManager
			End Get
		End Property

		''' <summary>
		''' Retourne le gestionaire de timer
		''' </summary>
		''' <value></value>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Overrides ReadOnly Property Timer() As Timer
			Get
				Return pioTimer
			End Get
		End Property

		''' <summary>
		''' Initialise le timer avec le temps, et configure la progress bar
		''' </summary>
		''' <param name="timeAllocated"></param>
		''' <remarks></remarks>
		Public Overrides Sub InitTimer(ByVal timeAllocated As Integer)
			Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString))
			Trace.Indent()
			Trace.TraceInformation(String.Format("Parameter {0} : {1}", "timeAllocated", timeAllocated))

			pioTimer.Init(timeAllocated)
			' The bar is reset after Init so every new allotment starts from an empty bar.
			pioMainFormManager.Form.ResetProgress()

			Trace.Unindent()
			Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString))
		End Sub

		''' <summary>
		''' Sauvegarde la configuration de l'utilisateur
		''' </summary>
		''' <remarks></remarks>
		Private Sub SaveUserConfiguration()
			Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString))
			Trace.Indent()

			Dim piSavePath As String

			' This path must match the one built in PreInitForms, or saved settings would never be
			' read back.
			piSavePath = System.IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData, My.Resources.V1.UserConfigurationFileName)
			' Any failure is ignored, including pioUserConfiguration still being Nothing when
			' PreInitForms never ran. The window settings are then simply not saved.
			Try
				pioUserConfiguration.MainForm = pioMainFormManager.GetConfiguration()
				XmlFormatter.Serialize(pioUserConfiguration, piSavePath)
			Catch ex As Exception
				' Si le fichier ne peut pas être écrit, passer
			End Try

			Trace.Unindent()
			Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString))
		End Sub

		''' <summary>
		''' Gère l'événement Click du bouton cmdQuit du HtmlPlayerForm
		''' </summary>
		''' <param name="sender"></param>
		''' <param name="e"></param>
		''' <remarks></remarks>
		Protected Overrides Sub piHtmlPlayerForm_cmdQuitOnClick(ByVal sender As Object, ByVal e As System.EventArgs)
			MyBase.piHtmlPlayerForm_cmdQuitOnClick(sender, e)

			' cmdQuit is not part of LockAllButtons, so this handler is never blocked.
			' DisplayAfterPlayer runs only after the base handler returns.
			pioMainFormManager.DisplayAfterPlayer()
		End Sub

		''' <summary>
		''' Traite la fin du temps alloué dans un Thread dans le Thread principal
		''' </summary>
		''' <remarks></remarks>
		Protected Overrides Sub pioTimer_Finished()
			Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString))
			Trace.Indent()

			' S'il faut exécuter une action dans un Thread, passer par un thread
			If pioMainFormManager.Form.InvokeRequired Then
				' Créer un TimerFinished dont l'action est le contenu de cette méthode
				Dim pioDelegate As New TimerFinished(AddressOf pioTimer_Finished)
				' Appeler le delegué sur le Thread du formulaire
				pioMainFormManager.Form.Invoke(pioDelegate)
			Else
				' When the timer raises Finished on another thread, the branch above calls this
				' same method on the form's thread and waits for it. This branch then does the
				' work, so BEGIN and END are traced twice for one event.
				pioMainFormManager.Form.SetFullProgress()
				MyBase.pioTimer_Finished()
			End If

			Trace.Unindent()
			Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString))
		End Sub

		''' <summary>
		''' Traite une progression du timer dans un Thread dans le Thread du formulaire
		''' </summary>
		''' <param name="ProgressValue">Valeur de progression</param>
		''' <remarks></remarks>
		Private Sub pioTimer_Tick(ByVal ProgressValue As Integer)
			' S'il faut exécuter une action dans un Thread, passer par un thread
			If pioMainFormManager.Form.InvokeRequired Then
				' Invoke is synchronous, so the timer thread waits until the progress bar is
				' updated. The value travels boxed in the argument array and must match the single
				' Integer parameter of UpdateProgressBar.
				Dim pioDelegate As New UpdateProgressBar(AddressOf pioTimer_Tick)
				pioMainFormManager.Form.Invoke(pioDelegate, New Object() {ProgressValue})
			Else
				pioMainFormManager.Form.UpdateProgress(ProgressValue)
			End If
		End Sub

#Region " IDisposable Support "
		' Cette fonction est déclarée ainsi par Visual Basic pour permettre une implémentation propre du modèle Dispose.
		Protected Overrides Sub Dispose(ByVal disposing As Boolean)
			If Not Me.disposedValue Then
				' The configuration is saved first because GetConfiguration reads the live main
				' form, which is closed and disposed further down.
				If disposing Then
					' Libérer les autres états (objets managés).

					' Sauvegarder la config de l'utilisateur
					SaveUserConfiguration()

					' Retirer les eventHandlers
					RemoveHandler pioMainFormManager.Form.BtnQuitter.Click, AddressOf piMainForm_cmdQuitOnClick
					RemoveHandler pioMainFormManager.Form.btnSuivant.Click, AddressOf piMainForm_cmdNextOnClick
					' RemoveHandler on a handler that is not attached does nothing. This is
					' harmless when Dispose runs from inside a click handler while the buttons are
					' locked.
					RemoveHandler pioMainFormManager.Form.btnValidate.Click, AddressOf piMainForm_cmdTestOnClick
					RemoveHandler pioMainFormManager.Form.btnRestart.Click, AddressOf piMainForm_cmdStartAgainOnClick
					RemoveHandler pioMainFormManager.Form.btnRestartResponse.Click, AddressOf piMainForm_cmdStartAgainOnClick
					RemoveHandler pioMainFormManager.Form.btnLecon.Click, AddressOf piMainForm_cmdLessonOnClick
					RemoveHandler pioMainFormManager.Form.btnSolution.Click, AddressOf piMainForm_cmdSolutionOnClick
					RemoveHandler pioHtmlPlayerManager.Form.cmdQuit.Click, AddressOf piHtmlPlayerForm_cmdQuitOnClick
					RemoveHandler pioTimer.Finished, AddressOf pioTimer_Finished
					RemoveHandler pioTimer.Tick, AddressOf pioTimer_Tick
					' The timer events are detached and the timer disposed before the forms close,
					' so a late Tick or Finished cannot call Invoke on a closed form.
					pioTimer.Dispose()

					' Fermer les formulaires
					pioHtmlPlayerManager.Close()
					' Each form is closed before its manager is disposed.
					pioMainFormManager.Close()

					' Dispose des forms
					pioHtmlPlayerManager.Dispose()
					pioMainFormManager.Dispose()

				End If

				' Libérer les ressources propres (objets non managés).
				pioHtmlPlayerManager = Nothing
				' These fields are cleared even when disposing is False. The Nothing checks in the
				' click handlers rely on pioMainFormManager becoming Nothing here.
				pioMainFormManager = Nothing
				pioUserConfiguration = Nothing
				pioTimer = Nothing
			End If
			' Once this is set, later calls to Dispose skip all the work above, so the
			' configuration is saved only once.
			Me.disposedValue = True
		End Sub

		Public Overloads Sub Dispose() Implements IDisposable.Dispose
			' Ne changez pas ce code.  Mettez le code de nettoyage dans Dispose(ByVal disposing As Boolean).
			Dispose(True)
			GC.SuppressFinalize(Me)
		End Sub
#End Region

	End Class
End Namespace
