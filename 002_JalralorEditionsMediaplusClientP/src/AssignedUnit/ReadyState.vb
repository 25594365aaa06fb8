Option Explicit On
Option Strict On

Imports System

Namespace AssignedUnit
''' <summary>
''' Completion state of a unit, with an error number and dialog content for the caller to act on.
''' </summary>
Public Class ReadyState

#Region "Member"

	Private pinErrorNumber As Integer

	Private pieReadySate As ReadyState.EnuReadyState

	''' <summary>
	''' Starts as a new MessageBoxContent, so it is Nothing only if the content constructor or the
	''' setter passes Nothing.
	''' </summary>
	Private pioMessageBoxContent As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

#End Region

#Region "Enum"
	Enum EnuReadyState
		None = 0
		Ok = 1

		''' <summary>
		''' Values 2 to 7 each pair a dialog with a following action; None and Ok carry no dialog.
		''' </summary>
		ShowDialogAndStartAgain = 2
		ShowDialogAndWaitForManualAction = 3
		ShowDialogAndExit = 4
		ShowDialogAndGoToNextAU = 5
		ShowDialogAndCallTestComplete = 6
		ShowDialogAndImmediateExit = 7

		' The names the units use for these values: each stands for the value it is set to.
		AllFilesExist = Ok : AllReady = Ok : AreReady = Ok : AssignedunitIsReady = Ok : CanContinue = Ok : cenuRsPret = Ok : Complete = Ok
		Completed = Ok : COM_SUCCESS = Ok : [Continue] = Ok : Cool = Ok : C_State_Ok = Ok : enuReadyReady = Ok : eReady = Ok : ErrNoError = Ok
		Actif = Ok : InitCompletefinish = Ok : Initialized = Ok : IsOK = Ok : IsReady = Ok : Is_OK = Ok : Launch = Ok : NO_ERROR = Ok
		OkPages = Ok : Passed = Ok : Readied = Ok : Ready = Ok : ReadyForNextTask = Ok : ReadyMaterial = Ok : ReadyOK = Ok : ReadyPreInit = Ok
		ReadyPreTest = Ok : ReadyStateOk = Ok : ReadyStateTrue = Ok : readystate_ok = Ok : ReadySuccess = Ok : ReadyTestComplete = Ok
		ReadyToExecuteTest = Ok : ReadyToGo = Ok : ReadyToGoToNextStep = Ok : ReadyToInit = Ok : ReadyToStart = Ok : ReadyToTest = Ok
		ReadyTrue = Ok : ReadyWithoutError = Ok : READY_FOR_NEXT_STEP = Ok : READY_GO_ON = Ok : ReturnOk = Ok : rsOK = Ok : rsrReady = Ok
		RS_OK = Ok : Running = Ok : SEnuReadyStateOK = Ok : SetReady = Ok : StartUp = Ok : StateOK = Ok : State_2_OK_GO_ON_PreTest = Ok
		state_ok = Ok : StatusIsOK = Ok : Succeded = Ok : Succeeded = Ok : Succes = Ok : Success = Ok : TaskDone = Ok : TestFailed = Ok
		TestOk = Ok : TestSuccess = Ok : [True] = Ok : UAReady = Ok : URSuccess = Ok : URTrue = Ok : Valid = Ok : Validate = Ok : Validated = Ok
		Valid_Continue = Ok : Yes = Ok
		Abort = None : Aborted = None : AirbagExecuted = None : AllReadyParialFailed = None : Cancel = None : CannotContinueTest = None
		CanContinueAndTestComplete = None : CLOSED = None : Closing = None : Cold = None : ContinueOnKo = None : Critical = None
		CriticalError = None : [Default] = None : Err = None : [Error] = None : ErrorCritique = None : ErrorNoEditor = None
		ErrorNoFilesToClose = None : ERR_KO = None : FailCode1 = None : Failed = None : FailIgnore = None : Failure = None : Fatal = None
		FatalError = None : Fault = None : FileError = None : Fini = None : Ignore = None : Inactive = None : InitImpossible = None
		Inhibit = None : InProgress = None : IsActive = None : IsReadyWithDetails = None : KillApplication = None : KO = None : KoEndAu = None
		KoWithJalralorFilesOpened = None : Ko_ContinueTest = None : ManagedError = None : Mp = None : NeedForClose = None : No = None
		NoCurrentAssignment = None : NOK = None : NoReadyMaterial = None : NoReadyWithDialog = None : NoScoreTestExist = None : NotOk = None
		NotOkWithTestContinue = None : NotReady = None : NotReadyToLeaveThisPoint = None : Not_Ok = None : NOT_READY = None : Null = None
		OkPreviousFaulty = None : OkWithError = None : Pause = None : Progress = None : ProblemDetected = None : ReadyFalse = None
		ReadyStateFalse = None : ReadyStateKo = None : ReadyToBeInvalidated = None : ReadyWithError = None : RedoTest = None : Reinit = None
		Reset = None : ResetRequired = None : Restart = None : Restarted = None : Retry = None : RetryOnError = None : RS_UnvailableTest = None
		SEnuReadyStateError = None : Skipped = None : StateCancel = None : State_0_Uhlala_KO_4 = None : StopError = None : TestCompleteKo = None
		Test_is_in_Edit_Mode_or_files_are_unsaved = None : UnexpectedError = None : Unknow = None : Unknown = None : Warning = None
		WarningWithSuspendedResponse = None : Warning_Stop_Want_tobe_Continued = None : Issue = None : Break = None : [Nothing] = None
		ACTION_NEEDED = ShowDialogAndWaitForManualAction : IncorrectResolution = ShowDialogAndWaitForManualAction
		Invalid = ShowDialogAndWaitForManualAction : PreconditionError = ShowDialogAndWaitForManualAction
		PreRequisiteError = ShowDialogAndWaitForManualAction : ReadyButWaitingAdjustment = ShowDialogAndWaitForManualAction
		READY_TO_TEST = ShowDialogAndWaitForManualAction : SEnuReadyStateInformAndBreak = ShowDialogAndWaitForManualAction
		SkipTestComplete = ShowDialogAndWaitForManualAction : WaitingForAssignedUnitToBeValidated = ShowDialogAndWaitForManualAction
		WaitingForManualAction = ShowDialogAndWaitForManualAction : Worning = ShowDialogAndWaitForManualAction
		Exclam_ShowDialogAndStartAgain = ShowDialogAndStartAgain : ShowDialog_StartAgain = ShowDialogAndStartAgain
		DialogBoxWithExit = ShowDialogAndExit
	End Enum
#End Region

#Region "New"
	Public Sub New(ByVal readySate As ReadyState.EnuReadyState)
		' The error number defaults to 0 and the dialog content keeps its default instance.
		Me.New(readySate, 0)
	End Sub
	''' <summary>
	''' Constructeur
	''' </summary>
	''' <param name="readyState">Etat de fin de l'UA </param>
	''' <param name="errorNumber">Numéro de message</param>
	Public Sub New(ByVal readyState As ReadyState.EnuReadyState, ByVal errorNumber As Integer)
		MyBase.New()

		pieReadySate = readyState
		pinErrorNumber = errorNumber

	End Sub

	''' <summary>
	''' Constructeur acceptant un MessageBoxContent
	''' </summary>
	''' <param name="readyState">Etat de l'UA</param>
	''' <param name="dialogContent">Message </param>
	Public Sub New(ByVal readyState As ReadyState.EnuReadyState, ByVal dialogContent As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent)
		MyBase.New()

		pieReadySate = readyState
		' This constructor always sets the error number to 0; the content is taken as given, even
		' Nothing.
		pinErrorNumber = 0
		pioMessageBoxContent = dialogContent
	End Sub

#End Region

#Region "Properties"
	Public Property MessageBoxContent() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
		Get
			Return pioMessageBoxContent
		End Get
		Set(ByVal value As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent)
			pioMessageBoxContent = value
		End Set
	End Property

	Public Property ErrorNumber() As Integer
		Get
			Return pinErrorNumber
		End Get
		Set(ByVal value As Integer)
			pinErrorNumber = value
		End Set
	End Property

	Public Property ReadyState() As ReadyState.EnuReadyState
		Get
			Return pieReadySate
		End Get
		Set(ByVal value As ReadyState.EnuReadyState)
			pieReadySate = value
		End Set
	End Property

#End Region

End Class
End Namespace
