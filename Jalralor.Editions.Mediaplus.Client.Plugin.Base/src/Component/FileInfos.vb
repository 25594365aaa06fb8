' Holds the source and destination names for one file copy, both empty strings by default.
' FileSystem.FileCopy rewrites them in place into joined paths before copying, so an instance is
' changed by being copied.
Option Explicit On
Option Strict On

Imports System

Namespace Component
Public Class FileInfos

#Region "Member"

	Private pisSourceName As String = ""

	Private pisDestinationName As String = ""


#End Region

#Region "new"

	Public Sub New(ByVal sourceName As String, ByVal destinationName As String)
		pisSourceName = sourceName
		pisDestinationName = destinationName

	End Sub

#End Region


#Region "Properties"

	Public Property DestinationName() As String
		Get
			Return pisDestinationName
		End Get
		Set(ByVal value As String)
			pisDestinationName = value
		End Set
	End Property

	Public Property SourceName() As String
		Get
			Return pisSourceName
		End Get
		Set(ByVal value As String)
			pisSourceName = value
		End Set
	End Property

#End Region

End Class
End Namespace
