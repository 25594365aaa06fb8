' Runs one graded Access exercise on a clients query through the lifecycle overrides PreInit,
' Init, InitComplete, PreTest, Test and TestComplete, each returning the base result only after
' its own steps succeed. PreInit saves the user's settings into pioUserParameters, and
' TestComplete hands them back for restoring. Init copies the exercise database into the personal
' folder and opens that copy. InitComplete snapshots the clients table's field names and the
' query's SQL, so it must run before PreTest and Test, which compare against those snapshots.
' Every phase brackets its work with DebutTrace/FinTrace and wraps unexpected exceptions with its
' own error number.
Imports Microsoft.Office.Interop.Access.Dao

Imports office = Microsoft.Office.Core
Imports access = Microsoft.Office.Interop.Access

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools


''' -----------------------------------------------------------------------------
''' <summary>
'''   Exercise on the clients query: the learner modifies the query and displays it in datasheet view.
''' </summary>
''' <remarks>
'''   <para>
'''     Parameters :
'''     <list type="definition">
'''     </list>
'''   </para>
'''   <para>
'''     Error Codes :
'''     <list type="definition">
'''     </list>
'''   </para>
'''   <para>
'''     Generated Files :
'''     <list type="definition">
'''     </list>
'''   </para>
''' </remarks>
''' <history>
''' </history>
''' <doc_command_group>
''' </doc_command_group>
''' -----------------------------------------------------------------------------
Friend Class AU1x5604
    Inherits AssignedUnitModel

#Region "Declaration du GUID"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
#End Region
#Region "Variables globales"
    ''' <summary>
    ''' Filled by SaveParamUser in PreInit and passed to RestoreParamUser in TestComplete; it stays
    ''' Nothing if PreInit returned early or failed before that call.
    ''' </summary>
    Private pioUserParameters As AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Field names of the clients table as they stood in InitComplete, which appends to this list
    ''' without clearing it; PreTest passes it to FieldTableOK as the reference set.
    ''' </summary>
    Private tInitFieldTable As New MyListOfString
    ''' <summary>
    ''' Used only in Test, where getFields on the query definition gives the field count that the
    ''' open datasheet must match.
    ''' </summary>
    Private pioQuery As New MyQuery
    ''' <summary>
    ''' SQL text of the clients query captured in InitComplete; Test compares the live SQL to it as
    ''' an exact string, so it is Nothing until InitComplete has run.
    ''' </summary>
    Private sSQLInitString As String

#End Region
#Region "Propriétés"

    ''' <summary>
    ''' Shadows the base member and reads and writes the base field pioPaths directly, so this class
    ''' and the base always see the same paths object.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return MyBase.pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            MyBase.pioPaths = Value
        End Set
    End Property
#End Region

#Region "Méthodes"

    ''' <summary>
    ''' One error number per phase, set on the wrapping exception only when a phase catches
    ''' something other than a WindowsApplicationException.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x5604_PreInit_Error = 2247381
        AU1x5604_Init_Error = 2247382
        AU1x5604_InitComplete_Error = 2247383
        AU1x5604_PreTest_Error = 2247384
        AU1x5604_Test_Error = 2247385
        AU1x5604_TestComplete_Error = 2247386
    End Enum

#Region "Procedure de test"

    ''' <summary>
    ''' Checks the application first and, if that is not Ok, returns its state at once without
    ''' running any setup task or the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            'Test de pre initialisation
            Dim results As AssignedUnit.ReadyState
            results = My.Component.PreInit.IsValidApplication(Me.Resources)
            If results.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return results
            End If


            ' SaveParamUser sits between the common and final tasks; its result feeds FinalTasks
            ' now and TestComplete later.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)
            My.Component.PreInit.FinalTasks(pioUserParameters, Me.Resources)
        Catch ex As Common.Exceptions.WindowsApplicationException
            'You can also update the exception raised, by adding some specific information about this assigned-unit
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' Rethrown with no argument so the stack and the framework's own error number survive
            ' unchanged.
            Throw
        Catch ex As Exception
            ' Remonte la Trace
            Dim WinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            WinAppEx.ErrorNumber = enuExceptionNumber.AU1x5604_PreInit_Error
            Trace.TraceError("Error : " & WinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw WinAppEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the source file into the learner's personal folder and opens the copy, so the
    ''' exercise never touches the source file.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim fich As Client.Plugin.Base.Component.FileInfos
        Dim fis As Client.Plugin.Base.Component.FolderInfos

        Try
            fis = New Client.Plugin.Base.Component.FolderInfos
            fis.SourceFolder = Me.Paths.SourceFilePath
            fis.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)
            ' A single source/destination pair read from resources; the destination name is reused
            ' in Init, PreTest and TestComplete to rebuild the same path.
            fich = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            fis.FileInfosList.Add(fich)
            Client.Plugin.Base.Component.FileSystem.FileCopy(fis)

            ' Destination folder plus destination name, normalised by GetFullPath; PreTest builds
            ' this same path from FullPersonalPath, so the two must stay in step for
            ' IsDatabaseOpened to match.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(System.IO.Path.GetFullPath(System.IO.Path.Combine(fis.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))

            'On rend la main à l'utilisateur.
            My.Component.Init.FinalTasks(Me.Resources)
        Catch ex As Common.Exceptions.WindowsApplicationException
            'You can also update the exception raised, by adding some specific information about this assigned-unit
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            ' Remonte la Trace
            Dim WinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            WinAppEx.ErrorNumber = enuExceptionNumber.AU1x5604_Init_Error
            Trace.TraceError("Error : " & WinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw WinAppEx
        Finally
            ' Runs on success and on both exception paths, releasing the locals whatever the
            ' outcome.
            fich = Nothing
            fis = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Selects the clients query, records the table's field names, opens the query in design view
    ''' for editing and records its SQL; PreTest and Test rely on these snapshots.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acQuery, Me.Resources.GetStringValue("var_queryClients_Name"), True)


            ' Walks indices 0 to Count - 1, so a table with 5 fields gives 0 to 4, and one with no
            ' fields gives an upper bound of -1 and no iterations; the table definition is fetched
            ' again on each pass.
            For i As Integer = 0 To My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Me.Resources.GetStringValue("var_tableClients_Name")).Fields.Count - 1
                tInitFieldTable.Add(My.Component.ApplicationManager.Application.CurrentDb.TableDefs(Me.Resources.GetStringValue("var_tableClients_Name")).Fields(i).Name)
            Next

            ' The learner starts in design view in edit mode, while Test only grades the query
            ' once it is shown in datasheet view.
            My.Component.ApplicationManager.Application.DoCmd.OpenQuery(Me.Resources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)
            Dim oDef As QueryDef = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs.Item(Me.Resources.GetStringValue("var_queryClients_Name"))
            ' Captured after the query is open in design view; this exact text is the reference
            ' Test compares against.
            sSQLInitString = oDef.SQL
        Catch ex As Common.Exceptions.WindowsApplicationException
            'You can also update the exception raised, by adding some specific information about this assigned-unit
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            ' Remonte la Trace
            Dim WinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            WinAppEx.ErrorNumber = enuExceptionNumber.AU1x5604_InitComplete_Error
            Trace.TraceError("Error : " & WinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw WinAppEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            'Test de pre test
            Dim results As AssignedUnit.ReadyState

            ' The remaining checks stop at the first one that is not Ok and return it,
            ' so the learner meets one problem at a time.
            results = My.Component.PreTest.CommonTasks(Me.Resources) ' Employer dans tous les cas
            If results.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return results
            End If

            ' Brings the Access application to the front before the checks that inspect its open
            ' database and objects.
            My.Component.ApplicationManager.Activate()

            ' Same path that Init opened, rebuilt from FullPersonalPath and the destination file
            ' name.
            results = My.Component.PreTest.IsDatabaseOpened(Me.Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If results.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return results
            End If
            results = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If results.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return results
            End If
            results = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Me.Resources)
            If results.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return results
            End If

            ' The query must be open and then the active object, in that order, before the mode
            ' and type checks run.
            results = My.Component.PreTest.isObjectOpened(Me.Resources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Me.Resources)
            If results.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return results
            End If

            results = My.Component.PreTest.isObjectActivated(Me.Resources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Me.Resources)
            If results.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return results
            End If

            results = My.Component.PreTest.IsInEditMode(Me.Resources, False)
            If results.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return results
            End If
            ' Both the clients table and the query go through IsValidMode, the table first.
            results = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If results.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return results
            End If
            results = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("var_queryClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acQuery, Me.Resources)
            If results.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return results
            End If
            ' Requires the query to still be a select query (dbQSelect).
            results = My.Component.PreTest.TypeQueryOK(Me.Resources.GetStringValue("var_queryClients_Name"), QueryDefTypeEnum.dbQSelect, Me.Resources)
            If results.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return results
            End If

            ' Requires the query's source to be the clients table.
            results = My.Component.PreTest.SourceQueryOK(Me.Resources.GetStringValue("var_queryClients_Name"), Me.Resources.GetStringValue("var_tableClients_Name"), Me.Resources)
            If results.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return results
            End If
            ' Compares the table's current fields with the snapshot taken in InitComplete, so a
            ' table change made during the exercise stops the test here.
            results = My.Component.PreTest.FieldTableOK(Me.Resources.GetStringValue("var_tableClients_Name"), tInitFieldTable, Me.Resources)
            If results.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return results
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            'You can also update the exception raised, by adding some specific information about this assigned-unit
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            ' Remonte la Trace
            Dim WinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            WinAppEx.ErrorNumber = enuExceptionNumber.AU1x5604_PreTest_Error
            Trace.TraceError("Error : " & WinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw WinAppEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        ' Reached only when every check above returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Every answer path returns Ok, which means the test ran; whether the answer passed
    ''' shows only in result.Score and result.Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        ' A new Result on every call, so nothing from an earlier attempt carries over; Score keeps
        ' its default unless the end of the method is reached.
        result = New AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try

            ' Looks up whatever object Access reports as current by name in AllQueries, and
            ' requires it to be in datasheet view before anything else is checked.
            If My.Component.ApplicationManager.Application.CurrentData.AllQueries.Item(My.Component.ApplicationManager.Application.CurrentObjectName).CurrentView <> Microsoft.Office.Interop.Access.AcCurrentView.acCurViewDatasheet Then
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Vérification de la requête
            Dim oDef As QueryDef = My.Component.ApplicationManager.Application.CurrentDb.QueryDefs.Item(Me.Resources.GetStringValue("var_queryClients_Name"))
            ' Any difference in the SQL text from the InitComplete snapshot, even one character,
            ' gives Response_B.
            If sSQLInitString <> oDef.SQL Then
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Test des champs visible
            If My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Controls.Count <> pioQuery.getFields(oDef).Count Then
                ' Reached when the active datasheet's control count differs from the field count
                ' getFields reports; for example 6 controls against 5 fields gives the same
                ' Response_B as changed SQL.
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The only path that sets a score: datasheet view, unchanged SQL and matching column
            ' count.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone


        Catch ex As Common.Exceptions.WindowsApplicationException
            'You can also update the exception raised, by adding some specific information about this assigned-unit
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            ' Remonte la Trace
            Dim WinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            WinAppEx.ErrorNumber = enuExceptionNumber.AU1x5604_Test_Error
            Trace.TraceError("Error : " & WinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw WinAppEx
        End Try

        ' The extra "Ok" argument marks the passing exit in the trace, as the response keys do for
        ' the other exits.
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Once the common tasks return Ok, closes the working copy, restores the saved user settings
    ''' and runs the final tasks, in that order.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            Dim results As AssignedUnit.ReadyState
            ' When CommonTasks does not return Ok, the file is left open and the user
            ' settings are not restored.
            results = My.Component.TestComplete.CommonTasks(Me.Resources)
            If results.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return results
            End If

            'Traitement de cloture de l'exercice
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Restoring comes after the file is closed, using the object saved in PreInit.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, pioUserParameters)
            ' Gets the destination file name as well as the paths, the same name used to build the
            ' working copy in Init.
            My.Component.TestComplete.finalTasks(Me.Paths, Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

        Catch ex As Common.Exceptions.WindowsApplicationException
            'You can also update the exception raised, by adding some specific information about this assigned-unit
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            ' Remonte la Trace
            Dim WinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            WinAppEx.ErrorNumber = enuExceptionNumber.AU1x5604_TestComplete_Error
            Trace.TraceError("Error : " & WinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw WinAppEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        ' Reached only when every closing step has completed without an exception.
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

End Class
