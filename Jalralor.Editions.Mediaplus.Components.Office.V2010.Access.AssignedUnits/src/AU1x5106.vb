' Runs one Access exercise through the plugin lifecycle phases in order: PreInit checks the
' application and saves the user's settings, Init copies the exercise database into the personal
' folder and opens that copy, and InitComplete opens the target table and records its field names
' and record count. PreTest then runs a chain of checks against that snapshot, Test compares the
' selected datasheet row with an expected number, and TestComplete closes the copy and restores
' the saved settings. State flows between phases through the three private fields, so the phases
' must run in this order. Each phase passes an existing WindowsApplicationException through
' unchanged and wraps any other exception with its own error number.
Option Explicit On
Option Strict On

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.My
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces


Class AU1x5106
    Inherits AssignedUnitModel

#Region "enuException"

    ''' <summary>
    ''' Error numbers, one per lifecycle phase, stored in ErrorNumber on the wrapping exception so a
    ''' caller can tell which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber

        ''' <summary>
        ''' AU1x5106_PreInit_Error
        ''' </summary>
        AU1x5106_PreInit_Error = 2246973

        ''' <summary>
        ''' AU1x5106_Init_Error
        ''' </summary>
        AU1x5106_Init_Error = 2246974

        ''' <summary>
        ''' AU1x5106_InitComplete_Error
        ''' </summary>
        AU1x5106_InitComplete_Error = 2246975

        ''' <summary>
        ''' AU1x5106_PreTest_Error
        ''' </summary>
        AU1x5106_PreTest_Error = 2246976

        ''' <summary>
        ''' AU1x5106_Test_Error
        ''' </summary>
        AU1x5106_Test_Error = 2246977

        ''' <summary>
        ''' AU1x5106_TestComplete_Error
        ''' </summary>
        AU1x5106_TestComplete_Error = 2246978

    End Enum

#End Region

#Region "Declaration des variables"

    ''' <summary>
    ''' Set by PreInit and handed back to RestoreParamUser in TestComplete; if PreInit returns early
    ''' on a non-Ok state, it is never assigned and stays Nothing.
    ''' </summary>
    Dim pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Field names of the exercise table, appended in TableDef order by InitComplete and compared
    ''' later by FieldTableOK in PreTest.
    ''' </summary>
    Dim tInitFieldTable As New Tools.MyListOfString
    ''' <summary>
    ''' Record count of the exercise table as read in InitComplete; it stays 0 until then, and
    ''' PreTest's CountRecord check compares against it.
    ''' </summary>
    Dim iCountRecord As Integer = 0

#End Region


#Region "Public Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
#End Region

#Region "Protected Properties"
    ''' <summary>
    ''' Reads and writes the inherited pioPaths field, typed as Component.Paths so SourceFilePath
    ''' and FullPersonalPath can be reached; because it is Shadows, a call made through a base-typed
    ''' reference reaches the base member instead.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "PreInit"

    ''' <summary>
    ''' Returns a non-Ok state as soon as the application check fails, skipping the save of user
    ''' parameters. Otherwise it runs the common tasks, saves the parameters and hands off to the
    ''' base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            'Initialisation d'Office
            Dim Etat As AssignedUnit.ReadyState
            Etat = Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.My.Component.PreInit.IsValidApplication(Resources)
            If Etat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return Etat
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' The saved parameters must outlive the exercise so TestComplete can put the user's
            ' settings back.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

            'final
            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException already carries its own error number, so it is
            ' rethrown as-is rather than wrapped a second time.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim cAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            cAppEx.ErrorNumber = CInt(enuExceptionNumber.AU1x5106_PreInit_Error) ' Numero d'erreur de l'UA
            Trace.TraceError("Error : " & cAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw cAppEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when no exception occurred and the application check returned Ok.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' Copies the exercise file from the source folder into the personal folder, then opens the
    ''' copy as the current database, so the source file is never edited.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            'copy des fichiers
            Dim cFolderInfos As New FolderInfos
            cFolderInfos.SourceFolder = Paths.SourceFilePath
            cFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)
            ' The destination name read here is read again in PreTest, for the open-database
            ' check, and in TestComplete, for closing and final tasks; all of these must resolve
            ' to the same file.
            Dim cFileInfos As New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            cFolderInfos.FileInfosList.Add(cFileInfos)
            ' The copy has to finish before OpenCurrentDatabase runs, because the open targets the
            ' destination path.
            FileSystem.FileCopy(cFolderInfos)

            'Ouvrir la base de données de travail en accès exclusif
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(IO.Path.GetFullPath(IO.Path.Combine(cFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), False)

            'final
            My.Component.Init.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim cAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            cAppEx.ErrorNumber = CInt(enuExceptionNumber.AU1x5106_Init_Error) ' Numero d'erreur de l'UA
            Trace.TraceError("Error : " & cAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw cAppEx
        Finally

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Opens the exercise table in normal datasheet view, editable, then reads its definition
    ''' through DAO to capture the baseline that PreTest checks against.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim cMyDb As Microsoft.Office.Interop.Access.Dao.Database
        Try
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources.GetStringValue("Var_Table"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcView.acViewNormal, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)
            cMyDb = My.Component.ApplicationManager.Application.CurrentDb
            ' For a table with three fields, this adds the names at indexes 0, 1 and 2; for a
            ' table with no fields, the loop body does not run.
            For i As Integer = 0 To cMyDb.TableDefs(Resources.GetStringValue("Var_Table")).Fields.Count - 1
                tInitFieldTable.Add(cMyDb.TableDefs(Resources.GetStringValue("Var_Table")).Fields(i).Name)
            Next
            iCountRecord = cMyDb.TableDefs(Resources.GetStringValue("Var_Table")).RecordCount
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim cAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            cAppEx.ErrorNumber = CInt(enuExceptionNumber.AU1x5106_InitComplete_Error) ' Numero d'erreur de l'UA
            Trace.TraceError("Error : " & cAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw cAppEx
        Finally
            ' Runs on success and on failure, dropping this method's reference to the DAO Database
            ' object.
            cMyDb = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' Checks run in a fixed order, and the first non-Ok state is returned at once with the trace
    ''' closed, so later checks never run. The order matters because existence, open, activation and
    ''' view checks guard the field and record-count checks that follow.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim Etat As AssignedUnit.ReadyState

            Etat = My.Component.PreTest.CommonTasks(Resources)

            If Etat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Etat
            End If

            ' Brings Access forward before the checks that inspect its open objects and current
            ' view.
            My.Component.ApplicationManager.Activate()

            'Verifier qu'aucune db autre que la db de travail n'est ouverte
            Etat = My.Component.PreTest.IsDatabaseOpened(Resources, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If Etat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Etat
            End If

            'Test si l'objet existe
            Etat = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If Etat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Etat
            End If

            Etat = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If Etat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Etat
            End If

            Etat = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If Etat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Etat
            End If

            Etat = My.Component.PreTest.IsInEditMode(Resources, False)
            If Etat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Etat
            End If

            Etat = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If Etat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Etat
            End If

            'Verifier que l'on est en table
            Etat = My.Component.PreTest.isTableViewOk(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcCurrentView.acCurViewDatasheet, Resources)
            If Etat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Etat
            End If

            'Test Champ
            Etat = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("Var_Table"), tInitFieldTable, Resources, "")
            ' Detects fields added, removed or renamed since InitComplete by comparing against
            ' tInitFieldTable.
            If Etat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Etat
            End If

            'Compter les enregistrements
            Etat = My.Component.PreTest.CountRecord(Resources, Resources.GetStringValue("Var_Table"), iCountRecord)
            ' Compares the table's current record count with iCountRecord, taken in InitComplete.
            If Etat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Etat
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim cAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            cAppEx.ErrorNumber = CInt(enuExceptionNumber.AU1x5106_PreTest_Error) ' Numero d'erreur de l'UA
            Trace.TraceError("Error : " & cAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw cAppEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when every check above returned Ok.
        Return MyBase.PreTest()
    End Function

#End Region

#Region "Test"
    ''' <summary>
    ''' Assigns a new Result before any other step, so a Result left over from an earlier call is
    ''' never returned. The phase reports Ok whether or not the answer is right, and correctness is
    ''' carried in result.Score and result.Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        result = New AssignedUnit.Result
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Var_Number is converted with CInt, and a non-numeric value throws, so it is wrapped
            ' as a Test error. Example: with Var_Number "5", a selection whose top row is 5 gets
            ' the full score, and a top row of 3 gets the Html_Response_A message with Score left
            ' unset.
            If My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.SelTop <> CInt(Resources.GetStringValue("Var_Number")) Then
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Score is set only on this path, alongside the well-done message.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim oAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oAppEx.ErrorNumber = CInt(enuExceptionNumber.AU1x5106_Test_Error) '  Numero d'erreur de l'UA
            Trace.TraceError("Error : " & oAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oAppEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Stops on a non-Ok state from CommonTasks, leaving the working file open and the user
    ''' parameters unrestored. Otherwise it closes the copy, restores the settings saved in PreInit
    ''' and runs the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim Etat As AssignedUnit.ReadyState
            Etat = My.Component.TestComplete.CommonTasks(Resources)
            If Etat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Etat
            End If

            ' The path is built with Combine but without GetFullPath, unlike the path passed to
            ' the open-database check in PreTest.
            My.Component.TestComplete.CloseWorkingFile(Resources, IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))

            ' Uses the parameters captured in PreInit; this step depends on PreInit having reached
            ' SaveParamUser.
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)

            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oAppEx.ErrorNumber = CInt(enuExceptionNumber.AU1x5106_TestComplete_Error) ' Numero d'erreur de l'UA
            Trace.TraceError("Error : " & oAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oAppEx
        End Try
        ' Reached only after a successful close, restore and final tasks.
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
