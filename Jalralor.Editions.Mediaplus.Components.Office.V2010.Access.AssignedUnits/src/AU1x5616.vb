' Grades one Access exercise through a fixed lifecycle that the base AssignedUnitModel drives:
' PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit validates the application
' and saves the user's settings into pioUserParameters. Init copies a source database into the
' personal folder and opens the copy in Access, and InitComplete opens the clients query in design
' view. PreTest runs ordered checks on that database and query and returns the first non-Ok state.
' Test grades the query from its DAO type and SQL text, and TestComplete closes the copy and
' restores the settings saved by PreInit, so PreInit must have succeeded first.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports System.IO

''' <summary>
''' Classe AU1x5616
''' </summary>
Friend Class AU1x5616

    Inherits AssignedUnitModel

    'Gestion du paramétrage UserInterface.xlsx
    Private pioUserParameters As Tools.UserParameters

    'Déclarations des variables
    Private tInitFieldClientsTable As New MyListOfString
    Private tInitFieldCommandesTable As New MyListOfString
    ''' <summary>
    ''' Used only by Test, which calls formatSQLString to normalise the query's SQL before matching
    ''' clauses in it.
    ''' </summary>
    Private pioQuery As New MyQuery

#Region " Contantes"

    'Exceptions
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' One error number per lifecycle phase, numbered consecutively in call order. Each is
        ''' assigned to the WindowsApplicationException that wraps an unexpected failure in that
        ''' phase, so a logged number identifies the phase that failed.
        ''' </summary>
        AU1x5616_PreInit_Error = 2247465
        AU1x5616_Init_Error = 2247466
        AU1x5616_InitComplete_Error = 2247467
        AU1x5616_PreTest_Error = 2247468
        AU1x5616_Test_Error = 2247469
        AU1x5616_TestComplete_Error = 2247470
    End Enum

#End Region


#Region " Proprietes"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths so this class can use the Access-specific members SourceFilePath and
    ''' FullPersonalPath. The getter casts the inherited pioPaths field, so a stored object of
    ''' another type makes CType throw InvalidCastException, and the setter writes back to that same
    ''' field.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Components.Office.V2010.Access.Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region " Interface publique"


#Region " PreInit "
    ''' <summary>
    ''' PreInit ou pré-initialisation de la classe
    ''' </summary>
    ''' <returns> Retourne un ReadyState </returns>
    ''' <remarks>
    ''' Cette fonction vérifie :
    ''' - Si l'application est valide, si l'application est ouverte ...
    ''' </remarks>
    Public Overrides Function PreInit() As ReadyState
        ' Every exit path calls FinTrace once, whether it is an early return, a rethrow or a
        ' normal end, so that each DebutTrace is matched.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Test si l'application est valide
            Dim ars As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok state from the validity check is returned as is, and the saving steps are
            ' skipped, so pioUserParameters stays Nothing.
            If ars.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ars
            End If
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' The saved parameters are kept in this field until TestComplete hands them to
            ' RestoreParamUser. Because of this, a failure after this point still leaves settings
            ' that can be restored.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)
            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)
        Catch WinEx As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown unchanged, so
            ' the error number set where it was raised is kept.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the phase's own error number and the original
            ' exception as inner exception, then logged with Trace.TraceError before it is thrown.
            Dim WinEx As WindowsApplicationException
            WinEx = New WindowsApplicationException(String.Concat( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : ",
                Me.GetType.ToString), ex)
            WinEx.ErrorNumber = enuExceptionNumber.AU1x5616_PreInit_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", WinEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw WinEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit result is reached only when every step above has succeeded.
        Return MyBase.PreInit()
    End Function
#End Region

#Region " Init "
    ''' <summary>
    ''' Initialisation de la classe
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim ioFolder As FolderInfos
        Dim ioFile As FileInfos
        Try
            ' Builds a one-file copy job from the source folder to the user's personal folder. The
            ' destination name is then reused to open the copy and, later, to check it and close
            ' it.
            ioFolder = New FolderInfos
            ioFolder.SourceFolder = Paths.SourceFilePath
            ioFolder.DestinationFolder = Paths.FullPersonalPath(Resources)
            ioFile = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ioFolder.FileInfosList.Add(ioFile)
            ' The copy has to finish before the next statement opens the copy. That statement
            ' joins the destination folder with File_DestinationName_1 and resolves the result to
            ' a full path with Path.GetFullPath.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(ioFolder)
            'Ouverture de la base volatile
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Path.GetFullPath(Path.Combine(ioFolder.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            'Final tasks
            My.Component.Init.FinalTasks(Resources)
        Catch WinEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim WinEx As WindowsApplicationException
            WinEx = New WindowsApplicationException(String.Concat( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : ",
                Me.GetType.ToString), ex)
            WinEx.ErrorNumber = enuExceptionNumber.AU1x5616_Init_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", WinEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw WinEx
        Finally
            ' Runs on success and on both rethrow paths, clearing the locals before the method
            ' leaves.
            ioFile = Nothing
            ioFolder = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region " InitComplete "
    ''' <summary>
    ''' Initialisation Complete de la classe
    ''' </summary>
    Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        ' The query is first selected in the navigation pane and then opened in design view with
        ' edit mode. PreTest later requires that this same query exists, is open and is the active
        ' object.
        Try
            'Ouverture de la requete Clients et sélection
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources.GetStringValue("var_queryClients_Name"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenQuery(Resources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)
        Catch WinEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim WinEx As WindowsApplicationException
            WinEx = New WindowsApplicationException(String.Concat( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : ",
                Me.GetType.ToString), ex)
            WinEx.ErrorNumber = enuExceptionNumber.AU1x5616_InitComplete_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", WinEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw WinEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function
#End Region

#Region " PreTest "
    ''' <summary>
    ''' Pre-Tests de la classe
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim ars As ReadyState
        Try
            ' Each check below returns its state as soon as it is not Ok, so only the first
            ' failure is reported. The order matters: the database must be open before its query
            ' objects can be looked up.
            ars = My.Component.PreTest.CommonTasks(Resources)
            If ars.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ars
            End If
            ' Brings Access to the foreground before the checks on its open and active objects.
            My.Component.ApplicationManager.Activate()
            'Verifie si la base volatile est ouverte
            ars = My.Component.PreTest.IsDatabaseOpened(Resources, Path.GetFullPath(Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The path checked here is rebuilt in the same way as the one opened in Init, so the
            ' two must stay in step.
            If ars.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ars
            End If
            'Verifie si la query existe
            ars = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
            If ars.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ars
            End If
            'Verifie si la query est ouverte
            ars = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
            If ars.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ars
            End If
            'Verifie si la query est selectionné
            ars = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
            If ars.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ars
            End If
            ' Same early-return pattern as the checks above; this one passes False as its second
            ' argument.
            ars = My.Component.PreTest.IsInEditMode(Resources, False)
            If ars.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ars
            End If
            ' The mode check runs twice, first on the clients table and then on the clients query,
            ' and either one can stop the test.
            ars = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If ars.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ars
            End If
            ars = My.Component.PreTest.IsValidMode(Resources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
            If ars.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ars
            End If
            ' The last gate compares the clients query with the clients table by their configured
            ' names. Its state is returned only when it fails, and otherwise the base PreTest
            ' result is returned.
            ars = My.Component.PreTest.SourceQueryOK(Resources.GetStringValue("var_queryClients_Name"), Resources.GetStringValue("var_tableClients_Name"), Resources)
            If ars.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ars
            End If

        Catch WinEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim WinEx As WindowsApplicationException
            WinEx = New WindowsApplicationException(String.Concat( _
                "Une erreur est survenue durant la phase de pré-test de la classe : ",
                Me.GetType.ToString), ex)
            WinEx.ErrorNumber = enuExceptionNumber.AU1x5616_PreTest_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", WinEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw WinEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region " Test "
    ''' <summary>
    ''' Test de la classe
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        ' Holds the DAO definition of the clients query, read from CurrentDb by name.
        Dim tQueryDef As Microsoft.Office.Interop.Access.Dao.QueryDef
        Dim pstrHtmlResponse As String = ""
        ' result is replaced before the Try block, so the caller always gets a new Result, even
        ' when an exception is thrown later.
        result = New Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            tQueryDef = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs(Resources.GetStringValue("var_queryClients_Name"))
            ' Builds the feedback message by putting a localised type label in place of the "#1"
            ' marker in Html_Response_A. For example, an append query gets the var_add_Type label.
            ' A type with no Case of its own falls to Case Else and gets var_unknown_Type.
            Select Case tQueryDef.Type
                Case Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQSelect
                    pstrHtmlResponse = Resources.GetStringValue("Html_Response_A").Replace("#1", Resources.GetStringValue("var_selection_Type"))
                Case Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQCrosstab
                    pstrHtmlResponse = Resources.GetStringValue("Html_Response_A").Replace("#1", Resources.GetStringValue("var_analyse_Type"))
                Case Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQDelete
                    pstrHtmlResponse = Resources.GetStringValue("Html_Response_A").Replace("#1", Resources.GetStringValue("var_delete_Type"))
                Case Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQUpdate
                    pstrHtmlResponse = Resources.GetStringValue("Html_Response_A").Replace("#1", Resources.GetStringValue("var_update_Type"))
                Case Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQAppend
                    pstrHtmlResponse = Resources.GetStringValue("Html_Response_A").Replace("#1", Resources.GetStringValue("var_add_Type"))
                Case Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQMakeTable
                    ' A make-table query needs no type message, because the branch after the
                    ' Select checks its SQL instead.
                    pstrHtmlResponse = ""
                Case Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQDDL
                    pstrHtmlResponse = Resources.GetStringValue("Html_Response_A").Replace("#1", Resources.GetStringValue("var_data_Type"))
                Case Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQSQLPassThrough
                    pstrHtmlResponse = Resources.GetStringValue("Html_Response_A").Replace("#1", Resources.GetStringValue("var_direct_Type"))
                Case Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQSetOperation
                    pstrHtmlResponse = Resources.GetStringValue("Html_Response_A").Replace("#1", Resources.GetStringValue("var_union_Type"))
                Case Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQAction
                    pstrHtmlResponse = Resources.GetStringValue("Html_Response_A").Replace("#1", Resources.GetStringValue("var_action_Type"))
                Case Else
                    pstrHtmlResponse = Resources.GetStringValue("Html_Response_A").Replace("#1", Resources.GetStringValue("var_unknown_Type"))
            End Select

            'CONTROLE
            If tQueryDef.Type <> Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQMakeTable Then
                'Pas de creation de table
                result.Message = pstrHtmlResponse
                ' For any query type other than make-table, the type message is returned without
                ' setting Score. The ReadyState is Ok, so the grade travels in result and not in
                ' the returned state.
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                'renvoie de la page d'erreur
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                'Création de table
                Dim lower_sql As String = pioQuery.formatSQLString(tQueryDef.SQL, False, False).ToLower
                ' Keeps only the part of the lowercased SQL before " from", where a SELECT INTO
                ' target is written. For example, "select a, b into t from clients" gives "select
                ' a, b into t". If the SQL has no " from", IndexOf returns -1 and Substring
                ' throws, and the exception is wrapped as Test_Error.
                Dim sqlBegin As String = lower_sql.Substring(0, lower_sql.IndexOf(" from"))
                ' The configured target name is lowercased here as well, so the match ignores
                ' case. A make-table query writing to any other table gets Html_Response_B.
                If Not (sqlBegin.Contains(" into " & Resources.GetStringValue("var_tableCreate_Name").ToLower)) Then
                    'la table n'est pas créée
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    'renvoie de la page d'erreur
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                Else
                    ' An " in " before FROM shows that the target table is placed in an external
                    ' database. For example, "select * into t in 'x.accdb'" leads to
                    ' Html_Response_C even though the table name matches.
                    If (sqlBegin.Contains(" in ")) Then
                        'la table est créée mais il existe un in après le create
                        result.Message = Resources.GetStringValue("Html_Response_C")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                        'renvoie de la page d'erreur
                        Return New ReadyState(ReadyState.EnuReadyState.Ok)
                    End If
                End If
            End If


            ' The full score is reached only by a make-table query that writes into the configured
            ' table with no IN clause before FROM.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch WinEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim WinEx As WindowsApplicationException
            WinEx = New WindowsApplicationException(String.Concat( _
                "Une erreur est survenue durant la phase du test de la classe : ",
                Me.GetType.ToString), ex)
            WinEx.ErrorNumber = enuExceptionNumber.AU1x5616_Test_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", WinEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw WinEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

#End Region


#Region " TestComplete "
    ''' <summary>
    ''' TestComplete de la classe
    ''' </summary>
    Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim ars As ReadyState
        Try
            ' The common checks can stop cleanup early by returning a non-Ok state, in which case
            ' the file stays open and the settings are not restored.
            ars = My.Component.TestComplete.CommonTasks(Resources)
            If ars.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ars
            End If
            ' Closes the copy opened in Init, joining the same personal folder and destination
            ' name. The following steps then restore the settings saved in PreInit, which may be
            ' Nothing if PreInit returned early, and run the final tasks, which receive the
            ' destination file name.
            My.Component.TestComplete.CloseWorkingFile(Resources, Path.Combine(Paths.FullPersonalPath(Resources), (Resources.GetStringValue("File_DestinationName_1"))))
            'Restaurer les paramètres utilisateurs
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)
            'Final tasks
            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))
        Catch WinEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim WinEx As WindowsApplicationException
            WinEx = New WindowsApplicationException(String.Concat( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : ",
                Me.GetType.ToString), ex)
            WinEx.ErrorNumber = enuExceptionNumber.AU1x5616_TestComplete_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", WinEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WinEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete result is returned only after cleanup has completed without an
        ' exception.
        Return MyBase.TestComplete
    End Function
#End Region

#End Region

End Class
