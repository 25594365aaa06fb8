' Drives one Access assigned unit through the host's lifecycle. It checks the application and
' saves the user's settings, copies a starting database into the personal folder and opens it,
' then records the field names of four tables and the SQL of one query. Before grading, it checks
' that those objects still exist, are unchanged and are in valid modes. Grading reads the query's
' current view and its pivot row axis, and cleanup closes the working file and restores the saved
' settings. State passes between phases through fields, so the phases must run in order: user
' parameters go from PreInit to TestComplete, and field lists and SQL go from InitComplete to
' PreTest.
Imports Microsoft.Office.Interop.Access
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools

Friend Class AU1x5622
    Inherits AssignedUnitModel

#Region "Exception Management"

    ''' <summary>
    ''' Six consecutive error numbers, one per lifecycle phase. Only each phase's catch-all branch
    ''' uses its number, stamping it on the wrapping exception so a logged error shows which phase
    ''' failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x5622_PreInit_Error = 2247501
        AU1x5622_Init_Error = 2247502
        AU1x5622_InitComplete_Error = 2247503
        AU1x5622_PreTest_Error = 2247504
        AU1x5622_Test_Error = 2247505
        AU1x5622_TestComplete_Error = 2247506
    End Enum

#End Region
    
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the inherited pioPaths field. The getter uses CType, so it throws
    ''' InvalidCastException if pioPaths holds an object of another type, and it yields Nothing when
    ''' pioPaths is unset.
    ''' </summary>
    Protected Property Paths As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
        End Get
        Set(value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Filled by PreInit through SaveParamUser and handed back to RestoreParamUser in TestComplete.
    ''' It stays Nothing if PreInit returned early or failed before the save.
    ''' </summary>
    Private pioUserParameters As UserParameters

    ''' <summary>
    ''' Returns the first non-Ok state unchanged. Otherwise it runs the shared preparation, saves
    ''' the user parameters and returns whatever the base class's PreInit returns.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'Gestion de la trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Test de la validité de l'application (Equivalent à grep)
            Dim RSTmp As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A failed application check returns before CommonTasks and SaveParamUser, so
            ' pioUserParameters is left unset for the later TestComplete call.
            If RSTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return RSTmp
            End If

            ' Tâches communes à tous les composants
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Tâches spécifiques à cette autre AU
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

            ' Tâches finales
            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)


        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Exceptions that are already of the application type are rethrown as they are,
            ' keeping the error number set by the helper that raised them. Only the trace is
            ' closed here.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name and the PreInit error number,
            ' logged through Trace.TraceError and thrown. The trace is closed first because the
            ' code after End Try is never reached on this path.
            Dim excApp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            excApp.ErrorNumber = enuExceptionNumber.AU1x5622_PreInit_Error

            Trace.TraceError("Error : " & excApp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw excApp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every step succeeded. The early return above and both catch branches
        ' skip the base call.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the starting file from the source folder into the personal folder under the
    ''' destination name, then opens that copy as the current Access database. Later phases
    ''' therefore read and check the copy, never the source file.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try, together with folderInfos, so the Finally block can drop both
        ' whichever path leaves the block.
        Dim fileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos

        ' Pour la désallocation
        Dim folderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        'Init Code : Copie d'un fichier de base dans le répertoire de travail 

        Try
            ' On ouvre l'abdomen du fichier de description
            folderInfos = New Client.Plugin.Base.Component.FolderInfos

            ' On renseigne le répertore ou se situe le fichier source
            folderInfos.SourceFolder = Paths.SourceFilePath

            ' on renseigne le répertoire de destination
            folderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

            ' On crée le file info
            fileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            ' On l'ajoute au folderinfo
            folderInfos.FileInfosList.Add(fileInfos)

            ' On fait la copie
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos)

            ' On ouvre le fichier de travail
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(IO.Path.GetFullPath(IO.Path.Combine(folderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), False, "")


            ' Runs only after the copy and OpenCurrentDatabase above have succeeded. That call
            ' opens the full path of the destination name inside the personal folder,
            ' non-exclusive and with an empty password. If the copy or the open throws, this step
            ' is skipped and the catch branches take over.
            My.Component.Init.FinalTasks(Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            ' Same wrapping rule as PreInit, but with the Init error number.
            Dim excApp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            excApp.ErrorNumber = enuExceptionNumber.AU1x5622_Init_Error

            Trace.TraceError("Error : " & excApp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw excApp
        Finally
            ' Finally runs on success and after either catch branch has thrown, so the local
            ' descriptors are released on every exit.
            fileInfos = Nothing
            folderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Takes the baseline that PreTest later compares against: it selects the query, records the
    ''' field names of the four tables, captures the query's SQL and finally opens the query. A
    ''' failure partway leaves the lists only partly filled.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Code utilisateur d'exécution après l'init
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acQuery, Resources.GetStringValue("var_queryArticles_Name"), True)

            ' Mémorisation des noms des champs de chaque table.
            Dim i As Integer
            ' Each iteration calls CurrentDb again, both for the count bound and for the item, and
            ' Access returns a new Database object on every CurrentDb call. Names are appended
            ' without clearing the list first, so a second InitComplete call would hold every name
            ' twice.
            For i = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableCommandes_Name")).Fields.Count - 1
                tInitFieldCommandesTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableCommandes_Name")).Fields.Item(i).Name)
            Next

            Dim j As Integer
            ' Same pattern for the contacts table, feeding tInitFieldContactsTable.
            For j = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableContacts_Name")).Fields.Count - 1
                tInitFieldContactsTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableContacts_Name")).Fields.Item(j).Name)
            Next

            Dim k As Integer
            ' Same pattern for the articles table, feeding tInitFieldArticlesTable.
            For k = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableArticles_Name")).Fields.Count - 1
                tInitFieldArticlesTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableArticles_Name")).Fields.Item(k).Name)
            Next

            Dim l As Integer
            ' Same pattern for the order-lines table, feeding tInitFieldLignesCommandesTable.
            For l = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableLignesCommandes_Name")).Fields.Count - 1
                tInitFieldLignesCommandesTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Resources.GetStringValue("var_tableLignesCommandes_Name")).Fields.Item(l).Name)
            Next


            ' The SQL is read before the query is opened, so sSQLInitString holds the text as
            ' shipped in the copied file. SQLQueryOK in PreTest compares against this text.
            sSQLInitString = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs(Resources.GetStringValue("var_queryArticles_Name")).SQL
            ' Opens the query in PivotTable view with edit data mode. Test later requires the
            ' query's current view to be the pivot chart view, not this one.
            My.Component.ApplicationManager.Application.DoCmd.OpenQuery(Resources.GetStringValue("var_queryArticles_Name"), AcView.acViewPivotTable, AcOpenDataMode.acEdit)


        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim excApp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            excApp.ErrorNumber = enuExceptionNumber.AU1x5622_InitComplete_Error

            Trace.TraceError("Error : " & excApp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw excApp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function


    ''' <summary>
    ''' Runs its checks in a fixed order and returns the first state that is not Ok, so a later
    ''' check runs only if every earlier one passed. The field and SQL checks rely on the snapshot
    ''' from InitComplete, so that phase must have run first.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Tâches communes à tous les composants
            Dim RSTmp As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Every check below follows the same rule: a non-Ok state closes the trace and is
            ' returned as it is, without reaching the base PreTest.
            If (RSTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RSTmp
            End If

            ' Vérfication que l'application est bien active
            ' Activation de la fenêtre de l'application eventuellement
            My.Component.ApplicationManager.Activate()

            ' Test de l'ouverture du fichier de l'apprenant
            RSTmp = My.Component.PreTest.IsDatabaseOpened(Resources, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' Builds the same absolute path that Init opened (personal folder plus destination
            ' name, through GetFullPath), so the open-database check looks for exactly that file.
            If (RSTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RSTmp
            End If
            ' The query and the four tables are checked for existence before any opened, activated
            ' or mode check is made on them.
            RSTmp = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_queryArticles_Name"), AcObjectType.acQuery, Resources)
            If (RSTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RSTmp
            End If
            RSTmp = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_tableCommandes_Name"), AcObjectType.acTable, Resources)
            If (RSTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RSTmp
            End If
            RSTmp = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_tableContacts_Name"), AcObjectType.acTable, Resources)
            If (RSTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RSTmp
            End If
            RSTmp = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_tableLignesCommandes_Name"), AcObjectType.acTable, Resources)
            If (RSTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RSTmp
            End If
            RSTmp = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_tableArticles_Name"), AcObjectType.acTable, Resources)
            If (RSTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RSTmp
            End If

            ' Test que la requête est ouverte, active et dans un mode valide
            RSTmp = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("var_queryArticles_Name"), AcObjectType.acQuery, Resources)
            ' Only the query is checked for being open and active. The tables are checked only for
            ' existence, mode and fields.
            If (RSTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RSTmp
            End If
            RSTmp = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("var_queryArticles_Name"), AcObjectType.acQuery, Resources)
            If (RSTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RSTmp
            End If
            ' This is the one check that takes no object name. It is called with False as its
            ' second argument.
            RSTmp = My.Component.PreTest.IsInEditMode(Resources, False)
            If (RSTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RSTmp
            End If
            ' Mode checks cover the query and then each of the four tables, in the same order as
            ' the existence checks except that articles comes before order lines.
            RSTmp = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_queryArticles_Name"), AcObjectType.acQuery, Resources)
            If (RSTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RSTmp
            End If
            RSTmp = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableCommandes_Name"), AcObjectType.acTable, Resources)
            If (RSTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RSTmp
            End If

            RSTmp = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableContacts_Name"), AcObjectType.acTable, Resources)
            If (RSTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RSTmp
            End If
            RSTmp = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableArticles_Name"), AcObjectType.acTable, Resources)
            If (RSTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RSTmp
            End If

            RSTmp = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableLignesCommandes_Name"), AcObjectType.acTable, Resources)
            If (RSTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RSTmp
            End If

            ' Each table's current fields are compared with the names recorded in InitComplete,
            ' passing an empty string as the last argument. The lists are filled only by
            ' InitComplete.
            RSTmp = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("var_tableCommandes_Name"), tInitFieldCommandesTable, Resources, "")
            If (RSTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RSTmp
            End If
            RSTmp = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("var_tableContacts_Name"), tInitFieldContactsTable, Resources, "")
            If (RSTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RSTmp
            End If
            RSTmp = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("var_tableLignesCommandes_Name"), tInitFieldLignesCommandesTable, Resources, "")
            If (RSTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RSTmp
            End If
            RSTmp = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("var_tableArticles_Name"), tInitFieldArticlesTable, Resources, "")
            If (RSTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RSTmp
            End If

            ' Test que la query select porte sur Articles et ne contient pas de jointures avec des champs ajoutés.
            RSTmp = My.Component.PreTest.SQLQueryOK(Resources.GetStringValue("var_queryArticles_Name"), sSQLInitString, Resources)
            ' sSQLInitString is set only by InitComplete, so it is Nothing here if that phase did
            ' not run.
            If (RSTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RSTmp
            End If

            ' Last gate before grading: the pivot-table check on the query, through a helper
            ' specific to this unit.
            RSTmp = My.Component.PreTest.isPivotTableQueryOk622(Resources.GetStringValue("var_queryArticles_Name"), Resources)
            If (RSTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RSTmp
            End If


        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim excApp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            excApp.ErrorNumber = enuExceptionNumber.AU1x5622_PreTest_Error

            Trace.TraceError("Error : " & excApp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw excApp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Field-name snapshots, one per table. They are created with the object, filled only by
    ''' InitComplete and read only by the FieldTableOK checks in PreTest.
    ''' </summary>
    Private tInitFieldCommandesTable As New MyListOfString
    Private tInitFieldContactsTable As New MyListOfString
    Private tInitFieldArticlesTable As New MyListOfString
    Private tInitFieldLignesCommandesTable As New MyListOfString

    Private pioQuery As New MyQuery
    ''' <summary>
    ''' SQL text of the query as captured by InitComplete, used as the reference for SQLQueryOK.
    ''' </summary>
    Private sSQLInitString As String

    ''' <summary>
    ''' Grades the open query. A wrong answer still returns an Ok state: the outcome is carried only
    ''' by result.Message and result.Score.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' result is replaced on entry, so any object the caller passed in is discarded. Score is
        ' set only on the success path and keeps the new object's initial value otherwise.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Dim pioPivotTable As MyPivotTable

        Try
            ' First criterion: the query's current view must be the pivot chart view. Any other
            ' view, including the PivotTable view opened in InitComplete, ends with message A.
            If (My.Component.ApplicationManager.Application.CurrentData.AllQueries.Item(Resources.GetStringValue("var_queryArticles_Name")).CurrentView <> AcCurrentView.acCurViewPivotChart) Then
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Création d'un objet Pivot Table
            pioPivotTable = New MyPivotTable

            ' Or does not short-circuit, so rowAxisName(0) is evaluated even when the count is not
            ' 1. A single row field whose name differs from the resource value only in letter case
            ' passes, because both sides are lowercased. Two row fields give message B whatever
            ' their names.
            If ((pioPivotTable.countRowAxisFields <> 1) Or (pioPivotTable.rowAxisName(0).ToLower <> Resources.GetStringValue("var_fieldCodeCat_Name").ToLower)) Then
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full score is given only once both criteria have passed.
            result.Score = 100

            result.Message = Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim excApp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            excApp.ErrorNumber = enuExceptionNumber.AU1x5622_Test_Error

            Trace.TraceError("Error : " & excApp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw excApp
        Finally
            ' Runs on every exit, including the early returns inside the Try.
            pioPivotTable = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleanup, in this order: shared exit tasks, closing the working file, restoring the user
    ''' parameters saved by PreInit, then the final tasks. A non-Ok state from CommonTasks returns
    ''' before the settings are restored.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' Tâches communes à la sortie du test Complete
            Dim RSTmp As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If (RSTmp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return RSTmp
            End If

            ' Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, IO.Path.Combine(Me.Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

            ' Restauration du paramétrage utilisateur
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

            ' Tâches spécifiques à cette autre AU
            ' Aucune

            ' Tâches finales
            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            ' Same wrapping rule as the other phases, with the TestComplete error number.
            Dim excApp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            excApp.ErrorNumber = enuExceptionNumber.AU1x5622_TestComplete_Error

            Trace.TraceError("Error : " & excApp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw excApp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

#Region "outils"

    'retourne l'objet pivotData du pivotTable de la feuille de données active
    Private Function getPivotData(ByVal oPivotTable As Object) As Object
        ' The pivot data comes from the PivotTable of whichever datasheet is active on screen,
        ' read through the late-bound property activedata. Any failure, such as no active
        ' datasheet, becomes Nothing instead of an exception.
        TraceHelp.DebutTrace(Me.GetType.ToString, "getPivotData")

        Try
            TraceHelp.FinTrace(Me.GetType.ToString, "getPivotData")
            Return My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.PivotTable.GetType.InvokeMember("activedata", Reflection.BindingFlags.GetProperty, Nothing, My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.PivotTable, New Object() {})
        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType.ToString, "getPivotData")
            Return Nothing
        End Try
    End Function
    'retourne l'axe demandé avec l'objet pivotData
    Private Function getAxisPivotTable(ByVal oPivotTable As Object, ByVal sNameAxis As String) As Object
        Dim oPivotData As Object
        ' Called before this method's DebutTrace, so the nested trace pair opens and closes before
        ' this one begins. The same ordering holds in the helpers below.
        oPivotData = getPivotData(oPivotTable)

        TraceHelp.DebutTrace(Me.GetType.ToString, "getAxisPivotTable")
        Try
            If (oPivotData IsNot Nothing) Then
                'Nom des axes : rowaxis | totalaxis | columnaxis
                TraceHelp.FinTrace(Me.GetType.ToString, "getAxisPivotTable")
                ' The axis name is passed straight through as a property name on the pivot data.
                ' An unknown name throws inside InvokeMember and ends as Nothing through the
                ' catch.
                Return oPivotData.GetType.InvokeMember(sNameAxis, Reflection.BindingFlags.GetProperty, Nothing, oPivotData, New Object() {})
            Else
                TraceHelp.FinTrace(Me.GetType.ToString, "getAxisPivotTable")
                Return Nothing
            End If
        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType.ToString, "getAxisPivotTable")
            Return Nothing
        End Try

    End Function
    'retourne la collection de champs de l'axe spécifié
    Private Function getFieldsAxisPivotTable(ByVal oPivotTable As Object, ByVal sNameAxis As String, Optional bFieldSet As Boolean = False) As Object
        Dim oAxis As Object
        oAxis = getAxisPivotTable(oPivotTable, sNameAxis)

        TraceHelp.DebutTrace(Me.GetType.ToString, "getFieldsAxisPivotTable")

        Try
            If (oAxis IsNot Nothing) Then
                ' bFieldSet chooses between the axis's fields and fieldsets collections. The
                ' default, False, reads fields.
                If (bFieldSet = False) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "getFieldsAxisPivotTable")
                    Return oAxis.GetType.InvokeMember("fields", Reflection.BindingFlags.GetProperty, Nothing, oAxis, New Object() {})
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "getFieldsAxisPivotTable")
                    Return oAxis.GetType.InvokeMember("fieldsets", Reflection.BindingFlags.GetProperty, Nothing, oAxis, New Object() {})
                End If
            Else
                TraceHelp.FinTrace(Me.GetType.ToString, "getFieldsAxisPivotTable")
                Return Nothing
            End If
        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType.ToString, "getFieldsAxisPivotTable")
            Return Nothing
        End Try
    End Function
    'retourne le nombre de champ de l'axe spécifié
    Private Function countFieldsAxisPivotTable(ByVal oPivotTable As Object, ByVal sNameAxis As String, Optional bFieldSet As Boolean = False) As Integer
        Dim oFields As Object
        oFields = getFieldsAxisPivotTable(oPivotTable, sNameAxis, bFieldSet)

        TraceHelp.DebutTrace(Me.GetType.ToString, "countFieldsAxisPivotTable")
        Try
            If (oFields IsNot Nothing) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "countFieldsAxisPivotTable")
                ' count is read as an object, turned into a string and then into an Integer. A
                ' return of 0 means either an empty axis or a failure anywhere in the chain, so
                ' callers cannot tell the two apart.
                Return CInt(oFields.GetType.InvokeMember("count", Reflection.BindingFlags.GetProperty, Nothing, oFields, New Object() {}).ToString)
            Else
                TraceHelp.FinTrace(Me.GetType.ToString, "countFieldsAxisPivotTable")
                Return 0
            End If

        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType.ToString, "countFieldsAxisPivotTable")
            Return 0
        End Try
    End Function
    'retourne le champ demandé
    Private Function getFieldAxisPivotTable(ByVal oPivotTable As Object, ByVal sNameAxis As String, ByVal lIndexfield As Integer, Optional bFieldSet As Boolean = False) As Object
        Dim oFields As Object
        oFields = getFieldsAxisPivotTable(oPivotTable, sNameAxis, bFieldSet)

        TraceHelp.DebutTrace(Me.GetType.ToString, "getFieldAxisPivotTable")
        Try
            If (oFields IsNot Nothing) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "getFieldAxisPivotTable")
                ' The index is passed as the single argument of item. An index the collection
                ' rejects throws and returns Nothing.
                Return oFields.GetType.InvokeMember("item", Reflection.BindingFlags.GetProperty, Nothing, oFields, New Object() {lIndexfield})
            Else
                TraceHelp.FinTrace(Me.GetType.ToString, "getFieldAxisPivotTable")
                Return Nothing
            End If
        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType.ToString, "getFieldAxisPivotTable")
            Return Nothing
        End Try
    End Function
    'retourne le nom du champ demandé
    Private Function getNameFieldAxisPivotTable(ByVal oPivotTable As Object, ByVal sNameAxis As String, ByVal lIndexfield As Integer, Optional bFieldSet As Boolean = False) As String
        Dim oField As Object
        oField = getFieldAxisPivotTable(oPivotTable, sNameAxis, lIndexfield, bFieldSet)

        TraceHelp.DebutTrace(Me.GetType.ToString, "getNameFieldAxisPivotTable")
        Try
            If (oField IsNot Nothing) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "getNameFieldAxisPivotTable")
                ' Resolves through the whole chain: name, then field, then fields, then axis, then
                ' pivot data. Nothing at any link, or any exception, yields an empty string. For
                ' example, with no active datasheet every link returns Nothing and the result is
                ' "".
                Return oField.GetType.InvokeMember("name", Reflection.BindingFlags.GetProperty, Nothing, oField, New Object() {}).ToString
            Else
                TraceHelp.FinTrace(Me.GetType.ToString, "getNameFieldAxisPivotTable")
                Return ""
            End If
        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType.ToString, "getNameFieldAxisPivotTable")
            Return ""
        End Try
    End Function

#End Region
End Class
