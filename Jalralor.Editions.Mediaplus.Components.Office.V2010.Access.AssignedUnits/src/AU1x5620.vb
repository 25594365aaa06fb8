' Drives one graded exercise in Access through the plugin's phase sequence. PreInit checks the
' application and saves the user's settings, Init copies a source database into the user's
' personal folder and opens the copy, and InitComplete records the starting field names of four
' tables and the SQL of one query before opening that query in pivot table view. PreTest then runs
' a chain of checks, each returning early unless its ready state is 1, and several of them compare
' against the snapshots taken in InitComplete. Test reads how the pivot table's column axis is
' grouped and gives the full score only for grouping by weeks, while TestComplete closes the copy
' and restores the saved settings. Every phase writes enter and exit traces, rethrows
' WindowsApplicationException as it is, and wraps any other exception with a phase-specific error
' number.
#Region " Imports "

Imports System.Windows.Forms
Imports System.IO

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

#End Region
''' <summary>
''' A new instance has empty field snapshots, no saved SQL and no saved user parameters; PreTest
''' relies on InitComplete having filled the snapshots, and TestComplete relies on PreInit having
''' saved the parameters, so the phases must run in order on the same instance.
''' </summary>
Friend Class AU1x5620
    Inherits AssignedUnitModel

#Region " Variables "


    ''' <summary>
    ''' Settings returned by SaveParamUser in PreInit and handed back to RestoreParamUser in
    ''' TestComplete; it stays Nothing if PreInit returned early or never ran.
    ''' </summary>
    Private pioUserParameters As UserParameters
    ''' <summary>
    ''' Field names of each of the four tables as they stood right after the copy was opened.
    ''' InitComplete fills them, and PreTest passes each list to FieldTableOK so the current
    ''' structure is compared with this starting point.
    ''' </summary>
    Private tInitFieldCommandesTable As New MyListOfString
    Private tInitFieldContactsTable As New MyListOfString
    Private tInitFieldArticlesTable As New MyListOfString
    Private tInitFieldLignesCommandesTable As New MyListOfString
    Private pioQuery As New MyQuery
    ''' <summary>
    ''' SQL text of the articles query, read in InitComplete before the query is opened and later
    ''' given to SQLQueryOK as the reference.
    ''' </summary>
    Private sSQLInitString As String


#End Region

#Region " Propriétés "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Wraps pioPaths. SourceFilePath is the folder the exercise file is read from, and
    ''' FullPersonalPath(Resources) is the folder the working copy goes to; Init, PreTest and
    ''' TestComplete all rebuild the copy's path from these.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths
        Get
            Paths = pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Méthodes privées "

#End Region

#Region " Méthodes publiques "

#Region " StateMachine "

    ''' <summary>
    ''' SaveParamUser runs before FinalTasks, and its result is kept in pioUserParameters for the
    ''' restore in TestComplete.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            Dim oReadyState As AssignedUnit.ReadyState

            'controle de la version office
            oReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Any value other than 1 means the application is not usable. The check's own ready
            ' state goes back to the caller with the trace closed, so the base PreInit is not
            ' reached and no parameters are saved.
            If oReadyState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oReadyState
            End If
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Paths.SourceFilePath)

            My.Component.PreInit.FinalTasks(pioUserParameters, Me.Resources)

        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' The original exception becomes the inner exception, and the enum member identifies
            ' the failing phase; the wrapped exception is logged through Trace before it is
            ' thrown.
            Dim oAU As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            oAU.ErrorNumber = enuExceptionNumber.AU1x5620_PreInit_Error
            Trace.TraceError("Error : " & oAU.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw oAU
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when every step succeeded; the base class supplies the final ready state.
        Return MyBase.PreInit()
    End Function

#End Region

#Region " Methods "

    ''' <summary>
    ''' Copies the exercise database from the source folder into the personal folder under its
    ''' destination name and opens that copy, so the user works on the copy rather than on the
    ''' source file.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Dim FilesInfos As FileInfos
        Dim FoldersInfos As FolderInfos
        Try

            FoldersInfos = New FolderInfos()
            FoldersInfos.SourceFolder = Paths.SourceFilePath
            FoldersInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

            ' File_SourceName_1 is the file's name in the source folder and File_DestinationName_1
            ' the name given to the copy; PreTest and TestComplete rebuild the copy's path from
            ' the same key.
            FilesInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            FoldersInfos.FileInfosList.Add(FilesInfos)

            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(FoldersInfos)

            ' GetFullPath turns the combined folder and file name into an absolute path. The False
            ' argument opens the database non-exclusively.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine(FoldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), False, "")


            My.Component.Init.FinalTasks(Me.Resources)

        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim oAU As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            oAU.ErrorNumber = enuExceptionNumber.AU1x5620_Init_Error
            Trace.TraceError("Error : " & oAU.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw oAU
        Finally
            FilesInfos = Nothing
            FoldersInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Runs once the copy is open and takes the snapshots PreTest needs. It selects the articles
    ''' query in the database window, records every field name of the four tables, keeps the query's
    ''' SQL, and then opens the query as a pivot table.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try

            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources.GetStringValue("var_queryArticles_Name"), True)

            ' For each table the loop runs from 0 to Fields.Count - 1, so a table with 5 fields
            ' adds 5 names from indexes 0 to 4, and a table with no fields adds none. The lists
            ' are only appended to, so a second call on the same instance would add the names
            ' again.
            For lIndexField As Integer = 0 To My.Component.ApplicationManager.Application.CurrentDb().TableDefs(Resources.GetStringValue("var_tableCommandes_Name")).Fields.Count - 1
                tInitFieldCommandesTable.Add(My.Component.ApplicationManager.Application.CurrentDb().TableDefs(Resources.GetStringValue("var_tableCommandes_Name")).Fields(lIndexField).Name)
            Next

            For lIndexField As Integer = 0 To My.Component.ApplicationManager.Application.CurrentDb().TableDefs(Resources.GetStringValue("var_tableContacts_Name")).Fields.Count - 1
                tInitFieldContactsTable.Add(My.Component.ApplicationManager.Application.CurrentDb().TableDefs(Resources.GetStringValue("var_tableContacts_Name")).Fields(lIndexField).Name)
            Next

            For lIndexField As Integer = 0 To My.Component.ApplicationManager.Application.CurrentDb().TableDefs(Resources.GetStringValue("var_tableArticles_Name")).Fields.Count - 1
                tInitFieldArticlesTable.Add(My.Component.ApplicationManager.Application.CurrentDb().TableDefs(Resources.GetStringValue("var_tableArticles_Name")).Fields(lIndexField).Name)
            Next

            For lIndexField As Integer = 0 To My.Component.ApplicationManager.Application.CurrentDb().TableDefs(Resources.GetStringValue("var_tableLignesCommandes_Name")).Fields.Count - 1
                tInitFieldLignesCommandesTable.Add(My.Component.ApplicationManager.Application.CurrentDb().TableDefs(Resources.GetStringValue("var_tableLignesCommandes_Name")).Fields(lIndexField).Name)
            Next
            ' The SQL is read before OpenQuery, so the reference is the stored definition as it
            ' stood before the user could work in pivot view.
            sSQLInitString = My.Component.ApplicationManager.Application.CurrentDb().QueryDefs(Resources.GetStringValue("var_queryArticles_Name")).SQL
            ' With acViewPivotTable and acEdit the query opens as a pivot table the user can
            ' change. Test and the pivot helpers below read from this view through the active
            ' datasheet.
            My.Component.ApplicationManager.Application.DoCmd.OpenQuery(Resources.GetStringValue("var_queryArticles_Name"), Microsoft.Office.Interop.Access.AcView.acViewPivotTable, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim oAU As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            oAU.ErrorNumber = enuExceptionNumber.AU1x5620_InitComplete_Error
            Trace.TraceError("Error : " & oAU.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw oAU
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Checks the environment before grading. Each check returns a ready state, and the first one
    ''' that is not 1 is returned at once with its trace closed, so later checks never run. The
    ''' order matters because each check builds on what the earlier ones confirmed: database open,
    ''' objects present, query open and active, not in edit mode, objects in a valid mode, table
    ''' fields and query SQL unchanged, pivot view shown, and finally the pivot layout.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            Dim oReadyState As AssignedUnit.ReadyState
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If
            ' The application is activated after the common tasks pass and before any object is
            ' inspected.
            My.Component.ApplicationManager.Activate()

            ' The path is rebuilt the same way as in Init, from the personal folder and the
            ' destination name made absolute, so it names the database that Init opened.
            oReadyState = My.Component.PreTest.IsDatabaseOpened(Me.Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_queryArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Me.Resources)
            If oReadyState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' The four tables are checked for existence one after another; the field comparisons
            ' further down depend on all of them being present.
            oReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If oReadyState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_tableContacts_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If oReadyState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_tableLignesCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If oReadyState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_tableArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If oReadyState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If


            ' The query must be both open and the active object, because Test and the pivot
            ' helpers read the pivot table of the active datasheet.
            oReadyState = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("var_queryArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Me.Resources)
            If oReadyState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("var_queryArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Me.Resources)
            If oReadyState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsInEditMode(Resources, False)
            If oReadyState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If
            oReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_queryArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Me.Resources)
            If oReadyState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If


            oReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If oReadyState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableContacts_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If oReadyState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If oReadyState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableLignesCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If oReadyState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Each table's current fields are compared with the list InitComplete captured. If
            ' InitComplete never ran, the list passed here is still empty.
            oReadyState = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("var_tableCommandes_Name"), tInitFieldCommandesTable, Me.Resources, "")
            If oReadyState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("var_tableContacts_Name"), tInitFieldContactsTable, Me.Resources, "")
            If oReadyState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("var_tableLignesCommandes_Name"), tInitFieldLignesCommandesTable, Me.Resources, "")
            If oReadyState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("var_tableArticles_Name"), tInitFieldArticlesTable, Me.Resources, "")
            If oReadyState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' The query's definition is checked against the SQL saved in InitComplete.
            oReadyState = My.Component.PreTest.SQLQueryOK(Resources.GetStringValue("var_queryArticles_Name"), sSQLInitString, Me.Resources)
            If oReadyState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' The query must still be shown in pivot table view, the view InitComplete opened it
            ' in.
            oReadyState = My.Component.PreTest.isQueryViewOk(Resources.GetStringValue("var_queryArticles_Name"), Microsoft.Office.Interop.Access.AcCurrentView.acCurViewPivotTable, Me.Resources)
            If oReadyState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If


            ' The exercise-specific pivot table check runs last, only after the view itself has
            ' been confirmed.
            oReadyState = My.Component.PreTest.isPivotTableQueryOk620(Resources.GetStringValue("var_queryArticles_Name"), Me.Resources)
            If oReadyState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim oAU As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            oAU.ErrorNumber = enuExceptionNumber.AU1x5620_PreTest_Error
            Trace.TraceError("Error : " & oAU.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw oAU
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        ' Only reached when every check returned 1.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the user's pivot table. The Result is created before the Try, so the caller receives
    ''' a fresh one through the ByRef parameter even when an exception is thrown. Both graded
    ''' outcomes return ReadyState(1), and they differ only in the message and score written to
    ''' result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim pioPivotTable As New MyPivotTable
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        Try
            ' Index 0 selects the first entry on the column axis. Any grouping other than
            ' groupBy_Weeks produces the Html_Response_A message and returns without setting
            ' Score, and the exit trace records that outcome's name.
            If pioPivotTable.groupByColumnAxis(0) <> MyPivotTable.eGroupBy.groupBy_Weeks Then
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(1)
            End If

            ' Reaching this point means the column grouping is by weeks, which earns the full
            ' score of 100 and the standard success message.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone


        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim oAU As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            oAU.ErrorNumber = enuExceptionNumber.AU1x5620_Test_Error
            Trace.TraceError("Error : " & oAU.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw oAU
        Finally
            pioPivotTable = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(1)
    End Function

    ''' <summary>
    ''' Final phase. Once the common tasks succeed, it closes the working copy, restores the
    ''' parameters saved in PreInit, and runs the final tasks with the paths and the copy's file
    ''' name.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            Dim oReadyState As AssignedUnit.ReadyState
            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

            ' The copy is closed first and the saved parameters are put back afterwards; if
            ' PreInit did not save them, pioUserParameters is still Nothing at this point.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))
            My.Component.TestComplete.RestoreParamUser(Me.Resources, pioUserParameters)

            My.Component.TestComplete.finalTasks(Paths, Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim oAU As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            oAU.ErrorNumber = enuExceptionNumber.AU1x5620_TestComplete_Error
            Trace.TraceError("Error : " & oAU.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw oAU
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

    ''' <summary>
    ''' Reads the activedata property late-bound, through InvokeMember with GetProperty, so no pivot
    ''' table type has to be referenced. The pivot table comes from the datasheet currently active
    ''' on screen, so the query opened in pivot view must be the active object. Any exception, such
    ''' as having no active datasheet, yields Nothing.
    ''' </summary>
    Private Function getPivotData(ByVal oPivotTable As Object) As Object
        TraceHelp.DebutTrace(Me.GetType.ToString(), "getPivotData")
        Try
            ' The exit trace is written before the property is read, so a failing read logs the
            ' exit twice: once here and once in the Catch.
            TraceHelp.FinTrace(Me.GetType.ToString(), "getPivotData")

            Return My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.PivotTable.GetType.InvokeMember("activedata", System.Reflection.BindingFlags.GetProperty, Nothing, My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.PivotTable, New Object() {})

        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType.ToString(), "getPivotData")
            Return Nothing
        End Try

    End Function

#End Region

#Region " Methodes "

#Region " Les axes d'une TCD "

    ''' <summary>
    ''' Second link in a chain where each helper calls the one before it: pivot data, then an axis,
    ''' then that axis's fields or field sets, then a count, an item or a name. sNameAxis is the
    ''' name of the property read from the pivot data, and a Nothing from getPivotData or any
    ''' exception gives Nothing.
    ''' </summary>
    Private Function getAxisPivotTable(ByVal oPivotTable As Object, ByVal sNameAxis As String) As Object
        ' The data is fetched before the entry trace, so the nested helper's enter and exit traces
        ' appear before this method's own.
        Dim oPivotData As Object = getPivotData(oPivotTable)

        TraceHelp.DebutTrace(Me.GetType.ToString(), "getAxisPivotTable")
        Try

            If oPivotData IsNot Nothing Then

                TraceHelp.FinTrace(Me.GetType.ToString(), "getAxisPivotTable")
                Return oPivotData.GetType.InvokeMember(sNameAxis, System.Reflection.BindingFlags.GetProperty, Nothing, oPivotData, New Object() {})
            Else

                TraceHelp.FinTrace(Me.GetType.ToString(), "getAxisPivotTable")
                Return Nothing
            End If

        Catch ex As Exception

            TraceHelp.FinTrace(Me.GetType.ToString(), "getAxisPivotTable")
            Return Nothing

        End Try

    End Function

#End Region

#Region " Les champs d'un axe "

    ''' <summary>
    ''' bFieldSet chooses which collection is read from the axis: False, the default, reads fields,
    ''' and True reads fieldsets. A missing axis or a failing read gives Nothing.
    ''' </summary>
    Private Function getFieldsAxisPivotTable(ByVal oPivotTable As Object, ByVal sNameAxis As String, Optional ByVal bFieldSet As Boolean = False) As Object
        Dim oAxis As Object = getAxisPivotTable(oPivotTable, sNameAxis)

        TraceHelp.DebutTrace(Me.GetType.ToString(), "getFieldsAxisPivotTable")
        Try
            If oAxis IsNot Nothing Then
                If bFieldSet = False Then
                    TraceHelp.FinTrace(Me.GetType.ToString(), "getFieldsAxisPivotTable")
                    Return oAxis.GetType.InvokeMember("fields", System.Reflection.BindingFlags.GetProperty, Nothing, oAxis, New Object() {})
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString(), "getFieldsAxisPivotTable")
                    Return oAxis.GetType.InvokeMember("fieldsets", System.Reflection.BindingFlags.GetProperty, Nothing, oAxis, New Object() {})
                End If

            Else
                TraceHelp.FinTrace(Me.GetType.ToString(), "getFieldsAxisPivotTable")
                Return Nothing
            End If

        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType.ToString(), "getFieldsAxisPivotTable")
            Return Nothing
        End Try

    End Function
#End Region

#Region " Compter les champs d'un axe "

    ''' <summary>
    ''' The count is read late-bound, turned into text and converted back with CInt, so a collection
    ''' reporting 3 returns 3. No collection, or any exception, returns 0, so an empty axis and a
    ''' failed lookup look the same to the caller.
    ''' </summary>
    Private Function countFieldsAxisPivotTable(ByVal oPivotTable As Object, ByVal sNameAxis As String, Optional ByVal bFieldSet As Boolean = False) As Integer
        Dim oFields As Object = getFieldsAxisPivotTable(oPivotTable, sNameAxis, bFieldSet)

        TraceHelp.DebutTrace(Me.GetType.ToString(), "countFieldsAxisPivotTable")
        Try
            If oFields IsNot Nothing Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "countFieldsAxisPivotTable")
                Return CInt(oFields.GetType.InvokeMember("count", System.Reflection.BindingFlags.GetProperty, Nothing, oFields, New Object() {}).ToString)
            Else
                TraceHelp.FinTrace(Me.GetType.ToString(), "countFieldsAxisPivotTable")
                Return 0
            End If

        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType.ToString(), "countFieldsAxisPivotTable")
            Return 0
        End Try

    End Function

#End Region


#Region " Les champs d'un axe "

    ''' <summary>
    ''' lIndexfield is passed as the single argument of the item property, so its base follows the
    ''' collection's own indexing. An index out of range raises inside InvokeMember and comes back
    ''' as Nothing.
    ''' </summary>
    Private Function getFieldAxisPivotTable(ByVal oPivotTable As Object, ByVal sNameAxis As String, ByVal lIndexfield As Integer, Optional ByVal bFieldSet As Boolean = False) As Object
        Dim oFields As Object = getFieldsAxisPivotTable(oPivotTable, sNameAxis, bFieldSet)

        TraceHelp.DebutTrace(Me.GetType.ToString(), "getFieldAxisPivotTable")
        Try
            If oFields IsNot Nothing Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "getFieldAxisPivotTable")
                Return oFields.GetType.InvokeMember("item", System.Reflection.BindingFlags.GetProperty, Nothing, oFields, New Object() {lIndexfield})
            Else

                TraceHelp.FinTrace(Me.GetType.ToString(), "getFieldAxisPivotTable")
                Return Nothing
            End If

        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType.ToString(), "getFieldAxisPivotTable")
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Returns the chosen field's name property as text; an empty string stands for both a missing
    ''' field and a failed read.
    ''' </summary>
    Private Function getNameFieldAxisPivotTable(ByVal oPivotTable As Object, ByVal sNameAxis As String, ByVal lIndexfield As Integer, Optional ByVal bFieldSet As Boolean = False) As String
        Dim ofield As Object = getFieldAxisPivotTable(oPivotTable, sNameAxis, lIndexfield, bFieldSet)

        TraceHelp.DebutTrace(Me.GetType.ToString(), "getNameFieldAxisPivotTable")
        Try
            If ofield IsNot Nothing Then

                TraceHelp.FinTrace(Me.GetType.ToString(), "getNameFieldAxisPivotTable")
                Return ofield.GetType.InvokeMember("name", System.Reflection.BindingFlags.GetProperty, Nothing, ofield, New Object() {}).ToString
            Else

                TraceHelp.FinTrace(Me.GetType.ToString(), "getNameFieldAxisPivotTable")
                Return ""

            End If

        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType.ToString(), "getNameFieldAxisPivotTable")
            Return ""

        End Try

    End Function
#End Region

#End Region

#Region " Enumérations "

    ''' <summary>
    ''' Error numbers set on wrapped exceptions, one per phase, with consecutive values in phase
    ''' order; each phase's Catch block uses its own member.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x5620_PreInit_Error = 2247489
        AU1x5620_Init_Error = 2247490
        AU1x5620_InitComplete_Error = 2247491
        AU1x5620_PreTest_Error = 2247492
        AU1x5620_Test_Error = 2247493
        AU1x5620_TestComplete_Error = 2247494
    End Enum

#End Region

End Class
