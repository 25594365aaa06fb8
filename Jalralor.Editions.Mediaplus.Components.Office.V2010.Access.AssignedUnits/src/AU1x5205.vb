Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit

Class AU1x5205
	Inherits AssignedUnitModel

#Region " Private Enumerations "

	''' <summary>
	''' There is one error number per lifecycle phase, so a reported number identifies the phase
	''' that failed.
	''' </summary>
	Private Enum enuExceptionNumber
		' PreInit Errors.
		AU1x5205_PreInit_Error = 2247091
		' Init Errors.
		AU1x5205_Init_Error = 2247092
		' InitComplete Errors.
		AU1x5205_InitComplete_Error = 2247093
		' PreTest Errors.
		AU1x5205_PreTest_Error = 2247094
		' Test Errors.
		AU1x5205_Test_Error = 2247095
		' TestComplete
		AU1x5205_TestComplete_Error = 2247096
	End Enum

#End Region

#Region " Private Field(s) "

	Dim tInitFieldTable As MyListOfString = New MyListOfString
	Dim pioUserParameters As UserParameters
	Dim piocommon As Tools.Common = New Tools.Common

#End Region

#Region " Public Property(ies) "

	Public Overrides ReadOnly Property Guid() As System.Guid
		Get

		End Get
	End Property

#End Region

#Region " Protected Property(ies) "

	Protected Property Paths() As Component.Paths
		Get
			Return MyBase.pioPaths
		End Get
		Set(ByVal value As Component.Paths)
			Me.pioPaths = value
		End Set
	End Property

#End Region

#Region " Public Procedure(s) "

	Public Overrides Function PreInit() As Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		DebutTrace(Me.GetType.ToString, "PreInit")

		Try
			' Check if the opened application works with the desktop.
			Dim lRes As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
			If lRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
				' PreInit completed with error(s).
				FinTrace(Me.GetType.ToString, "PreInit")
				Return lRes
			End If

			My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

			' The user's settings are saved here and restored in TestComplete. If PreInit
			' returns early, pioUserParameters stays Nothing.
			pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

			My.Component.PreInit.FinalTasks(Me.pioUserParameters, Me.Resources)

		Catch ex As WindowsApplicationException
			' If error is already handled => just while up
			FinTrace(Me.GetType.ToString, "PreInit")
			' An exception that is already a WindowsApplicationException is rethrown unchanged
			' so that its own ErrorNumber is kept. Any other exception is wrapped with this
			' phase's number.
			Throw
		Catch ex As System.Exception
			' Throw a handled exception to the upper layer (use the enumeration error feature)
			Dim lex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
			lex.ErrorNumber = enuExceptionNumber.AU1x5205_PreInit_Error
			Trace.TraceError("Error : " & lex.ToString)
			FinTrace(Me.GetType.ToString, "PreInit")
			Throw lex
		End Try
		FinTrace(Me.GetType.ToString, "PreInit")
		Return MyBase.PreInit
	End Function

	Public Overrides Function Init() As Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		DebutTrace(Me.GetType.ToString, "Init")

		Dim fiFromTo As FileInfos
		Dim soureFolderInfos As FolderInfos

		Try

			' The source file is copied into the user's personal folder under the destination
			' name. Init, PreTest and TestComplete all rebuild the same path from
			' File_DestinationName_1.
			soureFolderInfos = New FolderInfos
			soureFolderInfos.SourceFolder = Me.Paths.SourceFilePath
			soureFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)

			' Déclaration Ojet FiolderInfos
			fiFromTo = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

			' Ajout du fichier à la liste
			soureFolderInfos.FileInfosList.Add(fiFromTo)	' File.Access

			' Copie des fichiers
			FileSystem.FileCopy(soureFolderInfos)

			' This opens the personal copy, not the source file, so the learner never alters
			' the original. The second argument is Exclusive = False.
			ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine( _
																		soureFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), False)

			' Deplace la souris en dehors de la position 0,0 (Pour activer le tutoriel Vidéo)
			' Ajout 2012 08 06 - Shuntage CR recette 3 V2008 à 2010
			My.Component.Init.FinalTasks(Me.Resources)

		Catch ex As WindowsApplicationException
			' If error is already handled => just while up
			FinTrace(Me.GetType.ToString, "Init")
			Throw
		Catch ex As System.Exception
			' Throw a handled exception to the upper layer (use the enumeration error feature)
			Dim lex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			lex.ErrorNumber = enuExceptionNumber.AU1x5205_Init_Error
			Trace.TraceError("Error : " & lex.ToString)
			FinTrace(Me.GetType.ToString, "Init")
			Throw lex
		Finally
			fiFromTo = Nothing
			soureFolderInfos = Nothing
		End Try
		FinTrace(Me.GetType.ToString, "Init")
		Return MyBase.Init
	End Function

	Public Overrides Function InitComplete() As Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		DebutTrace(Me.GetType.ToString, "InitComplete")

		Try
			Dim ii As Integer
			'selection de la table Commandes
			ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources.GetStringValue("var_tableCommandes_Name"), True)

			' Field names are captured before the learner edits the design. PreTest compares
			' against this snapshot to decide whether the expected field still belongs to the
			' table.
			For ii = 0 To ApplicationManager.Application.CurrentDb.TableDefs(Me.Resources.GetStringValue("var_tableCommandes_Name")).Fields.Count - 1
				tInitFieldTable.Add(ApplicationManager.Application.CurrentDb.TableDefs(Me.Resources.GetStringValue("var_tableCommandes_Name")).Fields(ii).Name)
			Next

			' The table is opened in design view because the learner must change the field's
			' data type and input mask there.
			ApplicationManager.Application.DoCmd.OpenTable(Me.Resources.GetStringValue("var_tableCommandes_Name"), _
														   Microsoft.Office.Interop.Access.AcView.acViewDesign, _
														   Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

		Catch ex As WindowsApplicationException
			' If error is already handled => just while up
			FinTrace(Me.GetType.ToString, "InitComplete")
			Throw
		Catch ex As System.Exception
			' Throw a handled exception to the upper layer (use the enumeration error feature)
			Dim lex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			lex.ErrorNumber = enuExceptionNumber.AU1x5205_InitComplete_Error
			Trace.TraceError("Error : " & lex.ToString)
			FinTrace(Me.GetType.ToString, "InitComplete")
			Throw lex
		End Try
		FinTrace(Me.GetType.ToString, "InitComplete")
		Return MyBase.InitComplete
	End Function

	Public Overrides Function PreTest() As Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		DebutTrace(Me.GetType.ToString, "PreTest")

		Try
			' Check if the application works with the desktop and has been initialized.
			Dim lRes As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
			If lRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
				' Test completed with error(s).
				FinTrace(Me.GetType.ToString, "PreTest")
				Return lRes
			End If

			ApplicationManager.Activate()

			' The database must be the copy at the same path Init opened. Any other open
			' database stops the test here.
			lRes = My.Component.PreTest.IsDatabaseOpened(Me.Resources, _
											System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), _
																	Me.Resources.GetStringValue("File_DestinationName_1"))))
			If lRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
				' Test completed with error(s).
				FinTrace(Me.GetType.ToString, "PreTest")
				Return lRes
			End If

			'Check if the object exists
			lRes = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("var_tableCommandes_Name"), _
									 Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)

			If lRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
				' Test completed with error(s).
				FinTrace(Me.GetType.ToString, "PreTest")
				Return lRes
			End If

			'Check if the object is opened
			lRes = My.Component.PreTest.isObjectOpened(Me.Resources.GetStringValue("var_tableCommandes_Name"), _
									 Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)

			If lRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
				' Test completed with error(s).
				FinTrace(Me.GetType.ToString, "PreTest")
				Return lRes
			End If

			'Check if the object is activated
			lRes = My.Component.PreTest.isObjectActivated(Me.Resources.GetStringValue("var_tableCommandes_Name"), _
									 Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)

			If lRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
				' Test completed with error(s).
				FinTrace(Me.GetType.ToString, "PreTest")
				Return lRes
			End If

			' Check if the application is in edition mode
			lRes = My.Component.PreTest.IsInEditMode(Me.Resources, False)
			If lRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
				' Test completed with error(s).
				FinTrace(Me.GetType.ToString, "PreTest")
				Return lRes
			End If

			'Check if the student is active in the object
			lRes = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("var_tableCommandes_Name"), _
									 Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)

			If lRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
				' Test completed with error(s).
				FinTrace(Me.GetType.ToString, "PreTest")
				Return lRes
			End If

			' Check if selected field belongs to the table.
			lRes = My.Component.PreTest.FieldTableOK(Me.Resources.GetStringValue("var_tableCommandes_Name"), Me.tInitFieldTable, Me.Resources, Me.Resources.GetStringValue("var_FieldDateCom_Name"))
			If lRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
				' Test completed with error(s).
				FinTrace(Me.GetType.ToString, "PreTest")
				Return lRes
			End If

		Catch ex As WindowsApplicationException
			' If error is already handled => just while up
			FinTrace(Me.GetType.ToString, "PreTest")
			Throw
		Catch ex As System.Exception
			' Throw a handled exception to the upper layer (use the enumeration error feature)
			Dim lex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
			lex.ErrorNumber = enuExceptionNumber.AU1x5205_PreTest_Error
			Trace.TraceError("Error : " & lex.ToString)
			FinTrace(Me.GetType.ToString, "PreTest")
			Throw lex
		End Try
		FinTrace(Me.GetType.ToString, "PreTest")
		Return MyBase.PreTest
	End Function

	Public Overrides Function Test(ByRef result As Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Dim oMyDB As Microsoft.Office.Interop.Access.Dao.Database = Nothing
		Dim oMyCultureInfo As MyCultureInfo
		Dim oField As Microsoft.Office.Interop.Access.Dao.Field
		Dim oTableDef As Microsoft.Office.Interop.Access.Dao.TableDef
		Dim iPropertyCount As Integer
		Dim bPropExist As Boolean
		Dim iPropInex As Integer
		Dim cCommon As Tools.Common = New Tools.Common
		result = New Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

		DebutTrace(Me.GetType.ToString, "Test")

		Try
			oMyDB = ApplicationManager.Application.CurrentDb
			oTableDef = oMyDB.TableDefs(Me.Resources.GetStringValue("var_tableCommandes_Name"))

			' PreTest has already checked the field against the table. If it is missing
			' anyway, DAO raises, and the error is reported as AU1x5205_Test_Error.
			oField = oTableDef.Fields(Me.Resources.GetStringValue("var_FieldDateCom_Name"))
			' ------------------------------------------------------
			' Compare current property with expected property
			' ------------------------------------------------------
			If oField.Type <> Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbDate Then
				result.Message = Me.Resources.GetStringValue("Html_Response_B")
				FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")

				Return New Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If


			bPropExist = False

			' Indexing DAO Properties by a name that does not exist raises an error, so the
			' collection is scanned instead. The name match ignores case, and the first match
			' wins.
			For iPropertyCount = 0 To oField.Properties.Count - 1
				If oField.Properties(iPropertyCount).Name.ToLower = Me.Resources.GetStringValue("var_InputMask_Name").ToLower Then
					iPropInex = iPropertyCount
					bPropExist = True
					Exit For
				End If
			Next

			If Not bPropExist Then
				result.Message = Me.Resources.GetStringValue("Html_Response_A")
				FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

				Return New Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' Both branches end up using the user's own locale ID, because the else branch is
			' reached only when the two values are equal. The expected mask therefore always
			' follows the user's short-date settings. CInt raises if the resource is not
			' numeric, which surfaces as AU1x5205_Test_Error.
			If cCommon.getUserLocaleLCID <> CInt(Resources.GetBaseStringValue("Var_Language_Code")) Then
				oMyCultureInfo = New MyCultureInfo(cCommon.getUserLocaleLCID)
			Else
				oMyCultureInfo = New MyCultureInfo(CInt(Resources.GetBaseStringValue("Var_Language_Code")))
			End If
			' L'Office ne gère pas ou mal les paramétrage internationnaux
			' C'est pour cela que notre outil de test se doit d'assurer la vérification de cette ressource 
			' quelque soit le format de date courte de l'utilisateur.
			' A terme, si l'Office assure la couverture de ses lacunes sur ce point, le test ci-dessous deviendrait obsolète.
			Dim sUserInputMask As String = ""
			Dim sRes_InputMask As String = ""
			' The learner's separator may differ from the one the Office locale expects. The
			' mask is therefore rebuilt around the current culture's date separator before it
			' is compared.
			sUserInputMask = oField.Properties(iPropInex).Value.ToString.Replace(cCommon.safeSubstring(oField.Properties(iPropInex).Value.ToString, 2, 1), Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator)
			sUserInputMask = sUserInputMask.Replace(cCommon.safeSubstring(oField.Properties(iPropInex).Value.ToString, 5, 1), Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator)

			sRes_InputMask = oField.Properties(iPropInex).Value.ToString.Replace(cCommon.safeSubstring(oField.Properties(iPropInex).Value.ToString, 4, 1), Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator)
			sRes_InputMask = sRes_InputMask.Replace(cCommon.safeSubstring(oField.Properties(iPropInex).Value.ToString, 7, 1), Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator)

			' The answer passes if either normalised mask equals the locale mask. There are
			' two candidates because the separator sits at different positions depending on
			' the mask layout. For example, "00/00/0000" has separators at index 2 and 5,
			' while "0000/00/00" has them at index 4 and 7. Each candidate replaces the
			' character found at those positions with the current culture's date separator.
			If Not sUserInputMask = oMyCultureInfo.GetLocaleMask And Not sRes_InputMask = oMyCultureInfo.GetLocaleMask Then
				result.Message = Me.Resources.GetStringValue("Html_Response_C")
				FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")

				Return New Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' The test completed with success.
			result.Score = 100
			result.Message = Me.Resources.HtmlWellDone

		Catch ex As WindowsApplicationException
			' If error is already handled => just while up
			FinTrace(Me.GetType.ToString, "Test")
			Throw
		Catch ex As System.Exception
			' Throw a handled exception to the upper layer (use the enumeration error feature)
			Dim lex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
			lex.ErrorNumber = enuExceptionNumber.AU1x5205_Test_Error
			Trace.TraceError("Error : " & lex.ToString)
			FinTrace(Me.GetType.ToString, "Test")
			Throw lex
		Finally
			oMyDB = Nothing
			oMyCultureInfo = Nothing
		End Try
		FinTrace(Me.GetType.ToString, "Test", "Ok")
		Return New Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

	End Function

	Public Overrides Function TestComplete() As Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		DebutTrace(Me.GetType.ToString, "TestComplete")

		Try
			' Check if the opened application works with the desktop.
			Dim lRes As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
			If lRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
				' TestComplete completed with error(s).
				FinTrace(Me.GetType.ToString, "TestComplete")
				Return lRes
			End If

			' The working file is closed before settings are restored and before finalTasks
			' handles the copied file.
			My.Component.TestComplete.CloseWorkingFile(Me.Resources, _
										  System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1")))

			My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.pioUserParameters)

			My.Component.TestComplete.finalTasks(Me.Paths, Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

		Catch ex As WindowsApplicationException
			' If error is already handled => just while up
			FinTrace(Me.GetType.ToString, "TestComplete")
			Throw
		Catch ex As System.Exception
			' Throw a handled exception to the upper layer (use the enumeration error feature)
			Dim lex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
			lex.ErrorNumber = enuExceptionNumber.AU1x5205_TestComplete_Error
			Trace.TraceError("Error : " & lex.ToString)
			FinTrace(Me.GetType.ToString, "TestComplete")
			Throw lex
		End Try
		FinTrace(Me.GetType.ToString, "TestComplete")
		Return MyBase.TestComplete

	End Function
#End Region

End Class
