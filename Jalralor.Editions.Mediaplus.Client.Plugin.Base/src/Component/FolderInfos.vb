' Describes one folder-to-folder copy: a source folder, a destination folder, and the files to
' copy, each named relative to those folders until FileSystem.FileCopy joins the paths. The
' parameterless constructor leaves both folders as empty strings and the file list empty but
' non-null.
Option Explicit On
Option Strict On

Imports System

Namespace Component
Public Class FolderInfos

#Region "Member"

	Private pisSourceFolder As String = ""

	Private pisDestinationFolder As String = ""

	Private pioFileList As New System.Collections.ObjectModel.Collection(Of FileInfos)

#End Region

#Region "new"
	Public Sub New()
	End Sub

	Public Sub New(ByVal sourceFolder As String, ByVal destinationFolder As String)

		pisDestinationFolder = destinationFolder
		pisSourceFolder = sourceFolder

	End Sub

#End Region

#Region "Properties"
	Public Property SourceFolder() As String
		Get
			Return pisSourceFolder
		End Get
		Set(ByVal value As String)
			pisSourceFolder = value
		End Set
	End Property

	Public Property DestinationFolder() As String
		Get
			Return pisDestinationFolder
		End Get
		Set(ByVal value As String)
			pisDestinationFolder = value
		End Set
	End Property

	Public Property FileInfosList() As System.Collections.ObjectModel.Collection(Of FileInfos)
		Get
			Return pioFileList
		End Get
		Set(ByVal value As System.Collections.ObjectModel.Collection(Of FileInfos))
			pioFileList = value
		End Set
	End Property

#End Region

End Class
End Namespace
