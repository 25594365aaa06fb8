' Runs one assigned unit of an Outlook exercise through the lifecycle hooks it overrides from
' AssignedUnitModel. PreInit checks the application and dialog state, saves user settings and
' shows the inbox. Init copies a resource file to the personal folder and fills a test folder
' under the inbox with mail items. InitComplete adjusts the folder's view and empties the inbox,
' and PreTest checks that folder and an item keyed "mail-2". Test scores the learner by whether a
' file exists in the personal folder, and TestComplete restores the settings saved in PreInit and
' closes the attachment's file. Each phase returns the first non-Ok ReadyState it meets, and any
' unexpected exception is wrapped in a WindowsApplicationException that carries that phase's
' number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Common.My.Resources
Imports Microsoft.Office.Interop.Outlook
Imports System.Reflection
Imports PE = Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.My.Component
Imports Tool = Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools


Friend Class AU7x5108
	Inherits AssignedUnitModel

#Region "  Attributes  "

	''' <summary>
	''' Shared between phases: PreInit passes it to QuickSearchDialogBox and SaveParamUser, and
	''' TestComplete later hands the same instance to RestoreParamUser, so both phases must run on
	''' the same object.
	''' </summary>
	Private pioUserParameters As New UserParameters
	''' <summary>
	''' Init creates and fills the test folder through this manager, and PreTest looks the folder up
	''' again with the same inbox and Resources arguments.
	''' </summary>
	Private pioJalralorManager As New JalralorFolderManager
	''' <summary>
	''' Supplies the explorer display, control execution and folder emptying helpers used across the
	''' phases.
	''' </summary>
	Private pioCommon As New Tool.Common
	''' <summary>
	''' Set to the current time at the start of InitComplete's work.
	''' </summary>
	Private dDateInit As DateTime

#End Region

#Region "  Property "

	Public Overrides ReadOnly Property Guid() As System.Guid
		Get

		End Get
	End Property

	''' <summary>
	''' Init, InitComplete and isDocumentSaved read SourceFilePath and FullPersonalPath from this
	''' value, so it must be assigned before Init runs; if it is Nothing, the member access throws
	''' and is reported under that phase's error number.
	''' </summary>
	Protected Property Paths() As Component.Paths
		Get
			Return pioPaths
		End Get
		Set(ByVal value As Component.Paths)
			pioPaths = value
		End Set
	End Property

#End Region

#Region "  Methods "

	''' <summary>
	''' Each check runs only if every earlier one returned Ok. On the first failure its ReadyState
	''' goes back unchanged, and no settings are saved and no explorer is shown.
	''' </summary>
	Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
		Try
			Dim pioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

			' The application is validated before the open-dialog check and before CommonTasks,
			' which takes the process name from Resources.
			pioReadyState = PE.PreInit.IsValidApplication(Resources)
			If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Return pioReadyState
			End If

			pioReadyState = PE.PreInit.IsDialogBoxClosed(Resources)
			If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Return pioReadyState
			End If

			' Recherche du nom de la boite de dialogue dans le fichier d'ID
			PE.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)

			pioReadyState = PE.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
			If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Return pioReadyState
			End If

			'sauvegarde des parametres utilisateur
			PE.PreInit.SaveParamUser(pioUserParameters, Resources)
			' Runs after SaveParamUser, so the saved settings reflect Outlook as it was before the
			' inbox explorer is opened maximized.
			pioCommon.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized, Resources)

			PE.PreInit.FinalTasks(Resources)

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw
		Catch ex As Exception
			Dim pioException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
			pioException.ErrorNumber = enuExceptionNumber.AU7x5108_PreInit_Error
			Trace.TraceError("Error : " & pioException.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw pioException
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

		' On success the result comes from the base class rather than a fixed Ok.
		Return MyBase.PreInit()
	End Function

	''' <summary>
	''' The steps run in a fixed order: copy the resource file, create the test folder, fetch it,
	''' fill it from the unit's data, then display it. The folder is created before it is looked up
	''' so the lookup has something to find.
	''' </summary>
	Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim pioFolder As MAPIFolder = Nothing

		TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

		Dim pioFolderInfos As Client.Plugin.Base.Component.FolderInfos
		Dim pioFileInfos As Client.Plugin.Base.Component.FileInfos
		Dim pioFolderInfosList As Collections.Generic.List(Of Client.Plugin.Base.Component.FolderInfos)

		Try

			' Copie du fichier ressource dans le dossier "Mes documents"
			pioFolderInfos = New Client.Plugin.Base.Component.FolderInfos

			' The source folder comes from Paths and the destination is the personal folder, which
			' is also where isDocumentSaved later looks.
			pioFolderInfos.SourceFolder = Paths.SourceFilePath
			pioFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

			' One FileInfos pairs a source name with a destination name, so the file can be
			' renamed as it is copied.
			pioFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
			pioFolderInfos.FileInfosList.Add(pioFileInfos)

			Client.Plugin.Base.Component.FileSystem.FileCopy(pioFolderInfos)

			' création du répertoire des mails de test
			pioJalralorManager.createJalralorFolder(OlDefaultFolders.olFolderInbox, Resources)
			'recuperation du répertoire cible
			pioFolder = pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderInbox, Resources)

			'parcours du fichier AU.XML et création des mails en fonction des infos récupéré.
			pioJalralorManager.createJalralorItems(pioFolder, Resources, Paths)

			'retour sur le dossier de test
			pioCommon.displayFolder(pioFolder)

			PE.Init.FinalTasks(Resources)

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw
		Catch ex As Exception
			Dim pioException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			pioException.ErrorNumber = enuExceptionNumber.AU7x5108_Init_Error
			Trace.TraceError("Error : " & pioException.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw pioException
		Finally
			' These references are cleared whether the phase succeeds or throws.
			pioFolderInfos = Nothing
			pioFileInfos = Nothing
			pioFolderInfosList = Nothing
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "Init")

		Return MyBase.Init()
	End Function

	Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim pioMailItem As MailItem = Nothing
		Dim pioControl As Microsoft.Office.Core.CommandBarControl = Nothing
		Dim bStatus As Boolean
		Dim sViewName As String


		TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

		Try

			'Enregistrement de la date d'inialisation de la classe
			dDateInit = Now

			' la vue doit pouvoir être modifiée en fonction des choix ou des vues personnalisées(l'élève doit avoir en signe distinctif, JALRALOR + nom de la vue qu'il n'aura pas le droit de modifier) 
			sViewName = PE.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView.Name
			' The current view is copied as "JALRALOR" for everyone using this folder and
			' applied, so collapsing the groups below changes the copy and not the learner's
			' own view.
			PE.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView.Copy("JALRALOR", OlViewSaveOption.olViewSaveOptionThisFolderEveryone)
			' Views.Item looks the copied view up by its name, so the Copy call above must succeed
			' first.
			PE.ApplicationManager.Application.ActiveExplorer.CurrentFolder.Views.Item("JALRALOR").Apply()

			' Réduire les groupes
			pioControl = PE.ApplicationManager.Application.ActiveExplorer.CommandBars.FindControl(Missing.Value, 7623, Missing.Value, Missing.Value)

			' Control 7623 is tried first. The 7626 lookup happens only when 7623 was found and
			' executeControl returned False. If 7623 is not found at all, nothing runs. For
			' example, 7623 found and returning True ends the block, while 7623 found and
			' returning False leads to a lookup of 7626, which runs only if it exists.
			If Not (pioControl Is Nothing) Then
				bStatus = pioCommon.executeControl(pioControl)
				If bStatus = False Then
					pioControl = PE.ApplicationManager.Application.ActiveExplorer.CommandBars.FindControl(Missing.Value, 7626, Missing.Value, Missing.Value)
					If Not (pioControl Is Nothing) Then
						bStatus = pioCommon.executeControl(pioControl)
					End If
				End If
			End If

			' This re-applies the learner's original view by the name saved earlier, which
			' leaves "JALRALOR" as a saved view on the folder.
			PE.ApplicationManager.Application.ActiveExplorer.CurrentFolder.Views.Item(sViewName).Apply()

			' Vider la boîte de réception
			pioCommon.emptyTheFolder(Resources, Paths)

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw
		Catch ex As Exception
			Dim pioException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			pioException.ErrorNumber = enuExceptionNumber.AU7x5108_InitComplete_Error
			Trace.TraceError("Error : " & pioException.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw pioException
		Finally
			' The command bar control reference is dropped on both success and failure.
			pioControl = Nothing
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

		Return MyBase.InitComplete()
	End Function

	''' <summary>
	''' The checks run in order and the first non-Ok ReadyState is returned. Outlook is activated
	''' before the folder is examined, and the item checks all use the one folder fetched here.
	''' </summary>
	Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

		Dim pioFolder As MAPIFolder = Nothing
		Dim pioMailItemResponse As MailItem = Nothing

		TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

		Try

			Dim pioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState


			pioReadyState = PE.PreTest.CommonTasks(Resources)
			If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Return pioReadyState
			End If

			pioReadyState = PE.PreTest.hasExplorer(Resources)
			If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Return pioReadyState
			End If

			PE.ApplicationManager.Activate(False)

			' récupère les dossiers JALRALOR (pour infos de test)
			pioFolder = pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderInbox, Resources)
			' Existence is checked before the active-folder, item-count and "mail-2" checks,
			' because those all use pioFolder.
			pioReadyState = PE.PreTest.JalralorFolderExists(pioFolder, Resources)
			If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Return pioReadyState
			End If
			pioReadyState = PE.PreTest.isJalralorFolderActive(pioFolder, Resources)
			If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Return pioReadyState
			End If

			' compte le nb d'items du répertoire JALRALOR
			pioReadyState = PE.PreTest.isJalralorFolderNumberItemsCorrect(pioFolder, Resources)
			If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Return pioReadyState
			End If

			' pré-test de la présence du mail-2
			pioReadyState = PE.PreTest.hasCorrectItemInFolder("mail-2", pioFolder, Resources, True)
			' The "mail-2" pre-test is the last gate. Passing it leads to the base class's PreTest
			' result.
			If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Return pioReadyState
			End If

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw
		Catch ex As Exception
			Dim pioException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
			pioException.ErrorNumber = enuExceptionNumber.AU7x5108_PreTest_Error
			Trace.TraceError("Error : " & pioException.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw pioException
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

		Return MyBase.PreTest()
	End Function

	''' <summary>
	''' result is replaced with a new Result before anything else, so the caller never sees a Result
	''' left over from an earlier call. The score is all or nothing: 0 or 100.
	''' </summary>
	Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

		Dim pioMailItemResponse As MailItem = Nothing
		Dim pioWordApplication As Object = Nothing

		TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
		result = New Client.Plugin.Interfaces.AssignedUnit.Result

		Try

			' Vérifier que le document a bien été sauvegardé dans le répertoire personnel des fichiers écrits par l'élève
			If Not isDocumentSaved() Then
				' A failed check is reported only through the score and the Html_Response_A
				' message. The ReadyState returned is still Ok, because the test ran and only the
				' answer failed.
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_A")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			Else
				' Reached when isDocumentSaved returns True, which gives full marks and the shared
				' well-done message.
				result.Score = 100
				result.Message = Resources.HtmlWellDone
			End If


		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw
		Catch ex As Exception
			Dim pioException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
			pioException.ErrorNumber = enuExceptionNumber.AU7x5108_Test_Error
			Trace.TraceError("Error : " & pioException.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw pioException
		Finally
			pioWordApplication = Nothing
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "Test")

		' Test always returns Ok on success rather than calling the base class.
		Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
	End Function

	''' <summary>
	''' This phase restores what PreInit saved and then closes the file that goes with the mail-2
	''' attachment. A non-Ok state from either check stops it before FinalTasks.
	''' </summary>
	Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim pioMailItemResponse As MailItem = Nothing

		TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

		Try

			Dim pioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
			pioReadyState = PE.TestComplete.CommonTasks(Resources)
			If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Return pioReadyState
			End If

			PE.TestComplete.RestoreParamUser(pioUserParameters, Resources)

			' The name takes two lookups: the key "mail-2_property_fileattachment" yields another
			' key, and that key's value is the file name. Every ".docx" is then removed, so a
			' value of "Report.docx" passes "Report" to CloseFile.
			pioReadyState = PE.TestComplete.CloseFile(Resources.GetStringValue(Resources.GetStringValue("mail-2_property_fileattachment")).Replace(".docx", ""), Resources)
			If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Return pioReadyState
			End If

			' Reached only after both CommonTasks and CloseFile return Ok.
			PE.TestComplete.FinalTasks(Resources)

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw
		Catch ex As Exception
			Dim pioException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
			pioException.ErrorNumber = enuExceptionNumber.AU7x5108_TestComplete_Error
			Trace.TraceError("Error : " & pioException.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw pioException
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

		Return MyBase.TestComplete()
	End Function

	''' <summary>
	''' Combines the personal folder from Paths with the File_DestinationName_1 resource and returns
	''' whether that file exists. If it is missing the result is False. Failures in Paths or
	''' Resources are wrapped under this method's own error number.
	''' </summary>
	Public Function isDocumentSaved() As Boolean
		Dim pioMailItem As MailItem = Nothing

		TraceHelp.DebutTrace(Me.GetType.ToString, "isDocumentSaved")

		Try

			If IO.File.Exists(System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))) = False Then
				Return False
			End If
		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "isDocumentSaved")
			Throw
		Catch ex As Exception
			Dim pioException As New WindowsApplicationException("Une erreur est survenue durant la phase isDocumentSaved de la classe : " & Me.GetType.ToString, ex)
			pioException.ErrorNumber = enuExceptionNumber.AU7x5108_isDocumentSaved_Error
			Trace.TraceError("Error : " & pioException.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "isDocumentSaved")
			Throw pioException
		Finally
			pioMailItem = Nothing
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "isDocumentSaved")
		Return True

	End Function

#End Region

#Region "  Enums "

	''' <summary>
	''' These numbers go on the wrapped exceptions, one per method, so a logged error shows which
	''' phase failed.
	''' </summary>
	Friend Enum enuExceptionNumber As Integer
		AU7x5108_PreInit_Error = 2224182
		AU7x5108_Init_Error = 2224183
		AU7x5108_InitComplete_Error = 2224184
		AU7x5108_PreTest_Error = 2224185
		AU7x5108_Test_Error = 2224186
		AU7x5108_TestComplete_Error = 2224187
		AU7x5108_isDocumentSaved_Error = 2224488
	End Enum

#End Region

End Class
