' Runs one graded Access query exercise through the plugin's lifecycle phases, which the host
' calls in order: PreInit, Init, InitComplete, PreTest, Test and TestComplete. The preparation
' phases check the installed application and close its open instances. They save the user's
' settings, copy the working database into the personal folder, open it, and leave the target
' query open in design view. PreTest runs a chain of readiness checks, and Test grades the query's
' SQL and the active datasheet into a Result. TestComplete closes the working copy and puts the
' saved settings back. State passes between phases through fields: the settings saved in PreInit
' are restored in TestComplete, and the client-table field names captured in InitComplete are
' compared in PreTest. Every phase rethrows a WindowsApplicationException unchanged and wraps any
' other exception in one that carries that phase's error number.
Imports System.Globalization
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base

''' <summary>
''' Grades one exercise on a client table and a department-count query, whose names, file names and
''' expected values all come from Resources string keys.
''' </summary>
Friend Class AU1x5612
       Inherits AssignedUnitModel

#Region "Properties"
	Public Overrides ReadOnly Property Guid() As Guid
		Get
			Return Nothing
		End Get
	End Property

	''' <summary>
	''' Supplies SourceFilePath and FullPersonalPath(Resources), so PreInit, Init, PreTest and
	''' TestComplete all resolve the same source folder and working-copy folder.
	''' </summary>
	Protected Property Paths() As Component.Paths
		Get
			Return pioPaths
		End Get
		Set(ByVal value As Component.Paths)
			pioPaths = value
		End Set
	End Property

	''' <summary>
	''' Each phase's generic catch puts its own number on the wrapping exception, so a logged
	''' ErrorNumber shows which phase failed; the values run consecutively from PreInit to
	''' TestComplete.
	''' </summary>
	Private Enum enuExceptionNumber
		AU1x5612_PreInit_Error = 2247441
		AU1x5612_Init_Error = 2247442
		AU1x5612_InitComplete_Error = 2247443
		AU1x5612_PreTest_Error = 2247444
		AU1x5612_Test_Error = 2247445
		AU1x5612_TestComplete_Error = 2247446
	End Enum
#End Region

#Region "Attributes"
       ''' <summary>
       ''' Set only in PreInit and handed back to RestoreParamUser in TestComplete; if PreInit
       ''' returns early or throws before the assignment, it is still Nothing when TestComplete
       ''' runs.
       ''' </summary>
       Dim pioUserParameters As Tools.UserParameters
	''' <summary>
	''' Filled by InitComplete with the client table's field names as they were before the learner
	''' edits anything, and passed to FieldTableOK in PreTest; nothing in this class clears it, so
	''' repeated InitComplete calls on one instance append again.
	''' </summary>
	Dim tInitFieldTable As New Tools.MyListOfString
       ''' <summary>
       ''' SQL helper used only by Test to normalise query text and to pull out its WHERE condition,
       ''' GROUP BY items and HAVING items.
       ''' </summary>
       Dim pioQuery As New Tools.MyQuery
       Dim piocommon As New Tools.Common
#End Region

#Region "Specific"

#Region "PreInit"
       ''' <summary>
       ''' Returns the compatibility result unchanged when it is not Ok; otherwise it closes the
       ''' application, saves and replaces the user settings, and defers to the base class.
       ''' </summary>
       Public Overrides Function PreInit() As AssignedUnit.ReadyState
		Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
		Try
			'<Vérifie si l'application ciblée est compatible avec le composant>
			Dim objReadyState = My.Component.PreInit.IsValidApplication(Resources)

			' An incompatible application ends PreInit here, before any instance is closed or any
			' setting saved, so pioUserParameters stays unset.
			If (objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
				Return objReadyState
			End If

			'<Cloture de toutes les instances de l'application ciblée ouverte>
			My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

			'<Sauvegarde des paramètres utilisateurs relatifs à l'application ciblée>
			pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

			'<Affectation de nouveaux paraètres utilisateur relatif à l'application ciblée>
			My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

		Catch pioWinAppException As WindowsApplicationException
			' Exceptions already of the plugin's type pass through with their original number;
			' only the trace is closed before rethrowing.
			Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
			Throw
		Catch ex As Exception
			' Any other failure is wrapped with the PreInit number, logged through Trace, and the
			' trace is closed before the throw so each DebutTrace has a matching FinTrace.
			Dim bex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
			bex.ErrorNumber = enuExceptionNumber.AU1x5612_PreInit_Error
			Trace.TraceError("Error : " & bex.ToString())
			Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
			Throw bex
		End Try
		Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
		' Reached only after all four PreInit steps succeed; the final readiness state is whatever
		' the base implementation returns.
		Return MyBase.PreInit()
	End Function
#End Region

#Region "Init"
	''' <summary>
	''' Copies the exercise database from the source folder to the personal folder and opens that
	''' copy in the running Access instance.
	''' </summary>
	Public Overrides Function Init() As AssignedUnit.ReadyState
		Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
		Dim myParamFileInfos As Client.Plugin.Base.Component.FileInfos
		Dim myParamFolderInfostoCopy As Client.Plugin.Base.Component.FolderInfos
		Try
			'<Créer un objet de type Component.FolderInfos pour l'initialisation des chemins sources et destination>
			myParamFolderInfostoCopy = New Client.Plugin.Base.Component.FolderInfos

			' The source and destination folders here must match the paths that PreTest and
			' TestComplete later rebuild from Paths, or those phases look for a different file.
			myParamFolderInfostoCopy.SourceFolder = Paths.SourceFilePath
               ' FileInfos pairs the source file name with a destination name, so the copy may
               ' land under a different name than the original; OpenCurrentDatabase below opens it
               ' by the destination name.
               myParamFolderInfostoCopy.DestinationFolder = Paths.FullPersonalPath(Resources)

               'get the database file
               myParamFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

               'Ajout de la liste des fichiers sources à copier vers la destination dans l'objet de type Component.FileInfos
               myParamFolderInfostoCopy.FileInfosList.Add(myParamFileInfos)

			'<Copie du fichier de travail vers la destination>
			Client.Plugin.Base.Component.FileSystem.FileCopy(myParamFolderInfostoCopy)

               'open database
               My.Component.ApplicationManager.Application.OpenCurrentDatabase(IO.Path.GetFullPath(IO.Path.Combine(myParamFolderInfostoCopy.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), False, "")

               ' Runs after the database is open, so whatever FinalTasks does can act on the
               ' opened copy.
               My.Component.Init.FinalTasks(Resources)

           Catch pioWinAppException As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
			Throw
		Catch ex As Exception
               Dim bex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
               bex.ErrorNumber = enuExceptionNumber.AU1x5612_Init_Error
               Trace.TraceError("Error : " & bex.ToString())
               Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
               Throw bex
           Finally
               ' Runs on success and on failure; it only drops the local references.
               myParamFileInfos = Nothing
               myParamFolderInfostoCopy = Nothing
           End Try
           Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
           Return MyBase.Init()
       End Function
#End Region

#Region "InitComplete"
       ''' <summary>
       ''' Puts the database in the state the learner starts from: query selected, client-table
       ''' field names recorded, and the query open in design view.
       ''' </summary>
       Public Overrides Function InitComplete() As AssignedUnit.ReadyState
           Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
           Try
               ' Selects the query in the database window, the third argument True, before
               ' anything else touches it.
               My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources.GetStringValue("var_queryCompteDept_Name"), True)
               'In case of writing into the database during the query opening
               For I = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(Resources.GetStringValue("var_tableClients_Name")).Fields.Count - 1
                   ' Records every field name of the client table before the query is opened, so
                   ' PreTest can detect fields added while the query is being edited; the
                   ' TableDefs lookup is repeated on each pass, and a table with zero fields
                   ' leaves the list empty.
                   tInitFieldTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(Resources.GetStringValue("var_tableClients_Name")).Fields.Item(I).Name)
               Next
               ' Opens the query in design view with edit mode, which is where the learner is
               ' expected to build the grouped count.
               My.Component.ApplicationManager.Application.DoCmd.OpenQuery(Resources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)
           Catch pioWinAppException As WindowsApplicationException
               Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
               Throw
           Catch ex As Exception
               Dim bex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
               bex.ErrorNumber = enuExceptionNumber.AU1x5612_InitComplete_Error
               Trace.TraceError("Error : " & bex.ToString())
               Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
               Throw bex
           End Try
           Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
           Return MyBase.InitComplete()
       End Function
#End Region

#Region "PreTest"
       ''' <summary>
       ''' Runs the readiness checks one after another and returns the first non-Ok state, so later
       ''' checks assume every earlier one passed; when all pass, the base result is returned.
       ''' </summary>
       Public Overrides Function PreTest() As AssignedUnit.ReadyState
           Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
           Try
               'Test the resources.xml file
               Dim pioReadyState = My.Component.PreTest.CommonTasks(Resources)

               If (pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                   Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                   Return pioReadyState
               End If

               ' Brings the Access window forward before the database, object and view checks
               ' query its state.
               My.Component.ApplicationManager.Activate()

               'test database exists ?
               pioReadyState = My.Component.PreTest.IsDatabaseOpened(Resources, IO.Path.GetFullPath(IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))

               If (pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                   Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                   Return pioReadyState
               End If

               'test if table exists ?
               pioReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)

               If (pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                   Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                   Return pioReadyState
               End If

               'test if query exists ?
               pioReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
               If (pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                   Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                   Return pioReadyState
               End If

               'test if query is opened ?
               pioReadyState = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
               If (pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                   Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                   Return pioReadyState
               End If

               'test if query is activated ?
               pioReadyState = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
               If (pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                   Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                   Return pioReadyState
               End If

               'Vérifie si le mode édition est activé>
               pioReadyState = My.Component.PreTest.IsInEditMode(Resources, False)
               If (pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                   Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                   Return pioReadyState
               End If

               'test if table/query is opened in read only mode
               pioReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
               If (pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                   Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                   Return pioReadyState
               End If
               ' The client table and the query are each checked for a valid open mode; the table
               ' is checked first, so a table problem is reported even if the query would also
               ' fail.
               pioReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
               If (pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                   Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                   Return pioReadyState
               End If

               'test query type
               pioReadyState = My.Component.PreTest.TypeQueryOK(Resources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQSelect, Resources)
               ' The query must still be a select query; if it has been changed to another query
               ' type, PreTest stops here.
               If (pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                   Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                   Return pioReadyState
               End If

               'test source query
               pioReadyState = My.Component.PreTest.SourceQueryOK(Resources.GetStringValue("var_queryCompteDept_Name"), Resources.GetStringValue("var_tableClients_Name"), Resources)

               ' SourceQueryOK receives both the query name and the client table name, and a
               ' mismatch ends PreTest with that state.
               If (pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                   Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                   Return pioReadyState
               End If
               'Count exist ?
               pioReadyState = My.Component.PreTest.hasQueryField(Resources.GetStringValue("var_queryCompteDept_Name"), Resources.GetStringValue("var_fieldCount_Name"), Resources)

               ' The query must expose the field named by var_fieldCount_Name before grading can
               ' start.
               If (pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                   Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                   Return pioReadyState
               End If

               'New field exist ?
               pioReadyState = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("var_tableClients_Name"), tInitFieldTable, Resources, "")
               If (pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                   Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                   Return pioReadyState
               End If

           Catch pioWinAppException As WindowsApplicationException
               Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
               Throw
           Catch ex As Exception
               Dim bex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
               bex.ErrorNumber = enuExceptionNumber.AU1x5612_PreTest_Error
               Trace.TraceError("Error : " & bex.ToString())
               Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
               Throw bex
           End Try
           Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
           Return MyBase.PreTest()
       End Function
#End Region

#Region "Test"
       ''' <summary>
       ''' Grades the learner's query and returns Ok in every graded outcome: a failed check only
       ''' sets result.Message to one of the Html_Response keys and leaves Score unset, and only a
       ''' query that passes every check gets Score 100; exceptions are the only non-grading exit.
       ''' </summary>
       Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
           Dim myDateCriteria As Date
           Dim myDateString As Date
           Dim qdfSource As Microsoft.Office.Interop.Access.Dao.QueryDef
           Dim c As String = ""
           Dim dept As String = ""
           ' Result is created before the Try, so the caller gets a non-null Result even when a
           ' check throws.
           result = New Client.Plugin.Interfaces.AssignedUnit.Result
           Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
           Try
               'Check query exists
               qdfSource = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs.Item(Resources.GetStringValue("var_queryCompteDept_Name"))
               ' Checks run on the lowercased text returned by formatSQLString, so every resource
               ' name below is lowercased before comparison.
               Dim sqlClause As String = pioQuery.formatSQLString(qdfSource.SQL, False, False).ToLower

               ' With table name t and count field f, the normalised SQL must contain either
               ' "countt.f as " or "countf as ", that is, "count" directly followed by the field
               ' name and then an alias.
               If (Not sqlClause.Contains("count" & Resources.GetStringValue("var_tableClients_Name").ToLower & "." & Resources.GetStringValue("var_fieldCodeCli_Name").ToLower & " as ") And Not pioQuery.formatSQLString(qdfSource.SQL, False, False).ToLower.Contains("count" & Resources.GetStringValue("var_fieldCodeCli_Name").ToLower & " as ")) Then
                   result.Message = Resources.GetStringValue("Html_Response_A")
                   Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                   Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)   'Missing count select attribute
               End If

               'Check where clause
               Dim whereClause As String = pioQuery.getSQLCondition(qdfSource)

               ' The WHERE condition must mention the date field, either bare or prefixed with the
               ' client table name.
               If (Not pioQuery.formatSQLString(whereClause, False, False).ToLower.Contains(Resources.GetStringValue("var_fieldDate_Name").ToLower) And Not pioQuery.formatSQLString(whereClause, False, False).ToLower.Contains(Resources.GetStringValue("var_tableClients_Name").ToLower & "." & Resources.GetStringValue("var_fieldDate_Name").ToLower)) Then
                   result.Message = Resources.GetStringValue("Html_Response_A")   'missing 'date' field
                   Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                   Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
               End If

               'Check condition for parameter
               Dim tempWhereClause As String = pioQuery.formatSQLString(whereClause, False, False).ToLower.Replace(Resources.GetStringValue("var_tableClients_Name").ToLower & ".", "").Replace("where", "")

               ' The table prefix and the word "where" are removed; then, on a copy, the
               ' comparison signs and the date field name are removed too, so only the literal is
               ' left. For "date>=x" the parsed text is x. Parsing uses the culture built from
               ' identifier 1033.
               Dim res As Boolean = DateTime.TryParse(tempWhereClause.Replace("=", "").Replace("<", "").Replace(">", "").Replace(Resources.GetStringValue("var_fieldDate_Name").ToLower, ""), New Tools.MyCultureInfo(1033), DateTimeStyles.None, myDateString)

               If (Not res) Then
                   result.Message = Resources.GetStringValue("Html_Response_A")   'format value is incorrect
                   Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                   Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
               End If

               ' var_dateCriteria is split on "/" and read as day/month/year: index 2 gives the
               ' year, index 1 the month and index 0 the day of the Date constructor.
               myDateCriteria = New Date(CInt(Resources.GetStringValue("var_dateCriteria").Split(CChar("/"))(2)), CInt(Resources.GetStringValue("var_dateCriteria").Split(CChar("/"))(1)), CInt(Resources.GetStringValue("var_dateCriteria").Split(CChar("/"))(0)))
               ' The day before the criteria date is needed for the strictly greater-than form of
               ' the condition.
               Dim myNewDate As Date = myDateCriteria.AddDays(-1)

               ' And binds tighter than Or, so the clause passes when it is "field>=" with the
               ' criteria date, or when it is "field>" with the previous day and has no "="
               ' anywhere. For example, "date>=d" passes when d is the criteria date, "date>p"
               ' passes when p is the day before, and "date>=p" fails both.
               If (Not (myDateCriteria = myDateString And tempWhereClause.IndexOf(Resources.GetStringValue("var_fieldDate_Name").ToLower & ">=") <> -1 Or myNewDate = myDateString And tempWhereClause.IndexOf(Resources.GetStringValue("var_fieldDate_Name").ToLower & ">") <> -1 And tempWhereClause.IndexOf("=") = -1)) Then
                   result.Message = Resources.GetStringValue("Html_Response_A")   'format value is incorrect
                   Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                   Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
               End If

               'Check groupBy clause
               If pioQuery.getGroups(qdfSource).Count <> 1 Then
                   result.Message = Resources.GetStringValue("Html_Response_A")   'Missing or many groupBy
                   Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                   Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
               End If

               ' Reached only after getGroups returned exactly one item; that item must be the
               ' department field, bare or qualified with the client table.
               If Not pioQuery.getGroups(qdfSource).Contains(Resources.GetStringValue("var_tableClients_Name").ToLower & "." & Resources.GetStringValue("var_fieldDepartement_Name").ToLower) And Not pioQuery.getGroups(qdfSource).Contains(Resources.GetStringValue("var_fieldDepartement_Name").ToLower) Then
                   result.Message = Resources.GetStringValue("Html_Response_A")   'Missing groupBy 'departement'
                   Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                   Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
               End If

               'Check having
               If Not pioQuery.hasHaving(qdfSource) Then
                   ' A missing HAVING clause gets response C; otherwise the ElseIf requires a
                   ' HAVING item where the department field, bare or qualified, is compared with
                   ' "=[", which is a bracketed Access parameter prompt.
                   result.Message = Resources.GetStringValue("Html_Response_C")
                   Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                   Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
               ElseIf Not pioQuery.getHavings(qdfSource, True).Contains(Resources.GetStringValue("var_fieldDepartement_Name").ToLower & "=[") And Not pioQuery.getHavings(qdfSource, True).Contains(Resources.GetStringValue("var_tableClients_Name").ToLower & "." & Resources.GetStringValue("var_fieldDepartement_Name").ToLower & "=[") Then
                   result.Message = Resources.GetStringValue("Html_Response_C")
                   Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                   Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
               End If

               'Check select used to copy and paste data from the query
               If My.Component.ApplicationManager.Application.CurrentData.AllQueries.Item(Resources.GetStringValue("var_queryCompteDept_Name")).CurrentView <> Microsoft.Office.Interop.Access.AcCurrentView.acCurViewDatasheet Then
                   ' Unless the query is currently shown as a datasheet, response B is returned;
                   ' in datasheet view the Else branch grades the active datasheet's controls.
                   result.Message = Resources.GetStringValue("Html_Response_B")   'Query must be opened in datasheet view
                   Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                   Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

               Else
                   ' The controls on the active datasheet are graded; the only layouts accepted
                   ' are one TextBox, two TextBoxes, or a TextBox with a SubForm.
                   Dim myForm As Microsoft.Office.Interop.Access.Form = My.Component.ApplicationManager.Application.Screen.ActiveDatasheet

                   ' Zero controls or more than two controls both fail, so the branches below only
                   ' handle exactly one or exactly two.
                   If myForm.Controls.Count = 0 Or myForm.Controls.Count > 2 Then
                       result.Message = Resources.GetStringValue("Html_Response_C")
                       Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                       Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)  'Without or more than two controls
                   End If

                   ' A single control must be a TextBox named after the count field whose value,
                   ' lowercased, equals var_countDept lowercased.
                   If myForm.Controls.Count = 1 Then
                       If Not TypeOf (myForm.Controls.Item(0)) Is Microsoft.Office.Interop.Access.TextBox OrElse CType(myForm.Controls.Item(0), Microsoft.Office.Interop.Access.TextBox).Name.ToLower <> Resources.GetStringValue("var_fieldCount_Name").ToLower Then
                           result.Message = Resources.GetStringValue("Html_Response_C")
                           Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                           Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                       End If
                       ' Value.ToString is called directly here, so a control without a value
                       ' throws and ends in the generic catch instead of a graded response.
                       If CType(myForm.Controls.Item(0), Microsoft.Office.Interop.Access.TextBox).Value.ToString.ToLower <> Resources.GetStringValue("var_countDept").ToLower Then
                           result.Message = Resources.GetStringValue("Html_Response_C")
                           Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                           Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                       End If
                   End If

                   ' With two controls, each must be a TextBox or a SubForm, and two SubForms are
                   ' rejected; the remaining cases are TextBox+TextBox, TextBox+SubForm and
                   ' SubForm+TextBox, handled in that order.
                   If myForm.Controls.Count = 2 Then
                       If (Not TypeOf (myForm.Controls.Item(0)) Is Microsoft.Office.Interop.Access.TextBox And Not TypeOf (myForm.Controls.Item(0)) Is Microsoft.Office.Interop.Access.SubForm) Or (Not TypeOf (myForm.Controls.Item(1)) Is Microsoft.Office.Interop.Access.TextBox And Not TypeOf (myForm.Controls.Item(1)) Is Microsoft.Office.Interop.Access.SubForm) Then
                           result.Message = Resources.GetStringValue("Html_Response_C")
                           Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                           Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                       End If

                       If TypeOf (myForm.Controls.Item(0)) Is Microsoft.Office.Interop.Access.SubForm And TypeOf (myForm.Controls.Item(1)) Is Microsoft.Office.Interop.Access.SubForm Then
                           result.Message = Resources.GetStringValue("Html_Response_C")
                           Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                           Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                       End If

                       ' Two TextBoxes must be the count field and the department field, in either
                       ' order; any other pair of names gets response C.
                       If TypeOf (myForm.Controls.Item(0)) Is Microsoft.Office.Interop.Access.TextBox And TypeOf (myForm.Controls.Item(1)) Is Microsoft.Office.Interop.Access.TextBox Then
                           If Not (CType(myForm.Controls.Item(0), Microsoft.Office.Interop.Access.TextBox).Name.ToLower = Resources.GetStringValue("var_fieldCount_Name").ToLower And CType(myForm.Controls.Item(1), Microsoft.Office.Interop.Access.TextBox).Name.ToLower = Resources.GetStringValue("var_fieldDepartement_Name").ToLower Or CType(myForm.Controls.Item(0), Microsoft.Office.Interop.Access.TextBox).Name.ToLower = Resources.GetStringValue("var_fieldDepartement_Name").ToLower And CType(myForm.Controls.Item(1), Microsoft.Office.Interop.Access.TextBox).Name.ToLower = Resources.GetStringValue("var_fieldCount_Name").ToLower) Then
                               result.Message = Resources.GetStringValue("Html_Response_C")
                               Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                               Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                           Else
                               ' Reading both values inside a local Try turns a missing value
                               ' (ToString on Nothing) into response C instead of a phase error.
                               Try
                                   c = CType(myForm.Controls.Item(0), Microsoft.Office.Interop.Access.TextBox).Value.ToString.ToLower
                                   dept = CType(myForm.Controls.Item(1), Microsoft.Office.Interop.Access.TextBox).Value.ToString.ToLower
                               Catch ex As Exception
                                   result.Message = Resources.GetStringValue("Html_Response_C")
                                   Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                                   Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                               End Try
                               ' c holds control 0 and dept holds control 1, so when control 0 is
                               ' the department field the roles swap: the lowered count text must
                               ' then equal var_countDept exactly as stored, and the department
                               ' text must equal var_deptName lowercased.
                               If CType(myForm.Controls.Item(0), Microsoft.Office.Interop.Access.TextBox).Name.ToLower = Resources.GetStringValue("var_fieldCount_Name").ToLower Then
                                   If Not (c = Resources.GetStringValue("var_countDept") And dept = Resources.GetStringValue("var_deptName").ToLower) Then
                                       result.Message = Resources.GetStringValue("Html_Response_C")
                                       Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                                       Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                                   End If
                               Else
                                   If Not (dept = Resources.GetStringValue("var_countDept") And c = Resources.GetStringValue("var_deptName").ToLower) Then
                                       result.Message = Resources.GetStringValue("Html_Response_C")
                                       Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                                       Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                                   End If
                               End If
                           End If
                       End If

                       ' A TextBox followed by a SubForm: the TextBox must be the count field and
                       ' its lowercased value must equal var_countDept lowercased.
                       If TypeOf (myForm.Controls.Item(0)) Is Microsoft.Office.Interop.Access.TextBox And TypeOf (myForm.Controls.Item(1)) Is Microsoft.Office.Interop.Access.SubForm Then
                           If CType(myForm.Controls.Item(0), Microsoft.Office.Interop.Access.TextBox).Name.ToLower <> Resources.GetStringValue("var_fieldCount_Name").ToLower Then
                               result.Message = Resources.GetStringValue("Html_Response_C")
                               Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                               Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                           End If
                           c = CType(myForm.Controls.Item(0), Microsoft.Office.Interop.Access.TextBox).Value.ToString.ToLower
                           If c <> Resources.GetStringValue("var_countDept").ToLower Then
                               result.Message = Resources.GetStringValue("Html_Response_C")
                               Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                               Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                           End If
                       End If

                       ' The mirrored layout, a SubForm followed by a TextBox, applies the same
                       ' rule to control 1; its value is stored in dept but is still compared with
                       ' var_countDept.
                       If TypeOf (myForm.Controls.Item(1)) Is Microsoft.Office.Interop.Access.TextBox And TypeOf (myForm.Controls.Item(0)) Is Microsoft.Office.Interop.Access.SubForm Then
                           If CType(myForm.Controls.Item(1), Microsoft.Office.Interop.Access.TextBox).Name.ToLower <> Resources.GetStringValue("var_fieldCount_Name").ToLower Then
                               result.Message = Resources.GetStringValue("Html_Response_C")
                               Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                               Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                           End If
                           dept = CType(myForm.Controls.Item(1), Microsoft.Office.Interop.Access.TextBox).Value.ToString.ToLower
                           If dept <> Resources.GetStringValue("var_countDept").ToLower Then
                               result.Message = Resources.GetStringValue("Html_Response_C")
                               Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                               Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                           End If
                       End If
                   End If
               End If

               ' Reached only when no earlier check returned, so a full score and the well-done
               ' message always go together.
               result.Score = 100
               result.Message = Resources.HtmlWellDone

           Catch pioWinAppException As WindowsApplicationException
               Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
               Throw
           Catch ex As Exception
               Dim bex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
               bex.ErrorNumber = enuExceptionNumber.AU1x5612_Test_Error
               Trace.TraceError("Error : " & bex.ToString())
               Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
               Throw bex
           End Try
           ' The trace is closed with "Ok" only on a full pass; graded failures closed it earlier
           ' with the response key.
           Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
           Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
       End Function
#End Region


#Region "TestComplete"
       ''' <summary>
       ''' Returns the CommonTasks state unchanged when it is not Ok, before the working file is
       ''' closed or the settings are restored.
       ''' </summary>
       Public Overrides Function TestComplete() As AssignedUnit.ReadyState
           Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
           Try
               Dim readyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

               If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                   Return readyState
               End If

               ' Closes the working copy at the same personal-folder path that Init opened and
               ' PreTest checked.
               My.Component.TestComplete.CloseWorkingFile(Resources, System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

               ' Gives back the settings captured in PreInit; if PreInit returned before saving
               ' them, this receives Nothing.
               My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

               ' Receives Paths and the destination file name, the same pair Init used when it
               ' copied the working file.
               My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

           Catch pioWinAppException As WindowsApplicationException
               Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
               Throw
           Catch ex As Exception
               Dim bex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
               bex.ErrorNumber = enuExceptionNumber.AU1x5612_TestComplete_Error
               Trace.TraceError("Error : " & bex.ToString())
               Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
               Throw bex
           End Try
           Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
           Return MyBase.TestComplete()
       End Function
#End Region

#End Region


   End Class
