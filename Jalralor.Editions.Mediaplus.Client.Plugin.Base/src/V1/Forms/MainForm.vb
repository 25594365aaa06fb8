Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Forms.Parameters

Namespace V1.Forms

    ''' <summary>
    ''' Main form of the 6.9 interface, filled by MainFormManager. It goes through the display steps:
    ''' the choice between the lesson and the exercise, the exercise (question and Validate), then the
    ''' answer (comment, Next, Start again, and the solution when the answer is wrong).
    ''' </summary>
    Public Class MainForm

        Public Enum enumDisplayStep
            LeconExerciceChoice
            ShowExercice
            ShowResponseValid
            ShowResponseError
        End Enum

        Private pieDisplayMode As enumDisplayStep = enumDisplayStep.LeconExerciceChoice
        Private pioStates As New MainFormStates
        Private pisLibelle As String = ""
        Private pisResponse As String = ""

        Public ReadOnly Property DisplayMode() As enumDisplayStep
            Get
                Return pieDisplayMode
            End Get
        End Property

        ''' <summary>
        ''' The exercise's question (HTML).
        ''' </summary>
        Public Property Libelle() As String
            Get
                Return pisLibelle
            End Get
            Set(ByVal value As String)
                pisLibelle = value
                Me.WebQuery.SetDocumentText(value)
            End Set
        End Property

        ''' <summary>
        ''' The comment on the learner's answer (HTML).
        ''' </summary>
        Public Property Response() As String
            Get
                Return pisResponse
            End Get
            Set(ByVal value As String)
                pisResponse = value
                Me.WebResponse.SetDocumentText(value)
            End Set
        End Property

        ''' <summary>
        ''' Enables and shows the controls as the unit's main form states ask.
        ''' </summary>
        Public Sub SetControlsState(ByVal args As Parameters.MainFormArgs)
            pioStates = args.States
            Me.BtnQuitter.Visible = pioStates.IsItem(MainFormStates.EnuItemsState.cmdQuit_Visible)
            Me.BtnQuitter.Enabled = Not pioStates.IsItem(MainFormStates.EnuItemsState.cmdQuit_Disabled)
            Me.btnLecon.Enabled = Not pioStates.IsItem(MainFormStates.EnuItemsState.cmdLesson_Disabled)
            Me.btnRestart.Enabled = Not pioStates.IsItem(MainFormStates.EnuItemsState.cmdStartAgain_Disabled)
            Me.btnRestartResponse.Enabled = Me.btnRestart.Enabled
            Me.btnValidate.Enabled = Not pioStates.IsItem(MainFormStates.EnuItemsState.cmdTest_Disabled)
            Me.btnSuivant.Enabled = Me.btnValidate.Enabled
            Me.progressTime.Visible = pioStates.IsItem(MainFormStates.EnuItemsState.TimeBar_Visible)
            Me.labelCorrect.Visible = pioStates.IsItem(MainFormStates.EnuItemsState.AuCorrectAnswerCount_Visible)
            Me.labelNbQuestion.Visible = pioStates.IsItem(MainFormStates.EnuItemsState.AuCount_Visible)
        End Sub

        Public Sub InitDisplay(ByVal displayStep As enumDisplayStep)
            Dim answered As Boolean = displayStep = enumDisplayStep.ShowResponseValid Or displayStep = enumDisplayStep.ShowResponseError

            pieDisplayMode = displayStep
            Me.SuspendLayout()
            Me.btnExercice.Visible = displayStep = enumDisplayStep.LeconExerciceChoice
            Me.btnLecon.Visible = displayStep = enumDisplayStep.LeconExerciceChoice And pioStates.IsItem(MainFormStates.EnuItemsState.cmdLesson_Visible)
            Me.btnValidate.Visible = displayStep = enumDisplayStep.ShowExercice And pioStates.IsItem(MainFormStates.EnuItemsState.cmdTest_Visible)
            Me.btnRestart.Visible = displayStep = enumDisplayStep.ShowExercice And pioStates.IsItem(MainFormStates.EnuItemsState.cmdStartAgain_Visible)
            Me.WebResponse.Visible = answered
            Me.btnSuivant.Visible = answered
            Me.btnRestartResponse.Visible = answered
            Me.btnSolution.Visible = displayStep = enumDisplayStep.ShowResponseError
            Me.ResumeLayout()
        End Sub

        Public Sub ResetProgress()
            Me.progressTime.Value = 0
        End Sub

        Public Sub SetFullProgress()
            Me.progressTime.Value = Me.progressTime.Maximum
        End Sub

        ''' <summary>
        ''' Shows the time spent, from the share of time remaining (100 when none is spent).
        ''' </summary>
        Public Sub UpdateProgress(ByVal remaining As Integer)
            Me.progressTime.Value = Math.Max(0, Math.Min(Me.progressTime.Maximum, Me.progressTime.Maximum - remaining))
        End Sub

        Private Sub btnExercice_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnExercice.Click
            Me.InitDisplay(enumDisplayStep.ShowExercice)
        End Sub

    End Class

End Namespace
