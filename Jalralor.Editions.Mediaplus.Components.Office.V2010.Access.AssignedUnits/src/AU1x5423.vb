Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports System.IO


''' <summary>
''' Grading unit for one exercise. The lifecycle phases copy and open a practice database, open
''' a form in design view, score the active theme, then close the file and restore the user's
''' settings.
''' </summary>
Friend Class AU1x5423
	Inherits AssignedUnitModel

#Region "Members"

	''' <summary>
	''' One error number per lifecycle phase. Each is set on the WindowsApplicationException
	''' raised when that phase wraps an unexpected exception.
	''' </summary>
	Private Enum enuExceptionNumber As Integer
		''' <summary>
		''' The exception Numéro 2247429
		''' </summary>
		AU1x5423_PreInit_Error = 2247429

		''' <summary>
		''' The exception Numéro 2247430
		''' </summary>
		AU1x5423_Init_Error = 2247430

		''' <summary>
		''' The exception Numéro 2247431
		''' </summary>
		AU1x5423_InitComplete_Error = 2247431

		''' <summary>
		''' The exception Numéro 2247432
		''' </summary>
		AU1x5423_PreTest_Error = 2247432

		''' <summary>
		''' The exception Numéro 2247433
		''' </summary>
		AU1x5423_Test_Error = 2247433

		''' <summary>
		''' The exception Numéro 2247434
		''' </summary>
		AU1x5423_TestComplete_Error = 2247434
	End Enum
	''' <summary>
	''' Saved in PreInit and handed back in TestComplete. It is the only state carried between
	''' phases.
	''' </summary>
	Private pioUserParameters As Tools.UserParameters

#End Region
	Public Overrides ReadOnly Property Guid As System.Guid
		Get
		End Get
	End Property

#Region "Properties"

	''' <summary>
	''' Shadows the base Paths as Component.Paths. The setter writes to the base field, so the
	''' base class sees the same value.
	''' </summary>
	Protected Shadows Property Paths As Component.Paths
		Get
			Return CType(pioPaths, Component.Paths)
		End Get
		Set(ByVal value As Component.Paths)
			pioPaths = value
		End Set
	End Property

#End Region
	''' <summary>
	''' Manage customized initialization of the AU model, invoked before initialization
	''' </summary>
	''' <returns>
	''' The result of initialization
	''' </returns>
	''' <remarks>
	''' The specified exception numbers are
	''' - AU1x5423_PreInit_Error  (2247429)
	''' </remarks>
	Public Overrides Function PreInit() As AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

		Try
			'Check if the product is installed and valid
			Dim ReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
			' A non-Ok validity check returns before the user parameters are saved.
			If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return ReadyState
			End If

			My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

			'Enregistrement des parametres utilisateurs
			pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

			My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

		Catch Wex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			' Exceptions that are already typed pass through unchanged, so an inner error
			' number is not overwritten by this phase's.
			Throw
		Catch ex As Exception
			' Any other exception is wrapped, so callers always receive a
			' WindowsApplicationException carrying this phase's number, with the original as
			' the inner exception.
			Dim ExceptionAssignedUnit As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
				ExceptionAssignedUnit.ErrorNumber = CInt(enuExceptionNumber.AU1x5423_PreInit_Error)
				Trace.TraceError("Error : " & ExceptionAssignedUnit.ToString)
				TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
				Throw (ExceptionAssignedUnit)
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

		' The base implementation runs only after the custom steps have succeeded.
		Return MyBase.PreInit

	End Function
	''' <summary>
	''' Manage customized initialization of the AU model, invoked after PreInit
	''' </summary>
	''' <returns>
	''' The result of initialization
	''' </returns>
	''' <remarks>
	''' The specified exception numbers are
	''' - AU1x5423_Init_Error  (2247430)
	''' </remarks>
	Public Overrides Function Init() As AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

		Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos
		Dim FileInfos As Client.Plugin.Base.Component.FileInfos

		Try

			oFolderInfos = New Client.Plugin.Base.Component.FolderInfos

			oFolderInfos.SourceFolder = Paths.SourceFilePath
			oFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

			' File_SourceName_1 is copied under the name File_DestinationName_1.
			FileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

			oFolderInfos.FileInfosList.Add(FileInfos)
			Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

			' Opens the copy, not the source, in shared mode with no password. PreTest and
			' TestComplete rebuild this same path from FullPersonalPath and
			' File_DestinationName_1.
			My.Component.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), False, "")

			My.Component.Init.FinalTasks(Resources)

		Catch Wex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw
		Catch ex As Exception
			Dim ExceptionAssignedUnit As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
				ExceptionAssignedUnit.ErrorNumber = CInt(enuExceptionNumber.AU1x5423_Init_Error)
				Trace.TraceError("Error : " & ExceptionAssignedUnit.ToString)
				TraceHelp.FinTrace(Me.GetType.ToString, "Init")
				Throw (ExceptionAssignedUnit)
		Finally
			' Both locals are cleared on success and on failure alike.
			FileInfos = Nothing
			oFolderInfos = Nothing
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "Init")

		Return MyBase.Init

	End Function
	''' <summary>
	''' Manage customized initialization of the AU model, invoked after Init 
	''' </summary>
	''' <returns>
	''' The result of initialization
	''' </returns>
	''' <remarks>
	''' The specified exception numbers are
	''' - AU1x5423_InitComplete_Error  (2247431)
	''' </remarks>
	Public Overrides Function InitComplete() As AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

		Try
			' The form named by Var_Form is selected in the database window before OpenForm
			' opens it in design view.
			My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acForm, Resources.GetStringValue("Var_Form"), True)
			My.Component.ApplicationManager.Application.DoCmd.OpenForm(Resources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcFormView.acDesign)
		Catch Wex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw
		Catch ex As Exception
			Dim ExceptionAssignedUnit As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
				ExceptionAssignedUnit.ErrorNumber = CInt(enuExceptionNumber.AU1x5423_InitComplete_Error)
				Trace.TraceError("Error : " & ExceptionAssignedUnit.ToString)
				TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
				Throw (ExceptionAssignedUnit)
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

		Return MyBase.InitComplete

	End Function
	''' <summary>
	''' Manage customized initialization of the AU model, invoked before test
	''' </summary>
	''' <returns>
	''' The result of initialization
	''' </returns>
	''' <remarks>
	''' The specified exception numbers are
	''' - AU1x5423_PreTest_Error  (2247432)
	''' </remarks>
	Public Overrides Function PreTest() As AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

		Try

			'Check if the product is installed and valid
			Dim ReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
			If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return ReadyState
			End If

			' Access is brought to the front before its open database is checked.
			My.Component.ApplicationManager.Activate()

			' The learner must still have the same copy open; otherwise this returns its
			' non-Ok state without scoring.
			ReadyState = My.Component.PreTest.IsDatabaseOpened(Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
			If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return ReadyState
			End If

		Catch Wex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw
		Catch ex As Exception
			Dim ExceptionAssignedUnit As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
			ExceptionAssignedUnit.ErrorNumber = CInt(enuExceptionNumber.AU1x5423_PreTest_Error)
			Trace.TraceError("Error : " & ExceptionAssignedUnit.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw (ExceptionAssignedUnit)
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

		Return MyBase.PreTest

	End Function
	''' <summary>
	''' Manage customized initialization of the AU model, invoked during test
	''' </summary>
	''' <returns>
	''' The result of initialization
	''' </returns>
	''' <remarks>
	''' The specified exception numbers are
	''' - AU1x5423_Test_Error  (2247433)
	''' </remarks>
	Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

		' Result is replaced before any work, so an exception leaves the caller a fresh Result
		' rather than a previous one.
		result = New Client.Plugin.Interfaces.AssignedUnit.Result
		TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

		' VB's And evaluates both sides, so the "Theme Resource Name" property is read twice.
		' If the database lacks that property, DAO throws, and the answer ends as
		' AU1x5423_Test_Error rather than a score of 0.
		Dim db As Microsoft.Office.Interop.Access.Dao.Database

		Try
			''Instancier un objet dao pour accéder aux propriétés du document_______________________________________________
			db = My.Component.ApplicationManager.Application.CurrentDb()

			''Verifie que le theme actif correspond ____________________________________________________________________________
			''au nom de l'exercice ou qu'il le contient_________________________________________________________________________
			If db.Properties("Theme Resource Name").Value.ToString().ToLower() = Resources.GetStringValue("Var_ThemeName").ToLower() = False And db.Properties("Theme Resource Name").Value.ToString.ToLower.Contains("_" & Resources.GetStringValue("Var_ThemeName").ToLower()) = False Then

				''Si non_________________________________________________________________________________________________________
				result.Score = 0

				' Reached only when the lowercased theme name neither equals Var_ThemeName nor
				' contains "_" plus it. For example, with "ion" as the expected name, "Ion"
				' and "office_ionic" pass, but "Ionic" scores 0.
				result.Message = Resources.GetStringValue("Html_Response_A")
				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
				' A wrong theme is a graded answer, not a failure, so the state stays Ok with
				' the score at 0.
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			Else

				''Si oui, alors le theme actif a le meme_________________________________________________________________________
				''Nom que celui demandé_________________________________________________________________________________________
				''Renvoyer le message de validation et 100 points_______________________________________________________________
				result.Score = 100
				result.Message = Resources.HtmlWellDone
			End If

		Catch Wex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw
		Catch ex As Exception
			Dim ExceptionAssignedUnit As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
			ExceptionAssignedUnit.ErrorNumber = CInt(enuExceptionNumber.AU1x5423_Test_Error)
			Trace.TraceError("Error : " & ExceptionAssignedUnit.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw (ExceptionAssignedUnit)
		Finally
			' Cleared on every exit, including the early return for a wrong theme.
			db = Nothing
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
		Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
	End Function

	''' <summary>
	''' Manage customized initialization of the AU model, invoked after test 
	''' </summary>
	''' <returns>
	''' The result of initialization
	''' </returns>
	''' <remarks>
	''' The specified exception numbers are
	''' - AU1x5423_TestComplete_Error  (2247434)
	''' </remarks>
	Public Overrides Function TestComplete() As AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

		Try

			'Verify applicative components state
			Dim ReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
			' On a non-Ok state the working file stays open and the saved user parameters are
			' not restored.
			If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return ReadyState
			End If

			' The working copy is closed first, then the settings are restored, then
			' finalTasks runs on the same file name.
			My.Component.TestComplete.CloseWorkingFile(Resources, System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

			' Set only in PreInit. If PreInit returned early, nothing was saved and this
			' passes Nothing.
			My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

			My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

		Catch Wex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw
		Catch ex As Exception
			Dim ExceptionAssignedUnit As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
			ExceptionAssignedUnit.ErrorNumber = CInt(enuExceptionNumber.AU1x5423_TestComplete_Error)
			Trace.TraceError("Error : " & ExceptionAssignedUnit.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw (ExceptionAssignedUnit)
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

		Return MyBase.TestComplete

	End Function

End Class
