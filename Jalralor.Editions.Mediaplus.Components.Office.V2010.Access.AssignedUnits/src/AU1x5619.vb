' Grades an Access exercise through six lifecycle phases that the host calls in order: PreInit,
' Init, InitComplete, PreTest, Test, then TestComplete. PreInit checks the installed application
' and saves the user parameters, which TestComplete later restores. Init copies the exercise
' database into the personal folder and opens that copy. InitComplete records the field names of
' four tables and the SQL of the articles query, and PreTest checks the open file against that
' record before grading. Test reads the query's pivot table layout and reports its verdict through
' the result message and score, and each phase wraps unexpected errors in a
' WindowsApplicationException carrying its own error number.
#Region " Imports "

Imports System.IO
Imports Microsoft.Office.Interop
Imports System.Windows.Forms
Imports System.Threading

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component

#End Region

Friend Class AU1x5619

    Inherits AssignedUnitModel

#Region "Private Members Variables"

    ''' <summary>
    ''' Filled by PreInit and handed back by TestComplete to RestoreParamUser. It stays Nothing if
    ''' PreInit returned early or failed before SaveParamUser, and TestComplete then passes Nothing.
    ''' </summary>
    Private pioUserParameters As UserParameters

    ''' <summary>
    ''' Field-name lists for the four tables, filled by InitComplete and passed to FieldTableOK in
    ''' PreTest. InitComplete appends to them without clearing them first, so each InitComplete run
    ''' on the same instance adds another full copy of the names.
    ''' </summary>
    Private tInitFieldCommandesTable As New MyListOfString
    Private tInitFieldContactsTable As New MyListOfString
    Private tInitFieldArticlesTable As New MyListOfString
    Private tInitFieldLignesCommandesTable As New MyListOfString

    Private pioQuery As New MyQuery

    ''' <summary>
    ''' SQL text of the articles query, read in InitComplete and passed to SQLQueryOK in PreTest. It
    ''' is Nothing until InitComplete has run.
    ''' </summary>
    Private sSQLInitString As String

#End Region

#Region "Enumerations"

    ''' <summary>
    ''' One error number per phase, numbered in the same order as the phases run. Each catch block
    ''' puts its number on the wrapped exception so the trace shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x5619_PreInit_Error = 2247483
        AU1x5619_Init_Error = 2247484
        AU1x5619_InitComplete_Error = 2247485
        AU1x5619_PreTest_Error = 2247486
        AU1x5619_Test_Error = 2247487
        AU1x5619_TestComplete_Error = 2247488
    End Enum

#End Region

#Region "Public Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

#End Region

#Region "Protected Properties"

    ''' <summary>
    ''' Shadows the base Paths so callers get the component-specific Paths type. The getter casts
    ''' the inherited pioPaths, and the setter writes to the same field.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return CType(pioPaths, Paths)
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

#End Region

#Region " PreInit "

    ''' <summary>
    ''' Returns the application-validity state unchanged when it is not Ok. Otherwise it runs the
    ''' shared setup, saves the user parameters, runs the final setup and then returns the base
    ''' PreInit result. The marked calls must keep this order so the parameters are saved between
    ''' CommonTasks and FinalTasks.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try

            ' Validité de l'environnement ( application et version installées )
            Dim pioReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A non-Ok state ends the phase here, so CommonTasks, the parameter save and
            ' MyBase.PreInit are all skipped and the caller gets the validation state as it is.
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return pioReadyState

            End If

            ' Point d'entrée standard de la pré initialisation des Unité Assignée 
            ' DO NOT MOVE
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            'Save the user parameters as we set change them
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

            ' DO NOT MOVE
            My.Component.PreInit.FinalTasks(pioUserParameters, Me.Resources)

        Catch wae As WindowsApplicationException
            ' Exceptions that are already WindowsApplicationException are rethrown with a bare
            ' Throw, which keeps their stack and error number. Only the trace is closed first.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw

        Catch e As Exception
            ' Any other exception becomes the inner exception of a new
            ' WindowsApplicationException, so the original cause stays in its details.
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, e)

            newException.ErrorNumber = CType(enuExceptionNumber.AU1x5619_PreInit_Error, Int32)
            Trace.TraceError("Error : " & newException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw newException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' Reached only when no step threw, so the base PreInit runs only after a complete setup.
        Return MyBase.PreInit()

    End Function

#End Region

#Region " Init "

    ''' <summary>
    ''' Describes a single copy job from the source path to the personal path, copies the file and
    ''' opens the copy in Access. The caller gets the base Init result only if every step succeeds.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Dim pioFolderInfos As FolderInfos
        Dim pioFileInfos As FileInfos
        Try

            pioFolderInfos = New FolderInfos

            pioFolderInfos.SourceFolder = Me.Paths.SourceFilePath             ' Chemin source
            ' FullPersonalPath is also used by PreTest and TestComplete to find the working file,
            ' so all three phases must resolve to the same folder.
            pioFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)       ' Chemin de destination

            ' The source name and destination name may differ. Later phases always look up the
            ' file by the destination name.
            pioFileInfos = New FileInfos(Me.Resources.GetStringValue(ResourcesFiles.File_SourceName_1), Me.Resources.GetStringValue(ResourcesFiles.File_DestinationName_1))

            pioFolderInfos.FileInfosList.Add(pioFileInfos)

            ' Copies every entry in FileInfosList, which holds exactly one pair here.
            FileSystem.FileCopy(pioFolderInfos)

            ' Opens the copied file, not the source. The path is the destination folder joined
            ' with the destination name and normalised by GetFullPath, which is the same way
            ' PreTest builds the path it checks.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Path.GetFullPath(Path.Combine(pioFolderInfos.DestinationFolder, Resources.GetStringValue(ResourcesFiles.File_DestinationName_1))))

            ' DO NOT MOVE :
            My.Component.Init.FinalTasks(Me.Resources)

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch e As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, e)

            newException.ErrorNumber = CType(enuExceptionNumber.AU1x5619_Init_Error, Int32)
            Trace.TraceError("Error : " & newException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw newException

        Finally
            ' Runs on success and on failure alike, clearing the local references after the copy
            ' and open.
            pioFileInfos = Nothing
            pioFolderInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Takes a snapshot of the database as copied, before the user changes anything, and PreTest
    ''' then compares the open file against that snapshot.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try

            ' Selects the articles query in the database window before the table definitions are
            ' read.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acQuery, Me.Resources.GetStringValue(ResourcesFiles.var_queryArticles_Name), True)

            Dim intCounter As Integer

            ' Loops from 0 to Count - 1 to take every field of the table in definition order. A
            ' table with no fields gives Count 0, so the loop body never runs and the list stays
            ' empty. The same pattern follows for the other three tables.
            For intCounter = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(Me.Resources.GetStringValue(ResourcesFiles.var_tableCommandes_Name)).Fields.Count - 1
                tInitFieldCommandesTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(Me.Resources.GetStringValue(ResourcesFiles.var_tableCommandes_Name)).Fields.Item(intCounter).Name)
            Next intCounter

            For intCounter = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(Me.Resources.GetStringValue(ResourcesFiles.var_tableContacts_Name)).Fields.Count - 1
                tInitFieldContactsTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(Me.Resources.GetStringValue(ResourcesFiles.var_tableContacts_Name)).Fields.Item(intCounter).Name)
            Next intCounter

            For intCounter = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(Me.Resources.GetStringValue(ResourcesFiles.var_tableArticles_Name)).Fields.Count - 1
                tInitFieldArticlesTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(Me.Resources.GetStringValue(ResourcesFiles.var_tableArticles_Name)).Fields.Item(intCounter).Name)
            Next intCounter

            For intCounter = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(Me.Resources.GetStringValue(ResourcesFiles.var_tableLignesCommandes_Name)).Fields.Count - 1
                tInitFieldLignesCommandesTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(Me.Resources.GetStringValue(ResourcesFiles.var_tableLignesCommandes_Name)).Fields.Item(intCounter).Name)
            Next intCounter

            ' The SQL is read before the query is opened in design view, so the saved text is the
            ' one stored in the copied file.
            sSQLInitString = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs.Item(Me.Resources.GetStringValue(ResourcesFiles.var_queryArticles_Name)).SQL

            ' Leaves the articles query open in design view once setup is done.
            My.Component.ApplicationManager.Application.DoCmd.OpenQuery(Me.Resources.GetStringValue(ResourcesFiles.var_queryArticles_Name), Microsoft.Office.Interop.Access.AcView.acViewDesign)

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw

        Catch e As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, e)

            newException.ErrorNumber = CType(enuExceptionNumber.AU1x5619_InitComplete_Error, Int32)
            Trace.TraceError("Error : " & newException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw newException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

#Region " PreTest "

    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first state that is not Ok, unchanged,
    ''' without running the checks after it. The order is: common tasks, the open database, the
    ''' query and four tables existing, the query open and active, the edit mode, the view mode of
    ''' each object, then the field lists and the query SQL against the InitComplete snapshot.
    ''' MyBase.PreTest runs only when every check passes.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try

            ' Point d'entrée standard du pré-test des Unité Assignée
            ' DO NOT MOVE :
            Dim pioReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)

            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadyState

            End If

            ' Brings the Access application forward before the database and object checks run.
            My.Component.ApplicationManager.Activate()

            ' Builds the expected path in the same way as Init, from FullPersonalPath, the
            ' destination name and GetFullPath. If Init's path changes, this one must change with
            ' it.
            pioReadyState = My.Component.PreTest.IsDatabaseOpened(Me.Resources, Path.GetFullPath(Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Resources.GetStringValue(ResourcesFiles.File_DestinationName_1))))

            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadyState

            End If

            ' The query is checked first, then the tables. The first missing object decides which
            ' state the caller gets back.
            pioReadyState = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue(ResourcesFiles.var_queryArticles_Name), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Me.Resources)

            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadyState

            End If

            pioReadyState = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue(ResourcesFiles.var_tableCommandes_Name), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)

            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadyState

            End If

            pioReadyState = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue(ResourcesFiles.var_tableContacts_Name), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)

            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadyState

            End If

            pioReadyState = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue(ResourcesFiles.var_tableLignesCommandes_Name), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)

            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadyState

            End If

            pioReadyState = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue(ResourcesFiles.var_tableArticles_Name), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)

            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadyState

            End If

            ' The query must be both open and the active object. Otherwise the returned state
            ' stops the phase.
            pioReadyState = My.Component.PreTest.isObjectOpened(Me.Resources.GetStringValue(ResourcesFiles.var_queryArticles_Name), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Me.Resources)

            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadyState

            End If

            pioReadyState = My.Component.PreTest.isObjectActivated(Me.Resources.GetStringValue(ResourcesFiles.var_queryArticles_Name), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Me.Resources)

            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadyState

            End If

            ' False is passed as the expected edit-mode flag for this exercise.
            pioReadyState = My.Component.PreTest.IsInEditMode(Me.Resources, False)

            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadyState

            End If

            ' View modes are checked for the query and then for each of the four tables, in the
            ' same order as the existence checks.
            pioReadyState = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue(ResourcesFiles.var_queryArticles_Name), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Me.Resources)

            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadyState

            End If

            pioReadyState = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue(ResourcesFiles.var_tableCommandes_Name), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)

            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadyState

            End If

            pioReadyState = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue(ResourcesFiles.var_tableContacts_Name), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)

            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadyState

            End If

            pioReadyState = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue(ResourcesFiles.var_tableArticles_Name), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)

            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadyState

            End If

            pioReadyState = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue(ResourcesFiles.var_tableLignesCommandes_Name), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)

            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadyState

            End If

            ' Passes the lists recorded in InitComplete. If InitComplete did not run on this
            ' instance, the lists passed are empty.
            pioReadyState = My.Component.PreTest.FieldTableOK(Me.Resources.GetStringValue(ResourcesFiles.var_tableCommandes_Name), tInitFieldCommandesTable, Me.Resources, "")

            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadyState

            End If

            pioReadyState = My.Component.PreTest.FieldTableOK(Me.Resources.GetStringValue(ResourcesFiles.var_tableContacts_Name), tInitFieldContactsTable, Me.Resources, "")

            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadyState

            End If

            pioReadyState = My.Component.PreTest.FieldTableOK(Me.Resources.GetStringValue(ResourcesFiles.var_tableLignesCommandes_Name), tInitFieldLignesCommandesTable, Me.Resources, "")

            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadyState

            End If

            pioReadyState = My.Component.PreTest.FieldTableOK(Me.Resources.GetStringValue(ResourcesFiles.var_tableArticles_Name), tInitFieldArticlesTable, Me.Resources, "")

            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadyState

            End If

            ' Compares against the SQL saved in InitComplete. If InitComplete did not run, Nothing
            ' is passed.
            pioReadyState = My.Component.PreTest.SQLQueryOK(Me.Resources.GetStringValue(ResourcesFiles.var_queryArticles_Name), sSQLInitString, Me.Resources)

            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadyState

            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch e As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, e)

            newException.ErrorNumber = CType(enuExceptionNumber.AU1x5619_PreTest_Error, Int32)
            Trace.TraceError("Error : " & newException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw newException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

#End Region

#Region " Test "

    ''' <summary>
    ''' Grades the query's pivot table. Every outcome that is not an exception returns ReadyState
    ''' Ok, and the verdict is carried only by result.Message and result.Score. The checks stop at
    ''' the first failure in this order: pivot view (A), exactly one field per axis (F), row (B),
    ''' column (C), data (D) and filter (E).
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        ''You have to re-instantiate the result parameter or a Nothing reference exception will be thrown
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        Dim pio_TableDef As MyPivotTable
        Try
            ' If the query is not in pivot table view, response A is set and the phase ends
            ' without setting a score.
            If My.Component.ApplicationManager.Application.CurrentData.AllQueries.Item(Me.Resources.GetStringValue(ResourcesFiles.var_queryArticles_Name)).CurrentView <> Microsoft.Office.Interop.Access.AcCurrentView.acCurViewPivotTable Then
                result.Message = Me.Resources.GetStringValue(HtmlResponses.Html_Response_A)
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", HtmlResponses.Html_Response_A)

                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            pio_TableDef = New MyPivotTable

            ' Each of the four axes must hold exactly one field. For example, two row fields and
            ' one each on the other axes gives response F. Because every count equals 1 after this
            ' check, the index 0 reads below stay in range. Or evaluates all four counts before
            ' the result is tested.
            If pio_TableDef.countColumnAxisFields <> 1 Or pio_TableDef.countRowAxisFields <> 1 Or pio_TableDef.countDataAxisFields <> 1 Or pio_TableDef.countFilterAxisFields <> 1 Then
                result.Message = Me.Resources.GetStringValue(HtmlResponses.Html_Response_F)
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", HtmlResponses.Html_Response_F)

                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            'Test de la ligne 
            If pio_TableDef.rowAxisName(0).ToLower <> Me.Resources.GetStringValue(ResourcesFiles.var_fieldDesign_Name).ToLower Then
                ' The row field name and the expected field name are both lowercased before the
                ' comparison, so a name that differs only in case still passes. For example,
                ' Design and design match.
                result.Message = Me.Resources.GetStringValue(HtmlResponses.Html_Response_B)
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", HtmlResponses.Html_Response_B)

                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            'Test de la colone 
            If pio_TableDef(0).ToLower <> Me.Resources.GetStringValue(ResourcesFiles.var_fieldDateCom_Name).ToLower Then
                ' The default indexer at index 0 is checked against the order-date field name,
                ' case-insensitively as for the row, and a mismatch gives response C.
                result.Message = Me.Resources.GetStringValue(HtmlResponses.Html_Response_C)
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", HtmlResponses.Html_Response_C)

                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            'Test de la zone de données  
            If pio_TableDef.dataAxisName(0).ToLower <> Me.Resources.GetStringValue(ResourcesFiles.var_fieldPrix_Name).ToLower Then
                ' The data-area field must match the price field name, ignoring case, or response
                ' D is set.
                result.Message = Me.Resources.GetStringValue(HtmlResponses.Html_Response_D)
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", HtmlResponses.Html_Response_D)

                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            'Test de la zone de filtre  
            If pio_TableDef.filterAxisName(0).ToLower <> Me.Resources.GetStringValue(ResourcesFiles.var_fieldVendeur_Name).ToLower Then
                ' The filter field must match the seller field name, ignoring case, or response E
                ' is set.
                result.Message = Me.Resources.GetStringValue(HtmlResponses.Html_Response_E)
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", HtmlResponses.Html_Response_E)

                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            ' Reached only when all five checks have passed, and this is the only place that sets
            ' the score.
            result.Score = 100

            result.Message = Me.Resources.HtmlWellDone()

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw

        Catch e As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, e)

            newException.ErrorNumber = CType(enuExceptionNumber.AU1x5619_Test_Error, Int32)
            Trace.TraceError("Error : " & newException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw newException

        Finally
            ' Clears the pivot table reference on every exit, including the early returns inside
            ' the Try.
            pio_TableDef = Nothing

        End Try

        ' The success trace records "Ok", while each failure path records its own response key.
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region " TestComplete "

    ''' <summary>
    ''' Returns the common-tasks state unchanged when it is not Ok. Otherwise it closes the working
    ''' file, restores the user parameters saved in PreInit and runs the final tasks, which the
    ''' existing comment says add the file to the downloads and clean the temporary folder.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try

            ' Point d'entrée standard du TestComplete des Unité Assignée
            ' DO NOT MOVE
            Dim pioReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            ' A non-Ok state skips the close, the restore and the final tasks, so the user
            ' parameters are not restored on this path.
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return pioReadyState

            End If

            ' Closes the copy opened by Init. The path is joined without GetFullPath, unlike in
            ' Init and PreTest.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Resources.GetStringValue(ResourcesFiles.File_DestinationName_1)))

            ' Hands back the object that PreInit obtained from SaveParamUser. If PreInit did not
            ' reach that call, the field is Nothing here.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, pioUserParameters)

            'Final Tasks
            ' add file to file s download and clean temp directory
            ' DO NOT MOVE
            My.Component.TestComplete.finalTasks(Me.Paths, Me.Resources, Resources.GetStringValue(ResourcesFiles.File_DestinationName_1))

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch e As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, e)

            newException.ErrorNumber = CType(enuExceptionNumber.AU1x5619_TestComplete_Error, Int32)
            Trace.TraceError("Error : " & newException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw newException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        ' Reached only after the final tasks complete without throwing.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
