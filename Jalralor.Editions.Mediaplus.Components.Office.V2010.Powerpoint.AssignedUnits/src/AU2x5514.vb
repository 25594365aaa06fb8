Option Explicit On
Option Strict On

Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssetManagement
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop

''' <summary>
''' Each phase method runs in order from PreInit to TestComplete; state is passed between them
''' only through the fields below.
''' </summary>
Friend Class AU2x5514
	Inherits AssignedUnitModel

	Private pioUserParameters As Tools.UserParameters
	Private oReturn As Tools.Tag.ShapeState
	Private oTag As New Tools.Tag

	''' <summary>
	''' One distinct number per phase, placed in ErrorNumber when an unexpected exception is
	''' wrapped.
	''' </summary>
	Friend Enum enuExceptionNumber
		AU2x5514_PreInit_Error = 2214623
		AU2x5514_Init_Error = 2214624
		AU2x5514_InitComplete_Error = 2214625
		AU2x5514_PreTest_Error = 2214626
		AU2x5514_Test_Error = 2214627
		AU2x5514_TestComplete_Error = 2214628
	End Enum

	Public Overrides ReadOnly Property Guid() As Guid
		Get

			Return New Guid()
		End Get
	End Property

	''' <summary>
	''' Hides the base property to expose pioPaths as Component.Paths; CType throws if the
	''' stored object is of another type.
	''' </summary>
	Protected Shadows Property Paths() As Component.Paths
		Get
			Return CType(pioPaths, Component.Paths)
		End Get
		Set(ByVal Value As Component.Paths)
			pioPaths = Value
		End Set
	End Property

	Public Overrides Function PreInit() As AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
		Dim oReadyState As AssignedUnit.ReadyState

		Try
			oReadyState = My.Component.PreInit.initAU(Resources)
			If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Return oReadyState
			End If

			oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
			If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
				Return oReadyState
			End If

			oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
			If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
				Return oReadyState
			End If

			My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

			' These saved settings are kept for the whole run: Init adds the presentation
			' option to them and TestComplete restores both.
			pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)


		Catch oEx As WindowsApplicationException
			' Exceptions already of this type are rethrown unchanged so the error number set
			' deeper down is kept; any other exception is wrapped with this phase's number.
			TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
			Throw
		Catch bEx As Exception
			Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), bEx)
			oEx.ErrorNumber = CInt(enuExceptionNumber.AU2x5514_PreInit_Error)
			Trace.TraceError("Error : " & oEx.ToString())
			TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
			Throw oEx

		End Try
		TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
		Return MyBase.PreInit()
	End Function

	Public Overrides Function Init() As AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
		Dim oFileSystem As Client.Plugin.Base.Component.FileInfos
		Dim oFolders As Client.Plugin.Base.Component.FolderInfos
		Dim oPpt As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

		Try
			'  Details :
			'	Dans un dossier préfixé par 'file_', on a :
			'		 - 1 présentation PowerPoint nommée 'file_Document non validé.pptx'
			'		 - le média à tagger sous le nom 'file_Media1.wmv'

			'Copie du fichier Source
			'ATTENTION bien mettre un nom différent au nom source ("source_*"), ici le fichier source s'appelle "source_Document.pptx"
			oFolders = New Client.Plugin.Base.Component.FolderInfos()
			oFolders.SourceFolder = Paths.SourceFilePath
			oFolders.DestinationFolder = Paths(Resources)


			' The destination name must differ from the source name, because the copy is
			' opened from the destination folder.
			oFileSystem = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
			oFolders.FileInfosList.Add(oFileSystem)

			Client.Plugin.Base.Component.FileSystem.FileCopy(oFolders, False)

			My.Component.ApplicationManager.Application.Activate()
			'Ouverture du document
			'ATTENTION bien vérifier qu'il n'y a pas d'erreur ni d'alerte au démarrage : renommages, faire remplacer, documentation en html, ... et les traites.
			oPpt = My.Component.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(oFolders.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
			' The window is maximized only when a presentation came back from Open.
			If oPpt IsNot Nothing Then
				My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
			End If

			'----------------------------------------------------------------------
			'--------------------------Init--Mise en place----------------------------
			'----------------------------------------------------------------------

			'1. Voir si PPT a l'option - Afficher tous les fichiers dans l'onglet "Récentes" - active , si oui sauvegarder puis la désactiver
			My.Component.Init.SaveParamPresentation(pioUserParameters)

			'----------------------------------------------------------------------
			'-------------------- Finalisation de l'assigned unit --------------------
			'----------------------------------------------------------------------
			My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

		Catch oEx As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
			Throw

		Catch bEx As Exception
			Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), bEx)
			oEx.ErrorNumber = CInt(enuExceptionNumber.AU2x5514_Init_Error)
			Trace.TraceError("Error : " & oEx.ToString())
			TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
			Throw oEx

		Finally
			oFolders = Nothing
			oFileSystem = Nothing
			oPpt = Nothing
		End Try

		TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
		Return MyBase.Init()
	End Function

	Public Overrides Function InitComplete() As AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
		Dim oPpt As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

		Try
			'Paramètres relatif à cette AU afin de répondre à la question de l'exercice
			Dim oReadyState As ReadyState

			'----------------------------------------------------------------------
			'--------------------------Initialisation la Presentation Globale ---------------------
			oPpt = My.Component.ApplicationManager.Application.ActivePresentation
			My.Component.InitComplete.CommonTasks(oPpt)

			' The slide number passed here and to TagShapes must stay the same as the one
			' PreTest and Test read.
			My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 8, True)

			My.Component.InitComplete.TagShapes(oPpt, 8, False)


			' Enregistrement du PPT
			My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

			'----------------------------------------------------------------------
			'-------------------- Finalisation de l'assigned unit --------------------
			'----------------------------------------------------------------------
			oReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
			If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
				Return oReadyState
			End If


		Catch oEx As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
			Throw

		Catch bEx As Exception
			Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), bEx)
			oEx.ErrorNumber = CInt(enuExceptionNumber.AU2x5514_InitComplete_Error)
			Trace.TraceError("Error : " & oEx.ToString())
			TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
			Throw oEx

		End Try
		TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
		Return MyBase.InitComplete()
	End Function

	Public Overrides Function PreTest() As AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
		Dim oPpt As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
		Dim oReadyState As ReadyState

		Try
			'Vérifier que PPT existe et est bien le rendu de l'étudiant
			oReadyState = My.Component.PreTest.CommonTasks(Resources)
			If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return oReadyState
			End If

			My.Component.ApplicationManager.Activate(False)

			' Dans cet exemple, un seul objet presentation est joué par l'utilisateur.
			oReadyState = My.Component.PreTest.GetPresentation(Resources, oPpt, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
			If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return oReadyState
			End If

			'Vérifie que la présentation est celle affichée
			oReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPpt)
			If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return oReadyState
			End If

			oReadyState = My.Component.PreTest.TagOk(Resources, oPpt)
			If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return oReadyState
			End If

			' Confirms slide 8 exists before the shape lookup and the Test branch index into
			' it.
			oReadyState = My.Component.PreTest.SlidesOk(Resources, oPpt, 8)
			If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return oReadyState
			End If


			'  Vérifie la présence de l'objet tagué et qu'il n'a pas été supprimé.
			oReturn = oTag.CheckPresentationShape(oPpt, 8, Resources.GetStringValue("Var_TagVideo"), True)
			' The deletion check runs before the grouping check, since grouping can only be
			' judged on a shape that was found.
			oReadyState = My.Component.PreTest.IsFormDeleted(Resources, oPpt, 8, oReturn, Nothing)
			If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return oReadyState
			End If

			'   Vérifie que l'objet n'est pas devenu à un groupe .
			oReadyState = My.Component.PreTest.IsFormGrouped(Resources, oPpt, 8, oReturn)
			If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return oReadyState
			End If

		Catch oEx As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
			Throw
		Catch bEx As Exception
			Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), bEx)
			oEx.ErrorNumber = CInt(enuExceptionNumber.AU2x5514_PreTest_Error)
			Trace.TraceError("Error : " & oEx.ToString())
			TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
			Throw oEx
		Finally
			oPpt = Nothing
		End Try

		TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
		Return MyBase.PreTest()
	End Function

	Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
		Dim oPPt As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

		result = New Client.Plugin.Interfaces.AssignedUnit.Result()
		' This read is outside the Try, so a failure here reaches the caller without being
		' wrapped with the Test error number.
		oPPt = My.Component.ApplicationManager.Application.ActivePresentation

		Try
			'----------------------------------------------------------------------
			'------------------------------ Test -------------------------------
			'----------------------------------------------------------------------
			'  Réponse A :
			'		-Ajouter aux paramètres de cet objet un décalage de 10 s.
			'		-Gérer la durée de cet objet jusqu'à la fin du média.
			'		-Jouer automatiquement cet objet multimédia.
			'		-Gérer l'audio de cet objet multimédia.
			If oPPt.Slides(8).Shapes(oReturn.ShapeIndex).MediaFormat.StartPoint = 0 And _
					 (oPPt.Slides(8).Shapes(oReturn.ShapeIndex).MediaFormat.EndPoint = 10040 Or _
					  oPPt.Slides(8).Shapes(oReturn.ShapeIndex).MediaFormat.EndPoint = 10041 Or _
					  oPPt.Slides(8).Shapes(oReturn.ShapeIndex).MediaFormat.EndPoint = 10066) Then
				'Réponses possibles A :
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_A")
				TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

				'  Réponse B :
				'		-Gérer la durée par défaut de cet objet jusqu'à la fin du média.
			ElseIf oPPt.Slides(8).Shapes(oReturn.ShapeIndex).MediaFormat.StartPoint <> 0 Or _
					 oPPt.Slides(8).Shapes(oReturn.ShapeIndex).MediaFormat.EndPoint <> 5000 Then
				'Réponses possibles B :
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_B")
				TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

				'  Réponse C :
				'		-Gérer la durée par défaut de cet objet jusqu'à la fin du média.
				'		-Jouer automatiquement cet objet multimédia.
				'		-Gérer l'audio de cet objet multimédia.
			Else
				'Réponses possibles C :
				result.Score = 100
				result.Message = Resources.HtmlWellDone
			End If

		Catch oEx As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
			Throw

		Catch bEx As Exception
			Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), bEx)
			oEx.ErrorNumber = CInt(enuExceptionNumber.AU2x5514_Test_Error)
			Trace.TraceError("Error : " & oEx.ToString())
			TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
			Throw oEx

		Finally
			oPPt = Nothing

		End Try
		TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
		Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
	End Function

	Public Overrides Function TestComplete() As AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
		Try
			Dim oReadyState As ReadyState

			oReadyState = My.Component.TestComplete.CommonTasks(Resources)
			If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' Only a Failed state cleans the working folders before returning; any other
				' non-Ok state returns without that cleanup.
				If oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
					' Récupération d'un plan de travail propre, avec le seul et unique fichier de l'exercice tout juste ouvert
					Dim oReadyStateClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
					If oReadyStateClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
						TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
						Return (oReadyStateClose)
					End If
				End If
				TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
				Return oReadyState
			End If

			'Traitement spécifique à éxécuter lors de la fermeture du document avant fermeture de PPT
			'1. Restaurer le paramètre de PPT : option - Afficher tous les fichiers dans l'onglet "Récentes", si le paramètre a était
			'changé par une précédente AU.
			My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

			'2. Fermeture des fichiers de nom préfixés par 'file_' du dossier cible
			My.Component.TestComplete.CloseWorkingFile(Resources, 1)

			'3. Fermeture de TOUS les autres fichiers Office / VBE ouverts
			oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
			If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
				Return oReadyState
			End If

			'4. Restauration des paramètres
			My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

			' Récupération d'un plan de travail propre, avec le seul et unique fichier de l'exercice tout juste ouvert
			oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
			If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
				Return (oReadyState)
			End If

			'----------------------------------------------------------------------
			'-------------------- Finalisation de l'assigned unit --------------------
			'----------------------------------------------------------------------
			oReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
			If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
				Return oReadyState
			End If

		Catch oEx As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
			Throw

		Catch bEx As Exception
			Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), bEx)
			oEx.ErrorNumber = CInt(enuExceptionNumber.AU2x5514_TestComplete_Error)
			Trace.TraceError("Error : " & oEx.ToString())
			TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
			Throw oEx

		Finally
			' Clears the shape found in PreTest, so Test must have run before this point.
			oReturn = Nothing
			oTag = Nothing

		End Try
		TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
		Return MyBase.TestComplete()
	End Function
End Class
