' Drives one plugin window: it fills a displayed MainForm67 from a MainFormArgs object, shows or
' hides and enables its buttons from the state flags, and places the window on screen from a saved
' configuration. A second, never-shown MainForm67 supplies the designer's control positions, which
' are shifted whenever the background image changes. Callers set the states with SetControlsState
' (which also stores Args) before SetControlsValues or ShowAnswer, since both read Args.
' SetConfiguration positions the window, and GetConfiguration returns the same configuration with
' the current location written back.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Common
Imports MainFormStates = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Forms.Parameters.MainFormStates

Imports System.Reflection
Imports System.Diagnostics
Imports System.Xml.XPath
Imports System.Drawing

Namespace V1.Forms

    Public Class MainFormManager67
        Implements IDisposable

        Private pioMainForm As MainForm67 = New MainForm67 'Form qui sera affiché comme interface
        ''' <summary>
        ''' Never shown; its control Top values are the reference layout for the query-visible
        ''' arrangement, so SetControlsState can recompute every position from fixed numbers instead
        ''' of from values it has already shifted.
        ''' </summary>
        Private pioMainFormBase As MainForm67 = New MainForm67 'Usage interne afin de conserver les valeurs des controles du designer
        ''' <summary>
        ''' Provides the label format strings and the tooltip texts, looked up by key.
        ''' </summary>
        Private pioResources As ResourceManager
        ''' <summary>
        ''' Holds the configuration passed to SetConfiguration; SetLocation may replace its Location
        ''' before applying it, and GetConfiguration writes the live location back into it.
        ''' </summary>
        Private pioMainFormConfiguration As Configuration.MainForm 'Configuration du formulaire

        ''' <summary>
        ''' Base name given to the ResourceManager in the constructor.
        ''' </summary>
        Private Const _assemblyTypeName As String = "MainForm"
        ''' <summary>
        ''' Set by SetControlsState or the Args property; SetControlsValues and ShowAnswer read it
        ''' without checking, so it must be assigned first.
        ''' </summary>
        Private pioArgs As Parameters.MainFormArgs

        'Constante utilisées pour ajuster la position de certains controles suivant l'état de visibilité du controle WebQuery
        Private Const _Top_Location_WebQuery_Visible As Integer = 200
        ''' <summary>
        ''' The gap of 200 minus 45, or 155 pixels, is how far each control rises when the query
        ''' browser is hidden.
        ''' </summary>
        Private Const _Top_Location_WebQuery_Not_Visible As Integer = 45


        ''' <summary>
        ''' Only the resources and the tooltip timing are prepared here; the content, the states and
        ''' the position come from later calls.
        ''' </summary>
        Public Sub New(ByVal resourceAssembly As System.Reflection.Assembly)

            pioResources = New ResourceManager(_assemblyTypeName, resourceAssembly)

            ' A tip stays up for 5000 ms and appears after 500 ms; ShowAlways lets tips appear
            ' even when the window is not the active one.
            With Form.ToolTip
                .AutoPopDelay = 5000
                .InitialDelay = 500
                .ReshowDelay = 500
                .ShowAlways = True
            End With

        End Sub

        ''' <summary>
        ''' The same instance is returned from construction until Dispose clears the field.
        ''' </summary>
        Public ReadOnly Property Form() As MainForm67

            Get
                Return pioMainForm
            End Get

        End Property

        Public Property Args() As Parameters.MainFormArgs
            Get
                Return pioArgs
            End Get
            Set(ByVal Value As Parameters.MainFormArgs)
                pioArgs = Value
            End Set
        End Property

        ''' <summary>
        ''' Fills the texts from Args and the tooltips from resources; visibility and positions are
        ''' left to SetControlsState.
        ''' </summary>
        Friend Sub SetControlsValues()

            Dim methodName As String = MethodBase.GetCurrentMethod.ToString
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, methodName))
            Trace.Indent()

            With Args

                Form.WebQuery.SetDocumentText(.HtmlQuery)

                Form.lblTitle.Text = .Title

                ' The resource strings are format patterns: AuCorrectAnswerCount fills {0}, and
                ' AuNumber and AuCount fill {0} and {1}, so 3 and 10 become the first and second
                ' placeholders.
                Form.lblCorrectAUCount.Text = String.Format(pioResources.GetStringValue("AUCorrectAnswerCount"), Args.AuCorrectAnswerCount.ToString)
                Form.lblTotalAUCount.Text = String.Format(pioResources.GetStringValue("TotalAUCount"), Args.AuNumber.ToString, Args.AuCount.ToString)

                Form.lblReference.Text = Args.Reference

            End With

            With Form
                ' Tooltip keys are the button name followed by "_ToolTip".
                .ToolTip.SetToolTip(.cmdHelp, pioResources.GetStringValue("cmdHelp_ToolTip"))
                .ToolTip.SetToolTip(.cmdQuit, pioResources.GetStringValue("cmdQuit_ToolTip"))
                .ToolTip.SetToolTip(.cmdLesson, pioResources.GetStringValue("cmdLesson_ToolTip"))
                .ToolTip.SetToolTip(.cmdNext, pioResources.GetStringValue("cmdNext_ToolTip"))
                .ToolTip.SetToolTip(.cmdTest, pioResources.GetStringValue("cmdTest_ToolTip"))
                .ToolTip.SetToolTip(.cmdSolution, pioResources.GetStringValue("cmdSolution_ToolTip"))
                .ToolTip.SetToolTip(.cmdStartAgain, pioResources.GetStringValue("cmdStartAgain_ToolTip"))
            End With

            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, methodName))

        End Sub

        ''' <summary>
        ''' Switches the window to its answer layout: swaps buttons, loads the response HTML and
        ''' grows the window to the full background.
        ''' </summary>
        Public Sub ShowAnswer(ByVal responseHtml As String)

            Dim methodName As String = MethodBase.GetCurrentMethod.ToString
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, methodName))
            Trace.Indent()
            ' The whole response HTML is written to the trace.
            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "responseHtml", responseHtml))

            With Form
                .SuspendLayout()

                ' Once the lesson state flag is set, Lesson gives way to Solution, which
                ' SetControlsState always hides.
                If Args.States.IsItem(MainFormStates.EnuItemsState.cmdLesson_Enabled) Then
                    Form.cmdLesson.Visible = False
                    Form.cmdSolution.Visible = True
                End If

                ' Test is replaced by Next; both sit at the designer position of cmdNext.
                If Args.States.IsItem(MainFormStates.EnuItemsState.cmdTest_Visible) Then
                    Form.cmdTest.Visible = False
                    Form.cmdNext.Visible = True
                End If

                .WebResponse.SetDocumentText(responseHtml)
                .BackgroundImage = My.Resources.V1.bg_full
                ' MaximumSize is raised before Height; otherwise the smaller maximum left by
                ' SetControlsState would clamp the new height.
                .MaximumSize = pioMainForm.BackgroundImage.Size
                .Height = pioMainForm.BackgroundImage.Height

                .ResumeLayout()
            End With

            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, methodName))

        End Sub

        ''' <summary>
        ''' Stores the configuration and immediately moves the window to its location, correcting
        ''' that location when needed.
        ''' </summary>
        Public Sub SetConfiguration(ByVal configuration As Configuration.MainForm)

            Dim methodName As String = MethodBase.GetCurrentMethod.ToString
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, methodName))
            Trace.Indent()

            pioMainFormConfiguration = configuration

            SetLocation()

            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, methodName))

        End Sub

        ''' <summary>
        ''' The returned object is the stored configuration itself, with Location refreshed from the
        ''' window.
        ''' </summary>
        Public Function GetConfiguration() As Configuration.MainForm

            Dim methodName As String = MethodBase.GetCurrentMethod.ToString
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, methodName))
            Trace.Indent()

            pioMainFormConfiguration.Location = Form.Location

            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, methodName))

            Return pioMainFormConfiguration

        End Function

        ''' <summary>
        ''' Applies every visibility, enabled state, image and vertical position from the state
        ''' flags, then sizes the window to the chosen background.
        ''' </summary>
        Public Sub SetControlsState(ByVal args As Parameters.MainFormArgs)

            Dim methodName As String = MethodBase.GetCurrentMethod.ToString
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, methodName))
            Trace.Indent()

            ' Stored so that SetControlsValues and ShowAnswer work on the same arguments.
            Me.Args = args

            Dim topOffset As Integer

            With Form

                .SuspendLayout()
                'Affichage ou non du q
                If Args.States.IsItem(MainFormStates.EnuItemsState.WebQuery_Visible) Then
                    ' The query browser visible means the medium background and the designer
                    ' positions unchanged (offset 200 minus 200).
                    .BackgroundImage = My.Resources.V1.bg_medium
                    .WebQuery.Visible = True
                    topOffset = _Top_Location_WebQuery_Visible
                Else
                    ' Hidden browser: small background, and each control moves up by 155; a
                    ' designer Top of 250 becomes 95.
                    .BackgroundImage = My.Resources.V1.bg_small
                    .WebQuery.Visible = False
                    topOffset = _Top_Location_WebQuery_Not_Visible
                End If

                ' Solution only appears later through ShowAnswer.
                Form.cmdSolution.Visible = False 'Par défaut

                .cmdHelp.Visible = Args.States.IsItem(MainFormStates.EnuItemsState.cmdHelp_Visible)
                'Suite au changement de l'image de fond, il faut ajuster la position des controls
                .cmdHelp.Top = pioMainFormBase.cmdHelp.Top - _Top_Location_WebQuery_Visible + topOffset

                If Args.States.IsItem(MainFormStates.EnuItemsState.cmdHelp_Disabled) Then
                    .cmdHelp.BackgroundImage = My.Resources.V1.help_disabled
                    .cmdHelp.Enabled = False
                Else
                    .cmdHelp.BackgroundImage = My.Resources.V1.help_enabled
                    .cmdHelp.Enabled = True
                End If

                .cmdLesson.Visible = Args.States.IsItem(MainFormStates.EnuItemsState.cmdLesson_Visible)
                'Suite au changement de l'image de fond, il faut ajuster la position des controls
                .cmdLesson.Top = pioMainFormBase.cmdLesson.Top - _Top_Location_WebQuery_Visible + topOffset

                If Args.States.IsItem(MainFormStates.EnuItemsState.cmdLesson_Disabled) Then
                    .cmdLesson.BackgroundImage = My.Resources.V1.lesson_disabled
                    .cmdLesson.Enabled = False
                Else
                    .cmdLesson.BackgroundImage = My.Resources.V1.lesson_enabled
                    .cmdLesson.Enabled = True
                End If

                'Suite au changement de l'image de fond, il faut ajuster la position des controls
                .cmdSolution.Top = pioMainFormBase.cmdSolution.Top - _Top_Location_WebQuery_Visible + topOffset

                ' Test needs both the visible flag and the Anime behaviour, and it takes cmdNext's
                ' designer position so the two share one slot.
                .cmdTest.Visible = Args.States.IsItem(MainFormStates.EnuItemsState.cmdTest_Visible) And Args.States.IsComportement(MainFormStates.EnuComportementState.Anime)
                'Suite au changement de l'image de fond, il faut ajuster la position des controls
                .cmdTest.Top = pioMainFormBase.cmdNext.Top - _Top_Location_WebQuery_Visible + topOffset

                If Args.States.IsItem(MainFormStates.EnuItemsState.cmdTest_Disabled) Then
                    .cmdTest.BackgroundImage = My.Resources.V1.test_disabled
                    .cmdTest.Enabled = False
                Else
                    .cmdTest.BackgroundImage = My.Resources.V1.test_enabled
                    .cmdTest.Enabled = True
                End If

                ' Next fills that slot when the flag is set but Test is not shown, so at most one
                ' of the two is visible.
                .cmdNext.Visible = Args.States.IsItem(MainFormStates.EnuItemsState.cmdTest_Visible) And Not .cmdTest.Visible
                'Suite au changement de l'image de fond, il faut ajuster la position des controls
                .cmdNext.Top = pioMainFormBase.cmdNext.Top - _Top_Location_WebQuery_Visible + topOffset

                ' Next follows the Test disabled flag; it has no flag of its own.
                If Args.States.IsItem(MainFormStates.EnuItemsState.cmdTest_Disabled) Then
                    .cmdNext.BackgroundImage = My.Resources.V1.next_disabled
                    .cmdNext.Enabled = False
                Else
                    .cmdNext.BackgroundImage = My.Resources.V1.next_enabled
                    .cmdNext.Enabled = True
                End If

                .cmdQuit.Visible = Args.States.IsItem(MainFormStates.EnuItemsState.cmdQuit_Visible)
                'Suite au changement de l'image de fond, il faut ajuster la position des controls
                .cmdQuit.Top = pioMainFormBase.cmdQuit.Top - _Top_Location_WebQuery_Visible + topOffset

                If Args.States.IsItem(MainFormStates.EnuItemsState.cmdQuit_Disabled) Then
                    .cmdQuit.BackgroundImage = My.Resources.V1.quit_disabled
                    .cmdQuit.Enabled = False
                Else
                    .cmdQuit.BackgroundImage = My.Resources.V1.quit_enabled
                    .cmdQuit.Enabled = True
                End If

                .cmdStartAgain.Visible = Args.States.IsItem(MainFormStates.EnuItemsState.cmdStartAgain_Visible)
                'Suite au changement de l'image de fond, il faut ajuster la position des controls
                .cmdStartAgain.Top = pioMainFormBase.cmdStartAgain.Top - _Top_Location_WebQuery_Visible + topOffset

                If Args.States.IsItem(MainFormStates.EnuItemsState.cmdStartAgain_Disabled) Then
                    .cmdStartAgain.BackgroundImage = My.Resources.V1.startagain_disabled
                    .cmdStartAgain.Enabled = False
                Else
                    .cmdStartAgain.BackgroundImage = My.Resources.V1.startagain_enabled
                    .cmdStartAgain.Enabled = True
                End If

                .usrTimeBar.Visible = Args.States.IsItem(MainFormStates.EnuItemsState.TimeBar_Visible)
                ' The time bar is enabled unless its disabled flag is set, whether or not it is
                ' visible.
                .usrTimeBar.Enabled = Not Args.States.IsItem(MainFormStates.EnuItemsState.TimeBar_Disabled)
                'Suite au changement de l'image de fond, il faut ajuster la position des controls
                .usrTimeBar.Top = pioMainFormBase.usrTimeBar.Top - _Top_Location_WebQuery_Visible + topOffset

                .lblCorrectAUCount.Visible = Args.States.IsItem(MainFormStates.EnuItemsState.AuCorrectAnswerCount_Visible)
                'Suite au changement de l'image de fond, il faut ajuster la position des controls
                .lblCorrectAUCount.Top = pioMainFormBase.lblCorrectAUCount.Top - _Top_Location_WebQuery_Visible + topOffset

                .lblTotalAUCount.Visible = Args.States.IsItem(MainFormStates.EnuItemsState.AuCount_Visible)
                'Suite au changement de l'image de fond, il faut ajuster la position des controls
                .lblTotalAUCount.Top = pioMainFormBase.lblTotalAUCount.Top - _Top_Location_WebQuery_Visible + topOffset


                ' Width and height are both capped to the background, and the height is set to
                ' match it.
                .MaximumSize = .BackgroundImage.Size
                .Height = .BackgroundImage.Height

                .ResumeLayout()
                ' Refresh repaints at once after the layout is resumed.
                .Refresh()

            End With

            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, methodName))

        End Sub

        Public Sub ShowForm()

            ' TopMost is set after Show so the window opens above others.
            Form.Show()
            Form.TopMost = True

        End Sub

        Public Sub Hide()
            ' TopMost is cleared before hiding, so the hidden window does not stay in the topmost
            ' band.
            Form.TopMost = False
            Form.Hide()
        End Sub

        ''' <summary>
        ''' Dispose also closes the form, so Close is not needed before it.
        ''' </summary>
        Public Sub Close()
            Form.Close()
        End Sub

        ''' <summary>
        ''' Applies the configured location, substituting a default near the lower right of the
        ''' primary screen when none is saved or the saved one is too far right or down.
        ''' </summary>
        Private Sub SetLocation()

            Dim methodName As String = MethodBase.GetCurrentMethod.ToString
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, methodName))
            Trace.Indent()

            Try
                Dim currentScreen As Screen = My.Computer.Screen

                ' A location of exactly (0,0) counts as "never saved".
                If pioMainFormConfiguration.Location.X = 0 And pioMainFormConfiguration.Location.Y = 0 Then
                    ' With a 1920 by 1080 screen and a 400 by 600 background, x = 1520 × 0.95 =
                    ' 1444 and y = 480 × 0.8 = 384.
                    Dim x As Integer = (currentScreen.Bounds.Width - My.Resources.V1.bg_full.Width) * 0.95
                    Dim y As Integer = (currentScreen.Bounds.Height - My.Resources.V1.bg_full.Height) * 0.8
                    pioMainFormConfiguration.Location = New Point(x, y)
                End If

                ' The limits come from the last entry in Screen.AllScreens, and the full
                ' background size is subtracted so the whole window fits.
                Dim rct As Rectangle = Screen.AllScreens(Screen.AllScreens.GetUpperBound(0)).Bounds
                Dim right As Integer = rct.X + rct.Width - My.Resources.V1.bg_full.Width
                Dim bottom As Integer = rct.Y + rct.Height - My.Resources.V1.bg_full.Height

                'Si le positionnement sauvegardé est hors limite, le repositionner
                If pioMainFormConfiguration.Location.X > right Or pioMainFormConfiguration.Location.Y > bottom Then
                    ' The replacement uses the primary screen's formula, even when the limits came
                    ' from another screen.
                    Dim x As Integer = (currentScreen.Bounds.Width - My.Resources.V1.bg_full.Width) * 0.95
                    Dim y As Integer = (currentScreen.Bounds.Height - My.Resources.V1.bg_full.Height) * 0.8
                    pioMainFormConfiguration.Location = New Point(x, y)
                End If

                If currentScreen IsNot Nothing Then currentScreen = Nothing

                Form.Location = pioMainFormConfiguration.Location

            Catch ex As Exception
                ' Any failure becomes a WindowsApplicationException that carries the SetLocation
                ' error number and keeps the original as its inner exception.
                Dim exception As New WindowsApplicationException("Une erreur est survenue durant le positionnement de la fenêtre du plugin", ex)
                exception.ErrorNumber = enuExceptionNumber.SetLocation_Error

                Trace.TraceError(String.Format("Error : {0}", exception.ToString))
                ' The trace is closed here because the Throw skips the closing lines after End
                ' Try.
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, methodName))

                Throw exception
            End Try

            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, methodName))

        End Sub

        ''' <summary>
        ''' A call with disposing False leaves the forms alone and only drops the references.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)

            If Not Me.disposedValue Then

                If disposing Then
                    ' The displayed form is closed and both forms are disposed here; the fields
                    ' are cleared on every call.
                    pioMainForm.Close()
                    pioMainForm.Dispose()
                    pioMainFormBase.Dispose()
                End If

            End If

            ' After this, Form returns Nothing, so no other member may be called on a disposed
            ' manager.
            pioMainForm = Nothing
            pioMainFormBase = Nothing
            pioResources = Nothing

            ' Set last, so a second call skips the close and dispose but clears the fields again.
            Me.disposedValue = True

        End Sub

#Region " IDisposable Support "
        ' Ce code a été ajouté par Visual Basic pour permettre l'implémentation correcte du modèle Disposable.
        Private disposedValue As Boolean = False ' Pour détecter les appels redondants

        ' Ce code a été ajouté par Visual Basic pour permettre l'implémentation correcte du modèle Disposable.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Ne changez pas ce code. Placez le code de nettoyage dans Dispose(ByVal disposing As Boolean).
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        ''' <summary>
        ''' Error numbers attached to exceptions raised by this class.
        ''' </summary>
        Private Enum enuExceptionNumber As Integer
            SetLocation_Error = 2001621 'WindowsApplicationException
        End Enum

    End Class

End Namespace
