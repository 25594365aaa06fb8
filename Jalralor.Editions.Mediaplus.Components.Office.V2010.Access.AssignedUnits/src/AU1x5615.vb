' Runs one graded exercise step in Microsoft Access through the lifecycle overrides PreInit, Init,
' InitComplete, PreTest, Test and TestComplete, with each one finishing by delegating to the base
' class when it succeeds. PreInit checks the application and saves the user's settings into
' pioUserParameters, which TestComplete later hands back for restoring. Init copies the source
' database into the personal folder and opens it, and InitComplete opens the named query in design
' view. PreTest runs a chain of checks that stops at the first non-Ok state. Test scores the query
' by its DAO type, and each lifecycle method wraps unexpected exceptions with its own error
' number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin

Friend Class AU1x5615
    Inherits AssignedUnitModel

#Region "Fields"
    ''' <summary>
    ''' Holds the settings saved by PreInit for TestComplete to restore; it stays Nothing if PreInit
    ''' returned early or threw before SaveParamUser ran.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    Private tInitFieldClientsTable As New Tools.MyListOfString
    Private tInitFieldCommandesTable As New Tools.MyListOfString
    Private pioQuery As New Tools.MyQuery
    ''' <summary>
    ''' One error number per lifecycle phase, assigned to ErrorNumber when a
    ''' non-WindowsApplicationException is wrapped, so a logged error shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x5615_PreInit_Error = 2247459
        AU1x5615_Init_Error = 2247460
        AU1x5615_InitComplete_Error = 2247461
        AU1x5615_PreTest_Error = 2247462
        AU1x5615_Test_Error = 2247463
        AU1x5615_TestComplete_Error = 2247464
    End Enum
#End Region

#Region "class AU1x5615"


#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths so callers get the typed Component.Paths, which exposes
    ''' SourceFilePath and FullPersonalPath; the getter casts the base field pioPaths, and CType
    ''' raises InvalidCastException if that field holds an incompatible type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Validates the application first and stops with its state if that is not Ok; otherwise it
    ''' runs the common tasks, saves user parameters and runs the final tasks, and only then returns
    ''' the base result.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim resultat As Base.AssignedUnit.ReadyState
            resultat = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Returning here skips SaveParamUser, so pioUserParameters is not set on this path.
            If resultat.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return resultat
            End If
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            ' The saved parameters are kept on the instance because TestComplete needs the same
            ' object to restore them.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)
            My.Component.PreInit.FinalTasks(pioUserParameters, Me.Resources)
        Catch ex1 As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex2 As Exception
            ' Any other exception is wrapped with this class name and the PreInit error number,
            ' logged through Trace, and the trace is closed before rethrowing so every exit path
            ' ends the trace.
            Dim except2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex2)
            except2.ErrorNumber = enuExceptionNumber.AU1x5615_PreInit_Error
            Trace.TraceError("Error : " & except2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw except2
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the exercise file into the personal folder, opens the copy as the current Access
    ''' database, then runs the shared Init final tasks.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Dim fileInfosTemp As Base.Component.FileInfos
        Dim folderInfosTemp As Base.Component.FolderInfos
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            'Copy of working and solution files
            folderInfosTemp = New Base.Component.FolderInfos
            folderInfosTemp.SourceFolder = Me.Paths.SourceFilePath
            folderInfosTemp.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)
            ' Source and destination file names come from resources, so the copy may be renamed;
            ' the same destination name is reused later by PreTest and TestComplete to find this
            ' file.
            fileInfosTemp = New Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            folderInfosTemp.FileInfosList.Add(fileInfosTemp)
            Base.Component.FileSystem.FileCopy(folderInfosTemp)
            'Opening the personal working file
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine(folderInfosTemp.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), False, "")
            My.Component.Init.FinalTasks(Me.Resources)
        Catch ex1 As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex2 As Exception
            Dim except2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex2)
            except2.ErrorNumber = enuExceptionNumber.AU1x5615_Init_Error
            Trace.TraceError("Error : " & except2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw except2
        Finally
            ' Finally runs on success and on both catch paths, so the temporary descriptors are
            ' released whether or not the copy or open failed.
            fileInfosTemp = Nothing
            folderInfosTemp = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function


    ''' <summary>
    ''' Selects the query named by var_querySupClients_Name in the database window, then opens it in
    ''' design view with edit mode, so the user starts from the query design.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            My.Component.ApplicationManager.Application.DoCmd.SelectObject( _
                Microsoft.Office.Interop.Access.AcObjectType.acQuery, _
                Resources.GetStringValue("var_querySupClients_Name"), _
                True)
            My.Component.ApplicationManager.Application.DoCmd.OpenQuery( _
                Resources.GetStringValue("var_querySupClients_Name"), _
                Microsoft.Office.Interop.Access.AcView.acViewDesign, _
                Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit _
            )
        Catch ex1 As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex2 As Exception
            Dim except2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex2)
            except2.ErrorNumber = enuExceptionNumber.AU1x5615_InitComplete_Error
            Trace.TraceError("Error : " & except2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw except2
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs the checks in a fixed order; each one runs only if every earlier one returned Ok, and
    ''' the first non-Ok state is returned as is, so the user sees the earliest problem.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim result As Base.AssignedUnit.ReadyState
            '*** Begin - tests communs ***
            result = My.Component.PreTest.CommonTasks(Me.Resources)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            '*** End - tests communs ***
            My.Component.ApplicationManager.Activate()
            '*** Begin - tests AU1x5615 ***
            result = My.Component.PreTest.IsDatabaseOpened(Me.Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            'We 're testing if the query exists,
            'if it's non opened and if it's non activated
            result = My.Component.PreTest.isObjectExist(Resources.GetStringValue("var_querySupClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            result = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("var_querySupClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            result = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("var_querySupClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Resources)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'Task 06
            'We 're testing if it's in edit mode
            result = My.Component.PreTest.IsInEditMode(Me.Resources, False)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            'Task 06 - ENDS

            'Task 07 - Starts
            'We must check
            'if the table Clients in design mode
            'if the query SupClients in design mode
            result = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            result = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("var_querySupClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Me.Resources)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            'Task 07 - Ends
            'Task 08 - Starts
            'We must check 
            ' if the SupClients' source is the SQL instruction
            result = My.Component.PreTest.SourceQueryOK(Me.Resources.GetStringValue("var_querySupClients_Name"), Me.Resources.GetStringValue("var_tableClients_Name"), Me.Resources)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            'Task 08 - Ends
            '*** End - tests AU1x5615 ***
        Catch ex1 As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex2 As Exception
            Dim except2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex2)
            except2.ErrorNumber = enuExceptionNumber.AU1x5615_PreTest_Error
            Trace.TraceError("Error : " & except2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw except2
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grades the query by its DAO type: only a delete query gets score 100 and the well-done
    ''' message, while other types get a message naming their type. The ReadyState is Ok in both
    ''' cases, because the grade is carried by result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Dim monItem As Microsoft.Office.Interop.Access.Dao.QueryDef
        Dim responseMessage As String = ""
        ' The ByRef result is replaced before any work, so the caller always receives a fresh
        ' Result, even when an exception follows.
        result = New Interfaces.AssignedUnit.Result
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Looks up the query definition by name in the current database; if no such query
            ' exists, the lookup throws and the generic catch wraps it with the Test error number.
            monItem = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs(Resources.GetStringValue("var_querySupClients_Name"))
            ' Each type fills placeholder #1 of Html_Response_A with a type label; for example, an
            ' update query gives Html_Response_A with #1 replaced by the var_update_Type text.
            Select Case CType(monItem.Type, Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum)
                Case Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQSelect
                    responseMessage = Resources.GetStringValue("Html_Response_A").Replace("#1", Resources.GetStringValue("var_selection_Type"))
                Case Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQCrosstab
                    responseMessage = Resources.GetStringValue("Html_Response_A").Replace("#1", Resources.GetStringValue("var_analyse_Type"))
                Case Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQDelete
                    ' A delete query needs no message here because it is handled after the Select
                    ' by the success branch.
                    responseMessage = ""
                Case Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQUpdate
                    responseMessage = Resources.GetStringValue("Html_Response_A").Replace("#1", Resources.GetStringValue("var_update_Type"))
                Case Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQAppend
                    responseMessage = Resources.GetStringValue("Html_Response_A").Replace("#1", Resources.GetStringValue("var_add_Type"))
                Case Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQMakeTable
                    responseMessage = Resources.GetStringValue("Html_Response_A").Replace("#1", Resources.GetStringValue("var_create_Type"))
                Case Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQDDL
                    responseMessage = Resources.GetStringValue("Html_Response_A").Replace("#1", Resources.GetStringValue("var_data_Type"))
                Case Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQSQLPassThrough
                    responseMessage = Resources.GetStringValue("Html_Response_A").Replace("#1", Resources.GetStringValue("var_direct_Type"))
                Case Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQSetOperation
                    responseMessage = Resources.GetStringValue("Html_Response_A").Replace("#1", Resources.GetStringValue("var_union_Type"))
                Case Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQAction
                    responseMessage = Resources.GetStringValue("Html_Response_A").Replace("#1", Resources.GetStringValue("var_action_Type"))
                ' Types not listed above, including combined flag values, fall back to the
                ' unknown-type label.
                Case Else
                    responseMessage = Resources.GetStringValue("Html_Response_A").Replace("#1", Resources.GetStringValue("var_unknown_Type"))
            End Select
            ' Any type other than delete leaves Score unset and returns Ok with the type message;
            ' only a delete query falls through to the scoring lines.
            If monItem.Type <> Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum.dbQDelete Then
                result.Message = responseMessage
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex1 As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex2 As Exception
            Dim except2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex2)
            except2.ErrorNumber = enuExceptionNumber.AU1x5615_Test_Error
            Trace.TraceError("Error : " & except2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw except2
        End Try
        ' Reached only by a delete query, after Score and Message have been set.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Runs the common completion tasks and stops there if they are not Ok; otherwise it closes the
    ''' working file, restores the user parameters saved by PreInit, then runs the final tasks for
    ''' the same file.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim result As Base.AssignedUnit.ReadyState
            result = My.Component.TestComplete.CommonTasks(Me.Resources)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return result
            End If
            ' The path is rebuilt from FullPersonalPath and the destination name that Init used,
            ' but without GetFullPath.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Resources.GetStringValue("File_DestinationName_1")))
            ' Restores from the object captured in PreInit, so this restores only what that
            ' earlier call saved.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.pioUserParameters)
            ' Runs after the file is closed and the parameters restored, and receives the paths
            ' and the destination file name.
            My.Component.TestComplete.finalTasks(Me.Paths, Me.Resources, Resources.GetStringValue("File_DestinationName_1"))
        Catch ex1 As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex2 As Exception
            Dim except2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex2)
            except2.ErrorNumber = enuExceptionNumber.AU1x5615_TestComplete_Error
            Trace.TraceError("Error : " & except2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw except2
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function
#End Region

End Class
