' Checks a task done in Access: a saved select query on a clients table must filter a date field
' against a reference date held in resources. The base model runs the phases PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit saves the user's parameters into a field
' that TestComplete restores. Init copies the working database into the personal folder and opens
' it, and InitComplete records the table's field names for PreTest to compare later. PreTest
' returns the first check that is not Ok, and Test reads the query's SQL condition to pick a
' response message. Every phase wraps unexpected exceptions with its own number from the private
' enum.
Imports System.Linq
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Microsoft.Office
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Enumerations
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.My.Component

Friend Class AU1x5603
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Only the first member has an explicit value, so the others count up from it: PreInit is
    ''' 2247357, Init 2247358, InitComplete 2247359, PreTest 2247360, Test 2247361 and TestComplete
    ''' 2247362. Inserting a member in the middle would renumber every member after it.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x5603_PreInit_Error = 2247357
        AU1x5603_Init_Error
        AU1x5603_InitComplete_Error
        AU1x5603_PreTest_Error
        AU1x5603_Test_Error
        AU1x5603_TestComplete_Error
    End Enum

    ''' <summary>
    ''' Filled by PreInit and handed back in TestComplete so the user's settings are restored. It
    ''' stays Nothing if PreInit returns early on a non-Ok state.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Snapshot of the clients table's field names, taken in InitComplete before the user edits
    ''' anything. PreTest's FieldTableOK compares the table against this list.
    ''' </summary>
    Private tInitFieldTable As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.MyListOfString
    ''' <summary>
    ''' Helper that Test uses to read and split the query's SQL condition.
    ''' </summary>
    Private pioQuery As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.MyQuery
    Private piocommon As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.Common

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the inherited member so that this class reads and writes the inherited pioPaths
    ''' field directly.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Any non-Ok state from the application check is returned as is, and the remaining setup steps
    ''' are skipped. Only a run that reaches the end defers to the base class for the final state.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim pioStateResult As AssignedUnit.ReadyState
            pioStateResult = My.Component.PreInit.IsValidApplication(Me.Resources)
            If pioStateResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return pioStateResult
            End If
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            ' The saved parameters are kept in a field rather than a local because TestComplete
            ' needs the same object to restore them.
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)
            My.Component.PreInit.FinalTasks(Me.pioUserParameters, Me.Resources)
        Catch pioWindowsAppException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch pioEx As Exception
            Dim pioWappException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, pioEx)
            pioWappException.ErrorNumber = enuExceptionNumber.AU1x5603_PreInit_Error
            Trace.TraceError("Error : " & pioWappException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw pioWappException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Builds a one-file copy job from the source folder to the user's personal folder, runs the
    ''' copy, and then opens the copy rather than the source, so the user's edits land in the
    ''' personal file.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim FileInfos As FileInfos
        Dim FoldersInfos As FolderInfos
        Try
            FoldersInfos = New FolderInfos
            With FoldersInfos
                .SourceFolder = Me.Paths.SourceFilePath
                .DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)
            End With

            ' The destination name given here is reused below to build the path that is opened.
            ' PreTest and TestComplete rebuild the same path, so all of these must use the same
            ' resource key.
            FileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            FoldersInfos.FileInfosList.add(FileInfos)

            'Copie le fichier
            FileSystem.FileCopy(FoldersInfos)
            ' GetFullPath normalises the combined folder and file name before Access opens it.
            ' PreTest checks the open database against a path built the same way.
            ApplicationManager.Application.OpenCurrentDatabase(Path.GetFullPath(Path.Combine(FoldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            My.Component.Init.FinalTasks(Me.Resources)
        Catch pioWindowsAppException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch pioEx As Exception
            Dim pioWappException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, pioEx)
            pioWappException.ErrorNumber = enuExceptionNumber.AU1x5603_Init_Error
            Trace.TraceError("Error : " & pioWappException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw pioWappException
        Finally
            ' The Finally block runs on success and on failure alike. It only drops these local
            ' references.
            FileInfos = Nothing
            FoldersInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Makes the clients query the selected object, snapshots the clients table's field names, and
    ''' then opens the query in Design view for editing.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acQuery, Resources.GetStringValue("var_queryClients_Name"), True)
            Dim i As Integer
            ' The loop walks field indexes from 0 to Count - 1 and fetches the TableDef again on
            ' every step. Names are appended in the table's field order. A table with no fields
            ' leaves the list unchanged.
            For i = 0 To CType(ApplicationManager.Application.CurrentDb.TableDefs.Item(Resources.GetStringValue("var_tableClients_Name")), Microsoft.Office.Interop.Access.Dao._TableDef).Fields.Count - 1
                tInitFieldTable.Add(CType(ApplicationManager.Application.CurrentDb.TableDefs.Item(Resources.GetStringValue("var_tableClients_Name")), Microsoft.Office.Interop.Access.Dao._TableDef).Fields.Item(i).Name)
            Next
            ' The query is opened in Design view and edit mode. PreTest later requires it to be
            ' open and active and checks its mode.
            ApplicationManager.Application.DoCmd.OpenQuery(Resources.GetStringValue("var_queryClients_Name"), AcView.acViewDesign, AcOpenDataMode.acEdit)
        Catch pioWindowsAppException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch pioEx As Exception
            Dim pioWappException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, pioEx)
            pioWappException.ErrorNumber = enuExceptionNumber.AU1x5603_InitComplete_Error
            Trace.TraceError("Error : " & pioWappException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw pioWappException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Each check runs only after the previous one returned Ok, and the first non-Ok state is
    ''' returned to the caller. The order runs from broad to narrow: the database is open, the
    ''' objects exist, the query is open and active, the modes are right, the query type and source
    ''' are right, the date field is present, and the table's fields are unchanged. A state
    ''' therefore names the earliest condition that failed.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim pioReadyState As AssignedUnit.ReadyState
            pioReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            ' Brings the Access window forward before the checks on opened and activated objects
            ' run.
            ApplicationManager.Activate()

            ' The path is rebuilt exactly as Init built it, so the check passes only while the
            ' personal copy is the current database.
            pioReadyState = My.Component.PreTest.IsDatabaseOpened(Me.Resources, Path.GetFullPath(Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            pioReadyState = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable, Me.Resources)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            pioReadyState = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("var_queryClients_Name"), AcObjectType.acQuery, Me.Resources)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            pioReadyState = My.Component.PreTest.isObjectOpened(Me.Resources.GetStringValue("var_queryClients_Name"), AcObjectType.acQuery, Me.Resources)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            pioReadyState = My.Component.PreTest.isObjectActivated(Me.Resources.GetStringValue("var_queryClients_Name"), AcObjectType.acQuery, Me.Resources)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            pioReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            pioReadyState = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable, Me.Resources)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            pioReadyState = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("var_queryClients_Name"), AcObjectType.acQuery, Me.Resources)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            ' Only a select query passes. Other query types stop here, before Test reads the
            ' condition.
            pioReadyState = My.Component.PreTest.TypeQueryOK(Resources.GetStringValue("var_queryClients_Name"), QueryDefTypeEnum.dbQSelect, Me.Resources)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            pioReadyState = My.Component.PreTest.SourceQueryOK(Resources.GetStringValue("var_queryClients_Name"), Resources.GetStringValue("var_tableClients_Name"), Me.Resources)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            pioReadyState = My.Component.PreTest.hasQueryField(Resources.GetStringValue("var_queryClients_Name"), Resources.GetStringValue("var_fieldDate_Name"), Me.Resources)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            ' Compares the table against the names captured in InitComplete.
            pioReadyState = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("var_tableClients_Name"), Me.tInitFieldTable, Me.Resources)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

        Catch pioWindowsAppException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch pioEx As Exception
            Dim pioWappException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, pioEx)
            pioWappException.ErrorNumber = enuExceptionNumber.AU1x5603_PreTest_Error
            Trace.TraceError("Error : " & pioWappException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw pioWappException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Every answer, right or wrong, returns Ok; the grade travels in result. Only the full-success
    ''' path sets Score. Checks run in order, and the first match picks a response key from A to F.
    ''' Any exception, including one from parsing the reference date, becomes a Test error.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' A new Result is assigned before anything else, so the caller never sees an object left
        ' from an earlier call, even when an exception follows.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Récupère la query Clients.
            Dim pioQueryDef As Microsoft.Office.Interop.Access.Dao.QueryDef
            pioQueryDef = ApplicationManager.Application.CurrentDb.QueryDefs(Resources.GetStringValue("var_queryClients_Name"))

            ' Teste si la query est critèrée.
            If Not pioQuery.hasCondition(pioQueryDef) Then
                ' Response A is returned when the query has no condition at all.
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Teste si la condition porte sur le champ date.
            Dim pioCriteria As String
            pioCriteria = pioQuery.getSQLCondition(pioQueryDef)

            ' The comparison ignores case. Because the qualified form contains the bare field
            ' name, any condition whose text contains the field name passes this test.
            If Not pioCriteria.ToLower.Contains(Resources.GetStringValue("var_tableClients_Name").ToLower & "." & Resources.GetStringValue("var_fieldDate_Name").ToLower) And Not pioCriteria.ToLower.Contains(Resources.GetStringValue("var_fieldDate_Name").ToLower) Then
                ' Response A is also returned when the condition never mentions the date field.
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Teste si la condition contient un opérateur ou un ou plusieurs autres critères.
            If pioQuery.hasOperatorInCondition(pioCriteria) Or pioQuery.getCriteriasInCondition(pioCriteria).Count > 0 Then
                ' Response F is returned when MyQuery reports an operator in the condition, or
                ' returns at least one other criterion.
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Teste la cohérence de la condition si mention de la date du jour dans Access ou dans Excel.
            Dim pioSQLCriteria As String
            ' Reduces the condition to lowercase text of the form field, operator and value by
            ' removing the "table." prefix and the word "where". The substring tests below depend
            ' on this form.
            pioSQLCriteria = pioQuery.formatSQLString(pioCriteria, False, False).ToLower().Replace(Resources.GetStringValue("var_tableClients_Name").ToLower & ".", "").Replace("where", "")
            Dim pioDateClient As Date
            Dim testParse As Boolean
            ' All "=", "<" and ">" characters and the field name are then removed, and what is
            ' left must parse as a date under the MyCultureInfo(1033) culture. For example, with a
            ' field named f, the text "f>=1/2/2003" leaves "1/2/2003". If the parse fails, the
            ' answer is response E.
            testParse = Date.TryParse(pioSQLCriteria.Replace("=", "").Replace("<", "").Replace(">", "").Replace(Resources.GetStringValue("var_fieldDate_Name").ToLower, ""), New MyCultureInfo(1033), Globalization.DateTimeStyles.None, pioDateClient)
            If Not testParse Then
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Formatage de la date Excel.
            Dim pioDateExcel As Date
            ' The reference value is read as day/month/year: part 2 is the year, part 1 the month
            ' and part 0 the day, so "3/2/2001" gives New Date(2001, 2, 3). A value with fewer
            ' than two slashes, or a part that is not numeric, throws.
            pioDateExcel = New Date(CInt(Resources.GetStringValue("var_dateCriteria").Split("/"c)(2)), CInt(Resources.GetStringValue("var_dateCriteria").Split("/"c)(1)), CInt(Resources.GetStringValue("var_dateCriteria").Split("/"c)(0)))

            ' With a field named f, "f=" matches only a plain equality, because ">=" and "<=" put
            ' a sign between the field and "=". An equal date with "=" gives response B.
            If pioDateExcel = pioDateClient And pioSQLCriteria.IndexOf(Resources.GetStringValue("var_fieldDate_Name").ToLower & "=") <> -1 Then
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' An equal date with a strict "<" gives C. The test for no "=" anywhere keeps "<="
            ' out.
            If pioDateExcel = pioDateClient And pioSQLCriteria.IndexOf(Resources.GetStringValue("var_fieldDate_Name").ToLower & "<") <> -1 And pioSQLCriteria.IndexOf("=") = -1 Then
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' An equal date with a strict ">" gives D. As above, ">=" is kept out by the test for
            ' no "=".
            If pioDateExcel = pioDateClient And pioSQLCriteria.IndexOf(Resources.GetStringValue("var_fieldDate_Name").ToLower & ">") <> -1 And pioSQLCriteria.IndexOf("=") = -1 Then
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Two forms pass: ">=" against the reference date itself, or ">" against the day
            ' before it. The second test matches any text containing "f>", so ">=" against the day
            ' before also passes. Everything else, such as "<=" on the reference date, gives E. If
            ' the formatted text had a space between the field and the operator, none of these
            ' substrings would match, and the result would be E.
            If Not ((pioDateExcel = pioDateClient And pioSQLCriteria.IndexOf(Resources.GetStringValue("var_fieldDate_Name").ToLower & ">=") <> -1) Or (pioDateExcel.AddDays(-1) = pioDateClient And pioSQLCriteria.IndexOf(Resources.GetStringValue("var_fieldDate_Name").ToLower & ">") <> -1)) Then
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the condition is ">=" on the reference date, or ">" on the day
            ' before it.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch pioWindowsAppException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch pioEx As Exception
            Dim pioWappException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, pioEx)
            pioWappException.ErrorNumber = enuExceptionNumber.AU1x5603_Test_Error
            Trace.TraceError("Error : " & pioWappException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw pioWappException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' A non-Ok state from the common tasks skips closing, restoring and the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim pioReadyState As AssignedUnit.ReadyState
            pioReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If
            ' Closes the personal copy opened in Init, using the same folder and destination file
            ' name. Here the path is combined without GetFullPath.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Resources.GetStringValue("File_DestinationName_1")))
            ' Hands back the parameters saved in PreInit. The order matters: the working file is
            ' closed first, and restoring comes before the final tasks.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.pioUserParameters)
            ' Receives Paths and the destination file name so that the final tasks can act on the
            ' personal copy.
            My.Component.TestComplete.finalTasks(Me.Paths, Me.Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch pioWindowsAppException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch pioEx As Exception
            Dim pioWappException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, pioEx)
            pioWappException.ErrorNumber = enuExceptionNumber.AU1x5603_TestComplete_Error
            Trace.TraceError("Error : " & pioWappException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw pioWappException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function


End Class
