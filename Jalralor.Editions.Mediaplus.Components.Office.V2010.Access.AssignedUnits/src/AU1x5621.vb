' Runs one graded Access exercise through six lifecycle overrides that depend on each other's
' state. PreInit checks the application and stores the user parameters that TestComplete later
' restores. Init copies the exercise file into the personal folder and opens that copy.
' InitComplete records the field names of four tables and the query's SQL, then opens the query in
' PivotTable view. PreTest compares the live database with those snapshots, Test grades the pivot
' totals into result, and TestComplete closes the copy. Private helpers at the end read the active
' datasheet's pivot table through late-bound property reads.
#If Not ExcludeImplicitReference Then
Imports Jalralor.Editions.Common.Exceptions
Imports e = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools

#End If
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools.MyPivotTable

''' <summary>
''' Every override ends in one of three ways: it returns a non-Ok ReadyState early, it throws a
''' WindowsApplicationException, or it returns the base class result. The snapshot fields filled in
''' InitComplete and the parameters saved in PreInit are read by later phases. The phases must
''' therefore run in lifecycle order on the same instance.
''' </summary>
Friend Class AU1x5621 : Inherits AssignedUnitModel

    '---------------------------------------------------------------------------------------------------------------- CONSTRUCTOR

#Region " CONSTRUCTOR "
    Sub New()
        MyBase.New()
    End Sub
#End Region ' CONSTRUCTOR

    '---------------------------------------------------------------------------------------------------------------- MODULE CONSTANT

#Region " MODULE CONSTANT "
    ''' <summary>
    ''' One error number per lifecycle phase. Each phase's catch-all handler stamps its own value on
    ''' the wrapped exception, so a logged error shows which phase failed. The values are
    ''' consecutive, so adding a phase means choosing a number outside this run.
    ''' </summary>
    Private Enum enuExceptionNumber

        AU1x5621_PreInit_Error = 2247495
        AU1x5621_Init_Error = 2247496
        AU1x5621_InitComplete_Error = 2247497
        AU1x5621_PreTest_Error = 2247498
        AU1x5621_Test_Error = 2247499
        AU1x5621_TestComplete_Error = 2247500

    End Enum
#End Region ' MODULE CONSTANT

    '---------------------------------------------------------------------------------------------------------------- MODULE ENUMERATION

#Region " MODULE ENUMERATION "
#End Region ' MODULE ENUMERATION

    '---------------------------------------------------------------------------------------------------------------- MODULE VARIABLE

#Region " MODULE VARIABLE "

    ''' <summary>
    ''' Filled by PreInit from SaveParamUser and handed back to RestoreParamUser in TestComplete. If
    ''' PreInit returns early because the application check fails, this stays Nothing and
    ''' TestComplete receives Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region ' MODULE VARIABLE

#Region " MODULE const "

#End Region ' MODULE const
    '---------------------------------------------------------------------------------------------------------------- MODULE PROPERTY

#Region " MODULE PROPERTY "

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid()
        End Get
    End Property
    ''' <summary>
    ''' Gives a typed view of the base pioPaths field, so the phases can reach SourceFilePath and
    ''' FullPersonalPath. The lowercase paths used in the methods resolves here because Visual Basic
    ''' ignores case. CType throws if pioPaths holds an object of another type.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region ' MODULE PROPERTY

    '---------------------------------------------------------------------------------------------------------------- MODULE METHOD

#Region " MODULE METHOD "
#Region " PRE - INIT "

    ''' <summary>
    ''' The application must pass IsValidApplication before anything else runs. After that come the
    ''' common tasks, then the saving of the user parameters taken from the source file path, then
    ''' the final tasks, in that order, because FinalTasks receives the parameters just saved.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try


            Dim ioResults As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState


            ' A non-Ok state from the application check is passed straight back to the caller. In
            ' that case the common tasks, the saving of the parameters and the final tasks are all
            ' skipped.
            ioResults = My.Component.PreInit.IsValidApplication(resources)

            If Not ioResults.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return ioResults
            End If

            ' The Access process name comes from resources, so the common tasks act on whichever
            ' process the resource file names.
            My.Component.PreInit.CommonTasks(resources.ApplicationProcessName, resources)

            ' This value is kept in the field rather than a local, because TestComplete needs it
            ' to put the user's settings back after grading.
            pioUserParameters = My.Component.PreInit.SaveParamUser(resources, paths.SourceFilePath)

            My.Component.PreInit.FinalTasks(pioUserParameters, resources)

        Catch ioWindowsApplicationException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' Exceptions that are already a WindowsApplicationException are rethrown unchanged, so
            ' they keep the error number set where they were raised. Only the trace is closed
            ' first.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ioException As Exception
            ' Any other exception is wrapped with this phase's error number, keeping the original
            ' as the inner exception. The wrapper is written to the trace log and thrown. Callers
            ' therefore only ever see WindowsApplicationException from this method.
            Dim ioErrorException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ioErrorException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ioException)
            ioErrorException.ErrorNumber = enuExceptionNumber.AU1x5621_PreInit_Error
            Trace.TraceError("Error : " & ioErrorException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw ioErrorException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' On success the base class result is returned, not ioResults. The Ok from
        ' IsValidApplication only decides whether to continue.
        Return MyBase.PreInit()
    End Function

#End Region

#Region " INIT "

    ''' <summary>
    ''' Copies one file pair from the source folder to the learner's personal folder and opens the
    ''' copy in Access. The learner therefore works on a copy and the source file is left untouched.
    ''' InitComplete relies on this database being the current one.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim ioFoldersInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim ioFichierInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos

        Try

            ' The folder pair holds exactly one FileInfos entry. Its source and destination names
            ' come from the File_SourceName_1 and File_DestinationName_1 resources, so the copy
            ' can be renamed on the way.
            ioFoldersInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ioFoldersInfos.SourceFolder = paths.SourceFilePath
            ioFoldersInfos.DestinationFolder = paths.FullPersonalPath(resources)

            ioFichierInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(resources.GetStringValue("File_SourceName_1"), resources.GetStringValue("File_DestinationName_1"))
            ioFoldersInfos.FileInfosList.Add(ioFichierInfos)

            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(ioFoldersInfos)

            ' The full path is the personal folder combined with the destination name and
            ' normalised by GetFullPath. PreTest rebuilds the same path for IsDatabaseOpened and
            ' TestComplete rebuilds it to close the file. All three must stay in step if the path
            ' logic changes.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(IO.Path.GetFullPath(IO.Path.Combine(ioFoldersInfos.DestinationFolder, resources.GetStringValue("File_DestinationName_1"))))

            My.Component.Init.FinalTasks(resources)

        Catch ioWindowsApplicationException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ioException As Exception
            Dim ioErrorException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ioErrorException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ioException)
            ioErrorException.ErrorNumber = enuExceptionNumber.AU1x5621_Init_Error
            Trace.TraceError("Error : " & ioErrorException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw ioErrorException
        Finally
            ' The Finally block runs on both the success and the error paths, so the locals are
            ' cleared before the exception leaves or the base Init is called.
            ioFichierInfos = Nothing
            ioFoldersInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region " INIT COMPLETE "

    ''' <summary>
    ''' Takes the reference picture that PreTest compares against. It records the field names of the
    ''' Commandes, Contacts, Articles and LignesCommandes tables and the SQL of the articles query.
    ''' It then opens that query as a pivot table. The query is selected first, in the database
    ''' window because of the True argument.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try


            ' One counter is reused by all four loops. Each loop runs from 0 to Fields.Count - 1,
            ' so a table with no fields adds nothing to its list.
            Dim iCnter As Integer


            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acQuery, resources.GetStringValue("var_queryArticles_Name"), True)

            ' Each iteration looks the table up by name again in CurrentDb and appends the field
            ' name in the table's field order. The lists are field initializers and are not
            ' cleared here, so a second call on the same instance appends the names a second time.
            For iCnter = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(resources.GetStringValue("var_tableCommandes_Name")).Fields.Count - 1
                tInitFieldCommandesTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(resources.GetStringValue("var_tableCommandes_Name")).Fields.Item(iCnter).Name)
            Next

            For iCnter = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(resources.GetStringValue("var_tableContacts_Name")).Fields.Count - 1
                tInitFieldContactsTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(resources.GetStringValue("var_tableContacts_Name")).Fields.Item(iCnter).Name)
            Next

            For iCnter = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(resources.GetStringValue("var_tableArticles_Name")).Fields.Count - 1
                tInitFieldArticlesTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(resources.GetStringValue("var_tableArticles_Name")).Fields.Item(iCnter).Name)
            Next

            For iCnter = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(resources.GetStringValue("var_tableLignesCommandes_Name")).Fields.Count - 1
                tInitFieldLignesCommandesTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(resources.GetStringValue("var_tableLignesCommandes_Name")).Fields.Item(iCnter).Name)
            Next

            ' The SQL is captured before the query is opened in PivotTable view. SQLQueryOK in
            ' PreTest later compares the query's current SQL with this text.
            sSQLInitString = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs.Item(resources.GetStringValue("var_queryArticles_Name")).SQL

            ' The query is left open in PivotTable view. PreTest's isQueryViewOk expects
            ' acCurViewPivotTable, so this view is the starting state that the learner must keep.
            My.Component.ApplicationManager.Application.DoCmd.OpenQuery(resources.GetStringValue("var_queryArticles_Name"), Microsoft.Office.Interop.Access.AcView.acViewPivotTable)
        Catch ioWindowsApplicationException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ioException As Exception
            Dim ioErrorException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ioErrorException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ioException)
            ioErrorException.ErrorNumber = enuExceptionNumber.AU1x5621_InitComplete_Error
            Trace.TraceError("Error : " & ioErrorException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw ioErrorException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region " PRE - TEST "

    ''' <summary>
    ''' Returns the first non-Ok ReadyState found, or the base PreTest result when every check
    ''' passes. Every check reads live Access state, so this must run after InitComplete has filled
    ''' the snapshots it compares against.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try


            Dim ioResult As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ioResult = My.Component.PreTest.CommonTasks(resources)
            If Not ioResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ioResult
            End If

            ' The Access instance is activated after the common checks and before any check that
            ' queries the open database or its objects.
            My.Component.ApplicationManager.Activate()

            ' The path is built the same way as in Init, so the check targets the working copy
            ' rather than the source file.
            ioResult = My.Component.PreTest.IsDatabaseOpened(resources, IO.Path.GetFullPath(IO.Path.Combine(paths.FullPersonalPath(resources), resources.GetStringValue("File_DestinationName_1"))))
            If Not ioResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ioResult
            End If

            ' The checks run in a fixed order, and the first one that is not Ok is
            ' returned unchanged, so the learner sees that check's state. Later checks assume
            ' the earlier ones passed. For example, the field snapshots are compared only
            ' after every table has been found and its mode accepted.
            ioResult = My.Component.PreTest.isObjectExist(resources.GetStringValue("var_queryArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, resources)
            If Not ioResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ioResult
            End If

            ' The tables are checked for existence in the order Commandes, Contacts,
            ' LignesCommandes, Articles. The mode checks below use Commandes, Contacts, Articles,
            ' LignesCommandes. When several tables fail, the order decides which state the learner
            ' receives.
            ioResult = My.Component.PreTest.isObjectExist(resources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, resources)
            If Not ioResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ioResult
            End If

            ioResult = My.Component.PreTest.isObjectExist(resources.GetStringValue("var_tableContacts_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, resources)
            If Not ioResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ioResult
            End If

            ioResult = My.Component.PreTest.isObjectExist(resources.GetStringValue("var_tableLignesCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, resources)
            If Not ioResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ioResult
            End If

            ioResult = My.Component.PreTest.isObjectExist(resources.GetStringValue("var_tableArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, resources)
            If Not ioResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ioResult
            End If

            ' The query must be open before it is checked as the active object. Each call reports
            ' its own state when it fails.
            ioResult = My.Component.PreTest.isObjectOpened(resources.GetStringValue("var_queryArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, resources)
            If Not ioResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ioResult
            End If
            ioResult = My.Component.PreTest.isObjectActivated(resources.GetStringValue("var_queryArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, resources)
            If Not ioResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ioResult
            End If

            ioResult = My.Component.PreTest.IsInEditMode(resources, False)
            If Not ioResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ioResult
            End If

            ' The mode is checked for the query first, then for each table.
            ioResult = My.Component.PreTest.IsValidMode(resources.GetStringValue("var_queryArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, resources)
            If Not ioResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ioResult
            End If


            ioResult = My.Component.PreTest.IsValidMode(resources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, resources)
            If Not ioResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ioResult
            End If

            ioResult = My.Component.PreTest.IsValidMode(resources.GetStringValue("var_tableContacts_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, resources)
            If Not ioResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ioResult
            End If

            ioResult = My.Component.PreTest.IsValidMode(resources.GetStringValue("var_tableArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, resources)
            If Not ioResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ioResult
            End If

            ioResult = My.Component.PreTest.IsValidMode(resources.GetStringValue("var_tableLignesCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, resources)
            If Not ioResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ioResult
            End If

            ' Each table's current fields are compared with the names captured in InitComplete.
            ' The empty string is passed the same way for all four tables.
            ioResult = My.Component.PreTest.FieldTableOK(resources.GetStringValue("var_tableCommandes_Name"), tInitFieldCommandesTable, resources, "")
            If Not ioResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ioResult
            End If
            ioResult = My.Component.PreTest.FieldTableOK(resources.GetStringValue("var_tableContacts_Name"), tInitFieldContactsTable, resources, "")
            If Not ioResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ioResult
            End If
            ioResult = My.Component.PreTest.FieldTableOK(resources.GetStringValue("var_tableLignesCommandes_Name"), tInitFieldLignesCommandesTable, resources, "")
            If Not ioResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ioResult
            End If
            ioResult = My.Component.PreTest.FieldTableOK(resources.GetStringValue("var_tableArticles_Name"), tInitFieldArticlesTable, resources, "")
            If Not ioResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ioResult
            End If
            ' The query's SQL must still match the text captured before the pivot view was opened.
            ioResult = My.Component.PreTest.SQLQueryOK(resources.GetStringValue("var_queryArticles_Name"), sSQLInitString, resources)
            If Not ioResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ioResult
            End If

            ' The query must still show in PivotTable view before the exercise-specific pivot
            ' check runs. isPivotTableQueryOk621 is reached only when this passes.
            ioResult = My.Component.PreTest.isQueryViewOk(resources.GetStringValue("var_queryArticles_Name"), Microsoft.Office.Interop.Access.AcCurrentView.acCurViewPivotTable, resources)
            If Not ioResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ioResult
            End If

            ioResult = My.Component.PreTest.isPivotTableQueryOk621(resources.GetStringValue("var_queryArticles_Name"), resources)
            If Not ioResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ioResult
            End If

        Catch ioWindowsApplicationException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ioException As Exception
            Dim ioErrorException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ioErrorException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ioException)
            ioErrorException.ErrorNumber = enuExceptionNumber.AU1x5621_PreTest_Error
            Trace.TraceError("Error : " & ioErrorException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw ioErrorException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region " TEST "

    ''' <summary>
    ''' result is ByRef and is replaced at entry, so any object the caller passed in is dropped.
    ''' Score is set only when the matching total is found. The returned ReadyState is Ok whenever
    ''' no exception occurs.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' A new MyPivotTable is built for each call, and its data total entries are what gets
        ' graded.
        Dim ioPivotTable As New MyPivotTable()
        Dim bTotalSomme As Boolean


        result = New e.Result

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try


            ' The loop runs over indexes 0 to countDataTotalsFields - 1. When there are no data
            ' totals the body never runs, bTotalSomme stays False, and the learner gets
            ' Html_Response_A.
            bTotalSomme = False
            For iCounter As Integer = 0 To ioPivotTable.countDataTotalsFields - 1
                ' A match needs both a Sum function and a caption equal to the
                ' var_totalPivotTable_Name resource, compared after ToLower on both sides. For
                ' example, a Sum total captioned "TOTAL" matches a resource value of "Total",
                ' while a Count total with that caption does not. And evaluates both operands, so
                ' the caption is read at every index. A Nothing caption throws and is wrapped as
                ' the Test error.
                If ioPivotTable.dataTotalFunction(iCounter) = MyPivotTable.eFunction.function_Sum And ioPivotTable.dataTotalCaption(iCounter).ToLower() = resources.GetStringValue("var_totalPivotTable_Name").ToLower() Then
                    bTotalSomme = True
                    Exit For
                End If
            Next iCounter

            ' A wrong answer still returns Ok. The grading outcome travels in result,
            ' which gets the Html_Response_A message and no score assignment here, while the
            ' returned ReadyState only reports that the check itself could run.
            If Not bTotalSomme Then
                result.Message = resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Only reached after a match. The score is the full 100, and the message comes from
            ' HtmlWellDone rather than from a resource key.
            result.Score = 100
            result.Message = resources.HtmlWellDone

        Catch ioWindowsApplicationException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ioException As Exception
            Dim ioErrorException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ioErrorException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ioException)
            ioErrorException.ErrorNumber = enuExceptionNumber.AU1x5621_Test_Error
            Trace.TraceError("Error : " & ioErrorException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw ioErrorException
        Finally
            ' The pivot table reference is cleared on every exit path, including the early return
            ' with Html_Response_A.
            ioPivotTable = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' Unlike the other phases, Test returns a fresh Ok state itself and never calls the base
        ' Test.
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region " TEST COMPLETE "

    ''' <summary>
    ''' Runs the common tasks and then, only if they return Ok, closes the working copy, restores
    ''' the saved user parameters and runs the final tasks, in that order. The restore uses the
    ''' object PreInit stored.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try


            Dim ioReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' When the common tasks do not return Ok, this returns before the working
            ' file is closed or the user settings are restored.
            ioReadyState = My.Component.TestComplete.CommonTasks(resources)

            If Not ioReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ioReadyState
            End If

            ' This path is combined but not passed through GetFullPath, unlike the one Init
            ' opened. Both are built from the same folder and the same destination name.
            My.Component.TestComplete.CloseWorkingFile(resources, IO.Path.Combine(paths.FullPersonalPath(resources), resources.GetStringValue("File_DestinationName_1")))
            My.Component.TestComplete.RestoreParamUser(resources, pioUserParameters)
            ' finalTasks receives the typed paths and the destination file name, the same name
            ' Init used for the copy.
            My.Component.TestComplete.finalTasks(paths, resources, resources.GetStringValue("File_DestinationName_1"))


        Catch ioWindowsApplicationException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ioException As Exception
            Dim ioErrorException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ioErrorException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ioException)
            ioErrorException.ErrorNumber = enuExceptionNumber.AU1x5621_TestComplete_Error
            Trace.TraceError("Error : " & ioErrorException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw ioErrorException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

    ''' <summary>
    ''' Holds the SQL of the articles query as InitComplete found it. PreTest passes it to
    ''' SQLQueryOK.
    ''' </summary>
    Private sSQLInitString As String
    ''' <summary>
    ''' Each list holds one table's field names in the order InitComplete read them. PreTest's
    ''' FieldTableOK compares each table's live fields against its list.
    ''' </summary>
    Private tInitFieldCommandesTable As New Tools.MyListOfString()
    Private tInitFieldContactsTable As New Tools.MyListOfString()
    Private tInitFieldArticlesTable As New Tools.MyListOfString()
    Private tInitFieldLignesCommandesTable As New Tools.MyListOfString()
    Private pioQuery As New Tools.MyQuery()

#End Region 'MODULE METHOD     

    ''' <summary>
    ''' The pivot table is taken from Screen.ActiveDatasheet, so a datasheet in pivot view must be
    ''' the active one. Its activedata property is read by name through InvokeMember with
    ''' GetProperty, which goes through late binding on the COM object. Any failure returns Nothing
    ''' instead of throwing.
    ''' </summary>
    Private Function getPivotData(ByVal oPivotTable As Object) As Object
        TraceHelp.DebutTrace(Me.GetType().ToString(), "getPivotData")
        Dim oPivotData As Object
        Try

            TraceHelp.FinTrace(Me.GetType().ToString(), "getPivotData")
            oPivotData = My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.PivotTable.GetType().InvokeMember("activedata", Reflection.BindingFlags.GetProperty, Nothing, My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.PivotTable, New Object(-1) {})

        Catch ioException As Exception
            TraceHelp.FinTrace(Me.GetType().ToString(), "getPivotData")
            oPivotData = Nothing
        End Try
        Return oPivotData
    End Function
    ''' <summary>
    ''' Reads the property named by sNameAxis from the active data. The whole chain is read again
    ''' from the active datasheet on each call. A Nothing from getPivotData, or a failure during the
    ''' read, gives Nothing.
    ''' </summary>
    Private Function getAxisPivotTable(ByVal oPivotTable As Object, ByVal sNameAxis As String) As Object
        Dim oPivotData As Object
        oPivotData = getPivotData(oPivotTable)
        TraceHelp.DebutTrace(Me.GetType().ToString(), "getAxisPivotTable")
        Try

            If (oPivotData IsNot Nothing) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "getAxisPivotTable")
                getAxisPivotTable = oPivotData.GetType().InvokeMember(sNameAxis, Reflection.BindingFlags.GetProperty, Nothing, oPivotData, New Object(-1) {})
            Else
                TraceHelp.FinTrace(Me.GetType().ToString(), "getAxisPivotTable")
                getAxisPivotTable = Nothing
            End If
        Catch ioException As Exception
            TraceHelp.FinTrace(Me.GetType().ToString(), "getAxisPivotTable")
            getAxisPivotTable = Nothing
        End Try
    End Function
    ''' <summary>
    ''' With bFieldSet False the axis's fields property is read; with True its fieldsets property is
    ''' read. A missing axis or a failed read gives Nothing.
    ''' </summary>
    Private Function getFieldsAxisPivotTable(ByVal oPivotTable As Object, ByVal sNameAxis As String, Optional ByVal bFieldSet As Boolean = False) As Object
        Dim oPivotTableAxis As Object
        oPivotTableAxis = getAxisPivotTable(oPivotTable, sNameAxis)
        TraceHelp.DebutTrace(Me.GetType().ToString(), "getFieldsAxisPivotTable")
        Try

            If (oPivotTableAxis IsNot Nothing) Then
                If Not bFieldSet Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "getFieldsAxisPivotTable")
                    getFieldsAxisPivotTable = oPivotTableAxis.GetType().InvokeMember("fields", Reflection.BindingFlags.GetProperty, Nothing, oPivotTableAxis, New Object(-1) {})
                Else
                    TraceHelp.FinTrace(Me.GetType().ToString(), "getFieldsAxisPivotTable")
                    getFieldsAxisPivotTable = oPivotTableAxis.GetType().InvokeMember("fieldsets", Reflection.BindingFlags.GetProperty, Nothing, oPivotTableAxis, New Object(-1) {})
                End If
            Else
                TraceHelp.FinTrace(Me.GetType().ToString(), "getFieldsAxisPivotTable")
                getFieldsAxisPivotTable = Nothing
            End If
        Catch ioException As Exception
            TraceHelp.FinTrace(Me.GetType().ToString(), "getFieldsAxisPivotTable")
            getFieldsAxisPivotTable = Nothing
        End Try
    End Function
    ''' <summary>
    ''' The count is read late-bound, turned into text and then parsed with CInt. A missing axis and
    ''' any failure both give 0, so 0 does not tell an empty axis apart from an error.
    ''' </summary>
    Private Function countFieldsAxisPivotTable(ByVal oPivotTable As Object, ByVal sNameAxis As String, Optional ByVal bFieldSet As Boolean = False) As Integer
        Dim oPivotTableFields As Object
        oPivotTableFields = getFieldsAxisPivotTable(oPivotTable, sNameAxis, bFieldSet)
        TraceHelp.DebutTrace(Me.GetType().ToString(), "countFieldsAxisPivotTable")
        Try

            If (oPivotTableFields IsNot Nothing) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "countFieldsAxisPivotTable")
                countFieldsAxisPivotTable = CInt(oPivotTableFields.GetType().InvokeMember("count", Reflection.BindingFlags.GetProperty, Nothing, oPivotTableFields, New Object(-1) {}).ToString())
            Else
                TraceHelp.FinTrace(Me.GetType().ToString(), "countFieldsAxisPivotTable")
                countFieldsAxisPivotTable = 0
            End If
        Catch ioException As Exception
            TraceHelp.FinTrace(Me.GetType().ToString(), "countFieldsAxisPivotTable")
            countFieldsAxisPivotTable = 0
        End Try
    End Function
    ''' <summary>
    ''' The item property is read with lIndexfield as its single argument, so the index is passed to
    ''' the COM collection unchanged. Each call walks again from the active datasheet down to the
    ''' fields collection.
    ''' </summary>
    Private Function getFieldAxisPivotTable(ByVal oPivotTable As Object, ByVal sNameAxis As String, ByVal lIndexfield As Integer, Optional ByVal bFieldSet As Boolean = False) As Object
        Dim oPivotTableFields As Object
        oPivotTableFields = getFieldsAxisPivotTable(oPivotTable, sNameAxis, bFieldSet)
        TraceHelp.DebutTrace(Me.GetType().ToString(), "getFieldAxisPivotTable")
        Try

            If (oPivotTableFields IsNot Nothing) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "getFieldAxisPivotTable")
                getFieldAxisPivotTable = oPivotTableFields.GetType().InvokeMember("item", Reflection.BindingFlags.GetProperty, Nothing, oPivotTableFields, New Object() {lIndexfield})
            Else
                TraceHelp.FinTrace(Me.GetType().ToString(), "getFieldAxisPivotTable")
                getFieldAxisPivotTable = Nothing
            End If
        Catch ioException As Exception
            TraceHelp.FinTrace(Me.GetType().ToString(), "getFieldAxisPivotTable")
            getFieldAxisPivotTable = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the field's name property as text. When the field cannot be reached or the read
    ''' fails, the result is an empty string rather than Nothing.
    ''' </summary>
    Private Function getNameFieldAxisPivotTable(ByVal oPivotTable As Object, ByVal sNameAxis As String, ByVal lIndexfield As Integer, Optional ByVal bFieldSet As Boolean = False) As String
        Dim oPivotTableField As Object
        oPivotTableField = getFieldAxisPivotTable(oPivotTable, sNameAxis, lIndexfield, bFieldSet)
        TraceHelp.DebutTrace(Me.GetType().ToString(), "getNameFieldAxisPivotTable")
        Try

            If (oPivotTableField IsNot Nothing) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "getNameFieldAxisPivotTable")
                getNameFieldAxisPivotTable = oPivotTableField.GetType().InvokeMember("name", Reflection.BindingFlags.GetProperty, Nothing, oPivotTableField, New Object(-1) {}).ToString
            Else
                TraceHelp.FinTrace(Me.GetType().ToString(), "getNameFieldAxisPivotTable")
                getNameFieldAxisPivotTable = ""
            End If
        Catch ioException As Exception
            TraceHelp.FinTrace(Me.GetType().ToString(), "getNameFieldAxisPivotTable")
            getNameFieldAxisPivotTable = ""
        End Try
    End Function

End Class
