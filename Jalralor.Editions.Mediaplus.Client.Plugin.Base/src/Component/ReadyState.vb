' Result object for a component run, holding an outcome code, a message and an error number. The
' one-argument constructor chains to the full one with an empty message and zero, so Message is
' Nothing only if a caller passes or sets it.
Option Explicit On
Option Strict On

Imports System

Namespace Component
Public Class ReadyState

#Region "Member"

	Private pinErrorNumber As Integer

	Private pisMessage As String = ""

	Private pieReadySate As ReadyState.EnuReadyState

#End Region

#Region "Enum"
	Enum EnuReadyState
		None = 0
		Ok = 1

		''' <summary>
		''' Unlike the assigned-unit ReadyState of the same name, these states report list
		''' completion or an error rather than a dialog action.
		''' </summary>
		AUListComplete = 2
		AUError = 3

	End Enum
#End Region

#Region "New"
	Public Sub New(ByVal readySate As ReadyState.EnuReadyState)
		Me.New(readySate, "", 0)
	End Sub
	''' <summary>
	''' Constructeur
	''' </summary>
	''' <param name="readyState">Etat de fin de l'UA </param>
	''' <param name="message">Message</param>
	''' <param name="errorNumber">Numéro de message</param>
	Public Sub New(ByVal readyState As ReadyState.EnuReadyState, ByVal message As String, ByVal errorNumber As Integer)
		MyBase.New()

		pieReadySate = readyState
		pisMessage = message
		pinErrorNumber = errorNumber

	End Sub

#End Region

#Region "Properties"
	Public Property ErrorNumber() As Integer
		Get
			Return pinErrorNumber
		End Get
		Set(ByVal value As Integer)
			pinErrorNumber = value
		End Set
	End Property

	Public Property Message() As String
		Get
			Return pisMessage
		End Get
		Set(ByVal value As String)
			pisMessage = value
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
