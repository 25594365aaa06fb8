' Copies files between folders, empties folders and extracts zip archives. Every failure is
' wrapped in a WindowsApplicationException that carries the affected paths in Data and a code from
' a private enum. Copying flows from a collection of FolderInfos to each FolderInfos and then to
' each FileInfos: the folder level creates the destination, optionally clears it, and joins names
' to folder paths before the single-file copy runs. Every method wraps its work in BEGIN and END
' trace lines with indentation, and each catch unindents and writes END before rethrowing.
Option Explicit On
Option Strict On

Imports System
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Namespace Component

	Public NotInheritable Class FileSystem

#Region "new"
		''' <param name="items">liste des dossiers et fichiers à copier</param>
		Public Shared Sub FileCopy(ByVal items As System.Collections.ObjectModel.Collection(Of FolderInfos))
			' The collection overload defaults to keeping existing destination contents, whereas
			' the single-folder overload below defaults to emptying the destination first.
			FileSystem.FileCopy(items, False)
		End Sub

		Public Shared Sub FileCopy(ByVal items As System.Collections.ObjectModel.Collection(Of FolderInfos), ByVal emptyFolderBeforeCopy As Boolean)
			For Each folder As FolderInfos In items
				FileSystem.FileCopy(folder, emptyFolderBeforeCopy)
			Next
		End Sub

		''' <param name="items">liste des dossiers et fichiers à copier</param>
		Public Shared Sub FileCopy(ByVal items As FolderInfos)
			FileSystem.FileCopy(items, True)
		End Sub

		''' <param name="items">liste des dossiers et fichiers à copier</param>
		''' <param name="emptyFolderBeforeCopy">indique si l'on veut vider le dossier avant la copie des fichiers</param>
		Public Shared Sub FileCopy(ByVal items As FolderInfos, ByVal emptyFolderBeforeCopy As Boolean)

			System.Diagnostics.Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(FileSystem).ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString()))
			System.Diagnostics.Trace.Indent()

			System.Diagnostics.Trace.TraceInformation(String.Format("Parameter {0} : {1}", "emptyFolderBeforeCopy", emptyFolderBeforeCopy))

			' Created first so the copies always have a target; even with an empty file list the
			' destination folder ends up existing.
			FileSystem.MakeSureDirectoryExist(items.DestinationFolder)

			If emptyFolderBeforeCopy Then
				FileSystem.EmptyTheFolder(items.DestinationFolder)
			End If

			For Each file As FileInfos In items.FileInfosList
				' With SourceFolder C:\in and SourceName a.txt the name becomes C:\in\a.txt and
				' stays so on the object. A second pass leaves it unchanged because Path.Combine
				' returns a rooted second part as is, while a relative folder such as in would
				' give in\in\a.txt.
				file.SourceName = System.IO.Path.Combine(items.SourceFolder, file.SourceName)
				file.DestinationName = System.IO.Path.Combine(items.DestinationFolder, file.DestinationName)
				FileSystem.FileCopy(file)
			Next

			System.Diagnostics.Trace.Unindent()
			System.Diagnostics.Trace.WriteLine(String.Format("END : {0} : {1}", GetType(FileSystem).ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString()))

		End Sub


		''' <summary>
		''' Extract the zip file to the destination folder
		''' </summary>
		''' <param name="destinationPath">Dossier destination User</param>
		Public Shared Sub ExtractFile(ByVal sourceFile As String, ByVal destinationPath As String, Optional ByVal overwrite As Boolean = True)

			System.Diagnostics.Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(FileSystem).ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString()))
			System.Diagnostics.Trace.Indent()

			Try

				' False maps to DoNotOverwrite, so files already present in the destination keep
				' their current content.
				Dim overwriteOrder As Ionic.Zip.ExtractExistingFileAction
				overwriteOrder = Ionic.Zip.ExtractExistingFileAction.DoNotOverwrite

				If overwrite = True Then
					overwriteOrder = Ionic.Zip.ExtractExistingFileAction.OverwriteSilently
				End If

				'Open zipFile
				Using zip As Ionic.Zip.ZipFile = New Ionic.Zip.ZipFile(sourceFile)
					zip.ExtractAll(destinationPath, overwriteOrder)
				End Using

			Catch ex As System.Exception

				' The original exception becomes the inner exception, and the Data keys record the
				' archive and target so the TraceError entry identifies them.
				Dim ewex As New WindowsApplicationException(
				"Une erreur est survenue durant la décompression d'un fichier", ex)
				ewex.Data.Add("SourceFile", sourceFile)
				ewex.Data.Add("DestinationPath", destinationPath)
				ewex.ErrorNumber = CType(enuExceptionNumber.ExtractFile_Error, Integer)
				Trace.TraceError("Error : " + ewex.ToString())
				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", GetType(FileSystem).ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString()))
				Throw ewex

			End Try

			System.Diagnostics.Trace.Unindent()
			System.Diagnostics.Trace.WriteLine(String.Format("END : {0} : {1}", GetType(FileSystem).ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString()))
		End Sub

#End Region

#Region "internal method"

		''' <summary>
		''' Expects names already joined by the folder overload. Overwrite is allowed, and the
		''' copy's attributes are then set to Normal, so a read-only or hidden source does not leave
		''' a destination that a later overwrite would refuse or that EmptyTheFolder would skip.
		''' </summary>
		Public Shared Sub FileCopy(ByVal item As FileInfos)
			System.Diagnostics.Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(FileSystem).ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString()))
			System.Diagnostics.Trace.Indent()

			Try


				'copy the file ,even if overwrite
				System.IO.File.Copy(
									item.SourceName,
									item.DestinationName,
									True)


				'set attributs to Normal for avoid access denied
				System.IO.File.SetAttributes(
									item.DestinationName,
									System.IO.FileAttributes.Normal)

			Catch ex As System.Exception

				Dim ewex As New WindowsApplicationException(
				"Une erreur est survenue durant la copie d'un fichier", ex)
				ewex.Data.Add("SourceName", item.SourceName)
				ewex.Data.Add("DestinationName", item.DestinationName)
				ewex.ErrorNumber = CType(enuExceptionNumber.FileCopy_Error, Integer)
				Trace.TraceError("Error : " + ewex.ToString())
				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", GetType(FileSystem).ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString()))
				Throw ewex

			End Try

			System.Diagnostics.Trace.Unindent()
			System.Diagnostics.Trace.WriteLine(String.Format("END : {0} : {1}", GetType(FileSystem).ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString()))
		End Sub

		''' <summary>
		''' Deletes the top-level files of path except those marked Hidden or System, then deletes
		''' each subfolder recursively with everything inside it. A missing path is not an error,
		''' since both passes then do nothing. The two Try blocks let an error report either the
		''' file or the subfolder being processed.
		''' </summary>
		Public Shared Sub EmptyTheFolder(ByVal path As String)

			System.Diagnostics.Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(FileSystem).ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString()))
			System.Diagnostics.Trace.Indent()

			System.Diagnostics.Trace.TraceInformation(String.Format("Parameter {0} : {1}", "path", path))

			Dim fileAtt As Integer
			' Declared outside the Try so the catch can report which file was being handled when
			' the error occurred.
			Dim theFile As String = ""

			Try

				Dim notdeletableAttributs As Integer

				' Example: a file with Hidden Or Archive has the Hidden bit, so the And with this
				' mask is nonzero and the file is kept; an Archive-only file gives zero and is
				' deleted.
				notdeletableAttributs = System.IO.FileAttributes.Hidden Or System.IO.FileAttributes.System

				If System.IO.Directory.Exists(path) Then
					For Each theFile In System.IO.Directory.GetFiles(path)

						' A file that vanishes between listing and reading its attributes raises
						' FileNotFoundException, which is swallowed so the loop moves on; any
						' other error aborts the whole method.
						Try
							fileAtt = CType(System.IO.File.GetAttributes(theFile), Integer)

							If (fileAtt And notdeletableAttributs) > 0 Then
								Trace.TraceWarning("File not deleted : " + theFile)
								Trace.TraceWarning("File Attributes : " + fileAtt.ToString())
								Continue For

							Else
								System.IO.File.Delete(theFile)
							End If

						Catch exFNF As System.IO.FileNotFoundException
							' le prg est planté quand ce ttes il essaye de supprimer des fichiers déjà détruits 

						End Try

					Next theFile
				End If


			Catch ex As System.Exception

				Dim ewex As New WindowsApplicationException(
				"Une erreur est survenue durant la suppression des fichiers d'un dossier", ex)
				ewex.Data.Add("DeleteFile_ErrorOn", theFile)
				ewex.ErrorNumber = CType(enuExceptionNumber.EmptyTheFolder_Error, Integer)
				Trace.TraceError("Error : " + ewex.ToString())
				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", GetType(FileSystem).ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString()))
				Throw ewex

			End Try

			Dim directory As String = ""
			Try
				If System.IO.Directory.Exists(path) Then
					For Each directory In System.IO.Directory.GetDirectories(path)
						System.IO.Directory.Delete(directory, True)
					Next directory
				End If

			Catch ex As System.Exception
				Dim ewex As New WindowsApplicationException(
				"Une erreur est survenue durant la suppression d'un sous dossier", ex)
				ewex.Data.Add("directory", directory)
				ewex.ErrorNumber = CType(enuExceptionNumber.EmptyTheFolder_Error, Integer)
				Trace.TraceError("Error : " + ewex.ToString())
				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", GetType(FileSystem).ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString()))
				Throw ewex

			End Try

			System.Diagnostics.Trace.Unindent()
			System.Diagnostics.Trace.WriteLine(String.Format("END : {0} : {1}", GetType(FileSystem).ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString()))

		End Sub

		''' <summary>
		''' Creates the folder together with any missing parents; an existing folder is left
		''' untouched.
		''' </summary>
		Public Shared Sub MakeSureDirectoryExist(ByVal directoryPath As String)
			System.Diagnostics.Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(FileSystem).ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString()))
			System.Diagnostics.Trace.Indent()

			System.Diagnostics.Trace.TraceInformation(String.Format("Parameter {0} : {1}", "directoryPath", directoryPath))

			Try

				If Not System.IO.Directory.Exists(directoryPath) Then
					System.IO.Directory.CreateDirectory(directoryPath)
				End If

			Catch ex As System.Exception
				Dim ewex As New WindowsApplicationException(
				"Une erreur est survenue durant la création d'un dossier", ex)
				ewex.Data.Add("directoryPath", directoryPath)
				ewex.ErrorNumber = CType(enuExceptionNumber.MakeSureDirectoryExist_Error, Integer)
				Trace.TraceError("Error : " + ewex.ToString())
				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", GetType(FileSystem).ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString()))
				Throw ewex
			End Try
			System.Diagnostics.Trace.Unindent()
			System.Diagnostics.Trace.WriteLine(String.Format("END : {0} : {1}", GetType(FileSystem).ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString()))

		End Sub

#End Region

#Region "Enum Number Error"

		''' <summary>
		''' Codes stored in the ErrorNumber of raised exceptions; EmptyTheFolder uses the same code
		''' for both file and subfolder failures.
		''' </summary>
		Private Enum enuExceptionNumber
			FileCopy_Error = 2001603
			EmptyTheFolder_Error = 2001604
			MakeSureDirectoryExist_Error = 2001605
			ExtractFile_Error = 2001626
		End Enum


#End Region

	End Class
End Namespace
