' Checks a query in an Access database through the plugin lifecycle. PreInit saves the user's
' parameters, Init copies the source database into the personal folder and opens the copy, and
' InitComplete records the client table's field names and opens the query in design view. PreTest
' runs a chain of environment checks and hands back the first ReadyState that is not Ok. Test
' reads the query's SQL and picks a response message. TestComplete closes the copy and restores
' the saved parameters. Phases pass state through fields, so they must run in that order, and each
' one closes its trace on every exit.
Imports System.Globalization
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

''' <summary>
''' Resource keys such as var_tableClients_Name and var_queryCompteDept_Name supply every object and
''' field name, so the same logic follows whatever names the resources hold.
''' </summary>
Friend Class AU1x5611
    Inherits AssignedUnitModel


#Region "Constantes"

    ''' <summary>
    ''' Error numbers, one per lifecycle phase, set on the WindowsApplicationException that wraps
    ''' any other exception raised in that phase.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x5611_PreInit_Error = 2247435
        AU1x5611_Init_Error = 2247436
        AU1x5611_InitComplete_Error = 2247437
        AU1x5611_PreTest_Error = 2247438
        AU1x5611_Test_Error = 2247439
        AU1x5611_TestComplete_Error = 2247440
    End Enum

#End Region
#Region "Variables"

    ''' <summary>
    ''' Filled by PreInit and handed back in TestComplete; stays Nothing if PreInit fails or returns
    ''' early before the save.
    ''' </summary>
    Private pioUserParameters As UserParameters

    ''' <summary>
    ''' Client table field names captured by InitComplete, before the user can edit anything, and
    ''' compared by PreTest's FieldTableOK check; this class only appends to the list and never
    ''' clears it.
    ''' </summary>
    Private tInitFieldTable As New MyListOfString
    ''' <summary>
    ''' SQL helper used by Test to read groups, fields, HAVING and WHERE parts of the query
    ''' definition.
    ''' </summary>
    Private pioQuery As New MyQuery
    Private piocommon As New Tools.Common
#End Region
#Region "Constructeurs"

    Public Sub New()
    End Sub


#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim baseGuid As New System.Guid()
            Return baseGuid
        End Get
    End Property


    ''' <summary>
    ''' Wraps pioPaths, so every phase builds its source and personal folder paths from the same
    ''' object.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property


#End Region

#Region "Méthodes"

    ''' <summary>
    ''' Returns the validation's ReadyState unchanged when the application is not valid, otherwise
    ''' runs the setup tasks and then defers to the base class.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        'Ajout#d01 Begin
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            'début des #d01
            Dim ReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Any state other than Ok stops setup before user parameters are saved, so nothing
            ' needs restoring later.
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return ReadyState
            End If
            'fin des #d01

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' The saved parameters must survive until TestComplete, which restores them; this is
            ' why they are kept in a field, not a local.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Me.Paths.SourceFilePath)

            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

        Catch ex As WindowsApplicationException

            ' An exception that is already a WindowsApplicationException passes through unchanged,
            ' keeping its own error number; only the trace is closed.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch ex As Exception

            ' Any other exception is wrapped with this phase's number and logged before being
            ' thrown, so callers see a single exception type.
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x5611_PreInit_Error
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw exc

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every step succeeded; the base class supplies the final ReadyState.
        Return MyBase.PreInit()
    End Function


    ''' <summary>
    ''' Copies the working database from the source folder into the personal folder and opens that
    ''' copy, so the user never edits the source file.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim objFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim objFolderInfos As Client.Plugin.Base.Component.FolderInfos

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try

            ' Source and destination are resolved here, and PreTest and TestComplete rebuild the
            ' same destination from FullPersonalPath and File_DestinationName_1.
            objFolderInfos = New Client.Plugin.Base.Component.FolderInfos()
            objFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            objFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Resources)

            ' One FileInfos pair maps the source file name to the destination file name; the copy
            ' covers only what FileInfosList holds.
            objFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            objFolderInfos.FileInfosList.Add(objFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfos)

            ' The opened path is the copy, combined from the destination folder and destination
            ' name and made absolute with GetFullPath.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine(objFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            My.Component.Init.FinalTasks(Resources)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception

            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x5611_Init_Error
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw exc

        Finally
            ' Runs on success and on failure, releasing the references before the method leaves.
            objFileInfos = Nothing
            objFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function


    ''' <summary>
    ''' Needs the database opened by Init: it selects the query, snapshots the client table's field
    ''' names, then opens the query for editing.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            ' Selects the query in the navigation pane before it is opened in design view.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources.GetStringValue("var_queryCompteDept_Name"), True)

            ' Loops from 0 to Count - 1, so a table with no fields adds nothing; TableDefs is
            ' looked up again on each pass.
            For i As Integer = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableClients_Name")).Fields.Count - 1
                tInitFieldTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableClients_Name")).Fields(i).Name)
            Next

            ' Opens the query in design view with edit access, leaving it ready for the user's
            ' changes.
            My.Component.ApplicationManager.Application.DoCmd.OpenQuery(Resources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As Exception

            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x5611_InitComplete_Error
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw exc
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Each check returns a ReadyState, and the first that is not Ok is returned at once with the
    ''' trace closed, so later checks run only when all earlier ones passed.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            Dim ReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ' Activates the application before the open-database and object checks that follow.
            My.Component.ApplicationManager.Activate()

            ' Expects the same absolute path Init opened, rebuilt from FullPersonalPath and
            ' File_DestinationName_1.
            ReadyState = My.Component.PreTest.IsDatabaseOpened(Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ' Both the table and the query must pass the existence check before the open, active
            ' and mode checks look at the query.
            ReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If
            ReadyState = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            '*** IsInEditMode
            ReadyState = My.Component.PreTest.IsInEditMode(Resources, False)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            '*** IsValidMode
            ReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            '*** TypeQueryOK
            ReadyState = My.Component.PreTest.TypeQueryOK(Resources.GetStringValue("var_queryCompteDept_Name"), Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQSelect, Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.SourceQueryOK(Resources.GetStringValue("var_queryCompteDept_Name"), Resources.GetStringValue("var_tableClients_Name"), Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            '*** FieldTableOK
            ReadyState = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("var_tableClients_Name"), tInitFieldTable, Resources, "")
            ' Compares against the field names captured in InitComplete, so running PreTest
            ' without InitComplete leaves the list empty.
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception

            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x5611_PreTest_Error
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw exc
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    'Modif#m01
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Result is replaced at entry; every failing check below still returns Ok and differs only
        ' by message, while only a full pass sets Score.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Dim dateCondition As DateTime
        Dim dateCriteria As DateTime

        Try
            ' Reads the query definition from CurrentDb; the checks that follow run in a fixed
            ' order and the first failure picks the message.
            Dim qdfTest As Microsoft.Office.Interop.Access.Dao.QueryDef = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs(Resources.GetStringValue("var_queryCompteDept_Name"))

            ' A query without grouping gets response A before anything else is looked at.
            If pioQuery.hasGroup(qdfTest) = False Then
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            Dim ListF As List(Of String) = pioQuery.getFields(qdfTest)
            ' Accepts a select list of exactly two or three fields; one field or four fields gives
            ' response C.
            If (ListF.Count <> 3) And (ListF.Count <> 2) Then
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If
            ' Rejects only when all three are missing: neither the department nor the client code
            ' field is selected and the date field appears nowhere in the formatted SQL.
            If (Not ListF.Contains(Resources.GetStringValue("var_fieldDepartement_Name"))) And (Not ListF.Contains(Resources.GetStringValue("var_fieldCodeCli_Name"))) And (pioQuery.formatSQLString(qdfTest.SQL, False, False).ToLower.Contains(Resources.GetStringValue("var_fieldDate_Name").ToLower) = False) Then
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' VB gives And precedence over Or, so response D is chosen when neither the qualified
            ' nor the bare count form of the client code field is found, or when the text
            ' formatted with the first flag True holds the department name followed by ") as".
            If pioQuery.formatSQLString(qdfTest.SQL, False, False).ToLower.Contains("count" & Resources.GetStringValue("var_tableClients_Name").ToLower & "." & Resources.GetStringValue("var_fieldCodeCli_Name").ToLower & " as ") = False And pioQuery.formatSQLString(qdfTest.SQL, False, False).ToLower.Contains("count" & Resources.GetStringValue("var_fieldCodeCli_Name").ToLower & " as ") = False Or pioQuery.formatSQLString(qdfTest.SQL, True, False).ToLower.Contains(Resources.GetStringValue("var_fieldDepartement_Name").ToLower & ") as") Then
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Response B when the date field does not appear anywhere in the formatted SQL.
            If pioQuery.formatSQLString(qdfTest.SQL, False, False).ToLower.Contains(Resources.GetStringValue("var_fieldDate_Name").ToLower) = False Then
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' The grouping must include the department field, qualified with the client table or
            ' bare, compared in lowercase.
            If pioQuery.getGroups(qdfTest).Contains(Resources.GetStringValue("var_tableClients_Name").ToLower & "." & Resources.GetStringValue("var_fieldDepartement_Name").ToLower) = False And pioQuery.getGroups(qdfTest).Contains(Resources.GetStringValue("var_fieldDepartement_Name").ToLower) = False Then
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If
            ' Any HAVING clause that mentions the department or client code field gives response
            ' E.
            If pioQuery.getHavings(qdfTest, False).Contains(Resources.GetStringValue("var_fieldDepartement_Name").ToLower) Or pioQuery.getHavings(qdfTest, False).Contains(Resources.GetStringValue("var_fieldCodeCli_Name").ToLower) Then
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Checked on the raw SQL text before the WHERE condition itself is parsed.
            If pioQuery.hasOperatorInCondition(qdfTest.SQL) Then
                result.Message = Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_G")
                Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            Dim SQLCondition As String = pioQuery.getSQLCondition(qdfTest)
            ' The WHERE condition must name the date field; the qualified form also holds the bare
            ' name, so the bare test decides.
            If pioQuery.formatSQLString(SQLCondition, False, False).ToLower.Contains(Resources.GetStringValue("var_fieldDate_Name").ToLower) = False And pioQuery.formatSQLString(SQLCondition, False, False).ToLower.Contains(Resources.GetStringValue("var_tableClients_Name").ToLower & "." & Resources.GetStringValue("var_fieldDate_Name").ToLower) = False Then
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Removes the table prefix and the word "where", leaving the field name, operator and
            ' value for the two checks below.
            Dim ValueCondition As String = pioQuery.formatSQLString(SQLCondition, False, False).ToLower.Replace(Resources.GetStringValue("var_tableClients_Name").ToLower & ".", "").Replace("where", "")
            ' Strips =, < and > and the field name, then parses what remains as a date with the
            ' culture built from 1033; text that does not parse gives response G.
            Dim IsDateCondition As Boolean = DateTime.TryParse(ValueCondition.Replace("=", "").Replace("<", "").Replace(">", "").Replace(Resources.GetStringValue("var_fieldDate_Name").ToLower, ""), New MyCultureInfo(1033), DateTimeStyles.None, dateCondition)
            If IsDateCondition = False Then
                result.Message = Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_G")
                Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If
            ' var_dateCriteria is split on "/" with the third part as year, second as month and
            ' first as day, so a value with parts a/b/c becomes year c, month b, day a.
            dateCriteria = New DateTime(CInt(Resources.GetStringValue("var_dateCriteria").Split("/"c)(2)), CInt(Resources.GetStringValue("var_dateCriteria").Split("/"c)(1)), CInt(Resources.GetStringValue("var_dateCriteria").Split("/"c)(0)))

            ' The day before the criterion, used to accept a strict ">" comparison.
            Dim datediff As DateTime = dateCriteria.AddDays(-1)
            ' Two forms pass: "field>=" with the parsed date equal to the criterion, or "field>"
            ' with the parsed date one day earlier and no "=" anywhere. For a criterion day D,
            ' ">=D" and ">D-1" pass, while ">D" and ">=D-1" give response G.
            If Not (((DateTime.Compare(dateCriteria, dateCondition) = 0) And ValueCondition.IndexOf(Resources.GetStringValue("var_fieldDate_Name").ToLower & ">=") <> -1) Or ((DateTime.Compare(datediff, dateCondition) = 0) And ValueCondition.IndexOf(Resources.GetStringValue("var_fieldDate_Name").ToLower & ">") <> -1 And ValueCondition.IndexOf("=") = -1)) Then
                result.Message = Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_G")
                Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Reached only when every check above passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x5611_Test_Error
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw exc

        End Try
        ' Only the full-pass path reaches this trace; each earlier return closes its own trace
        ' with the message key.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Runs the common tasks, then closes the working copy, restores the parameters saved in
    ''' PreInit and finishes with the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            Dim ReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyState
            End If

            ' Closes the copy at the same path Init opened.
            My.Component.TestComplete.CloseWorkingFile(Resources, System.IO.Path.Combine(Me.Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

            ' Hands back the parameters saved in PreInit; this is the reason PreInit must have run
            ' on this same instance.
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)
            ' Final tasks receive the paths and the destination file name used for the working
            ' copy.
            My.Component.TestComplete.finalTasks(Me.Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x5611_TestComplete_Error
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw exc
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region


End Class
