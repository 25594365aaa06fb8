' Runs one Outlook exercise through the host's lifecycle phases. PreInit checks Outlook and saves
' the user's settings. Init copies a resource file and builds a folder of tagged mails under the
' Inbox, and InitComplete deals with any "mail-3" already in Deleted Items. Test grades the user's
' work by looking up items by tag, and TestComplete restores the saved settings and handles
' "mail-3" again. The phases share the tool objects held in fields, and each phase rethrows
' WindowsApplicationException unchanged while wrapping any other exception with a phase-specific
' number from the enum.
Option Strict On
Option Explicit On 

Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions.SystemApplicationException
Imports Jalralor.Editions.Common.Exceptions.WindowsApplicationException
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Friend Class AU7x4114
	Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

	''' <summary>
	''' Filled during PreInit by QuickSearchDialogBox and SaveParamUser, and read back by
	''' RestoreParamUser in TestComplete, so this same instance must live across all phases.
	''' </summary>
	Private pioUserParameters As New Tools.UserParameters
	''' <summary>
	''' Creates the exercise folder and looks up its tagged items; Init, InitComplete, PreTest, Test
	''' and TestComplete all go through it.
	''' </summary>
	Private pioJalralorManager As New Tools.JalralorFolderManager
	Private pioCommon As New Tools.Common
	Private pioDialogBox As New Tools.DialogBox

	Public Overrides ReadOnly Property Guid() As Guid
		Get
			Return New Guid
		End Get
	End Property

	''' <summary>
	''' Exposes the inherited pioPaths as the Outlook component's Paths type. The getter's CType
	''' throws InvalidCastException if pioPaths holds another Paths type, and the calling phase then
	''' wraps that as its own error.
	''' </summary>
	Protected Property Paths() As Component.Paths
		Get
			Return CType(Me.pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component.Paths)
		End Get
		Set(ByVal Value As Component.Paths)
			Me.pioPaths = Value
		End Set
	End Property


	''' <summary>
	''' Each check returns its ReadyState at once when it is not Ok, which skips the remaining steps
	''' and the base PreInit. Only a run where every check passes reaches MyBase.PreInit.
	''' </summary>
	Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
		Trace.WriteLine("DEBUT function " + Me.GetType().ToString + ".PreInit")
		Trace.Indent()

		Try
			'Vérification que l'application Outlook existe sur le poste
			Dim rsResult As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
			If rsResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Return rsResult
			End If


			rsResult = My.Component.PreInit.IsDialogBoxClosed(Resources)
			If rsResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Return rsResult
			End If

			' Runs between the dialog check and CommonTasks, and receives the same
			' pioUserParameters that SaveParamUser later stores.
			My.Component.PreInit.QuickSearchDialogBox(Me.pioUserParameters)

			'Test si l'application est lancée
			rsResult = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
			If rsResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Return rsResult
			End If

			' Runs after CommonTasks and before the Inbox explorer is changed; what it stores in
			' pioUserParameters is what TestComplete later restores.
			My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

			pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, _
			Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

			My.Component.PreInit.FinalTasks(Resources)

		Catch wae As WindowsApplicationException
			' A WindowsApplicationException raised by a helper already carries its own
			' ErrorNumber, so it is passed on as is instead of being wrapped again.
			Throw

		Catch ex As Exception
			' Any other failure is wrapped with the PreInit number from enuExceptionNumber and
			' traced before being thrown. The Finally block still unindents the trace on every
			' path, including the early returns.
			Dim clExceptionToThrow As New WindowsApplicationException( _
							"Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString, ex)
			clExceptionToThrow.ErrorNumber = CInt(enuExceptionNumber.AU7x4114_PreInit_Error)
			Trace.TraceError("Error : " + clExceptionToThrow.ToString)

			Throw clExceptionToThrow

		Finally
			Trace.Unindent()
			Trace.WriteLine("FIN function " + Me.GetType().ToString + ".PreInit")
		End Try

		Return MyBase.PreInit()
	End Function

	''' <summary>
	''' The steps run in a fixed order: the resource file is copied first, then the exercise folder
	''' is created under the Inbox, looked up, filled with items from Paths, and displayed.
	''' </summary>
	Public Overrides Function Init() As Base.AssignedUnit.ReadyState
		Dim clFolderInfos As Client.Plugin.Base.Component.FolderInfos = Nothing
		Dim clFileInfos As Client.Plugin.Base.Component.FileInfos = Nothing
		Dim miMapiFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

		Trace.WriteLine("DEBUT function " + Me.GetType().ToString + ".Init")
		Trace.Indent()

		Try
			'Configuration des dossiers sources et destinations (pas de sous dossiers)
			clFolderInfos = New Client.Plugin.Base.Component.FolderInfos
			' One source folder is mapped to one destination, with a single file entry named by
			' the File_SourceName_1 and File_DestinationName_1 resources.
			clFolderInfos.SourceFolder = Paths.SourceFilePath
			clFolderInfos.DestinationFolder = Paths(Resources)

			'Configuration du fichier ï¿½ copier
			clFileInfos = New Client.Plugin.Base.Component.FileInfos( _
			Resources.GetStringValue("File_SourceName_1"), _
			Resources.GetStringValue("File_DestinationName_1"))

			'Ajoute le fichier ï¿½ la liste
			clFolderInfos.FileInfosList.Add(clFileInfos)

			'Copie le fichier et crï¿½e l'arborescence
			Client.Plugin.Base.Component.FileSystem.FileCopy(clFolderInfos)

			'création du mednot principal
			pioJalralorManager.createJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Resources)

			'création des mails dans le dossier principal
			miMapiFolder = pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Resources)
			' Items go into the folder returned just above, so createJalralorFolder must run
			' first or there is no folder to fill.
			pioJalralorManager.createJalralorItems(miMapiFolder, Resources, Paths)

			' Leaves the explorer on the freshly filled folder once the items are in place.
			pioCommon.displayFolder(miMapiFolder)
			My.Component.Init.FinalTasks(Resources)

		Catch wae As WindowsApplicationException
			Throw

		Catch ex As Exception
			Dim clExceptionToThrow As New WindowsApplicationException( _
				"Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString, ex)
			clExceptionToThrow.ErrorNumber = CInt(enuExceptionNumber.AU7x4114_Init_Error)
			Trace.TraceError("Error : " + clExceptionToThrow.ToString)

			Throw clExceptionToThrow

		Finally
			Trace.Unindent()
			Trace.WriteLine("FIN function " + Me.GetType().ToString + ".Init")

			' The locals are cleared in Finally, so the references are dropped on success and on
			' failure alike.
			clFolderInfos = Nothing
			clFileInfos = Nothing
			miMapiFolder = Nothing
		End Try

		Return MyBase.Init()
	End Function

	''' <summary>
	''' Sets up the starting state that Test relies on. A "mail-3" found in Deleted Items is handed
	''' to deleteObject, because Test treats a "mail-3" in Deleted Items as the sign of success.
	''' </summary>
	Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
		Dim ccbc As Microsoft.Office.Core.CommandBarControl = Nothing
		Dim moFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
		Dim miMailItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing
		moFolder = Nothing

		Trace.WriteLine("DEBUT function " + Me.GetType().ToString + ".InitComplete")
		Trace.Indent()

		Try
			'Ouverture du dossier des éléments supprimés
			moFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems)

			'Mise tagguï¿½ï¿½ de dï¿½part
			miMailItem = CType(pioJalralorManager.getObjectTaggedFromFolder("mail-3", moFolder), Microsoft.Office.Interop.Outlook.MailItem)
			If Not miMailItem Is Nothing Then
				pioCommon.deleteObject(miMailItem)
			End If

			'Activation de l'accusï¿½ï¿½ de rï¿½ï¿½ception
			ccbc = CType(My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.FindControl(, 31289), Microsoft.Office.Core.CommandBarPopup).Controls.Item(1)
			' FindControl returns Nothing when no control has that id. The CType then yields
			' Nothing, the .Controls access above throws, and the error is wrapped as the
			' InitComplete error; otherwise the popup's first control is executed.
			ccbc.Execute()

			'vide le dossier Outlook
			pioCommon.emptyTheFolder(Resources, Paths)

		Catch wae As WindowsApplicationException
			Throw

		Catch ex As Exception
			Dim clExceptionToThrow As New WindowsApplicationException( _
				"Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString, ex)
			clExceptionToThrow.ErrorNumber = CInt(enuExceptionNumber.AU7x4114_InitComplete_Error)
			Trace.TraceError("Error : " + clExceptionToThrow.ToString)

			Throw clExceptionToThrow

		Finally
			Trace.Unindent()
			Trace.WriteLine("FIN function " + Me.GetType().ToString + ".InitComplete")
		End Try

		Return MyBase.InitComplete()
	End Function

	''' <summary>
	''' Besides the common checks and an open explorer, this phase requires the exercise folder made
	''' in Init to still exist. Any non-Ok result is returned at once and skips the base PreTest.
	''' </summary>
	Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
		Dim moFolderRef As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
		Dim miMailItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing
		Trace.WriteLine("DEBUT function " + Me.GetType().ToString + ".PreTest")
		Trace.Indent()

		Try
			'Procedures de tests communes a tous les modules.
			Dim rsResult As ReadyState = My.Component.PreTest.CommonTasks(Resources)
			If rsResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Return rsResult
			End If

			'Vérification de l'existence de la fenetre Explorer
			rsResult = My.Component.PreTest.hasExplorer(Resources)
			If rsResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Return rsResult
			End If

			'Activation OUTLOOK
			My.Component.ApplicationManager.Activate()

			'Existance du mednot
			moFolderRef = pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Resources)
			' Outlook is activated before the lookup, and the lookup result is handed straight to
			' JalralorFolderExists, which turns it into the ReadyState.
			rsResult = My.Component.PreTest.JalralorFolderExists(moFolderRef, Resources)
			If rsResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Return rsResult
			End If


		Catch wae As WindowsApplicationException
			Throw

		Catch ex As Exception
			Dim clExceptionToThrow As New WindowsApplicationException( _
				"Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString, ex)
			clExceptionToThrow.ErrorNumber = CInt(enuExceptionNumber.AU7x4114_PreTest_Error)
			Trace.TraceError("Error : " + clExceptionToThrow.ToString)

			Throw clExceptionToThrow

		Finally
			Trace.Unindent()
			Trace.WriteLine("FIN function " + Me.GetType().ToString + ".PreTest")
		End Try

		Return MyBase.PreTest()
	End Function

	''' <summary>
	''' Reports its grade through result. Every graded outcome, pass or fail, returns ReadyState Ok,
	''' so a wrong answer shows only as Score 0 with a message; this method otherwise only throws.
	''' </summary>
	Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
		Dim moMapiFolder As Microsoft.Office.Interop.Outlook.MAPIFolder
		Dim moMapiFolder2 As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
		Dim currentObject As Object = Nothing
		moMapiFolder = Nothing

		Trace.WriteLine("DEBUT function " + Me.GetType().ToString + ".Test")
		Trace.Indent()

		' Created before the Try, so the caller's variable holds a fresh Result even when a lookup
		' throws.
		result = New Interfaces.AssignedUnit.Result

		Try
			moMapiFolder = pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Resources)

			'Gestion des items prï¿½sents dans le dossier outlook/dossiers JALRALOR
			'Recherche si le mail-3 est toujï¿½ï¿½ prï¿½sent
			currentObject = pioJalralorManager.getObjectTaggedFromFolder("mail-3", moMapiFolder)
			' The checks run in a fixed order and the first failure decides the message. "mail-3"
			' still in the exercise folder gives Html_Response_A, ahead of every other check.
			If Not currentObject Is Nothing Then
				' Item renommï¿½ï¿½ ==> erreur
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_A")
				Return New ReadyState(ReadyState.EnuReadyState.Ok)
			End If

			' Checks tags mail-1, mail-2 and mail-4 to mail-8, seven items in all. If mail-5 was
			' removed along with mail-3, for example, the loop stops at i = 5 with
			' Html_Response_D.
			For i As Integer = 1 To 8
				If Not (i = 3) Then
					' Teste si le mail-i existe
					currentObject = pioJalralorManager.getObjectTaggedFromFolder("mail-" & CStr(i), moMapiFolder)
					If currentObject Is Nothing Then
						'Item ï¿½ï¿½ supprimer ==> erreur
						result.Score = 0
						result.Message = Resources.GetStringValue("Html_Response_D")
						Return New ReadyState(ReadyState.EnuReadyState.Ok)
					End If
				End If
			Next i

			'Recherche de la prï¿½sence du mail-3 dans le dossier des éléments supprimés
			moMapiFolder2 = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems)
			currentObject = pioJalralorManager.getObjectTaggedFromFolder("mail-3", moMapiFolder2)
			' Reached only when mail-3 has left the exercise folder and the seven others remain.
			' No "mail-3" in Deleted Items gives Html_Response_C.
			If currentObject Is Nothing Then
				'Item partiellement supprimï¿½ ==> erreur
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_C")
				Return New ReadyState(ReadyState.EnuReadyState.Ok)
			Else
				' Folder paths are compared after ToLower, so "Deleted Items" and "deleted items"
				' count as the same folder. The user must also be left viewing Deleted Items, or
				' the result is Html_Response_B.
				If Not (My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.FolderPath.ToLower = moMapiFolder2.FolderPath.ToLower) Then
					result.Score = 0
					result.Message = Resources.GetStringValue("Html_Response_B")
					Return New ReadyState(ReadyState.EnuReadyState.Ok)
				Else
					' Full marks come only when all four checks pass in turn.
					result.Score = 100
					result.Message = Resources.HtmlWellDone
				End If
			End If


		Catch wae As WindowsApplicationException
			Throw

		Catch ex As Exception
			Dim clExceptionToThrow As New WindowsApplicationException( _
				"Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString, ex)
			clExceptionToThrow.ErrorNumber = CInt(enuExceptionNumber.AU7x4114_Test_Error)
			Trace.TraceError("Error : " + clExceptionToThrow.ToString)

			Throw clExceptionToThrow

		Finally
			Trace.Unindent()
			Trace.WriteLine("FIN function " + Me.GetType().ToString + ".Test")
		End Try

		' Reached only after the 100-point case, since every failing case has already returned
		' inside the Try.
		Return New ReadyState(ReadyState.EnuReadyState.Ok)
	End Function

	''' <summary>
	''' When ProgIdType.Get finds no such ProgID, the whole block is skipped and only the base
	''' TestComplete runs. A non-Ok result from CommonTasks returns before RestoreParamUser is
	''' called.
	''' </summary>
	Public Overrides Function TestComplete() As ReadyState
		Dim moFolder As Microsoft.Office.Interop.Outlook.MAPIFolder
		Dim miMailItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing
		moFolder = Nothing

		Trace.WriteLine("DEBUT function " + Me.GetType().ToString + ".TestComplete")
		Trace.Indent()

		Try
			'TestComplete uniquement si Office 2007 ou suppï¿½ï¿½rieur
			If Not Tools.ProgIdType.Get("Outlook.Application.12") Is Nothing Then
				'Vï¿½ï¿½rifications communes ï¿½a tous les composants Outlook 2007
				Dim rsResult As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
				If rsResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
					Return rsResult
				End If

				'Restitiution des paramï¿½tres utilisateurs
				My.Component.TestComplete.RestoreParamUser(pioUserParameters)

				'Ouverture du dossier des éléments supprimés
				moFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems)

				'Recherche si la mail-3 est toujï¿½ï¿½ prï¿½sent	
				miMailItem = CType(pioJalralorManager.getObjectTaggedFromFolder("mail-3", moFolder), Microsoft.Office.Interop.Outlook.MailItem)

				' Repeats the InitComplete step: the "mail-3" that a successful run leaves in
				' Deleted Items is handed to deleteObject.
				If Not miMailItem Is Nothing Then
					pioCommon.deleteObject(miMailItem)
				End If

				'Procï¿½dure de finalisation commune a tous les composants Microsoft Outlook 2007
				My.Component.TestComplete.FinalTasks(Resources)
			End If

		Catch wae As WindowsApplicationException
			Throw

		Catch ex As Exception
			Dim clExceptionToThrow As New WindowsApplicationException( _
				"Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString, ex)
			clExceptionToThrow.ErrorNumber = CInt(enuExceptionNumber.AU7x4114_TestComplete_Error)
			Trace.TraceError("Error : " + clExceptionToThrow.ToString)

			Throw clExceptionToThrow

		Finally
			Trace.Unindent()
			Trace.WriteLine("FIN function " + Me.GetType().ToString + ".TestComplete")
		End Try

		Return MyBase.TestComplete()
	End Function
	''' <summary>
	''' Holds one error number per phase, in consecutive values. Each is set as ErrorNumber on the
	''' wrapping exception, so a logged error names the phase that failed.
	''' </summary>
	Friend Enum enuExceptionNumber
		AU7x4114_PreInit_Error = 2043816
		AU7x4114_Init_Error = 2043817
		AU7x4114_InitComplete_Error = 2043818
		AU7x4114_PreTest_Error = 2043819
		AU7x4114_Test_Error = 2043820
		AU7x4114_TestComplete_Error = 2043821
	End Enum
End Class
