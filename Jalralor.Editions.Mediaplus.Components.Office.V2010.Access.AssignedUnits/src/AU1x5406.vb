' Runs one graded exercise against an Access database through a fixed sequence of overrides:
' PreInit, Init, InitComplete, PreTest, Test, TestComplete. PreInit validates the application and
' saves the user's parameters. Init copies a source database into the personal folder and opens
' it. InitComplete opens a report in design view and records the table's field names. PreTest
' chains checks on the open database and stops at the first one that fails, Test grades the
' report's page footer, and TestComplete closes the working file and restores the saved
' parameters. pioUserParameters (PreInit to TestComplete) and tInitFieldTable (InitComplete to
' PreTest) carry state between phases, so the phases must run in order on the same instance.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Common.PreTest
Imports Jalralor.Editions.Common.Window
Imports Jalralor.Editions.Common.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Access.AssignedUnits.My.Component

Friend Class AU1x5406
    Inherits AssignedUnitModel

    ''' <summary>
    ''' One error number per phase, set on the WindowsApplicationException that a phase throws when
    ''' it wraps an unexpected exception, so a caller can tell which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x5406_PreInit_Error = 2247263
        AU1x5406_Init_Error = 2247264
        AU1x5406_InitComplete_Error = 2247265
        AU1x5406_PreTest_Error = 2247266
        AU1x5406_Test_Error = 2247267
        AU1x5406_TestComplete_Error = 2247268
    End Enum

    ''' <summary>
    ''' Set by PreInit from SaveParamUser and handed back to RestoreParamUser in TestComplete. It
    ''' stays Nothing if PreInit returns early on an invalid application.
    ''' </summary>
    Private pioUserParameters As UserParameters
    ''' <summary>
    ''' Holds the field names of the Var_Table table as read in InitComplete, for PreTest's
    ''' FieldTableOK check. It is only appended to and never cleared, so each InitComplete call on
    ''' the same instance adds the names again.
    ''' </summary>
    Private tInitFieldTable As New MyListOfString

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows the base member so that calls through this class read and write pioPaths directly.
    ''' PreInit, Init, PreTest and TestComplete derive the source folder and the personal working
    ''' path from it.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "Overrides"

    ''' <summary>
    ''' Returns the non-Ok state from the validity check unchanged. Otherwise it runs the common and
    ''' final tasks around saving the user parameters, then defers to the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim State As AssignedUnit.ReadyState

            ' An early return here skips SaveParamUser, so nothing is saved for TestComplete to
            ' restore.
            State = My.Component.PreInit.IsValidApplication(Resources)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return State
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)
            My.Component.PreInit.FinalTasks(pioUserParameters, Resources)

        Catch oEx As WindowsApplicationException
            ' A WindowsApplicationException already carries its own error number, so it is
            ' rethrown untouched once the trace is closed. Every other exception is wrapped below
            ' with this phase's number and kept as the inner exception.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")  'Sujet n°13612
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x5406_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try

        ' Reached only when every step succeeded; the final state comes from the base class.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the exercise database from the source folder to the personal folder, then opens the
    ''' copy. The copy must finish before OpenCurrentDatabase, which opens the file at the
    ''' destination.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim FileInfos As FileInfos
        Dim FolderInfos As FolderInfos

        Try
            FolderInfos = New FolderInfos

            FolderInfos.SourceFolder = Paths.SourceFilePath
            FolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)
            ' The resource key File_DestinationName_1 names the working copy here and again in
            ' PreTest and TestComplete, so all of these must keep using the same key.
            FileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"),
                                 Resources.GetStringValue("File_DestinationName_1"))
            FolderInfos.FileInfosList.Add(FileInfos)
            FileSystem.FileCopy(FolderInfos)

            ' The path is built from the destination folder plus the destination name and
            ' normalised by GetFullPath. PreTest rebuilds the same path to confirm this database
            ' is the one open.
            ApplicationManager.Application.OpenCurrentDatabase(IO.Path.GetFullPath(IO.Path.Combine(FolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            My.Component.Init.FinalTasks(Resources)

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")  'Sujet n°13612
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x5406_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            ' Runs on every exit, including the rethrow paths, to drop the local references.
            FileInfos = Nothing
            FolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Puts the report into design view and snapshots the table's field names into tInitFieldTable,
    ''' which later phases compare against.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Dim oDatabase As Microsoft.Office.Interop.Access.Dao.Database

        Try
            Dim i As Integer

            ' Selects the report in the database window before opening it in design view.
            ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acReport, Resources.GetStringValue("Var_Report"), True)
            ApplicationManager.Application.DoCmd.OpenReport(Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcView.acViewDesign)
            oDatabase = ApplicationManager.Application.CurrentDb()
            ' Appends names in field index order. For a table with five fields, i runs 0 to 4 and
            ' five names are added. A table with no fields leaves the loop body unexecuted and
            ' adds nothing.
            For i = 0 To oDatabase.TableDefs(Resources.GetStringValue("Var_Table")).Fields.Count - 1 Step 1
                tInitFieldTable.Add(oDatabase.TableDefs(Resources.GetStringValue("Var_Table")).Fields(i).Name)
            Next i

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")  'Sujet n°13612
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x5406_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        Finally
            oDatabase = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Each check returns its non-Ok state at once, so a later check only runs when all earlier
    ''' ones passed. For example, if the table is missing, none of the report checks run.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim State As AssignedUnit.ReadyState

            State = My.Component.PreTest.CommonTasks(Resources)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return State
            End If

            ApplicationManager.Activate()
            ' Rebuilds the working-copy path exactly as Init opened it.
            State = My.Component.PreTest.IsDatabaseOpened(Resources, IO.Path.GetFullPath(IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return State
            End If

            State = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return State
            End If

            State = My.Component.PreTest.isObjectExist(Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Resources)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return State
            End If

            ' The report must be both open and active, because Test fetches it from the open
            ' Reports collection.
            State = My.Component.PreTest.isObjectOpened(Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Resources)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return State
            End If

            State = My.Component.PreTest.isObjectActivated(Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Resources)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return State
            End If

            State = My.Component.PreTest.IsInEditMode(Resources, False)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return State
            End If

            State = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable, Resources)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return State
            End If

            State = My.Component.PreTest.IsValidMode(Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport, Resources)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return State
            End If

            State = My.Component.PreTest.SourceReportOK(Resources.GetStringValue("Var_Report"), Resources.GetStringValue("Var_Table"), Resources)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return State
            End If

            State = My.Component.PreTest.countSectionsReportOK(Resources.GetStringValue("Var_Report"), 7, Resources)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return State
            End If

            ' Uses acFooter; Test later reads acPageFooter, which is a separate member of
            ' AcSection.
            State = My.Component.PreTest.isSectionReportExist(Resources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcSection.acFooter, Resources)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return State
            End If

            ' Relies on the names that InitComplete recorded on this same instance.
            State = My.Component.PreTest.FieldTableOK(Resources.GetStringValue("Var_Table"), tInitFieldTable, Resources, "")
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return State
            End If
        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")  'Sujet n°13612
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x5406_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Always replaces result with a new Result. Every grading outcome returns Ok; only the message
    ''' differs. Score is set to 100 only on the full pass, and the other paths leave it untouched.
    ''' Only exceptions leave the method without an Ok state.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
        Dim oReport As Microsoft.Office.Interop.Access.Report = Nothing
        Dim oSection As Microsoft.Office.Interop.Access.Section = Nothing
        Dim objCommon As New Tools.Common
        result = New Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            Dim i As Integer

            ' The lookup goes through the open Reports collection, so it depends on PreTest having
            ' confirmed the report is open.
            oReport = ApplicationManager.Application.Reports(Resources.GetStringValue("Var_Report"))
            oSection = oReport.Section(Microsoft.Office.Interop.Access.AcSection.acPageFooter)

            ' An empty page footer cannot hold the expected control, so the answer is response A.
            If oSection.Controls.Count = 0 Then
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' FindControlName does not use i, so the first pass decides. If the named control is
            ' absent, the method returns response A. Otherwise every pass has the same outcome and
            ' the loop simply ends.
            For i = 0 To oSection.Controls.Count - 1 Step 1
                If Not objCommon.FindControlName(oSection, Resources.GetStringValue("Var_ControlName")) Then
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' The control exists but is not a TextBox, which gives response B. Past this point the
            ' cast below cannot fail.
            If TypeOf oSection.Controls(Resources.GetStringValue("Var_ControlName")) IsNot Microsoft.Office.Interop.Access.TextBox Then
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Compares case-insensitively against two accepted sources; for example, a
            ' ControlSource of "ABC" matches a resource value of "abc". Response C is returned
            ' only when the source matches neither.
            If CType(oSection.Controls(Resources.GetStringValue("Var_ControlName")), Microsoft.Office.Interop.Access.TextBox).ControlSource.ToLower <> Resources.GetStringValue("Var_ControlSource1").ToLower And
               CType(oSection.Controls(Resources.GetStringValue("Var_ControlName")), Microsoft.Office.Interop.Access.TextBox).ControlSource.ToLower <> Resources.GetStringValue("Var_ControlSource2").ToLower Then
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the control exists, is a TextBox and has one of the accepted
            ' sources.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")  'Sujet n°13612
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x5406_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        Finally
            ' Releases the COM references on every exit path, including the early returns.
            oReport = Nothing
            oSection = Nothing
            objCommon = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' After the common-task guard, closes the working copy, restores the parameters saved in
    ''' PreInit and runs the final tasks with the same destination name used since Init.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim State As AssignedUnit.ReadyState

            State = My.Component.TestComplete.CommonTasks(Resources)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return State
            End If

            ' Closes the same working copy that Init opened, here without GetFullPath.
            My.Component.TestComplete.CloseWorkingFile(Resources, IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1")))
            ' Gets Nothing if PreInit returned before SaveParamUser.
            My.Component.TestComplete.RestoreParamUser(Resources, pioUserParameters)
            My.Component.TestComplete.finalTasks(Paths, Resources, Resources.GetStringValue("File_DestinationName_1"))

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")  'Sujet n°13612
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x5406_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

End Class
