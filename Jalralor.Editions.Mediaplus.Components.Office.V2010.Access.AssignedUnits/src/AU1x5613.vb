' Runs one assessed Access exercise through the lifecycle overrides PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. Each override opens and closes a trace and, when it succeeds,
' returns the base implementation's result. PreInit saves the user's settings into
' pioUserParameters. Init copies the exercise database into the personal folder and opens that
' copy. InitComplete records the field names of two tables named by resource keys, and PreTest
' checks the working copy against that snapshot. Test looks for a saved left-join query filtered
' on a null key, and TestComplete closes the copy and restores the saved settings.
Imports Jalralor.Editions.Mediaplus.Client
Imports Jalralor.Editions.Common.Exceptions

Friend Class AU1x5613
       Inherits AssignedUnitModel

       ''' <summary>
       ''' Error numbers put on the wrapping WindowsApplicationException, one per phase, so
       ''' ErrorNumber tells which phase failed.
       ''' </summary>
       Private Enum enuExceptionNumber
		AU1x5613_PreInit_Error = &H224B17
		AU1x5613_Init_Error = &H224B18
		AU1x5613_InitComplete_Error = &H224B19
		AU1x5613_PreTest_Error = &H224B1A
		AU1x5613_Test_Error = &H224B1B
		AU1x5613_TestComplete_Error = &H224B1C
	End Enum

	#Region " Regions "

	#Region "Attributs"

	''' <summary>
	''' Set in PreInit and read by RestoreParamUser in TestComplete. It stays Nothing if PreInit
	''' returned early or threw, so TestComplete relies on PreInit having reached SaveParamUser.
	''' </summary>
	Private pioUserParameters As Tools.UserParameters
	''' <summary>
	''' Field names of the table named by var_tableClients_Name, captured in InitComplete and passed
	''' to FieldTableOK in PreTest. The list is only ever appended to, so running InitComplete twice
	''' on one instance repeats every name.
	''' </summary>
	Private tInitFieldClientsTable As New Tools.MyListOfString
       ''' <summary>
       ''' Same snapshot as the list above, for the table named by var_tableCommandes_Name.
       ''' </summary>
       Private tInitFieldCommandesTable As New Tools.MyListOfString

	''' <summary>
	''' Used in Test to normalise a query's SQL and to extract the tables it reads and its
	''' condition.
	''' </summary>
	Private pioQuery As New Tools.MyQuery

	#End Region
	#End Region

	#Region " Proprietes "
	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
		End Get
	End Property

	''' <summary>
	''' Exposes the inherited pioPaths as Component.Paths. The CType throws InvalidCastException if
	''' pioPaths holds an object that cannot be converted to that type.
	''' </summary>
	Protected Overloads Property Paths() As Component.Paths
		Get
			Return CType(pioPaths, Component.Paths)
		End Get
		Set(ByVal Value As Component.Paths)
			pioPaths = Value
		End Set
	End Property

	#End Region

	#Region " Methodes "
	#Region "API"

	''' <summary>
	''' Returns IsValidApplication's non-Ok state unchanged, skipping every later step. Otherwise it
	''' runs the common tasks, saves the user settings, then passes those saved settings to
	''' FinalTasks, so SaveParamUser must come before FinalTasks.
	''' </summary>
	Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

		Try
			' Vérifier si l'application est compatible
			ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
			' An early return here leaves pioUserParameters unset for TestComplete.
			If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return ReadyState
			End If

			' effectuer les tâches communes
			My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

			' sauvegarde des réglages de l'utilisateur
			pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

			' finaliser les tâches communes
			My.Component.PreInit.FinalTasks(pioUserParameters, Me.Resources)

		Catch exp As WindowsApplicationException
			' An exception that is already a WindowsApplicationException is rethrown with a bare
			' Throw, keeping its stack trace and its own ErrorNumber. Only the trace is closed.
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw
		Catch exp As Exception
               ' Any other exception is wrapped with this phase's number and logged through
               ' Trace.TraceError. The trace is closed before the throw so every DebutTrace still
               ' gets its FinTrace.
               Dim exception As WindowsApplicationException = _
                   New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                       & Me.GetType.ToString, exp)
               exception.ErrorNumber = enuExceptionNumber.AU1x5613_PreInit_Error
               Trace.TraceError("Error : " & exception.ToString)
               Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw exception
		End Try

		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
		' The trace is closed before delegating, so the base call's own work is not inside this
		' method's trace.
		Return MyBase.PreInit()
	End Function

	''' <summary>
	''' Copies one source/destination file pair from SourceFilePath into the personal folder, then
	''' opens the copy rather than the source. Because OpenCurrentDatabase gets False for its
	''' exclusive flag, the copy is opened in shared mode.
	''' </summary>
	Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim fisFiles As Client.Plugin.Base.Component.FileInfos
		Dim fosFolders As Client.Plugin.Base.Component.FolderInfos

		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

		Try
			fosFolders = New Client.Plugin.Base.Component.FolderInfos
			fosFolders.SourceFolder = Me.Paths.SourceFilePath
               fosFolders.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)

			' Both names come from resources. PreTest and TestComplete rebuild the working path
			' from File_DestinationName_1, so that key must name the copied file.
			fisFiles = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

			fosFolders.FileInfosList.Add(fisFiles)
			Client.Plugin.Base.Component.FileSystem.FileCopy(fosFolders)

               ' Combines the destination folder with the destination name, and GetFullPath turns
               ' the result into an absolute path. This is the same path PreTest later checks with
               ' IsDatabaseOpened.
               My.Component.ApplicationManager.Application.OpenCurrentDatabase( _
                   System.IO.Path.GetFullPath( _
                       System.IO.Path.Combine( _
                       fosFolders.DestinationFolder, _
                       Me.Resources.GetStringValue("File_DestinationName_1"))), False)


			My.Component.Init.FinalTasks(Me.Resources)
		Catch exp As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw
		Catch exp As Exception
               Dim exception As WindowsApplicationException = _
                   New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                       & Me.GetType.ToString, exp)
               exception.ErrorNumber = enuExceptionNumber.AU1x5613_Init_Error
               Trace.TraceError("Error : " & exception.ToString)
               Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw exception
		Finally
			' Runs on success and on both failure paths, dropping the local file and folder
			' descriptors.
			fisFiles = Nothing
			fosFolders = Nothing
		End Try

		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
		Return MyBase.Init()

	End Function

	''' <summary>
	''' Selects the query named by var_QuerySelect with its third argument set to True, then
	''' snapshots both tables' field names in index order for PreTest. If a table name from
	''' resources is missing in CurrentDb, TableDefs throws, and the failure is reported as
	''' InitComplete_Error.
	''' </summary>
	Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

		Try
               My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acQuery, Me.Resources.GetStringValue("var_QuerySelect"), True)

               ' The VB For loop evaluates its upper bound once. A table with 5 fields gives i
               ' from 0 to 4 and appends 5 names, while the body looks up the table again for each
               ' field.
               For i As Integer = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Me.Resources.GetStringValue("var_tableClients_Name")).Fields.Count - 1
                   tInitFieldClientsTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs( _
                                                   Me.Resources.GetStringValue("var_tableClients_Name")).Fields.Item(i).Name)

               Next i

               ' Same capture for the table named by var_tableCommandes_Name, filling the second
               ' snapshot list.
               For i As Integer = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Me.Resources.GetStringValue("var_tableCommandes_Name")).Fields.Count - 1
                   tInitFieldCommandesTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs( _
                                                   Me.Resources.GetStringValue("var_tableCommandes_Name")).Fields.Item(i).Name)

               Next i

		Catch exp As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw
		Catch exp As Exception
               Dim exception As WindowsApplicationException = _
                   New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                       & Me.GetType.ToString, exp)
               exception.ErrorNumber = enuExceptionNumber.AU1x5613_InitComplete_Error
               Trace.TraceError("Error : " & exception.ToString)
               Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw exception
		End Try

		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
		Return MyBase.InitComplete()

	End Function

	''' <summary>
	''' A chain of checks that returns the first non-Ok state and skips the rest. The order is:
	''' common tasks, activate Access, the copy is the open database, both tables exist, edit mode
	''' is off, both tables pass IsValidMode, and both field lists still match the InitComplete
	''' snapshots.
	''' </summary>
	Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

		Try

			' effectuer les tâches communes
			ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
			If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return ReadyState
			End If

			' Access is brought forward only after the common tasks report Ok, before the checks
			' that query the open database.
			My.Component.ApplicationManager.Activate()

			' Vérifier que le document à traiter est ouvert ?
			ReadyState = My.Component.PreTest.IsDatabaseOpened(Me.Resources, _
                                                                  System.IO.Path.GetFullPath(System.IO.Path.Combine( _
                                                                       Me.Paths.FullPersonalPath(Me.Resources), _
                                                                       Me.Resources.GetStringValue("File_DestinationName_1"))))
			If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return ReadyState
			End If

			' Vérifier que les tables existent toujours
			ReadyState = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("var_tableClients_Name"), _
															Microsoft.Office.Interop.Access.AcObjectType.acTable, _
															Me.Resources)
			If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return ReadyState
			End If
			ReadyState = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("var_tableCommandes_Name"), _
															Microsoft.Office.Interop.Access.AcObjectType.acTable, _
															Me.Resources)
			If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return ReadyState
			End If
			' Vérifier que le mode edition est ferme
			ReadyState = My.Component.PreTest.IsInEditMode(Me.Resources, False)
			If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return ReadyState
			End If

			' Vérifier que les tables sont fermées
			ReadyState = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("var_tableClients_Name"), _
														  Microsoft.Office.Interop.Access.AcObjectType.acTable, _
														  Me.Resources)
			If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return ReadyState
			End If
			ReadyState = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("var_tableCommandes_Name"), _
														  Microsoft.Office.Interop.Access.AcObjectType.acTable, _
														  Me.Resources)
			If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return ReadyState
			End If

			' Vérifier que les champs existent
			ReadyState = My.Component.PreTest.FieldTableOK(Me.Resources.GetStringValue("var_tableClients_Name"), _
														   tInitFieldClientsTable, _
														   Me.Resources, _
														   "")
			If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return ReadyState
			End If
			ReadyState = My.Component.PreTest.FieldTableOK(Me.Resources.GetStringValue("var_tableCommandes_Name"), _
														   tInitFieldCommandesTable, _
														   Me.Resources, _
														   "")
               If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return ReadyState
               End If

		Catch exp As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw
           Catch exp As Exception
               Dim exception As WindowsApplicationException = _
                   New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " _
                       & Me.GetType.ToString, exp)
               exception.ErrorNumber = enuExceptionNumber.AU1x5613_PreTest_Error
               Trace.TraceError("Error : " & exception.ToString)
               Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw exception
		End Try

		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
		Return MyBase.PreTest()
	End Function

	''' <summary>
	''' Replaces the ByRef result with a new Result before any work, so the caller never sees an
	''' earlier object. Only the success branch sets Score to 100. The two failure outcomes set only
	''' a message and still return an Ok ready state.
	''' </summary>
	Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim lstTmp As New List(Of Microsoft.Office.Interop.Access.Dao.QueryDef)
		result = New Client.Plugin.Interfaces.AssignedUnit.Result

		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

		Try

               ' First pass: keeps every saved query whose SQL, after formatSQLString and ToLower,
               ' contains " left join " with a space on each side. Because of ToLower, LEFT JOIN
               ' in any letter case matches.
               For Each qdeAccess As Microsoft.Office.Interop.Access.Dao.QueryDef In My.Component.ApplicationManager.Application.CurrentDb.QueryDefs

                   If pioQuery.formatSQLString(qdeAccess.SQL, False, False).ToLower.Contains(" left join ") Then
                       lstTmp.Add(qdeAccess)
                   End If

               Next qdeAccess

               ' No left-join query at all gives the message from Html_Response_A and returns
               ' immediately, so the final "Ok" trace is not written.
               If lstTmp.Count = 0 Then
                   result.Message = Me.Resources.GetStringValue("Html_Response_A")
                   Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                   Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
               Else

                   Dim Result_B As Boolean
                   Result_B = False
                   For Each qdeAccess As Microsoft.Office.Interop.Access.Dao.QueryDef In lstTmp

                       Dim tmp As List(Of String)

                       tmp = pioQuery.getTables(qdeAccess)

                       ' A query qualifies only if getTables returns exactly two names: the
                       ' clients table first and the commandes table second, compared without
                       ' regard to case. A list in the reverse order, or with a third table, is
                       ' rejected.
                       If tmp.Count = 2 AndAlso _
                           (tmp(0).ToLower = Me.Resources.GetStringValue("var_tableClients_Name").ToLower And _
                           tmp(1).ToLower = Me.Resources.GetStringValue("var_tableCommandes_Name").ToLower) Then

                           ' The query's condition is normalised and lower-cased, and every "where
                           ' " is removed, leaving just the filter text to search.
                           Dim sTmp As String = pioQuery.formatSQLString(pioQuery.getSQLCondition(qdeAccess), False, False).ToLower.Replace("where ", "")

                           ' Accepts the bare field name followed by " is null", or the
                           ' commandes-qualified form. The bare form is a substring test, so with
                           ' table t and field x the text "t.x is null" matches the first branch,
                           ' and so would any other qualifier before "x is null".
                           If _
                                sTmp.Contains(Me.Resources.GetStringValue("var_fieldCodeCli_Name").ToLower & " is null") _
                               Or _
                                sTmp.Contains(Me.Resources.GetStringValue("var_tableCommandes_Name").ToLower & "." & Me.Resources.GetStringValue("var_fieldCodeCli_Name").ToLower & " is null") Then

                               ' The first qualifying query is enough, so the search stops there.
                               Result_B = True
                               Exit For

                           End If

                       End If

                   Next qdeAccess

                   ' Left-join queries exist but none has the two tables in order with the null
                   ' filter, so the message from Html_Response_B is returned.
                   If Result_B = False Then
                       result.Message = Me.Resources.GetStringValue("Html_Response_B")
                       Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                       Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                   Else

                       ' The success path drops out of the Try to the final "Ok" trace and return.
                       result.Score = 100
                       result.Message = Me.Resources.HtmlWellDone

                   End If

               End If

		Catch exp As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw
		Catch exp As Exception
               Dim exception As WindowsApplicationException = _
                   New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " _
                       & Me.GetType.ToString, exp)
               exception.ErrorNumber = enuExceptionNumber.AU1x5613_Test_Error
               Trace.TraceError("Error : " & exception.ToString)
               Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw exception
		End Try

		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
		Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
	End Function

	''' <summary>
	''' Stops on a non-Ok result from the common tasks. Otherwise it closes the working copy,
	''' restores the settings PreInit saved, and runs the final tasks with the destination file
	''' name. Restoring depends on pioUserParameters having been set in PreInit.
	''' </summary>
	Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

		Try

			' effectuer les tâches communes
			ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
			If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return ReadyState
			End If

               ' The path is built from the same folder and resource name as in Init, so it points
               ' at the copy opened there.
               My.Component.TestComplete.CloseWorkingFile(Me.Resources, _
                                                          System.IO.Path.Combine(Paths.FullPersonalPath(Me.Resources), _
                                                                                 Me.Resources.GetStringValue("File_DestinationName_1")))
			' restaurer les réglages de l'utilisateur
               My.Component.TestComplete.RestoreParamUser(Me.Resources, pioUserParameters)

			' finaliser les tâches communes
               My.Component.TestComplete.finalTasks(Me.Paths, Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

		Catch exp As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw
		Catch exp As Exception
               Dim exception As WindowsApplicationException = _
                   New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " _
                       & Me.GetType.ToString, exp)
               exception.ErrorNumber = enuExceptionNumber.AU1x5613_TestComplete_Error
               Trace.TraceError("Error : " & exception.ToString)
               Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw exception
		End Try

		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
		Return MyBase.TestComplete()
	End Function

	#End Region
#End Region
End Class
