' Scores an Access exercise in which the user must add one record to a table, working through the
' phases PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit checks the
' application and saves the user parameters, which TestComplete later restores. Init copies the
' source database into the personal folder and opens that copy. InitComplete opens the table and
' records its field names, and both PreTest and Test depend on that list. PreTest returns the
' first failing precondition, Test writes a message and score into result, and TestComplete closes
' the file. Every phase wraps unexpected exceptions in WindowsApplicationException with its own
' number and rethrows ones already of that type unchanged.
Imports System.IO
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Access
Friend Class AU1x5105
	Inherits AssignedUnitModel

#Region "Enumerations"
	''' <summary>
	''' One error number per phase, set as ErrorNumber on the WindowsApplicationException built in
	''' that phase's generic catch, so a logged error shows which phase failed.
	''' </summary>
	Private Enum enuExceptionNumber
		AU1x5105_PreInit_Error = 2246967
		AU1x5105_Init_Error = 2246968
		AU1x5105_InitComplete_Error = 2246969
		AU1x5105_PreTest_Error = 2246970
		AU1x5105_Test_Error = 2246971
		AU1x5105_TestComplete_Error = 2246972
	End Enum
#End Region

#Region "Membres privés"
	''' <summary>
	''' Filled by PreInit from SaveParamUser and passed back to RestoreParamUser in TestComplete, so
	''' PreInit must have run on this instance before TestComplete.
	''' </summary>
	Private pioUserParameters As Tools.UserParameters
	''' <summary>
	''' Field names of the exercise table in TableDefs order, captured in InitComplete; PreTest
	''' compares the current structure against them and Test reads record fields by their positions
	''' in this list.
	''' </summary>
	Private tInitFieldTable As New Tools.MyListOfString
#End Region

#Region "Propriétés"
	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
			Return Nothing
		End Get
	End Property

	''' <summary>
	''' Shadows the base member with a read/write wrapper over pioPaths; SourceFilePath and
	''' FullPersonalPath, which the phases use to locate the source and working copy, are read
	''' through it.
	''' </summary>
	Protected Shadows Property Paths() As Component.Paths
		Get
			Return pioPaths
		End Get
		Set(ByVal Value As Component.Paths)
			pioPaths = Value
		End Set
	End Property
#End Region

#Region "Méthodes Publiques"
	''' <summary>
	'''   Pre - initialisation de la classe
	'''        - Vérifications de l'application
	'''        - Vérification des processus, fichiers ...
	'''        - Récupération des paramètres utilisateur
	''' </summary>
	''' <returns>Code erreur</returns>
	''' <remarks></remarks>
	Public Overrides Function PreInit() As AssignedUnit.ReadyState
		' The trace is opened here, and every exit path below, early return or throw, closes it
		' with FinTrace before leaving.
		TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
		Try
			Dim objReadyState As AssignedUnit.ReadyState

			'---------------------------------------------------------------
			' vérification que l'application est disponible
			'---------------------------------------------------------------
			objReadyState = My.Component.PreInit.IsValidApplication(Resources)
			' A non-Ok state from the application check is returned as is, so the common tasks,
			' the parameter save and MyBase.PreInit are all skipped.
			If objReadyState.ReadyState<>AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return objReadyState
			End If

			'---------------------------------------------------------------
			' Tâches communes
			'---------------------------------------------------------------
			My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

			'---------------------------------------------------------------
			' Récupération des paramètres utilisateur et mise à jour 
			'---------------------------------------------------------------
			pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

			'---------------------------------------------------------------
			' Tâches de fin de phase
			'---------------------------------------------------------------
			My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

		Catch objException As Exceptions.WindowsApplicationException
			' Exceptions already wrapped by the helpers are rethrown unchanged so their own error
			' number survives; only the trace is closed.
			TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw

		Catch objException As Exception
			' Any other exception is wrapped with the class name in the message and the PreInit
			' number, logged through Trace.TraceError, then thrown in place of the original, which
			' stays as inner exception.
			Dim objWindowsApplicationException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, objException)
			objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x5105_PreInit_Error
			Trace.TraceError("Error : " & objWindowsApplicationException.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw objWindowsApplicationException

		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
		' Reached only when every step above succeeded; the base class result becomes the phase
		' result.
		Return MyBase.PreInit()

	End Function


	''' <summary>
	'''   phase d'initialisation de la classe
	'''        - Installation de la base de données
	''' </summary>
	''' <returns>Code erreur</returns>
	''' <remarks></remarks>
	Public Overrides Function Init() As AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
		' Declared outside the Try so the Finally block can clear both references whatever path
		' leaves the method.
		Dim pioFileInfos As Base.Component.FileInfos
		Dim pioFolderInfos As Base.Component.FolderInfos
		Try

			pioFolderInfos = New Base.Component.FolderInfos()

			'---------------------------------------------------------------
			' Copie des fichiers sources dans le dossier personnel de l'utilisateur
			'---------------------------------------------------------------
			pioFolderInfos.SourceFolder = Paths.SourceFilePath
			' The destination is the user's personal folder, the same folder PreTest and
			' TestComplete later combine with File_DestinationName_1.
			pioFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

			' A single source/destination pair is queued, so the copy can carry a different name
			' from the source file.
			pioFileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
			pioFolderInfos.FileInfosList.Add(pioFileInfos)
			' The copy must happen before the database is opened, because OpenCurrentDatabase
			' opens the copy in the destination folder, built with GetFullPath and Combine, not
			' the source file.
			Base.Component.FileSystem.FileCopy(pioFolderInfos)

			'---------------------------------------------------------------
			' Ouverture de la base de données dans l'environnement
			'---------------------------------------------------------------
			My.Component.ApplicationManager.Application.OpenCurrentDatabase(Path.GetFullPath(Path.Combine(pioFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

			'---------------------------------------------------------------
			' Tâches de fin de phase
			'---------------------------------------------------------------
			My.Component.Init.FinalTasks(Resources)

		Catch objException As Exceptions.WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw

		Catch objException As Exception
			' Same wrapping as in PreInit, here with the Init error number.
			Dim objWindowsApplicationException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objException)
			objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x5105_Init_Error
			Trace.TraceError("Error : " & objWindowsApplicationException.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw objWindowsApplicationException

		Finally
			pioFileInfos = Nothing
			pioFolderInfos = Nothing

		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "Init")
		Return MyBase.Init()

	End Function


	''' <summary>
	'''   phase de finalisation de l'initialisation de la classe
	''' </summary>
	''' <returns>Code erreur</returns>
	''' <remarks></remarks>
	Public Overrides Function InitComplete() As AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
		' Declared outside both Try blocks so the outer Finally can drop the reference on success
		' and on failure alike.
		Dim pioDataBase As Dao.Database
		Try
			Dim index As Integer

			' The inner Try does the catching and wrapping, while the outer one only carries the
			' Finally that clears pioDataBase.
			Try

				' The table is selected in the database window and then opened with OpenTable's
				' default datasheet view, which is the state PreTest later checks with
				' isObjectOpened and isTableViewOk.
				My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acTable, Resources.GetStringValue("Var_Table"), True)
				My.Component.ApplicationManager.Application.DoCmd.OpenTable(Resources.GetStringValue("Var_Table"))


				pioDataBase = My.Component.ApplicationManager.Application.CurrentDb

				' Walks the fields from index 0 to Count - 1 and appends each name, so list
				' position equals field position; a table with no fields leaves the list
				' untouched. The TableDef is looked up by name again on every pass.
				For index = 0 To pioDataBase.TableDefs(Resources.GetStringValue("Var_Table")).Fields.Count - 1
					tInitFieldTable.Add(pioDataBase.TableDefs(Resources.GetStringValue("Var_Table")).Fields(index).Name)
				Next
			Catch objException As Exceptions.WindowsApplicationException
				TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
				Throw

			Catch objException As Exception
				' Wrapped with the InitComplete number; the message text is the same as Init's, so
				' only ErrorNumber tells them apart.
				Dim objWindowsApplicationException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objException)
				objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x5105_InitComplete_Error
				Trace.TraceError("Error : " & objWindowsApplicationException.ToString)
				TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
				Throw objWindowsApplicationException
			End Try

		Finally
			pioDataBase = Nothing
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
		' Reached only if the table was opened and its field names recorded.
		Return MyBase.InitComplete()

	End Function


	''' <summary>
	'''   phase de pré-test de l'action réalisée par l'exercice
	'''        - ControlTask communs
	'''        - Vérification que le fichier de travail est ouvert
	'''        - vérification que la table est présente
	'''        - vérification que la table est activée
	'''        - vérification de la structure de la table
	'''        - vérification du mode d'affichage de la table
	''' </summary>
	''' <returns>Code erreur</returns>
	''' <remarks></remarks>
	Public Overrides Function PreTest() As AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
		Try
			Dim objReadyState As AssignedUnit.ReadyState

			'---------------------------------------------------------------
			' Control tasks
			'---------------------------------------------------------------
			objReadyState = My.Component.PreTest.CommonTasks(Resources)
			' Each check below follows the same pattern: the first state that is not Ok is
			' returned at once and the later checks are skipped, so their order decides which
			' problem the user is told about.
			If objReadyState.ReadyState() <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return objReadyState
			End If

			' The application is brought forward after the common tasks and before the checks that
			' query open objects.
			My.Component.ApplicationManager.Activate()

			'---------------------------------------------------------------
			' Vérification que le fichier de travail est ouvert
			'---------------------------------------------------------------
			objReadyState = My.Component.PreTest.IsDatabaseOpened(Resources, Path.GetFullPath(Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
			' The expected path is rebuilt from FullPersonalPath and File_DestinationName_1,
			' matching the file Init opened.
			If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return objReadyState
			End	If

			'---------------------------------------------------------------
			' vérification que la table est présente
			'---------------------------------------------------------------
			objReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Table"), AcObjectType.acTable, Resources)
			If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return objReadyState
			End If

			'---------------------------------------------------------------
			' vérification que la table est activée
			'---------------------------------------------------------------
			objReadyState = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("Var_Table"), AcObjectType.acTable, Resources)
			If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return objReadyState
			End If

			'---------------------------------------------------------------
			' vérification que l'objet est activé
			'---------------------------------------------------------------
			objReadyState = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("Var_Table"), AcObjectType.acTable, Resources)
			If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return objReadyState
			End If

			'---------------------------------------------------------------
			' vérification que l'objet n'est pas en mode saisie
			'---------------------------------------------------------------
			objReadyState = My.Component.PreTest.IsInEditMode(Resources, False)
			If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return objReadyState
			End If

			'---------------------------------------------------------------
			' vérification du mode de l'objet
			'---------------------------------------------------------------
			objReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Table"), AcObjectType.acTable, Resources)
			If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return objReadyState
			End If

			'---------------------------------------------------------------
			' vérification de l'affichage de la table
			'---------------------------------------------------------------
			objReadyState = My.Component.PreTest.isTableViewOk(Resources.GetStringValue("Var_Table"), AcCurrentView.acCurViewDatasheet, Resources)
			If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return objReadyState
			End If

			'---------------------------------------------------------------
			' vérification de la structure de la table
			'---------------------------------------------------------------
			objReadyState = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("Var_Table"), tInitFieldTable, Resources, "")
			' Compares the table's current fields with the list captured in InitComplete, so a
			' structural change made by the user stops the test here.
			If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return objReadyState
			End If


		Catch objException As Exceptions.WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw

		Catch objException As Exception
			' Wrapped with the PreTest number.
			Dim objWindowsApplicationException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, objException)
			objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x5105_PreTest_Error
			Trace.TraceError("Error : " & objWindowsApplicationException.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw objWindowsApplicationException

		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
		' Reached only when every check above returned Ok.
		Return MyBase.PreTest
	End Function


	''' <summary>
	'''   Récupère les critères de résultat
	'''        - la table n'a pas le même nombre d'enregistrements qu'à l'origine
	'''        - la table compte un seul enregistrement de plus
	'''        - l'enregistrement attendu est présent
	'''        - tous les champs sont renseignés
	'''        - les valeurs saisies sont exactes
	''' </summary>
	''' <returns>Code erreur</returns>
	''' <remarks></remarks>
	Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
		' Collects failures from several checks without returning at the first one, so all fields
		' are examined before one message is chosen.
		Dim booIsOk As Boolean
		' Initialised to Nothing so the Finally block can clear them even when the lookup throws
		' first.
		Dim Db As Dao.Database = Nothing
		Dim Rs As Dao.Recordset
		Dim Tbd As Dao.TableDef = Nothing
		Dim index As Integer

		Rs = Nothing
		booIsOk = True
		' A fresh Result is created for every call, so each early return below leaves Score at its
		' default and only the final path sets it to 100. Those returns still report Ok: the
		' check ran, and the grade is carried in result.
		result = New AssignedUnit.Result()
		TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

		Try

			Db = My.Component.ApplicationManager.Application.CurrentDb()
			' The table's record count is compared with Var_CountRecord: with Var_CountRecord at
			' 10, a count of 10 gives Html_Response_A, 12 gives Html_Response_B with "#1" replaced
			' by "12", and only 11 goes on to the record checks.
			Tbd = Db.TableDefs(Resources.GetStringValue("Var_Table"))

			'---------------------------------------------------------------
			' la table compte un nombre d'enregistrement identique à l'origine
			'---------------------------------------------------------------
			If Tbd.RecordCount = CInt(Resources.GetStringValue("Var_CountRecord")) Then
				'---------------------------------------------------------------
				' La réponse attendue n'est pas concrétisée 
				'---------------------------------------------------------------
				result.Message = Resources.GetStringValue("Html_Response_A")
				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			ElseIf Tbd.RecordCount <> CInt(Resources.GetStringValue("Var_CountRecord")) + 1 Then
				'---------------------------------------------------------------
				' La table ne compte pas un seul enregistrement de plus
				'---------------------------------------------------------------
				result.Message = Resources.GetStringValue("Html_Response_B").Replace("#1", CStr(Tbd.RecordCount))
				' B covers both fewer records than expected and more than one added.
				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			'---------------------------------------------------------------
			' vérificaction du premier champ
			'---------------------------------------------------------------
			Rs = Db.OpenRecordset(Resources.GetStringValue("Var_Table"), Dao.RecordsetTypeEnum.dbOpenTable)
			' Seek works only on a table-type recordset with an index set, so the table must open
			' as dbOpenTable and must have an index named PrimaryKey; the lookup value is
			' Var_Data1.
			Rs.Index = "PrimaryKey"
			Rs.Seek("=", Resources.GetStringValue("Var_Data1"))

			' NoMatch is true when no record has Var_Data1 as its key, which means the expected
			' record was not entered.
			If Rs.NoMatch Then
				'---------------------------------------------------------------
				' la réponse attendue n'est pas concrétisée
				'---------------------------------------------------------------
				result.Message = Resources.GetStringValue("Html_Response_C")
				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			'---------------------------------------------------------------
			' Tous les champs ne sont pas renseignés
			'---------------------------------------------------------------
			For index = 0 To tInitFieldTable.Count - 2
				' The loop runs from 0 to Count - 2, so the last field is never tested here: with
				' 9 fields, positions 0 to 7 must all be non-null.
				If IsDBNull(Rs.Fields(tInitFieldTable(index)).Value) Then
					booIsOk = False
				End If
			Next

			'---------------------------------------------------------------
			' Le champ des observations est renseigné
			'---------------------------------------------------------------
			If Not IsDBNull(Rs.Fields(tInitFieldTable(CInt(Resources.GetStringValue("Var_OrderObs")))).Value) Then
				' The field at position Var_OrderObs must stay empty; a filled one counts as a
				' failure, just as a missing value does above.
				booIsOk = False
			End If

			' Both a missing required value and a filled observations field lead to
			' Html_Response_D.
			If Not booIsOk Then
				'---------------------------------------------------------------
				' Tous les champs ne sont pas renseignés
				'---------------------------------------------------------------
				result.Message = Resources.GetStringValue("Html_Response_D")
				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			'---------------------------------------------------------------
			' les valeurs ne sont pas exactes.
			'---------------------------------------------------------------
			If (Rs.Fields(tInitFieldTable(1)).Value.ToString.ToLower <> Resources.GetStringValue("Var_Data2").ToLower) Or _
				(Rs.Fields(tInitFieldTable(2)).Value.ToString.ToLower <> Resources.GetStringValue("Var_Data3").ToLower) Or _
				(Rs.Fields(tInitFieldTable(3)).Value.ToString.ToLower <> Resources.GetStringValue("Var_Data4").ToLower) Or _
				(Rs.Fields(tInitFieldTable(4)).Value.ToString.ToLower <> Resources.GetStringValue("Var_Data5").ToLower) Or _
				(Rs.Fields(tInitFieldTable(5)).Value.ToString.ToLower <> Resources.GetStringValue("Var_Data6").ToLower) Or _
				(Rs.Fields(tInitFieldTable(6)).Value.ToString.ToLower <> Resources.GetStringValue("Var_Data7").ToLower) Then
				' Fields at positions 1 to 6 are compared with Var_Data2 to Var_Data7 after
				' lowercasing both sides, so "Paris" and "PARIS" match. Position 0 is not
				' compared, since the record was located by Seek on Var_Data1.
				booIsOk = False
			End If

			' DirectCast needs the stored value to already be a Date; any other value throws and
			' is wrapped below with the Test error number.
			Dim dteDate As Date = DirectCast(Rs.Fields(tInitFieldTable(CInt(Resources.GetStringValue("Var_OrderDate")))).Value, Date)

			' Only day, month and year are compared with the three resource values, so a time part
			' in the stored value does not matter.
			If (dteDate.Day <> CInt(Resources.GetStringValue("Var_DateDay"))) Or _
				(dteDate.Month <> CInt(Resources.GetStringValue("Var_DateMonth"))) Or _
				(dteDate.Year <> CInt(Resources.GetStringValue("Var_DateYear"))) Then
				booIsOk = False
			End If

			' Wrong values share Html_Response_D with missing fields, so the user gets the same
			' message for both.
			If Not booIsOk Then
				'---------------------------------------------------------------
				' Les valeurs ne sont pas exactes.
				'---------------------------------------------------------------
				result.Message = Resources.GetStringValue("Html_Response_D")
				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
				Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If


			'---------------------------------------------------------------
			' les critères sont valides
			'---------------------------------------------------------------
			result.Score = 100
			' Only this path sets a score; HtmlWellDone is the success message taken from
			' Resources.
			result.Message = Resources.HtmlWellDone

		Catch objException As Exceptions.WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw

		Catch objException As Exception
			' Wrapped with the Test number; cast and data-access failures end up here.
			Dim objWindowsApplicationException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, objException)
			objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x5105_Test_Error
			Trace.TraceError("Error : " & objWindowsApplicationException.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw objWindowsApplicationException

		Finally
			' The recordset is closed and the local references are dropped here; the Finally runs
			' on every early return as well.
			If Rs IsNot Nothing Then
				' Rs is still Nothing when the count checks return before OpenRecordset, so Close
				' is guarded.
				Rs.Close()
			End If
			Db = Nothing
			Tbd = Nothing
			Rs = Nothing
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
		' Reached only after every criterion passed.
		Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
	End Function


	''' <summary>
	''' - Restaure le menu utilisateur
	''' - Fermeture du fichier
	''' </summary>
	''' <returns>Code erreur</returns>
	''' <remarks></remarks>
	Public Overrides Function TestComplete() As AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
		Try
			Dim objReadyState As AssignedUnit.ReadyState

			'---------------------------------------------------------------
			' Tâches classiques
			'---------------------------------------------------------------
			objReadyState = My.Component.TestComplete.CommonTasks(Resources)
			' A non-Ok state from the common tasks is returned before the file is closed or the
			' user parameters are restored.
			If objReadyState.ReadyState()<>AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return objReadyState
			End If

			'---------------------------------------------------------------
			' fermeture du fichier
			'---------------------------------------------------------------
			My.Component.TestComplete.CloseWorkingFile(Resources, Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

			'---------------------------------------------------------------
			' Tâches de fin de phase
			'---------------------------------------------------------------
			My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

			'---------------------------------------------------------------
			' final tasks
			'---------------------------------------------------------------
			My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

		Catch objException As Exceptions.WindowsApplicationException
			' Same pass-through for already wrapped exceptions as in the other phases.
			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw

		Catch objException As Exception
			' Wrapped with the TestComplete number.
			Dim objWindowsApplicationException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, objException)
			objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x5105_TestComplete_Error
			Trace.TraceError("Error : " & objWindowsApplicationException.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw objWindowsApplicationException

		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
		' Reached after the working file is closed, the parameters saved in PreInit are restored
		' and the final tasks ran.
		Return MyBase.TestComplete()

	End Function

#End Region


End Class
