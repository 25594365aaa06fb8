' Drives a plugin window of type MainForm: it fills the window's texts from plugin resources,
' switches which display step is shown, and saves and restores where the window sits on screen.
' Callers first store the arguments with SetControlsState, which also hands them to the form.
' SetControlsValues then reads those arguments and opens the window on the lesson/exercise choice
' step. ShowAnswer and DisplayAfterPlayer move the form to later steps. SetConfiguration must run
' before GetConfiguration, because both work on one shared configuration object whose Location is
' clamped on the way in and refreshed from the form on the way out.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.Parameters
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.Controls
Imports System.Drawing
Imports MainFormStates = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Forms.Parameters.MainFormStates

Namespace V1.Forms

    Public Class MainFormManager
        Implements IDisposable

#Region "Enumerations"
        ''' <summary>
        ''' Error codes put on wrapped exceptions so callers can tell which step failed.
        ''' </summary>
        Private Enum enuExceptionNumber
            SetLocation_Error = 2001621
        End Enum
#End Region

#Region "Variables"
        ''' <summary>
        ''' The form is created with the manager itself, so Form and its ToolTip1 already exist when
        ''' the constructor runs.
        ''' </summary>
        Private pioMainForm As New MainForm
        Private pioResources As ResourceManager
        Private pioMainFormConfiguration As Configuration.MainForm

        ''' <summary>
        ''' Base name of the resource set that the constructor looks up in the given assembly.
        ''' </summary>
        Private Const _assemblyTypeName As String = "MainForm"

        Private pioArgs As MainFormArgs

        Private Const _Top_Location_WebQuery_Visible As Integer = 200       'Position en absolue
        Private Const _Top_Location_WebQuery_Not_Visible As Integer = 45    'Position en absolue
        Private disposedValue As Boolean = False        ' Pour détecter les appels redondants

#End Region

#Region "Constructor"

        Public Sub New(ByVal resourceAssembly As System.Reflection.Assembly)
            ' Resources come from the assembly the caller passes in, so each plugin assembly
            ' supplies its own "MainForm" resource set.
            pioResources = New ResourceManager(_assemblyTypeName, resourceAssembly)

            'MP-1993 ajout des tooltips (idem racine)
            With Form.ToolTip1
                ' Delays are in milliseconds: a tooltip appears after half a second, stays for
                ' five seconds, and ShowAlways keeps it working while the form is inactive.
                .AutoPopDelay = 5000
                .InitialDelay = 500
                .ReshowDelay = 500
                .ShowAlways = True
            End With
        End Sub
#End Region

#Region "Properties"
        Public ReadOnly Property Form As MainForm
            Get
                Return pioMainForm
            End Get
        End Property

        Public Property Args() As MainFormArgs
            Get
                Return pioArgs
            End Get
            Set(ByVal value As MainFormArgs)
                pioArgs = value
            End Set
        End Property
#End Region

#Region "Methods"
        ''' <summary>
        ''' Remplissage des labels.
        ''' </summary>
        Friend Sub SetControlsValues()
            ' Every traced method writes BEGIN, indents, then unindents and writes END, so nested
            ' calls show up as nested blocks in the trace.
            Trace.WriteLine($"BEGIN : {Me.GetType.ToString} : {System.Reflection.MethodBase.GetCurrentMethod.ToString()}")
            Trace.Indent()

            ' Layout is suspended while many texts change, so the form is laid out once at
            ' ResumeLayout instead of after each assignment.
            Form.SuspendLayout()
            ' Args must already be set, normally by SetControlsState, or reading its members here
            ' fails on Nothing.
            With Me.Args


                '***  Titre de l'exercice
                pioMainForm.Libelle = .HtmlQuery


                '***  Titre de le titlebar
                pioMainForm.labelTitle.Text = .Title


                '*** Définition du libellé compteur de réussite
                pioMainForm.labelCorrect.Text = String.Format(ResourceManager.GetPluginStringValue("Txt_CorrectAnswerCount"), Me.Args.AuCorrectAnswerCount.ToString)

                '*** Définition du libellé compteur du nombre de réponses sur nombre de question(s)... 
                pioMainForm.labelNbQuestion.Text = String.Format(ResourceManager.GetPluginStringValue("Txt_TotalAUCount"), Me.Args.AuNumber.ToString, Me.Args.AuCount.ToString)


                '*** Définition du libellé Ref de l'exercice
                pioMainForm.labelRef.Text = ResourceManager.GetPluginStringValue("Txt_Reference") & Me.Args.Reference


            End With

            With pioMainForm
                '*** Boutons
                .BtnQuitter.Text = ResourceManager.GetPluginStringValue("Btn_Close")
                .btnExercice.Text = ResourceManager.GetPluginStringValue("Btn_Exercice")
                .btnLecon.Text = ResourceManager.GetPluginStringValue("Btn_Lecon")
                .btnRestart.Text = ResourceManager.GetPluginStringValue("Btn_Restart")
                ' The two restart buttons share one caption and one tooltip resource.
                .btnRestartResponse.Text = ResourceManager.GetPluginStringValue("Btn_Restart")
                .btnSolution.Text = ResourceManager.GetPluginStringValue("Btn_Solution")
                .btnSuivant.Text = ResourceManager.GetPluginStringValue("Btn_Suivant")
                .btnValidate.Text = ResourceManager.GetPluginStringValue("Btn_Validate")

                .ToolTip1.SetToolTip(.BtnQuitter, ResourceManager.GetPluginStringValue("Btn_Close_Tooltip"))
                .ToolTip1.SetToolTip(.btnExercice, ResourceManager.GetPluginStringValue("Btn_Exercice_Tooltip"))
                .ToolTip1.SetToolTip(.btnLecon, ResourceManager.GetPluginStringValue("Btn_Lecon_Tooltip"))
                .ToolTip1.SetToolTip(.btnRestart, ResourceManager.GetPluginStringValue("Btn_Restart_Tooltip"))
                .ToolTip1.SetToolTip(.btnRestartResponse, ResourceManager.GetPluginStringValue("Btn_Restart_Tooltip"))
                .ToolTip1.SetToolTip(.btnSolution, ResourceManager.GetPluginStringValue("Btn_Solution_Tooltip"))
                .ToolTip1.SetToolTip(.btnSuivant, ResourceManager.GetPluginStringValue("Btn_Suivant_Tooltip"))
                .ToolTip1.SetToolTip(.btnValidate, ResourceManager.GetPluginStringValue("Btn_Validate_Tooltip"))


                ' Once the texts are set, the form always starts on the lesson/exercise choice
                ' step.
                pioMainForm.InitDisplay(MainForm.enumDisplayStep.LeconExerciceChoice)
            End With


            Form.ResumeLayout()
            Trace.Unindent()
            Trace.WriteLine($"END : {Me.GetType.ToString} : {System.Reflection.MethodBase.GetCurrentMethod.ToString()}")
        End Sub

        Public Sub ShowAnswer(responseHtml As String, score As Integer)


            Trace.WriteLine($"BEGIN : {Me.GetType.ToString} : {System.Reflection.MethodBase.GetCurrentMethod.ToString()}")
            Trace.Indent()
            ' The whole response HTML is written to the trace as information.
            Trace.TraceInformation($"Parameter {NameOf(responseHtml)} : {responseHtml}")

            Dim xdFrm As MainForm = Me.Form

            xdFrm.SuspendLayout()

            With Me.Args
                .States.IsItem(MainFormStates.EnuItemsState.CanStart)
                .States.IsItem(MainFormStates.EnuItemsState.ShowResponse)
            End With

            xdFrm.Response = responseHtml

            'On initialise l'affichage
            If score = Interfaces.AssignedUnit.Result.eScoreResult.Successful Then
                xdFrm.InitDisplay(Forms.MainForm.enumDisplayStep.ShowResponseValid)
            Else
                xdFrm.InitDisplay(Forms.MainForm.enumDisplayStep.ShowResponseError)
            End If


            xdFrm.ResumeLayout()


            Trace.Unindent()
            Trace.WriteLine($"END : {Me.GetType.ToString} : {System.Reflection.MethodBase.GetCurrentMethod.ToString()}")
        End Sub


        Public Sub SetConfiguration(configuration As Configuration.MainForm)
            Trace.WriteLine($"BEGIN : {Me.GetType.ToString} : {System.Reflection.MethodBase.GetCurrentMethod.ToString()}")
            Trace.Indent()


            ' The object is kept by reference, so SetLocation and later GetConfiguration change
            ' the caller's own configuration object.
            Me.pioMainFormConfiguration = configuration

            Me.SetLocation()

            Trace.Unindent()
            Trace.WriteLine($"END : {Me.GetType.ToString} : {System.Reflection.MethodBase.GetCurrentMethod.ToString()}")
        End Sub

        Public Function GetConfiguration() As Configuration.MainForm
            Trace.WriteLine($"BEGIN : {Me.GetType.ToString} : {System.Reflection.MethodBase.GetCurrentMethod.ToString()}")
            Trace.Indent()

            ' Copies the form's live position into the stored configuration and returns that same
            ' object, so a saved configuration reopens the window where the user left it. It fails
            ' if SetConfiguration has not run first.
            Me.pioMainFormConfiguration.Location = Me.Form.Location

            Trace.Unindent()
            Trace.WriteLine($"END : {Me.GetType.ToString} : {System.Reflection.MethodBase.GetCurrentMethod.ToString()}")

            Return Me.pioMainFormConfiguration
        End Function


        Public Sub SetControlsState(args As MainFormArgs)
            Trace.WriteLine($"BEGIN : {Me.GetType.ToString} : {System.Reflection.MethodBase.GetCurrentMethod.ToString()}")
            Trace.Indent()

            ' Stored before it is forwarded, so later SetControlsValues calls read the same
            ' arguments that the form received.
            Me.Args = args

            Form.SetControlsState(args)

            Trace.Unindent()
            Trace.WriteLine($"END : {Me.GetType.ToString} : {System.Reflection.MethodBase.GetCurrentMethod.ToString()}")
        End Sub

        Public Sub DisplayAfterPlayer()
            Trace.WriteLine($"BEGIN : {Me.GetType.ToString} : {System.Reflection.MethodBase.GetCurrentMethod.ToString()}")
            Trace.Indent()


            '13/01/2016 suite à la correction de mp-1649 (affichage sur la présentation de la solution écrite)
            'remplace l'ancienne procédure de l'evènement AfterVideoPlayed du frmPlugin
            'met le state à ShowExercice se AfterPlayer est appelé une deuxième fois quand on a essayé mais pas validé

            '07/06/2016 forcement de mode displaymode à ShowExercice si prise en compte de demande en cours
            If (Me.Form.DisplayMode <> MainForm.enumDisplayStep.ShowResponseError) And
                (Me.Form.DisplayMode <> MainForm.enumDisplayStep.ShowResponseValid) Then

                Me.Form.InitDisplay(MainForm.enumDisplayStep.ShowExercice)
            End If


            Trace.Unindent()
            Trace.WriteLine($"END : {Me.GetType.ToString} : {System.Reflection.MethodBase.GetCurrentMethod.ToString()}")
        End Sub

        Public Sub ShowForm()
            Me.Form.Show()
        End Sub

        Public Sub Hide()
            Me.Form.Hide()
        End Sub

        ''' <summary>
        ''' Dispose also closes the form before disposing it, so calling Close first is not
        ''' required.
        ''' </summary>
        Public Sub Close()
            Me.Form.Close()
        End Sub


#End Region

#Region "Functions"
        Private Sub SetLocation()
            Trace.WriteLine($"BEGIN : {Me.GetType.ToString} : {System.Reflection.MethodBase.GetCurrentMethod.ToString()}")
            Trace.Indent()


            Try


                ' My.Computer.Screen is the primary screen, and the default position below is
                ' computed from its bounds.
                Dim s As Screen = My.Computer.Screen

                ' A (0,0) location counts as "never saved". It is replaced by a default that
                ' leaves 95% of the spare width to the left of the window and 80% of the spare
                ' height above it. For example, on a 1920x1080 screen with an 800x600 background
                ' image, the window goes to (1064, 384).
                If pioMainFormConfiguration.Location.X = 0 And pioMainFormConfiguration.Location.Y = 0 Then
                    pioMainFormConfiguration.Location = New Point(CInt((s.Bounds.Width - My.Resources.V1.bg_full.Width) * 0.95), CInt((s.Bounds.Height - My.Resources.V1.bg_full.Height) * 0.8))
                End If

                'show on last screen
                Dim xdScreen As Rectangle = System.Windows.Forms.Screen.AllScreens(System.Windows.Forms.Screen.AllScreens.GetUpperBound(0)).Bounds

                ' largeur and hauteur are the largest X and Y at which the whole background image
                ' still fits on the last screen in AllScreens. For example, a last screen at
                ' X=1920 that is 1920 wide gives largeur = 1920 + 1920 - 800 = 3040.
                Dim largeur As Integer = xdScreen.X + xdScreen.Width - My.Resources.V1.bg_full.Width
                Dim hauteur As Integer = xdScreen.Y + xdScreen.Height - My.Resources.V1.bg_full.Height


                ' A location left of or above the last screen, or so far right or down that the
                ' image would overflow it, is reset to the same primary-screen default used for
                ' (0,0).
                If pioMainFormConfiguration.Location.X > largeur Or pioMainFormConfiguration.Location.X < xdScreen.X _
                    Or pioMainFormConfiguration.Location.Y > hauteur Or pioMainFormConfiguration.Location.Y < xdScreen.Y Then
                    pioMainFormConfiguration.Location = New Point(CInt((s.Bounds.Width - My.Resources.V1.bg_full.Width) * 0.95), CInt((s.Bounds.Height - My.Resources.V1.bg_full.Height) * 0.8))
                End If
                ' The clamped location stays in the configuration as well as on the form, so
                ' GetConfiguration returns it even if the window is never moved.
                Form.Location = Me.pioMainFormConfiguration.Location


            Catch ex As Exception
                ' Any failure while positioning is wrapped with a fixed message and the
                ' SetLocation_Error number before it is rethrown.
                Dim poEx = New WindowsApplicationException("Une erreur est survenue durant le positionnement de la fenêtre du plugin", ex)
                poEx.ErrorNumber = enuExceptionNumber.SetLocation_Error

                Trace.TraceError($"Error : {poEx.ToString}")

                ' The trace indent is closed here too, so rethrowing does not leave the trace log
                ' indented one level too deep.
                Trace.Unindent()
                Trace.WriteLine($"END : {Me.GetType.ToString} : {System.Reflection.MethodBase.GetCurrentMethod.ToString()}")
                Throw poEx
            End Try

            Trace.Unindent()
            Trace.WriteLine($"END : {Me.GetType.ToString} : {System.Reflection.MethodBase.GetCurrentMethod.ToString()}")
        End Sub

#End Region

#Region "IDisposable Support"

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' The form is closed and disposed only on the first call and only when called from
            ' Dispose(); the finalizer path leaves it alone.
            If Not Me.disposedValue Then
                If disposing Then
                    Me.pioMainForm.Close()
                    Me.pioMainForm.Dispose()
                End If

            End If
            ' The references are cleared on every call, so after disposal Form returns Nothing and
            ' the other methods can no longer be used.
            Me.pioMainForm = Nothing
            Me.pioResources = Nothing
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Ne modifiez pas ce code. Placez le code de nettoyage dans Dispose(ByVal disposing As Boolean).
            Dispose(True)
            ' The finalizer is suppressed because the form has already been cleaned up on this
            ' path.
            GC.SuppressFinalize(Me)
        End Sub

#End Region

    End Class

End Namespace
