' Result object pairing an outcome code with an error number and dialog content; enum values 2
' through 7 each name a dialog to show followed by a follow-up action. The one-argument
' constructor chains to the state-plus-number form with zero, and the content-based constructor
' forces the number to zero while storing the given content.
Option Explicit On
Option Strict On

Imports System

Namespace AssignedUnit
Public Class ReadyState

#Region "Member"

	Private pinErrorNumber As Integer

	Private pieReadySate As ReadyState.EnuReadyState

	''' <summary>
	''' Starts as a fresh content object, so the first two constructors leave it non-null; the third
	''' replaces it with whatever is passed, Nothing included.
	''' </summary>
	Private pioMessageBoxContent As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

#End Region

#Region "Enum"
	Enum EnuReadyState
		None = 0
		Ok = 1

		ShowDialogAndStartAgain = 2
		ShowDialogAndWaitForManualAction = 3
		ShowDialogAndExit = 4
		ShowDialogAndGoToNextAU = 5
		ShowDialogAndCallTestComplete = 6
		ShowDialogAndImmediateExit = 7

	End Enum
#End Region

#Region "New"
	Public Sub New(ByVal readySate As ReadyState.EnuReadyState)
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
		' Reset to zero here, so a content-based result reports ErrorNumber 0 unless a caller sets
		' it afterwards.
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
