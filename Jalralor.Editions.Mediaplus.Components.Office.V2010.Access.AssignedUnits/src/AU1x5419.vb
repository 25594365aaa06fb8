' Runs one graded exercise on an Access database through six phases: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. Init copies a resource-named database file into the personal
' folder and opens the copy in Access. InitComplete opens a report in design view and records the
' table's field names. PreTest checks the workspace step by step, and Test compares a text box
' with a label in the report's group level 1 header. TestComplete closes the copy and restores the
' user parameters saved in PreInit. Each phase passes WindowsApplicationException through
' unchanged and wraps any other exception with its own error number.
Imports Jalralor.Editions.Common.Exceptions
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Friend Class AU1x5419
    Inherits AssignedUnitModel

#Region " Private enumerations "

    ''' <summary>
    ''' Error numbers run one per phase, from 2247363 for PreInit up to 2247368 for TestComplete,
    ''' and are set on the wrapped exception so each phase's failures can be told apart.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer

        AU1x5419_PreInit_Error = 2247363
        AU1x5419_Init_Error = 2247364
        AU1x5419_InitComplete_Error = 2247365
        AU1x5419_PreTest_Error = 2247366
        AU1x5419_Test_Error = 2247367
        AU1x5419_TestComplete_Error = 2247368

    End Enum

#End Region


#Region "Variables"

    ''' <summary>
    ''' Set by PreInit and handed back by TestComplete to RestoreParamUser; if PreInit returns
    ''' early, it is still Nothing when TestComplete runs.
    ''' </summary>
    Dim pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Filled by InitComplete with the table's field names as they were at the start, then passed
    ''' to FieldTableOK in PreTest as the reference list.
    ''' </summary>
    Dim tInitFieldTable As New Tools.MyListOfString


#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
    ''' <summary>
    ''' Reads and writes pioPaths; Init, PreTest and TestComplete build their source and
    ''' personal-folder paths from it.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

#End Region
#Region "Methodes"

    ''' <summary>
    ''' Validates the application first and returns its non-Ok state at once, so the common tasks,
    ''' parameter saving and final tasks run only when that check passes.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim roPreInitState As Client.Plugin.Base.AssignedUnit.ReadyState
            roPreInitState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If Not (roPreInitState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return roPreInitState
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' The saved parameters are kept in a field because TestComplete needs them later to
            ' restore the user's settings.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

            My.Component.PreInit.FinalTasks(pioUserParameters, Me.Resources)

        Catch ex1 As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex2 As Exception
            ' Wraps the original exception as the inner exception, logs it through Trace, closes
            ' the trace, then throws the wrapper carrying the PreInit error number.
            Dim oAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex2)
            oAppEx.ErrorNumber = enuExceptionNumber.AU1x5419_PreInit_Error
            Trace.TraceError("Error : " & oAppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oAppEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success the base class's PreInit result becomes the phase result.
        Return MyBase.PreInit()

    End Function
    ''' <summary>
    ''' Copies the source file into the personal folder and opens that copy, so the file being
    ''' worked on is the copy and not the source.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim roFolderInfos As FolderInfos
        Dim roFileInfos As FileInfos
        Try

            roFolderInfos = New FolderInfos()
            roFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' The destination folder comes from FullPersonalPath, the same call PreTest and
            ' TestComplete use to find the copy again.
            roFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)


            ' One FileInfos entry pairs the source file name with its destination name; both names
            ' are resource keys.
            roFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            roFolderInfos.FileInfosList.Add(roFileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(roFolderInfos)

            ' Opens the copied file at destination folder plus File_DestinationName_1. PreTest and
            ' TestComplete rebuild this path from the same pieces, so all three places must change
            ' together.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Path.GetFullPath(Path.Combine(roFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))

            My.Component.Init.FinalTasks(Me.Resources)
        Catch ex1 As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex2 As Exception
            Dim oAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex2)
            oAppEx.ErrorNumber = enuExceptionNumber.AU1x5419_Init_Error
            Trace.TraceError("Error : " & oAppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oAppEx
        Finally
            ' Only clears the local references, on success and on failure alike.
            roFileInfos = Nothing
            roFolderInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
    ''' <summary>
    ''' Must run after Init, because it works on the database that Init opened.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim currentDb As Microsoft.Office.Interop.Access.Dao.Database
        Try

            ' Selects the report and then opens it in design view; the open, activated and mode
            ' checks in PreTest, and the Reports lookup in Test, rely on the report being open
            ' here.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acReport, Me.Resources.GetStringValue("Var_Report"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(Me.Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcView.acViewDesign, , , Microsoft.Office.Interop.Access.AcWindowMode.acWindowNormal)

            ' Takes the current database so it can read the table definition named by Var_Table.
            currentDb = My.Component.ApplicationManager.Application.CurrentDb()
            ' Copies each field name in index order; a table with no fields leaves the loop empty.
            ' Names are appended to the list and it is not cleared first, so a second call adds
            ' them again.
            For i As Integer = 0 To currentDb.TableDefs(Me.Resources.GetStringValue("Var_Table")).Fields.Count - 1
                Me.tInitFieldTable.Add(currentDb.TableDefs(Me.Resources.GetStringValue("Var_Table")).Fields(i).Name)
            Next

        Catch ex1 As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex2 As Exception
            Dim oAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex2)
            oAppEx.ErrorNumber = enuExceptionNumber.AU1x5419_InitComplete_Error
            Trace.TraceError("Error : " & oAppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oAppEx
        Finally
            currentDb = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function
    ''' <summary>
    ''' Runs each check in turn and returns the first non-Ok state, so later checks assume the
    ''' earlier ones passed. For example, the control checks come after the section check, which
    ''' comes after the report checks.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try


            Dim loPreTestResultat As Client.Plugin.Base.AssignedUnit.ReadyState

            loPreTestResultat = My.Component.PreTest.CommonTasks(Me.Resources)
            If Not (loPreTestResultat.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loPreTestResultat
            End If

            ' Brings the Access application forward before the database and report checks run.
            My.Component.ApplicationManager.Activate()

            ' Checks that the open database is the copy at the same path Init opened.
            loPreTestResultat = My.Component.PreTest.IsDatabaseOpened(Me.Resources, Path.GetFullPath(Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If Not (loPreTestResultat.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loPreTestResultat
            End If

            loPreTestResultat = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If Not (loPreTestResultat.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loPreTestResultat
            End If

            loPreTestResultat = My.Component.PreTest.isObjectExist(Me.Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Me.Resources)
            If Not (loPreTestResultat.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loPreTestResultat
            End If

            loPreTestResultat = My.Component.PreTest.isObjectOpened(Me.Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Me.Resources)
            If Not (loPreTestResultat.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loPreTestResultat
            End If

            loPreTestResultat = My.Component.PreTest.isObjectActivated(Me.Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Me.Resources)
            If Not (loPreTestResultat.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loPreTestResultat
            End If

            ' Passes False as the expected edit-mode state for the check.
            loPreTestResultat = My.Component.PreTest.IsInEditMode(Me.Resources, False)
            If Not (loPreTestResultat.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loPreTestResultat
            End If

            loPreTestResultat = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Me.Resources)
            If Not (loPreTestResultat.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loPreTestResultat
            End If

            loPreTestResultat = My.Component.PreTest.IsValidMode(Me.Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Me.Resources)
            If Not (loPreTestResultat.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loPreTestResultat
            End If

            ' Checks the report against the table, both named by resources, before its section and
            ' controls are checked.
            loPreTestResultat = My.Component.PreTest.SourceReportOK(Me.Resources.GetStringValue("Var_Report"), Me.Resources.GetStringValue("Var_Table"), Me.Resources)
            If Not (loPreTestResultat.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loPreTestResultat
            End If

            loPreTestResultat = My.Component.PreTest.isSectionReportExist(Me.Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcSection.acGroupLevel1Header, Me.Resources)
            If Not (loPreTestResultat.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loPreTestResultat
            End If

            loPreTestResultat = My.Component.PreTest.isControlExist(Me.Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcSection.acGroupLevel1Header, Me.Resources.GetStringValue("Var_FieldName"), Microsoft.Office.Interop.Access.AcControlType.acTextBox, Me.Resources)
            If Not (loPreTestResultat.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loPreTestResultat
            End If

            loPreTestResultat = My.Component.PreTest.isControlExist(Me.Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcSection.acGroupLevel1Header, Me.Resources.GetStringValue("Var_ControlName"), Microsoft.Office.Interop.Access.AcControlType.acLabel, Me.Resources)
            If Not (loPreTestResultat.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loPreTestResultat
            End If

            ' Compares the table's current fields with the list captured in InitComplete.
            loPreTestResultat = My.Component.PreTest.FieldTableOK(Me.Resources.GetStringValue("Var_Table"), tInitFieldTable, Me.Resources, "")
            If Not (loPreTestResultat.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loPreTestResultat
            End If

        Catch ex1 As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex2 As Exception
            Dim oAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex2)
            oAppEx.ErrorNumber = enuExceptionNumber.AU1x5419_PreTest_Error
            Trace.TraceError("Error : " & oAppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oAppEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
    ''' <summary>
    ''' Grades the work by comparing two properties of the text box and label found in the report's
    ''' group level 1 header.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim report As Microsoft.Office.Interop.Access.Report = Nothing
        Dim groupHeaderSection As Microsoft.Office.Interop.Access.Section = Nothing
        Dim textBox As Microsoft.Office.Interop.Access.TextBox = Nothing
        Dim label As Microsoft.Office.Interop.Access.Label = Nothing

        ' The result is created before the Try, so the caller gets a fresh Result even when an
        ' exception follows.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try


            ' Looks the report up in Application.Reports, which holds only open reports, so the
            ' report opened in InitComplete must still be open.
            report = My.Component.ApplicationManager.Application.Reports(Me.Resources.GetStringValue("Var_Report"))
            ' This is the group level 1 header. PreTest checks this same section and both controls first. If one is
            ' removed afterwards, the lookup throws and is reported as Test_Error.
            groupHeaderSection = report.Section(Microsoft.Office.Interop.Access.AcSection.acGroupLevel1Header)
            textBox = groupHeaderSection.Controls(Me.Resources.GetStringValue("Var_FieldName"))
            label = groupHeaderSection.Controls(Me.Resources.GetStringValue("Var_ControlName"))

            ' Or evaluates both comparisons, and either difference fails the task. For example,
            ' font sizes 11 and 11 with TextAlign 1 and 2 give False Or True, which is True, so
            ' the message becomes Html_Response_A. The phase still returns Ok, and Score is left
            ' as the new Result set it.
            If (textBox.FontSize <> label.FontSize) Or (textBox.TextAlign <> label.TextAlign) Then
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when font size and alignment both match; the full score is 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex1 As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex2 As Exception
            Dim oAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex2)
            oAppEx.ErrorNumber = enuExceptionNumber.AU1x5419_Test_Error
            Trace.TraceError("Error : " & oAppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oAppEx
        Finally
            ' Only drops the local references to the report objects; nothing here closes the
            ' report.
            If report IsNot Nothing Then
                report = Nothing
            End If
            If groupHeaderSection IsNot Nothing Then
                groupHeaderSection = Nothing
            End If
            If textBox IsNot Nothing Then
                textBox = Nothing
            End If
            If label IsNot Nothing Then
                label = Nothing
            End If
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
    ''' <summary>
    ''' Runs the common tasks first and returns a non-Ok state without closing the file or restoring
    ''' parameters.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim loTestCompleteResultat As Client.Plugin.Base.AssignedUnit.ReadyState
            loTestCompleteResultat = My.Component.TestComplete.CommonTasks(Me.Resources)
            If Not (loTestCompleteResultat.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loTestCompleteResultat
            End If

            ' Closes the working copy at personal folder plus File_DestinationName_1, the same
            ' pieces Init used to open it.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Hands back the parameters saved in PreInit, after the working file has been closed.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, pioUserParameters)

            ' Receives the paths and the destination file name for the final tasks.
            My.Component.TestComplete.finalTasks(Me.Paths, Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

        Catch ex1 As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex2 As Exception
            Dim oAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex2)
            oAppEx.ErrorNumber = enuExceptionNumber.AU1x5419_TestComplete_Error
            Trace.TraceError("Error : " & oAppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oAppEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region


End Class
