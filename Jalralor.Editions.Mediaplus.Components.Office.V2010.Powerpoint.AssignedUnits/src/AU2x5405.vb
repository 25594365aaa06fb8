' Runs one PowerPoint assigned unit through six lifecycle phases: checking the application and
' saving user settings, copying and opening a working presentation, tagging slide 4, checking the
' file before grading, grading a chart on slide 4, and restoring and closing everything
' afterwards. Each phase runs its steps in order and stops at the first ReadyState that is not Ok,
' handing that state back to the caller. When every step passes, a phase returns the base class
' result, except Test, which builds its own Ok state. PreInit fills pioUserParameters and Init and
' TestComplete read it, so PreInit must run before them. Other exceptions are wrapped with the
' phase's own error number, while a WindowsApplicationException is rethrown unchanged.
Imports Jalralor.Editions.Common
Imports Microsoft.Office.Interop.PowerPoint
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V2


Friend Class AU2x5405
    Inherits AssignedUnitModel

#Region " Enumerations "

    ''' <summary>
    ''' Each phase has its own number, which is set on the exception it wraps, so a traced error
    ''' shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber

        'Preinit
        AU2x5405_PreInit_Error = 2214315

        'Init 
        AU2x5405_Init_Error = 2214316

        'InitComplete 
        AU2x5405_InitComplete_Error = 2214317

        'Pretest
        AU2x5405_PreTest_Error = 2214318

        'Test 
        AU2x5405_Test_Error = 2214319

        'TestComplete 
        AU2x5405_TestComplete_Error = 2214320

        'AU2x5405_CheckGraphStyle
        AU2x5405_CheckGraphStyle_Error = 2214321

    End Enum
#End Region

#Region " Accessors "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#End Region

#Region " Properties "
    ''' <summary>
    ''' Holds the settings captured by SaveParamApplication in PreInit. It stays Nothing if PreInit
    ''' returns early, and Init and TestComplete pass it on as it is.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Typed view over the inherited pioPaths field. The setter stores any value; the getter's
    ''' CType raises InvalidCastException if pioPaths holds an object that is not a Component.Paths.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " Methods "

#Region " Public Methods "

    ''' <summary>
    ''' Runs three readiness checks in a fixed order and returns the first non-Ok state, before any
    ''' shared setup is done. Only after all three pass does it run the common tasks and capture the
    ''' user parameters.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim enuReadyState_P As Client.Plugin.Base.AssignedUnit.ReadyState

            enuReadyState_P = My.Component.PreInit.initAU(Resources)
            If Not (enuReadyState_P.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return enuReadyState_P
            End If

            enuReadyState_P = My.Component.PreInit.isApplicationInstalled(Resources)
            If Not (enuReadyState_P.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return enuReadyState_P
            End If

            enuReadyState_P = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not (enuReadyState_P.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return enuReadyState_P
            End If

            ' Reached only after all three checks return Ok, so the common tasks and the parameter
            ' snapshot never run against an application that failed a check.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch exp_PreInit As Exceptions.WindowsApplicationException
            ' The exception already carries its own error number, so it is rethrown as is and only
            ' the trace is closed.
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other failure is wrapped with the original exception as inner exception, tagged
            ' with the PreInit number, and logged through Trace before it is thrown.
            Dim ExptToThrow As New Exceptions.WindowsApplicationException(
                    "Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            ExptToThrow.ErrorNumber = enuExceptionNumber.AU2x5405_PreInit_Error
            Trace.TraceError("Error : " & ExptToThrow.ToString)
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw ExptToThrow
        End Try

        FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the source presentation into the destination folder and opens the copy, then saves
    ''' presentation settings and runs the final init tasks.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objFileInfos_P As FileInfos
        Dim objFoldersInfos_P As FolderInfos
        Dim objPres_P As Presentation = Nothing
        DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' The copy goes from Paths.SourceFilePath into Paths(Resources) and is renamed from
            ' File_SourceName_1 to File_DestinationName_1. PreTest and the close steps later use
            ' that same folder and name.
            objFoldersInfos_P = New FolderInfos
            objFoldersInfos_P.SourceFolder = Me.Paths.SourceFilePath
            objFoldersInfos_P.DestinationFolder = Paths(Resources)
            objFileInfos_P = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            objFoldersInfos_P.FileInfosList.Add(objFileInfos_P)
            FileSystem.FileCopy(objFoldersInfos_P, False)

            My.Component.ApplicationManager.Application.Activate()
            ' The path is built from the copy's folder and name. In the PowerPoint
            ' Presentations.Open arguments, the three flags open it not read-only, keep its file
            ' name (not untitled), and give it a window.
            objPres_P = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath((IO.Path.Combine(objFoldersInfos_P.DestinationFolder, Resources.GetStringValue("File_DestinationName_1")))), False, False, True)
            ' The window is maximized only when Open returned a presentation; ActiveWindow refers
            ' to the window that Open just created.
            If objPres_P IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState =
                                    Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Presentation settings are saved into the same object PreInit filled, so TestComplete
            ' can restore both sets from it.
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch exp_Init As Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim ExptToThrow As New Exceptions.WindowsApplicationException(
                    "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ExptToThrow.ErrorNumber = enuExceptionNumber.AU2x5405_Init_Error
            Trace.TraceError("Error : " & ExptToThrow.ToString)
            FinTrace(Me.GetType.ToString, "Init")
            Throw ExptToThrow
        Finally
            ' Only the local references are dropped in Finally; the presentation itself stays open
            ' in PowerPoint for the later phases.
            objFoldersInfos_P = Nothing
            objFileInfos_P = Nothing
            objPres_P = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Prepares the opened presentation: it runs common tasks, shows slide 4 in normal view, tags
    ''' its shapes, and saves the file before the final tasks decide the state.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            Dim objPres_P As Presentation
            ' The ActivePresentation is expected to be the copy that Init just opened.
            objPres_P = My.Component.ApplicationManager.Application.ActivePresentation

            My.Component.InitComplete.CommonTasks(objPres_P)
            ' Slide 4 is the same slide that TagShapes marks, that PreTest checks for added or
            ' deleted objects, and that Test grades.
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 4, True)
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 4, False)
            ' Runs the ribbon's FileSave command, so the tags written on slide 4 are stored in the
            ' copied file on disk.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            Dim enuReadyState_P As Client.Plugin.Base.AssignedUnit.ReadyState
            enuReadyState_P = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If Not (enuReadyState_P.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                FinTrace(Me.GetType.ToString, "InitComplete")
                Return enuReadyState_P
            End If

        Catch ex_InitComplete As Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim ExptToThrow As New Exceptions.WindowsApplicationException(
                    "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            ExptToThrow.ErrorNumber = enuExceptionNumber.AU2x5405_InitComplete_Error
            Trace.TraceError("Error : " & ExptToThrow.ToString)
            FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw ExptToThrow

        End Try

        FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Validates the working presentation before grading. Each check returns early on a non-Ok
    ''' state, so a later check only runs when the earlier ones passed.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objPres_P As Presentation = Nothing
        DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            Dim enuReadyState_P As Client.Plugin.Base.AssignedUnit.ReadyState

            ' Common checks run before the application is activated and before any presentation is
            ' looked up.
            enuReadyState_P = My.Component.PreTest.CommonTasks(Resources)
            If Not (enuReadyState_P.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return enuReadyState_P
            End If

            My.Component.ApplicationManager.Activate(False)

            ' objPres_P is passed in as Nothing. The following checks use whatever GetPresentation
            ' leaves in it for the copy at Paths(Resources) plus File_DestinationName_1.
            enuReadyState_P = My.Component.PreTest.GetPresentation(Resources, objPres_P, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If Not (enuReadyState_P.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return enuReadyState_P
            End If

            enuReadyState_P = My.Component.PreTest.IsPresentationActive(Resources, objPres_P)
            If Not (enuReadyState_P.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return enuReadyState_P
            End If

            enuReadyState_P = My.Component.PreTest.TagOk(Resources, objPres_P)
            If Not (enuReadyState_P.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return enuReadyState_P
            End If

            enuReadyState_P = My.Component.PreTest.SlidesOk(Resources, objPres_P, 5)
            If Not (enuReadyState_P.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return enuReadyState_P
            End If

            ' Checks slide 4 using the tag name from Var_TagName and the base value of
            ' Var_ObjectName1, with the same slide number that InitComplete tagged.
            enuReadyState_P = My.Component.PreTest.ObjectDeletedOrAdded(Resources, objPres_P, 4, Resources.GetStringValue("Var_TagName"), True, 1, Resources.GetBaseStringValue("Var_ObjectName1"))
            If Not (enuReadyState_P.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return enuReadyState_P
            End If

            ' SeriesGraph is the last check; if it passes, the base PreTest result is returned.
            enuReadyState_P = My.Component.PreTest.SeriesGraph(Resources, objPres_P, Me.Paths)
            If Not (enuReadyState_P.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return enuReadyState_P
            End If


        Catch exp_PreTest As Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim ExptToThrow As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ExptToThrow.ErrorNumber = enuExceptionNumber.AU2x5405_PreTest_Error
            Trace.TraceError("Error : " & ExptToThrow.ToString)
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw ExptToThrow

        Finally
            objPres_P = Nothing
        End Try

        FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades the chart in the first shape on slide 4 of the active presentation, with 0 or 100 as
    ''' the only possible scores. Both outcomes return an Ok ReadyState.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objPres_P As Presentation = Nothing
        DebutTrace(Me.GetType.ToString(), "Test")
        ' A new Result replaces whatever the caller passed in before any check runs, so an
        ' exception leaves the caller holding an empty Result.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        Try
            objPres_P = My.Component.ApplicationManager.Application.ActivePresentation
            ' ChartStyle is compared as text. For example, style 19 gives "19", skips this branch
            ' and scores 100; style 18 gives "18" and scores 0. A slide 4 whose first shape has no
            ' chart throws here and is wrapped with the Test number.
            If objPres_P.Slides(4).Shapes.Item(1).Chart.ChartStyle.ToString <> "19" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                ' The failing branch returns its own Ok state early, tracing "Html_Response_A"
                ' instead of "Ok".
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' HtmlWellDone comes straight from Resources, whereas the failure message is
                ' looked up by key.
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch exp_Test As Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim ExptToThrow As New Exceptions.WindowsApplicationException(
                    "Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            ExptToThrow.ErrorNumber = enuExceptionNumber.AU2x5405_Test_Error
            Trace.TraceError("Error : " & ExptToThrow.ToString)
            FinTrace(Me.GetType.ToString, "Test")
            Throw ExptToThrow

        Finally
            objPres_P = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Restores the saved settings and closes files in order: presentation settings, the working
    ''' file, other files, application settings, everything in the folders, then the final tasks.
    ''' Each returned state is checked.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim enuReadyState_P As Client.Plugin.Base.AssignedUnit.ReadyState

            enuReadyState_P = My.Component.TestComplete.CommonTasks(Resources)

            If Not (enuReadyState_P.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' Only when CommonTasks returns None does it still sweep the folders before
                ' returning. A failed sweep returns the sweep's state; otherwise the CommonTasks
                ' state is returned.
                If enuReadyState_P.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim enuCloseState_P As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
                    If Not (enuCloseState_P.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        FinTrace(Me.GetType.ToString, "TestComplete")
                        Return enuCloseState_P
                    End If
                End If
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState_P
            End If

            ' Presentation settings are restored while the working file is still open, since it is
            ' closed on the next step.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            enuReadyState_P = My.Component.TestComplete.CloseOtherFiles(Resources)

            If Not (enuReadyState_P.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState_P
            End If


            ' Application settings are restored only after the working file and the other files
            ' are closed.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Closes any file still open under the destination folder or the full template path.
            enuReadyState_P = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
            If Not (enuReadyState_P.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState_P
            End If

            ' After the final tasks pass, the base TestComplete result is returned.
            enuReadyState_P = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If Not (enuReadyState_P.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState_P
            End If

        Catch exp_TestComplete As Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim ExptToThrow As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ExptToThrow.ErrorNumber = enuExceptionNumber.AU2x5405_TestComplete_Error
            Trace.TraceError("Error : " & ExptToThrow.ToString)
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ExptToThrow

        End Try

        FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function
#End Region
#End Region

End Class
