' Event data holding one string of serialized arguments, set when the event is raised and still
' replaceable afterwards through its read-write property.
Option Explicit On
Option Strict On

Imports System

Namespace AssignedUnit
Public Class QuitEventArgs
	Inherits EventArgs

#Region "Member"

	Private pisSerializedArgs As String = ""

#End Region

#Region "New"
	Sub New(ByVal serializedArgs As String)
		MyBase.New()

		pisSerializedArgs = serializedArgs

	End Sub

#End Region

#Region "Properties"

	Public Property SerializedArgs() As String
		Get
			Return pisSerializedArgs
		End Get
		Set(ByVal value As String)
			pisSerializedArgs = value
		End Set
	End Property

#End Region

End Class
End Namespace
