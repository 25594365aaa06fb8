Option Strict Off
Option Explicit On 

Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

''' <summary>
''' Exercise unit that moves through PreInit, Init, InitComplete, PreTest, Test and
''' TestComplete. pioUserParameters and iShapeCount carry state from the earlier phases to the
''' later ones.
''' </summary>
Friend Class AU2x5508
	Inherits AssignedUnitModel

	''' <summary>
	''' Each phase has its own number. It is set only when a non-WindowsApplicationException is
	''' wrapped, so an inner error keeps its own number.
	''' </summary>
	Friend Enum enuExceptionNumber
		AU2x5508_PreInit_Error = 2214574
		AU2x5508_Init_Error = 2214575
		AU2x5508_InitComplete_Error = 2214576
		AU2x5508_PreTest_Error = 2214577
		AU2x5508_Test_Error = 2214578
		AU2x5508_TestComplete_Error = 2214579
	End Enum

	'Variables privées pour l'unité assignée
	Private pioUserParameters As Tools.UserParameters
	''' <summary>
	''' Count returned by TagDesignSM in InitComplete and checked by TagShapesDesignsOk in
	''' PreTest.
	''' </summary>
	Private iShapeCount As Integer


	'Récupération du Guid de l'unité assignée
	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
		End Get
	End Property

	''' <summary>
	''' Reads and writes the base field pioPaths, so this class and the base always share one
	''' Paths object.
	''' </summary>
	Protected Overloads Property Paths() As Paths
		Get
			Paths = MyBase.pioPaths
		End Get
		Set(ByVal Value As Paths)
			MyBase.pioPaths = Value
		End Set
	End Property

	''' <summary>
	''' Procédure qui initialise les processus dans la bonne version
	''' </summary>
	''' <returns>Retourne un objet ReadyState</returns>
	Public Overrides Function PreInit() As ReadyState

		Dim ioReadyState As ReadyState

		' Affichage de la trace de début de la méthode 
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

		Try

			'Récupération de la version de l'application ciblée
			ioReadyState = My.Component.PreInit.initAU(Resources)
			If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Return ioReadyState
			End If
			'Fin récupération de la version

			ioReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
			If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' Affichage de la trace de fin de la méthode 
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return ioReadyState
			End If

			ioReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
			If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' Affichage de la trace de fin de la méthode 
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return ioReadyState
			End If

			' pioUserParameters is filled only on the next line. If an earlier step returns or
			' throws, it stays Nothing for Init and TestComplete.
			My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

			'Enregistrement des parametres utilisateur de l'invite (application)
			pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

			'Fin de la tache
		Catch oExcept As Common.Exceptions.WindowsApplicationException
			' Affichage de la trace de fin de la méthode 
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			' A WindowsApplicationException is rethrown unchanged, so its error number and
			' message survive.
			Throw
		Catch oExcept As Exception
			Dim oWinAppExcept As Common.Exceptions.WindowsApplicationException
			oWinAppExcept = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oExcept)
			oWinAppExcept.ErrorNumber = enuExceptionNumber.AU2x5508_PreInit_Error
			Trace.TraceError("Error : " & oWinAppExcept.ToString)
			' Affichage de la trace de fin de la méthode 
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw oWinAppExcept
		End Try
		' Affichage de la trace de fin de la méthode 
		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
		' The base PreInit is reached only when all three checks returned Ready.
		Return MyBase.PreInit()

	End Function

	''' <summary>
	''' Procédure qui initialise les objets générique du plugin
	''' </summary>
	''' <returns>Retourne un objet ReadyState</returns>
	Public Overrides Function Init() As ReadyState

		'Déclaration des objets fichiers et dossiers
		Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
		Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos
		Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

		' Affichage de la trace de début de la méthode 
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

		Try

			'Instanciation des objets fichiers et dossiers
			oFolderInfos = New Client.Plugin.Base.Component.FolderInfos
			' Affectation des chemins
			oFolderInfos.SourceFolder = Paths.SourceFilePath
			' This folder, combined with File_DestinationName_1, is the same path PreTest
			' resolves, so PreTest finds the copy opened here.
			oFolderInfos.DestinationFolder = Paths(Resources)

			oFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
			' Only one file pair is copied: File_SourceName_1 to File_DestinationName_1.
			oFolderInfos.FileInfosList.Add(oFileInfos)

			'copie de fichiers mediaplus
			Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)

			My.Component.ApplicationManager.Application.Activate()

			' On ouvre le fichier
			oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

			' The file is opened editable, under its own name and with a window. That window
			' is needed because ActiveWindow is maximized here, and only when Open returned a
			' presentation.
			If Not oPresentation Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized

			'Enregistrement des parametres utilisateur (fichier) et application 
			' Enregistrement du paramétrage de l’application nécessaires au plug-in.
			My.Component.Init.SaveParamPresentation(pioUserParameters)

			'Déclaration et instanciation des objets generiques
			My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

		Catch oExcept As Common.Exceptions.WindowsApplicationException
			' Affichage de la trace de fin de la méthode 
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw
		Catch oExcept As Exception
			Dim oWinAppExcept As Common.Exceptions.WindowsApplicationException
			oWinAppExcept = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oExcept)
			oWinAppExcept.ErrorNumber = enuExceptionNumber.AU2x5508_Init_Error
			Trace.TraceError("Error : " & oWinAppExcept.ToString)
			' Affichage de la trace de fin de la méthode 
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw oWinAppExcept
		Finally
			oFolderInfos = Nothing
			oFileInfos = Nothing
			oPresentation = Nothing
		End Try
		' Affichage de la trace de fin de la méthode 
		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
		Return MyBase.Init()

	End Function

	''' <summary>
	''' Procédure qui termine les initialisations du plugin et qui est exécutée par l'appelant
	''' </summary>
	''' <returns>Retourne un objet ReadyState</returns>
	Public Overrides Function InitComplete() As ReadyState

		Dim ioReadyState As ReadyState
		Dim ioTag As New Tools.Tag

		' Affichage de la trace de début de la méthode 
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

		Try

			' Premières tâches communes d'InitComplete (toujours avant les tâches spécifiques)
			My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

			' The returned count is kept in a field because PreTest compares the presentation
			' against it later.
			iShapeCount = ioTag.TagDesignSM(My.Component.ApplicationManager.Application.ActivePresentation, 0)

			ioTag.TagDesignLayoutSM(My.Component.ApplicationManager.Application.ActivePresentation, 0)

			' The save runs after both tagging calls, so the file on disk carries the tags
			' that PreTest checks.
			My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

			' A non-Ready result from the final tasks returns without calling the base
			' InitComplete.
			ioReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
			If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
				Return ioReadyState
			End If

		Catch oExcept As Common.Exceptions.WindowsApplicationException
			' Affichage de la trace de fin de la méthode 
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw

		Catch oExcept As Exception
			Dim oWinAppExcept As Common.Exceptions.WindowsApplicationException
			oWinAppExcept = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oExcept)
			oWinAppExcept.ErrorNumber = enuExceptionNumber.AU2x5508_InitComplete_Error
			Trace.TraceError("Error : " & oWinAppExcept.ToString)
			' Affichage de la trace de fin de la méthode 
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw oWinAppExcept
		Finally
			ioTag = Nothing
		End Try
		' Affichage de la trace de fin de la méthode 
		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
		Return MyBase.InitComplete()

	End Function

	''' <summary>
	''' Procédure qui effectue les prétest de l'unité assignée
	''' </summary>
	''' <returns>Retourne un objet ReadyState </returns>
	Public Overrides Function PreTest() As ReadyState

		Dim oReadyState As ReadyState

		' Déclaration des variables
		Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

		' Affichage de la trace de début de la méthode 
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

		Try

			'Tache commune
			oReadyState = My.Component.PreTest.CommonTasks(Resources)
			' Each check returns its own non-Ready state at once, so only the first failing
			' check is reported.
			If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' Affichage de la trace de fin de la méthode 
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return oReadyState
			End If

			' Tache spécifique
			My.Component.ApplicationManager.Activate(False)

			oReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))

			If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' Affichage de la trace de fin de la méthode 
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return oReadyState
			End If

			oReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
			If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' Affichage de la trace de fin de la méthode 
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return oReadyState
			End If

			oReadyState = My.Component.PreTest.TagOk(Resources, oPresentation)
			If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' Affichage de la trace de fin de la méthode 
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return oReadyState
			End If

			' Test reads slides 1 to 5 by index, so this value and those indices have to
			' change together.
			oReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 5)
			If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' Affichage de la trace de fin de la méthode 
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return oReadyState
			End If

			oReadyState = My.Component.PreTest.NumberDesignsOk(Resources, oPresentation, 2)
			If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' Affichage de la trace de fin de la méthode 
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return oReadyState
			End If

			' iShapeCount is set only by InitComplete on this same instance. If PreTest runs
			' without it, the count compared here is 0.
			oReadyState = My.Component.PreTest.TagShapesDesignsOk(Resources, oPresentation, iShapeCount)
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				' Affichage de la trace de fin de la méthode 
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return oReadyState
			End If

			' The 0 matches the argument given to TagDesignLayoutSM in InitComplete.
			oReadyState = My.Component.PreTest.TagDesignsLayoutSMOk(Resources, oPresentation, 0)
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				' Affichage de la trace de fin de la méthode 
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return oReadyState
			End If

			'Fin prétraitements

		Catch oWinAppExcept As Common.Exceptions.WindowsApplicationException
			' Affichage de la trace de fin de la méthode 
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw
		Catch oExcept As Exception
			Dim oWinAppExcept As Common.Exceptions.WindowsApplicationException
			oWinAppExcept = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oExcept)
			oWinAppExcept.ErrorNumber = enuExceptionNumber.AU2x5508_PreTest_Error
			Trace.TraceError("Error : " & oWinAppExcept.ToString)
			' Affichage de la trace de fin de la méthode 
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw oWinAppExcept

		Finally
			oPresentation = Nothing
		End Try
		' Affichage de la trace de fin de la méthode 
		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
		Return MyBase.PreTest

	End Function


	''' <summary>
	''' Procédure de test
	''' </summary>
	Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState

		'Déclaration des variables
		Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

		' Affichage de la trace de début de la méthode 
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

		' A new Result replaces whatever the caller passed in, so no earlier score or message
		' is carried over.
		result = New Interfaces.AssignedUnit.Result

		' Récupération de la présentation active
		oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

		Try

			'On teste si le nom du design de chaque slide est different du nom du master 
			Dim lNumSlide As Integer
			' Every slide, not only the first five, must use the design named by
			' Var_SlideMasterFinal. Names are compared lower-cased, so a case difference alone
			' does not fail. With zero slides this loop is skipped, and the Slides(1) read
			' that follows raises an exception, which is wrapped as Test_Error.
			For lNumSlide = 1 To oPresentation.Slides.Count
				If oPresentation.Slides(lNumSlide).Design.Name.ToLower <> Resources.GetStringValue("Var_SlideMasterFinal").ToLower Then
					' Initialisation du score 
					result.Score = 0
					' A failed grade still returns Ready. A wrong answer is a normal outcome
					' with score 0, not an error state.
					result.Message = Resources.GetStringValue("Html_Response_A")

					' Affichage de la trace de fin de la méthode 
					Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
					' Checks run in the order A, B, C. The first failure sets the message and
					' ends grading, so there is no partial score.
					Return New ReadyState(ReadyState.EnuReadyState.Ok)
				End If
			Next lNumSlide

			'On teste que layout de la 1ere slide = ppLayoutCustom

			If oPresentation.Slides(1).Layout <> Microsoft.Office.Interop.PowerPoint.PpSlideLayout.ppLayoutCustom Then
				' Initialisation du score 
				result.Score = 0
				' Slide 1 must have the custom layout. Any other layout, including an empty or
				' title layout, fails with response B.
				result.Message = Resources.GetStringValue("Html_Response_B")
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
				Return New ReadyState(ReadyState.EnuReadyState.Ok)
			End If

			'On teste que le layout des slides 2,3,4,5 = ppLayoutObject
			Dim ISlideLayout As Integer

			' Layouts are checked only on slides 2 to 5, by fixed index. Slides after the
			' fifth may use any layout.
			For ISlideLayout = 2 To 5
				If oPresentation.Slides(ISlideLayout).Layout <> Microsoft.Office.Interop.PowerPoint.PpSlideLayout.ppLayoutObject Then
					' Initialisation du score 
					result.Score = 0
					result.Message = Resources.GetStringValue("Html_Response_C")
					Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
					Return New ReadyState(ReadyState.EnuReadyState.Ok)
				End If
			Next ISlideLayout

			' Initialisation du score 
			result.Score = 100
			' Score 100 is reached only when all of the above checks passed.
			result.Message = Resources.HtmlWellDone

		Catch oWinAppExcept As Common.Exceptions.WindowsApplicationException
			' Affichage de la trace de fin de la méthode 
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			' Exceptions from the slide reads, such as a missing index, go through the second
			' catch and carry Test_Error.
			Throw
		Catch oExcept As Exception
			Dim oWinAppExcept As Common.Exceptions.WindowsApplicationException
			oWinAppExcept = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, oExcept)
			oWinAppExcept.ErrorNumber = enuExceptionNumber.AU2x5508_Test_Error
			Trace.TraceError("Error : " & oWinAppExcept.ToString)
			' Affichage de la trace de fin de la méthode 
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw oWinAppExcept
		Finally
			oPresentation = Nothing
		End Try
		' Affichage de la trace de fin de la méthode 
		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
		' Initialisation Objet pour renvoyer l'information du bon déroulement du test
		Return New ReadyState(ReadyState.EnuReadyState.Ok)

	End Function

	''' <summary>
	''' Procédure qui exécute les post-tests
	''' </summary>
	''' <returns>Retourne un objet ReadyState qui contient le résultat des post-tests</returns>
	Public Overrides Function TestComplete() As ReadyState

		' Affichage de la trace de début de la méthode 
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

		Try
			'Tache commune
			Dim ioReadyState As ReadyState
			ioReadyState = My.Component.TestComplete.CommonTasks(Resources)
			If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' Files in the working folders are closed only when common tasks report
				' None or Ok. Any other non-Ready state returns without
				' closing them.
				If (ioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Or ioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
					ioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
					If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
						' Affichage de la trace de fin de la méthode 
						Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
						Return ioReadyState
					End If
				End If
				' Affichage de la trace de fin de la méthode 
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return ioReadyState
			End If

			' Presentation settings are restored while working file 1 is still open.
			' Application settings are restored only after CloseOtherFiles has succeeded.
			My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

			' The result of closing working file 1 is not checked, so execution continues to
			' CloseOtherFiles either way.
			My.Component.TestComplete.CloseWorkingFile(Resources, 1)


			'Fermeture des fichiers pioWorkingFiles ouvert par l'invite durant le test (nom_de_fichier_A)
			ioReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
			If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' Affichage de la trace de fin de la méthode 
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return ioReadyState
			End If

			'Restauration des parametres de l'application
			My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

			' This runs after the application settings are restored. Returning early at the
			' previous check skips both steps.
			ioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
			If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' Affichage de la trace de fin de la méthode 
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return ioReadyState
			End If

			' Tâches commune de fin de test
			ioReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
			If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				' Affichage de la trace de fin de la méthode 
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return ioReadyState
			End If
		Catch oExcept As Common.Exceptions.WindowsApplicationException
			' Affichage de la trace de fin de la méthode 
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw
		Catch oExcept As Exception
			Dim oWinAppExcept As Common.Exceptions.WindowsApplicationException
			oWinAppExcept = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oExcept)
			oWinAppExcept.ErrorNumber = enuExceptionNumber.AU2x5508_TestComplete_Error
			Trace.TraceError("Error : " & oWinAppExcept.ToString)
			' Affichage de la trace de fin de la méthode 
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw oWinAppExcept
		End Try
		' Affichage de la trace de fin de la méthode 
		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
		' The base TestComplete runs only after every close and restore step returned Ready.
		Return MyBase.TestComplete()

	End Function

End Class
