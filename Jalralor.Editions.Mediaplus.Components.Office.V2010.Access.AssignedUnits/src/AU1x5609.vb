Option Strict Off
Option Explicit On

Imports System.IO

Imports Microsoft.Office.Interop.Access

Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools

''' <summary>
''' Runs one graded Access exercise through the plugin phases. PreInit saves the user
''' parameters, Init copies and opens the database, InitComplete opens the query, PreTest checks
''' the state, Test grades and TestComplete closes and restores. The fields carry state between
''' phases, so the phases must run in this order on one instance.
''' </summary>
Friend Class AU1x5609
	Inherits AssignedUnitModel

#Region "Constants"
	'Constants used in error management

	Private Enum enuExceptionNumber As Integer

		''' <summary>
		''' One number per phase, so the log shows which phase failed; keep them distinct.
		''' </summary>
		AU1x5609_PreInit_Error = 2247417
		AU1x5609_Init_Error = 2247418
		AU1x5609_InitComplete_Error = 2247419

		AU1x5609_PreTest_Error = 2247420
		AU1x5609_Test_Error = 2247421
		AU1x5609_TestComplete_Error = 2247422
	End Enum
#End Region

#Region "Class members"

	''' <summary>
	''' Set in PreInit and handed back in TestComplete. It stays Nothing if PreInit did not
	''' reach SaveParamUser.
	''' </summary>
	Private pioUserParameters As UserParameters	'user parameters (AccessOptions) that must be saved and restored

	''' <summary>
	''' Filled by InitComplete and read by PreTest. Names are added in TableDefs order and never
	''' removed.
	''' </summary>
	Private tInitFieldTable As New MyListOfString	'List of fields of a table

	Private pioQuery As New MyQuery	'Query class
#End Region

#Region "Interface members"
	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
			Return New System.Guid
		End Get
	End Property

	Protected Shadows Property Paths() As Paths
		Get
			Return pioPaths
		End Get
		Set(ByVal Value As Paths)
			pioPaths = Value
		End Set
	End Property

	'********************************************************************************************************************
	'Goal : Pre initialization of the AssignedUnit
	'		Checking the application exists
	'		Killing the process if it is running
	'Parameters:	Path := Source path of files
	'Returns:		ReadyState := result of the action (see ComponentBase for details)
	'Throws:		If something goes wrong
	'********************************************************************************************************************
	Public Overrides Function PreInit() As ReadyState
		TraceHelp.DebutTrace([GetType].ToString, "PreInit")

		Try
			' An invalid application returns before CommonTasks, so no process is touched and
			' no parameters are saved.
			Dim voReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
			If voReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace([GetType].ToString, "PreInit")
				Return voReadyState
			End If

			'Call the common Pre-init tasks
			My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

			'Save an specific parameter
			'	To prevent questions about desktop database converting (corresponds to parameters in tab general in Menu Tools->Options
			pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

			'Call the common final tasks
			My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

		Catch ex As WindowsApplicationException
			' Exceptions already of this type are rethrown unchanged, keeping the error number
			' set deeper down. Any other exception is wrapped with this phase's number.
			TraceHelp.FinTrace([GetType].ToString, "PreInit")
			Throw
		Catch ex As Exception
			Dim newException As WindowsApplicationException = _
				New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & [GetType].ToString, ex)

			newException.ErrorNumber = enuExceptionNumber.AU1x5609_PreInit_Error
			Trace.TraceError("Error : " & newException.ToString)
			TraceHelp.FinTrace([GetType].ToString, "PreInit")
			Throw newException
		End Try

		TraceHelp.FinTrace([GetType].ToString, "PreInit")
		' The base result is returned only when every step above succeeded.
		Return MyBase.PreInit
	End Function

	'********************************************************************************************************************
	'Goal : Initialization of the AssignedUnit
	'		copy the wrong file to working folder
	'		open the database
	'Parameters:	
	'Returns:		ReadyState := result of the action (see ComponentBase for details)
	'Throws:		If something goes wrong
	'********************************************************************************************************************
	Public Overrides Function Init() As ReadyState
		TraceHelp.DebutTrace([GetType].ToString, "Init")

		Dim oFileInfos As FileInfos
		Dim oFolderInfos As FolderInfos

		Try
			oFolderInfos = New FolderInfos
			oFolderInfos.SourceFolder = Paths.SourceFilePath
			oFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

			' Only the copy in the personal folder is opened, so the database in
			' SourceFilePath is not the file being edited.
			oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
			oFolderInfos.FileInfosList.Add(oFileInfos)

			'Copy of the original database 
			FileSystem.FileCopy(oFolderInfos)

			'Open the working file 
			My.Component.ApplicationManager.Application.OpenCurrentDatabase(Path.GetFullPath(Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

			'Call the individual Init Tasks                  
			My.Component.Init.FinalTasks(Resources)

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace([GetType].ToString, "Init")
			Throw
		Catch ex As Exception
			Dim newException As WindowsApplicationException = _
				New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & [GetType].ToString, ex)

			newException.ErrorNumber = enuExceptionNumber.AU1x5609_Init_Error
			Trace.TraceError("Error : " & newException.ToString)
			TraceHelp.FinTrace([GetType].ToString, "Init")
			Throw newException
		Finally
			' Runs on both success and failure.
			oFileInfos = Nothing
			oFolderInfos = Nothing
		End Try

		TraceHelp.FinTrace([GetType].ToString, "Init")
		Return MyBase.Init
	End Function

	'********************************************************************************************************************
	'Goal : Initialization of the AssignedUnit
	'		Open the query
	'Parameters:	
	'Returns:		ReadyState := result of the action (see ComponentBase for details)
	'Throws:		If something goes wrong
	'********************************************************************************************************************
	Public Overrides Function InitComplete() As ReadyState
		TraceHelp.DebutTrace([GetType].ToString, "InitComplete")

		Dim viFieldIndex As Integer

		Try

			'Show the query
			My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources.GetStringValue("var_queryCompteDept_Name"), True)

			' The table's field names are captured before the query opens in design view, so
			' PreTest can compare them with FieldTableOK and spot fields the learner renamed
			' or deleted. The database must already be open from Init.
			For viFieldIndex = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableClients_Name")).Fields.Count - 1
				tInitFieldTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableClients_Name")).Fields(viFieldIndex).Name)
			Next

			'Open the query
			My.Component.ApplicationManager.Application.DoCmd.OpenQuery(Resources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace([GetType].ToString, "InitComplete")
			Throw
		Catch ex As Exception
			Dim newException As WindowsApplicationException = _
				New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & [GetType].ToString, ex)

			newException.ErrorNumber = enuExceptionNumber.AU1x5609_InitComplete_Error
			Trace.TraceError("Error : " & newException.ToString)
			TraceHelp.FinTrace([GetType].ToString, "InitComplete")
			Throw newException
		End Try

		TraceHelp.FinTrace([GetType].ToString, "InitComplete")
		Return MyBase.InitComplete
	End Function

	'********************************************************************************************************************
	'Goal : Pre test checks of the AssignedUnit
	'		Checking the database is open
	'		Checking the qeury exists
	'		Checking the table exists
	'		Checking the query is opened
	'		Checking the query is activated
	'Parameters:	
	'Returns:		ReadyState := result of the action (see ComponentBase for details)
	'Throws:		If something goes wrong
	'********************************************************************************************************************
	Public Overrides Function PreTest() As ReadyState
		TraceHelp.DebutTrace([GetType].ToString, "PreTest")

		' Each check returns the first non-OK state it meets, so later checks can assume the
		' earlier ones passed. The order is: database open, table and query present, query
		' opened and active, not in edit mode, link modes, Select type, the table as query
		' source, and table fields unchanged.
		Try
			Dim vReadyState As ReadyState

			'Call the common PreTest tasks
			vReadyState = My.Component.PreTest.CommonTasks(Resources)
			If vReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace([GetType].ToString, "PreTest")
				Return vReadyState
			End If

			'Set the focus to Access
			My.Component.ApplicationManager.Activate()

			'Check if the database is open
			vReadyState = My.Component.PreTest.IsDatabaseOpened(Resources, Path.GetFullPath(Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
			If vReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace([GetType].ToString, "PreTest")
				Return vReadyState
			End If

			'Check if the object exists
			vReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
			If vReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace([GetType].ToString, "PreTest")
				Return vReadyState
			End If

			vReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
			If vReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace([GetType].ToString, "PreTest")
				Return vReadyState
			End If

			'Check if the object is open
			vReadyState = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
			If vReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace([GetType].ToString, "PreTest")
				Return vReadyState
			End If

			'Check if the object is activated 
			vReadyState = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
			If vReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace([GetType].ToString, "PreTest")
				Return vReadyState
			End If

			'Check if not in edit mode
			vReadyState = My.Component.PreTest.IsInEditMode(Resources, False)
			If vReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace([GetType].ToString, "PreTest")
				Return vReadyState
			End If

			'Check the mode of link to objects
			vReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
			If vReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace([GetType].ToString, "PreTest")
				Return vReadyState
			End If

			vReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
			If vReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace([GetType].ToString, "PreTest")
				Return vReadyState
			End If

			'Check the type of query (Select)
			vReadyState = My.Component.PreTest.TypeQueryOK(Resources.GetStringValue("var_queryCompteDept_Name"), Dao.QueryDefTypeEnum.dbQSelect, Resources)
			If vReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace([GetType].ToString, "PreTest")
				Return vReadyState
			End If

			'Check the query is using the correct table (table: Clients)
			vReadyState = My.Component.PreTest.SourceQueryOK(Resources.GetStringValue("var_queryCompteDept_Name"), Resources.GetStringValue("var_tableClients_Name"), Resources)
			If vReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace([GetType].ToString, "PreTest")
				Return vReadyState
			End If

			'Check the 'Table' design (modification or deletion of fields)
			vReadyState = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("var_tableClients_Name"), tInitFieldTable, Resources, "")
			If vReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace([GetType].ToString, "PreTest")
				Return vReadyState
			End If

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace([GetType].ToString, "PreTest")
			Throw
		Catch ex As Exception
			Dim newException As WindowsApplicationException = _
				New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & [GetType].ToString, ex)

			newException.ErrorNumber = enuExceptionNumber.AU1x5609_PreTest_Error
			Trace.TraceError("Error : " & newException.ToString)
			TraceHelp.FinTrace([GetType].ToString, "PreTest")
			Throw newException
		End Try

		TraceHelp.FinTrace([GetType].ToString, "PreTest")
		Return MyBase.PreTest
	End Function

	'********************************************************************************************************************
	'Goal : Check if the user answer is correct
	'		Checking the entire file
	'Parameters:	
	'Returns:		ReadyState := result of the action (see ComponentBase for details)
	'Throws:		If something goes wrong
	'********************************************************************************************************************
	Public Overrides Function Test(ByRef result As Result) As ReadyState
		' A fresh Result is set before anything else, so every early return carries only its
		' own message. Score is set to 100 only on the two full passes and otherwise keeps the
		' Result default.
		result = New Result
		TraceHelp.DebutTrace([GetType].ToString, "Test")

		Try
			Dim vioMyQueryDef As Dao.QueryDef

			' PreTest has already checked that the query exists. An unknown name makes DAO
			' raise an error, which the catch wraps with the Test error number.
			vioMyQueryDef = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs(Resources.GetStringValue("var_queryCompteDept_Name"))

			'Response A check
			Dim vstFieldsList As List(Of String) = pioQuery.getFields(vioMyQueryDef)
			' Checks run in a fixed order, and the first one that matches returns its feedback
			' with an Ok state. Reordering them changes which message the learner
			' sees. More than two output fields gives A, and none gives B.
			If vstFieldsList.Count > 2 Then
				result.Message = Resources.GetStringValue("Html_Response_A")
				TraceHelp.FinTrace([GetType].ToString, "Test", "Html_Response_A")
				Return New ReadyState(ReadyState.EnuReadyState.Ok)
			End If

			If vstFieldsList.Count = 0 Then
				result.Message = Resources.GetStringValue("Html_Response_B")
				TraceHelp.FinTrace([GetType].ToString, "Test", "Html_Response_B")
				Return New ReadyState(ReadyState.EnuReadyState.Ok)
			End If

			' Needs an aggregate on the customer code field closed by an alias. For a field
			' named F, the formatted text must contain "f) as ", as in "Count(F) As N".
			If pioQuery.formatSQLString(vioMyQueryDef.SQL, True, False).ToLower.Contains(Resources.GetStringValue("var_fieldCodeCli_Name").ToLower & ") as ") = False Then
				result.Message = Resources.GetStringValue("Html_Response_B")
				TraceHelp.FinTrace([GetType].ToString, "Test", "Html_Response_B")
				Return New ReadyState(ReadyState.EnuReadyState.Ok)
			End If

			'Response C check
			Dim vstSQLSet As String = pioQuery.formatSQLString(vioMyQueryDef.SQL, False, False)
			' Fails only if neither form is found: the count on the bare field, or on the
			' field qualified by the table name, in the text produced with both
			' formatSQLString flags False.
			If vstSQLSet.ToLower.Contains("count" & Resources.GetStringValue("var_fieldCodeCli_Name").ToLower & " as ") = False And vstSQLSet.ToLower.Contains("count" & Resources.GetStringValue("var_tableClients_Name").ToLower & "." & Resources.GetStringValue("var_fieldCodeCli_Name").ToLower & " as ") = False Then
				result.Message = Resources.GetStringValue("Html_Response_C")
				TraceHelp.FinTrace([GetType].ToString, "Test", "Html_Response_C")
				Return New ReadyState(ReadyState.EnuReadyState.Ok)
			End If

			'Response D check
			Dim vstSQLCondition As String = pioQuery.getSQLCondition(vioMyQueryDef)
			' Response D is given when the WHERE condition compares the department field with
			' "=", or when the department field is followed by ") as ". The second test reads
			' the raw stored SQL, not the formatSQLString output the other checks use.
			If vstSQLCondition.ToLower.Contains(Resources.GetStringValue("var_fieldDepartement_Name").ToLower & "=") Or vioMyQueryDef.SQL.ToLower.Contains(Resources.GetStringValue("var_fieldDepartement_Name").ToLower & ") as ") Then
				result.Message = Resources.GetStringValue("Html_Response_D")
				TraceHelp.FinTrace([GetType].ToString, "Test", "Html_Response_D")
				Return New ReadyState(ReadyState.EnuReadyState.Ok)
			End If

			'Check of the criteria without grouping
			If Not pioQuery.hasGroup(vioMyQueryDef) Then
				' The criterion must read department field = "value" in double quotes, either
				' bare or qualified by the table name, and failing both forms gives F. The SQL
				' text is lowercased but the criterion value from resources is not, so it only
				' matches when that value has no capital letters.
				If pioQuery.formatSQLString(vstSQLCondition, False, False).ToLower.Contains(Resources.GetStringValue("var_fieldDepartement_Name").ToLower & "=" & """" & Resources.GetStringValue("var_departementCriteria") & """") = False And vstSQLCondition.ToLower.Contains(Resources.GetStringValue("var_tableClients_Name").ToLower & "." & Resources.GetStringValue("var_fieldDepartement_Name").ToLower & "=" & """" & Resources.GetStringValue("var_departementCriteria") & """") = False Then
					result.Message = Resources.GetStringValue("Html_Response_F")
					TraceHelp.FinTrace([GetType].ToString, "Test", "Html_Response_F")
					Return New ReadyState(ReadyState.EnuReadyState.Ok)
				End If
				' Any " or " anywhere in the SQL gives F, even after the criterion matched.
				If vstSQLSet.ToLower.Contains(" or ") Then
					result.Message = Resources.GetStringValue("Html_Response_F")
					TraceHelp.FinTrace([GetType].ToString, "Test", "Html_Response_F")
					Return New ReadyState(ReadyState.EnuReadyState.Ok)
				End If
				' A HAVING clause without grouping, or an extra AND in the WHERE condition,
				' gives G.
				If vstSQLSet.ToLower.Contains(" having ") Or vstSQLCondition.ToLower.Contains(" and ") Then
					result.Message = Resources.GetStringValue("Html_Response_G")
					TraceHelp.FinTrace([GetType].ToString, "Test", "Html_Response_G")
					Return New ReadyState(ReadyState.EnuReadyState.Ok)
				End If

				result.Score = 100
				result.Message = Resources.HtmlWellDone
				TraceHelp.FinTrace([GetType].ToString, "Test", "Ok")
				Return New ReadyState(ReadyState.EnuReadyState.Ok)
			Else
				'Check of the criteria with grouping
				Dim vstGroupsList As List(Of String) = pioQuery.getGroups(vioMyQueryDef)

				' Group names are compared in lower case, bare or table-qualified, and
				' grouping on anything else gives E.
				If vstGroupsList.Contains(Resources.GetStringValue("var_fieldDepartement_Name").ToLower) = False And vstGroupsList.Contains(Resources.GetStringValue("var_tableClients_Name").ToLower & "." & Resources.GetStringValue("var_fieldDepartement_Name").ToLower) = False Then
					result.Message = Resources.GetStringValue("Html_Response_E")
					TraceHelp.FinTrace([GetType].ToString, "Test", "Html_Response_E")
					Return New ReadyState(ReadyState.EnuReadyState.Ok)
				End If

				' Grouping on the department without a HAVING clause also gives E.
				If pioQuery.hasHaving(vioMyQueryDef) = False Then
					result.Message = Resources.GetStringValue("Html_Response_E")
					TraceHelp.FinTrace([GetType].ToString, "Test", "Html_Response_E")
					Return New ReadyState(ReadyState.EnuReadyState.Ok)
				End If
				Dim vstSQLHaving As String = pioQuery.getHavings(vioMyQueryDef, False)

				' Checked before the criterion, so a compound HAVING gets G rather than F.
				If vstSQLHaving.Contains(" or ") Or vstSQLHaving.Contains(" and ") Then
					result.Message = Resources.GetStringValue("Html_Response_G")
					TraceHelp.FinTrace([GetType].ToString, "Test", "Html_Response_G")
					Return New ReadyState(ReadyState.EnuReadyState.Ok)
				End If

				' Unlike the WHERE branch, the HAVING text is not lowercased here. The
				' lowercased field names and the criterion value therefore only match if
				' getHavings returns them in that case.
				If vstSQLHaving.Contains(Resources.GetStringValue("var_fieldDepartement_Name").ToLower & "=" & """" & Resources.GetStringValue("var_departementCriteria") & """") = False And vstSQLHaving.Contains(Resources.GetStringValue("var_tableClients_Name").ToLower & "." & Resources.GetStringValue("var_fieldDepartement_Name").ToLower & "=" & """" & Resources.GetStringValue("var_departementCriteria") & """") = False Then
					result.Message = Resources.GetStringValue("Html_Response_F")
					TraceHelp.FinTrace([GetType].ToString, "Test", "Html_Response_F")
					Return New ReadyState(ReadyState.EnuReadyState.Ok)
				End If

				' This pass leaves the Try and returns through the "Ok" trace below.
				result.Score = 100
				result.Message = Resources.HtmlWellDone
			End If
		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace([GetType].ToString, "Test")
			Throw
		Catch ex As Exception
			Dim newException As WindowsApplicationException = _
				New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & [GetType].ToString, ex)

			newException.ErrorNumber = enuExceptionNumber.AU1x5609_Test_Error
			Trace.TraceError("Error : " & newException.ToString)
			TraceHelp.FinTrace([GetType].ToString, "Test")
			Throw newException
		End Try

		TraceHelp.FinTrace([GetType].ToString, "Test", "Ok")
		Return New ReadyState(ReadyState.EnuReadyState.Ok)
	End Function

	'********************************************************************************************************************
	'Goal : final tasks post test
	'		close the database and restore the user's access preferences
	'Parameters:	
	'Returns:		ReadyState := result of the action (see ComponentBase for details)
	'Throws:		If something goes wrong
	'********************************************************************************************************************
	Public Overrides Function TestComplete() As ReadyState
		TraceHelp.DebutTrace([GetType].ToString, "TestComplete")

		Try
			Dim vReadyState As ReadyState

			'Call the common testcomplete tasks
			vReadyState = My.Component.TestComplete.CommonTasks(Resources)
			' A non-OK result here returns before the working file is closed and before the
			' user parameters are restored.
			If vReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace([GetType].ToString, "TestComplete")
				Return vReadyState
			End If

			'Close the database
			My.Component.TestComplete.CloseWorkingFile(Resources, Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

			'Restore of the user parameter
			My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

			'Call the individual testcomplete Tasks  
			My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace([GetType].ToString, "TestComplete")
			Throw
		Catch ex As Exception
			Dim newException As WindowsApplicationException = _
				New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & [GetType].ToString, ex)

			newException.ErrorNumber = enuExceptionNumber.AU1x5609_TestComplete_Error
			Trace.TraceError("Error : " & newException.ToString)
			TraceHelp.FinTrace([GetType].ToString, "TestComplete")
			Throw newException
		End Try

		TraceHelp.FinTrace([GetType].ToString, "TestComplete")
		Return MyBase.TestComplete
	End Function
#End Region

End Class
