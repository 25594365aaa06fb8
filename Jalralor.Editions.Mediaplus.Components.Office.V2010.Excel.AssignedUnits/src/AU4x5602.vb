#Region "Imports"

Imports JALRALOR.Editions.Common.Exceptions
Imports System.IO
Imports Microsoft.Office.Interop
Imports JALRALOR.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports JALRALOR.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.My


#End Region

Friend Class AU4x5602
	Inherits AssignedUnitModel
#Region "Members"

	''' <summary>
	''' There is one error number per phase. Each is set on the WindowsApplicationException
	''' built in that phase's general Catch.
	''' </summary>
	Private Enum enuExceptionNumber
		AU4x5602_PreInit_Error = 2179939
		AU4x5602_Init_Error = 2179940
		AU4x5602_InitComplete_Error = 2179941
		AU4x5602_PreTest_Error = 2179942
		AU4x5602_Test_Error = 2179943
		AU4x5602_TestComplete_Error = 2179944
	End Enum

	''' <summary>
	''' This is filled in PreInit and passed back to RestoreParamUser in TestComplete.
	''' </summary>
	Private pioUserParameters As Tools.UserParameters
	Private pioProcessInfo As ProcessStartInfo

#End Region

#Region "Propriétés"
	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
			Return New System.Guid
		End Get
	End Property

	Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths
		Get
			Return pioPaths
		End Get
		Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths)
			pioPaths = Value
		End Set
	End Property

#End Region

#Region "Constructeurs"

#End Region

#Region "Méthodes Public PlugIn"

	Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

		' Trace de debut d'execution
		TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

		' A WindowsApplicationException is rethrown unchanged. Any other exception is wrapped
		' with this phase's error number. Both paths call FinTrace first, so every DebutTrace
		' is closed even on failure.
		Try

			' Recuperation de la valeur de retour
			Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
			' Controle du résultat
			If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' Trace de fin de la prise de controle des applications
				TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return oReadyState
			End If

			' Execution des tâche génériques de PreInit
			My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

			' Sauvegarde de l'environnement utilisateur
			pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

		Catch ex As WindowsApplicationException

			' Trace de fin de la prise de controle des applications
			TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw

		Catch ex As Exception

			' Traitement des cas généraux
			Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
			oException.ErrorNumber = enuExceptionNumber.AU4x5602_PreInit_Error
			Trace.TraceError(("Error : " & oException.ToString))

			' Trace de fin de la prise de controle des applications
			TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

			Throw oException
		End Try

		' Trace de fin de la prise de controle des applications
		TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

		' Appel la méthode héritée
		Return MyBase.PreInit()
	End Function ' PreInit

	Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

		Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
		Dim oFileInfos As FileInfos = Nothing
		Dim oFolderInfos As FolderInfos = Nothing

		' Trace de debut d'execution
		TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

		Try

			' Creation des structures d'infos que l'on renseigne avec les valeurs de la papier
			oFolderInfos = New FolderInfos
			oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
			oFolderInfos.DestinationFolder = Me.Paths(Resources)
			' File_DestinationName_1 is also used to open the workbook here and to find it in
			' PreTest. All of these must refer to the same file name.
			oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
			oFolderInfos.FileInfosList.Add(oFileInfos)

			' Copie sur le poste de l'utilisateur
			Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

			' Ouverture du classeur 
			oWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
			' Focus sur le classeur ouvert
			CType(oWorkbook, Microsoft.Office.Interop.Excel._Workbook).Activate()

			' Maximise la fenêtre
			If oWorkbook IsNot Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized

			' On exécute la méthode FinalTask()
			My.Component.Init.FinalTasks(Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(Path.Combine(Me.Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

		Catch ex As WindowsApplicationException

			' Trace de fin de la prise de controle des applications
			TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw

		Catch ex As Exception

			' Traitement des cas généraux
			Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			oException.ErrorNumber = enuExceptionNumber.AU4x5602_Init_Error
			Trace.TraceError(("Error : " & oException.ToString))

			' Trace de fin de la prise de controle des applications
			TraceHelp.FinTrace(Me.GetType.ToString, "Init")

			Throw oException

		Finally

			oWorkbook = Nothing
			oFileInfos = Nothing
			oFolderInfos = Nothing
		End Try

		' Trace de fin de la prise de controle des applications
		TraceHelp.FinTrace(Me.GetType.ToString, "Init")

		' Appel la méthode héritée
		Return MyBase.Init
	End Function ' Init

	Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

		Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing ' Objet Workbook de l'application

		' Trace de debut d'execution
		TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

		Try

			' Gestion du fichier de solution
			oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

			' Each row is a sheet index and a cell address. Sheet 1, cell E91 must match the
			' IsCommentOK call in PreTest, or the comment check there will look at the wrong
			' cell.
			Dim valuesToWrite(,) As Object = {{1, "E91"}} ' Nouvelle valeur à ajouter dans le commentaire pour la case E91
			My.Component.InitComplete.CreateComment(Resources, oWorkbook, valuesToWrite)

			' Sélection de la case E1 en fin d'exécution
			valuesToWrite = {{1, "E1"}} ' Cellule à sélectionner en fin d'exécution
			My.Component.InitComplete.ActiveCell(Resources, oWorkbook, valuesToWrite)

			' Sauvegarde du fichier
			My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

		Catch ex As WindowsApplicationException

			' Trace de fin de la prise de controle des applications
			TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw

		Catch ex As Exception

			' Traitement des cas généraux
			Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			oException.ErrorNumber = enuExceptionNumber.AU4x5602_InitComplete_Error
			Trace.TraceError(("Error : " & oException.ToString))

			' Trace de fin de la prise de controle des applications
			TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

			Throw oException

		Finally
			' Nettoyage des objets Excel utilisés
			oWorkbook = Nothing
		End Try

		' Trace de fin de la prise de controle des applications
		TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

		' Appel la méthode héritée
		Return MyBase.InitComplete()
	End Function ' InitComplete

	Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

		Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

		' Trace de debut d'execution
		TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

		Try

			' Recuperation de la valeur de retour des taches génériques
			oReadyState = My.Component.PreTest.CommonTasks(Resources)
			' Controle sir les taches génériques se sont déroulées correctement
			If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' Trace de fin de la prise du test
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				' Renvoi de la valeur de retour de la méthode
				Return oReadyState
			End If

			' Activation de l'application
			My.Component.ApplicationManager.Activate()

			' Vérification que l'utilisateur est en mode Création ou Modification
			oReadyState = My.Component.PreTest.IsInEditMode(Resources)
			' Controles du résultat de la méthode IsInEditMode()
			If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' Trace de fin de la prise du test
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				' Renvoi de la valeur de retour de la méthode
				Return oReadyState
			End If

			' Recherche le classeur cible dans la classe fille Excel
			oReadyState = My.Component.PreTest.GetWorkBook(Resources, oWorkbook, Path.GetFullPath(Path.Combine(Me.Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))

			' Controles du résultat de la méthode GetWorkBook()
			If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' Trace de fin de la prise du test
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				' Renvoi de la valeur de retour de la méthode
				Return oReadyState
			End If

			' Vérifie si le classeur est caché ou non
			oReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))

			' Controles du résultat de la méthode IsWorkBookHide()
			If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' Trace de fin de la prise du test
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				' Renvoi de la valeur de retour de la méthode
				Return oReadyState
			End If

			' Vérifie si le classeur passé en paramètre est actif
			oReadyState = My.Component.PreTest.IsWorkBookActive(Resources, oWorkbook)

			' Controles du résultat de la méthode IsWorkBookActive()
			If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return oReadyState
			End If

			' Methode qui teste le nombre de feuille
			oReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkbook)

			If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return oReadyState
			End If

			' Methode qui teste le nom de la feuille de calcul
			oReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkbook)

			If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return oReadyState
			End If

			' Méthode qui verifie le contenu du commentaire de la cellule
			oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkbook, 1, "E91")

			' Controles du résultat de la méthode IsCommentOK
			If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return oReadyState
			End If


		Catch ex As WindowsApplicationException

			' Trace de fin de la prise du test
			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw

		Catch ex As Exception

			Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
			oException.ErrorNumber = enuExceptionNumber.AU4x5602_PreTest_Error
			Trace.TraceError(("Error : " & oException.ToString))

			' Trace de fin de la prise du test
			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

			Throw oException

		Finally
			' Nettoyage des objets Excel utilisés
			oWorkbook = Nothing
		End Try

		' Trace de fin de la prise du test
		TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

		' Appel la méthode héritée
		Return MyBase.PreTest()
	End Function ' PreTest

	Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

		Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
		Dim oWorkSheetWork As Microsoft.Office.Interop.Excel.Worksheet = Nothing
		Dim oList As Microsoft.Office.Interop.Excel.ListObject = Nothing
		' Initialisation de l'objet Result dans Test() pour important le type
		result = New Client.Plugin.Interfaces.AssignedUnit.Result

		' These lines run before the Try, so a failure here reaches the caller without being
		' wrapped in a WindowsApplicationException carrying AU4x5602_Test_Error.
		oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
		' Première feuille du classeur
		oWorkSheetWork = oWorkBook.Sheets(1)
		' Trace de debut d'exécution
		TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
		Try

			' Contrôle de la présence d'un tableau dans la feuille
			If oWorkSheetWork.ListObjects.Count = 0 Then
				' A failed check still returns Ok. Ok means the grading ran, and the score and
				' message carry the learner's result.
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_A")
				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' Récupère le ListObject si il existe
			oList = getListObject(oWorkSheetWork)
			' Si objet vide
			If oList Is Nothing Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_B")
				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If
			' Contrôle du style de tableau utilisé
			If CType(oList.TableStyle, Microsoft.Office.Interop.Excel.TableStyle).Name <> Resources.GetStringValue("Var_TableStyle") Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_C")
				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' Fin des contrôles
			result.Score = 100
			result.Message = Resources.HtmlWellDone

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw

		Catch ex As Exception
			Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
			oException.ErrorNumber = enuExceptionNumber.AU4x5602_Test_Error
			Trace.TraceError("Error : " & oException.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw oException

		Finally
			' Nettoyage des objets Excel utilisés
			oWorkBook = Nothing
			oWorkSheetWork = Nothing
			oList = Nothing
		End Try
		' Trace de fin de la prise du test
		TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
		' Appel la méthode héritée
		Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
	End Function ' Test

	Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

		Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim oReadyStateTemp As Client.Plugin.Base.AssignedUnit.ReadyState

		' Trace de debut d'execution
		TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

		Try
			' Recuperation de la valeur de retour 
			oReadyState = My.Component.TestComplete.CommonTasks(Resources)
			' Controle si la tache s'est déroulée correctement
			If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' When the previous step was faulty, the files in the working and template
				' folders are closed. The original None state is still returned if
				' that close succeeds. Only a failed close replaces it.
				If oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
					oReadyStateTemp = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
					If oReadyStateTemp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
						' Trace de fin de la prise du test
						TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
						Return oReadyStateTemp
					End If
				End If
				' Trace de fin de la prise du test
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return oReadyState
			End If

			' Vérification que l'utilisateur est en mode Création ou Modification
			oReadyState = My.Component.PreTest.IsInEditMode(Resources)
			' Controles du résultat de la méthode IsInEditMode()
			If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' Trace de fin de la prise du test
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				' Renvoi de la valeur de retour de la méthode
				Return oReadyState
			End If

			' Appel de la fermeture du Classeur de travail 
			My.Component.TestComplete.CloseWorkingFile(Resources, 1)

			' Fermeture des autres fichiers du répertoire source
			oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
			If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' Trace de fin de la prise du test
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return oReadyState
			End If

			' Restauration de l'environnement utilisateur
			My.Component.TestComplete.RestoreParamUser(Resources, Me.Paths.SourceFilePath, pioUserParameters)

			' Fermeture des fichiers du répertoire Jalralor et Jalralor_Corrige
			oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
			If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' Trace de fin de la prise du test
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return oReadyState
			End If

		Catch ex As WindowsApplicationException

			' Trace de fin de la prise du test
			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw

		Catch ex As Exception

			' Traitement des cas généraux
			Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
			oException.ErrorNumber = enuExceptionNumber.AU4x5602_TestComplete_Error
			Trace.TraceError(("Error : " & oException.ToString))

			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw oException

		End Try

		' Trace de fin de la prise du test
		TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

		' Appel la méthode héritée
		Return MyBase.TestComplete()
	End Function ' TestComplete

	Private Function getListObject(ByVal oSheet As Microsoft.Office.Interop.Excel.Worksheet) As Microsoft.Office.Interop.Excel.ListObject
		Dim oList As Microsoft.Office.Interop.Excel.ListObject = Nothing

		' Trace de debut d'execution
		TraceHelp.DebutTrace(Me.GetType.ToString, "getListObject")

		Try

			'Chercher un listObject conforme
			For Each oList In oSheet.ListObjects
				' DataBodyRange leaves out the header row, so this match needs a table whose
				' data rows cover exactly A2:D90. That is 4 columns by 89 rows, with the
				' header in row 1. The address is absolute A1 style, so the text must match
				' with the dollar signs. A table over A1:D90 with no header, or one extra row,
				' falls through to the "no matching table" case.
				If oList.DataBodyRange IsNot Nothing AndAlso oList.DataBodyRange.Address(, , Microsoft.Office.Interop.Excel.XlReferenceStyle.xlA1, , ) = "$A$2:$D$90" Then
					TraceHelp.FinTrace(Me.GetType.ToString, "getListObject", "retour de la liste")
					' The return value is taken before Finally runs, so setting oList to
					' Nothing there does not change what the caller receives. If the loop
					' finds no match, the function returns Nothing.
					Return oList
				End If
			Next
			'Si on arrive jusque là, pas de Liste conforme trouvée
			'Pas de listObject conforme
			TraceHelp.FinTrace(Me.GetType.ToString, "getListObject", "pas de liste")

		Catch ex As WindowsApplicationException

			TraceHelp.FinTrace(Me.GetType.ToString, "getListObject")
			Throw

		Catch ex As Exception

			Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
			Trace.TraceError(("Error : " & oException.ToString))
			TraceHelp.FinTrace(Me.GetType.ToString, "getListObject")
			Throw oException

		Finally
			' Nettoyage des objets Excel utilisés
			oList = Nothing
		End Try

	End Function

#End Region

#Region "Méthodes Private"

#End Region

End Class
