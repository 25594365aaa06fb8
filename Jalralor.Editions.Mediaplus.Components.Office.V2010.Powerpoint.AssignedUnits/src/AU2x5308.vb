' Runs one graded PowerPoint task through the base class lifecycle: PreInit, Init, InitComplete,
' PreTest, Test, TestComplete, each delegating to helpers under My.Component. PreInit checks the
' environment and saves the user's application settings into pioUserParameters. Init copies the
' source file into the working folder and opens it, and InitComplete tags and saves it. PreTest
' validates the open presentation and locates a tagged rectangle into oReturn, which Test needs to
' score the shape's fill. TestComplete restores the saved settings and closes files, so the phases
' must run in this order on one instance.
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Core
Friend Class AU2x5308
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Each member is one higher than the previous, so PreInit_Error is 2214183 and
    ''' TestComplete_Error is 2214188; each phase's catch block sets its own number on the wrapping
    ''' exception.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU2x5308_PreInit_Error = 2214183
        AU2x5308_Init_Error
        AU2x5308_InitComplete_Error
        AU2x5308_PreTest_Error
        AU2x5308_Test_Error
        AU2x5308_TestComplete_Error
    End Enum

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the inherited pioPaths field, casting it back to Component.Paths on read;
    ''' the cast throws if pioPaths holds an object of another type.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Set(value As Component.Paths)
            pioPaths = value
        End Set
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
    End Property

    ''' <summary>
    ''' Filled in PreInit, then passed to Init's save and final tasks and read again in TestComplete
    ''' to restore settings; it stays Nothing if PreInit returns before SaveParamApplication.
    ''' </summary>
    Private pioUserParameters As UserParameters
    ''' <summary>
    ''' Set only by PreTest and read by Test through ShapeIndex, so Test needs a PreTest call on the
    ''' same instance first; TestComplete clears it.
    ''' </summary>
    Private oReturn As Tools.Tag.ShapeState
    ''' <summary>
    ''' Created with the instance and set to Nothing in TestComplete's Finally, so PreTest cannot
    ''' run again on this instance after TestComplete.
    ''' </summary>
    Private oTag As New Tag

    ''' <summary>
    ''' Runs three readiness checks in a fixed order and returns the first result that is not Ok,
    ''' without doing later work; only when all pass does it do the common tasks, save settings and
    ''' return the base PreInit result.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim readyState As ReadyState
        Try
            readyState = My.Component.PreInit.initAU(Resources)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            readyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If

            readyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            ' Application settings are captured here, before Init opens and changes anything, so
            ' TestComplete can put them back.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim exAppli As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            exAppli.ErrorNumber = enuExceptionNumber.AU2x5308_PreInit_Error
            Trace.TraceError("Error : " + exAppli.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exAppli
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()
    End Function


    ''' <summary>
    ''' Copies the configured source file into the destination folder, opens the copy in PowerPoint,
    ''' maximizes the window and then saves presentation settings before running final tasks.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Dim pioFolderinfo As FolderInfos
        Dim pioFileInfo As FileInfos

        Dim pioPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            pioFolderinfo = New FolderInfos()
            pioFolderinfo.SourceFolder = Paths.SourceFilePath
            pioFolderinfo.DestinationFolder = Paths(Resources)
            pioFileInfo = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            pioFolderinfo.FileInfosList.Add(pioFileInfo)
            FileSystem.FileCopy(pioFolderinfo, False)
            My.Component.ApplicationManager.Application.Activate()
            ' PowerPoint's Presentations.Open takes FileName, ReadOnly, Untitled and WithWindow,
            ' so the copy opens editable, keeps its file name and gets a window; the path is the
            ' destination folder joined with File_DestinationName_1, the same name the copy was
            ' written under.
            pioPresentation = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(pioFolderinfo.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' The window is maximized only when Open returned a presentation; otherwise the
            ' settings and final tasks still run.
            If pioPresentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            My.Component.Init.SaveParamPresentation(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exAppli As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exAppli.ErrorNumber = enuExceptionNumber.AU2x5308_Init_Error
            Trace.TraceError("Error : " & exAppli.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exAppli
        Finally
            ' Only the local references are dropped; the presentation stays open for the later
            ' phases and is closed in TestComplete.
            pioFolderinfo = Nothing
            pioFileInfo = Nothing
            pioPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Prepares the active presentation in normal view, tags its shapes, saves it and returns the
    ''' result of the final tasks if that result is not Ok.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Dim readyState As ReadyState

        Try
            My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)
            ' Saving through the built-in FileSave command after tagging keeps the tags in the
            ' working file on disk.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            readyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return readyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exAppli As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exAppli.ErrorNumber = enuExceptionNumber.AU2x5308_InitComplete_Error
            Trace.TraceError("Error : " & exAppli.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exAppli
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs a chain of checks on the working presentation and returns at the first result that is
    ''' not Ok; the shape lookup sits between the slide check and the two shape checks because those
    ''' checks receive its result.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim pioPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim readyState As ReadyState
        Dim pioMsoAutoShapeType As MsoAutoShapeType = 0

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            readyState = My.Component.PreTest.CommonTasks(Resources)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            My.Component.ApplicationManager.Activate(False)

            ' The path is built the same way as in Init, so it points at the working copy opened
            ' there.
            readyState = My.Component.PreTest.GetPresentation(Resources, pioPresentation, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsPresentationActive(Resources, pioPresentation)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.TagOk(Resources, pioPresentation)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.SlidesOk(Resources, pioPresentation, 4)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' Looks up the shape tagged with the Var_TagSquare value and keeps the result in
            ' oReturn, which is passed to the next two checks and later used by Test.
            oReturn = oTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagSquare"), True)
            ' The rectangle type is what IsFormDeleted is given for the tagged shape.
            pioMsoAutoShapeType = MsoAutoShapeType.msoShapeRectangle

            readyState = My.Component.PreTest.IsFormDeleted(Resources, pioPresentation, 1, oReturn, pioMsoAutoShapeType)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsFormGrouped(Resources, pioPresentation, 1, oReturn)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exAppli As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exAppli.ErrorNumber = enuExceptionNumber.AU2x5308_PreTest_Error
            Trace.TraceError("Error : " & exAppli.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exAppli
        Finally
            pioPresentation = Nothing
            pioMsoAutoShapeType = 0
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Always replaces result with a new Result, then checks the tagged shape's fill in three
    ''' steps, and the first failing step scores 0 with its message.
    ''' </summary>
    Public Overloads Overrides Function Test(ByRef result As AssignedUnit.Result) As ReadyState
        Dim pioPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        result = New AssignedUnit.Result()

        ' This read sits outside the Try, so an exception here propagates without being wrapped in
        ' the Test error number.
        pioPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            ' oReturn must have been set by PreTest; if it is Nothing, the resulting exception is
            ' wrapped with Test_Error.
            If pioPresentation.Slides(1).Shapes(oReturn.ShapeIndex).Fill.Type <> Microsoft.Office.Core.MsoFillType.msoFillGradient Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If pioPresentation.Slides(1).Shapes(oReturn.ShapeIndex).Fill.GradientColorType <> Microsoft.Office.Core.MsoGradientColorType.msoGradientPresetColors Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The preset check is reached only once the fill is known to be a preset-color
            ' gradient, so PresetGradientType is read only for preset-color gradients.
            If pioPresentation.Slides(1).Shapes(oReturn.ShapeIndex).Fill.PresetGradientType <> Microsoft.Office.Core.MsoPresetGradientType.msoGradientDaybreak Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exAppli As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exAppli.ErrorNumber = enuExceptionNumber.AU2x5308_Test_Error
            Trace.TraceError("Error : " & exAppli.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exAppli
        Finally
            pioPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores settings and closes files in a fixed order, returning the first result that is not
    ''' Ok and skipping every later step; on full success it returns the base TestComplete result.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim readyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' On None, files in the working and template folders are still closed
                ' before returning. If closing fails, that state is returned instead of the
                ' original one.
                If readyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim readyStateClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If readyStateClose.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return readyStateClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If


            ' Presentation settings are restored before the working file is closed, and
            ' application settings only after other files are closed, mirroring the order in which
            ' they were saved in PreInit and Init.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            readyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' This sweep of the working and template folders runs after the targeted closes, so it
            ' only handles files those steps left open.
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            readyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exAppli As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exAppli.ErrorNumber = enuExceptionNumber.AU2x5308_TestComplete_Error
            Trace.TraceError("Error : " & exAppli.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exAppli
        Finally
            ' Runs on every exit, including the early returns above, so the shape result and tag
            ' helper are released whatever the outcome.
            oReturn = Nothing
            oTag = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function


End Class
