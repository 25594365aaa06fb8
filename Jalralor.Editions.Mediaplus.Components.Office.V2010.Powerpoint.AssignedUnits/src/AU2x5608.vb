' Runs one PowerPoint exercise through the assigned-unit lifecycle. PreInit checks the application
' and captures the user's settings. Init copies two resource files into the working folder and
' opens the first one. InitComplete tags shapes on slides 2 and 4 and saves, PreTest re-checks the
' working presentation, Test scores it, and TestComplete restores settings and closes files. The
' parameters captured in PreInit are shared state used by Init and restored in TestComplete, so
' the phases depend on running in that order. Every phase passes a WindowsApplicationException
' through unchanged, and wraps any other exception with a phase-specific error number before
' tracing it.
Imports Jalralor.Editions.Common.Exceptions

Friend Class AU2x5608
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, then passed to SaveParamPresentation in Init and
    ''' to both Restore calls in TestComplete. If PreInit has not completed, those later calls
    ''' receive Nothing.
    ''' </summary>
    Dim pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Only PreTest's TagShapeOk call and the cleanup in TestComplete use this field. Test declares
    ''' its own local of the same name, which hides this field there.
    ''' </summary>
    Dim oReturn As New Tools.Tag.ShapeState

    ''' <summary>
    ''' One error number per lifecycle phase, in the consecutive range 2214531 to 2214536. Each
    ''' catch block sets its phase's number on the wrapping exception, so a logged error identifies
    ''' both the class and the phase.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU2x5608_PreInit_Error = 2214531
        AU2x5608_Init_Error = 2214532
        AU2x5608_InitComplete_Error = 2214533
        AU2x5608_PreTest_Error = 2214534
        AU2x5608_Test_Error = 2214535
        AU2x5608_TestComplete_Error = 2214536
    End Enum

#Region "Propriétés"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Casts the base pioPaths to the component's Paths type. Elsewhere the class indexes it as
    ''' Paths(Resources) to get the working destination folder, and also reads SourceFilePath and
    ''' FullTemplatePath from it.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region

#Region "Méthodes"
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oReady As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            ' The readiness checks run in sequence: unit initialisation, then that the application
            ' is installed, then that no dialog box is open. The first check that does not return
            ' Ok is handed back unchanged, so the later checks and the settings capture are
            ' skipped.
            oReady = My.Component.PreInit.initAU(Me.Resources)
            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReady

            oReady = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReady
            End If

            oReady = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReady
            End If

            ' The common tasks run before the application's parameters are saved.
            ' pioUserParameters is assigned only when every earlier check has passed.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths)
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5608_PreInit_Error

            Trace.TraceError("Error : " & oEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The result of the base PreInit is returned only after every check has passed and the
        ' parameters have been saved.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ' Files are copied from the source path into the destination folder given by
            ' Paths(Resources). PreTest later rebuilds the same destination path to find the
            ' opened presentation.
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' Two source/destination name pairs come from the resources. Only the first
            ' destination file is opened as the presentation, and Test looks it up again by that
            ' same name.
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)

            My.Component.ApplicationManager.Application.Activate()
            ' GetFullPath on the combined path gives Presentations.Open an absolute file name
            ' rather than one relative to the current directory.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            ' The window is maximised only when Open returned a presentation. The calls that
            ' follow run whether or not that happened.
            If Not oPresentation Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized

            My.Component.Init.SaveParamPresentation(Me.pioUserParameters)
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.pioUserParameters)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5608_Init_Error

            Trace.TraceError("Error : " & oEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx
        Finally
            ' Only the local references are released here. The presentation itself stays open in
            ' PowerPoint for the later phases.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oReady As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' The active presentation is the one Init opened and maximised.
            Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation

            My.Component.InitComplete.CommonTasks(oPresentation)

            ' Shapes on slides 2 and 4 are tagged here. PreTest checks the slide 4 tag, and Test
            ' reads the slide 2 tag back through CheckPresentationShape.
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 2, False)
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 4, False)

            ' The FileSave command saves the active presentation, so the tags just added are
            ' written to the copied file before the user starts the exercise.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' A non-Ok result from FinalTasks is returned directly in place of the base
            ' InitComplete result.
            oReady = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oReady
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5608_InitComplete_Error

            Trace.TraceError("Error : " & oEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oReady As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            ' Each guard below returns the first non-Ok ReadyState. In order they check the common
            ' state, that the working presentation can be found, that it is active, that its tag
            ' is present, the slide check with count 4, and the tag on slide 4.
            oReady = My.Component.PreTest.CommonTasks(Resources)
            If Not oReady.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            My.Component.ApplicationManager.Activate(False)

            ' The path is built the same way as in Init: Paths(Resources) combined with the first
            ' destination name, then made absolute. This lets the same file be found again.
            oReady = My.Component.PreTest.GetPresentation(Me.Resources, oPresentation, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths(Me.Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If Not oReady.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            oReady = My.Component.PreTest.IsPresentationActive(Me.Resources, oPresentation)
            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            oReady = My.Component.PreTest.TagOk(Me.Resources, oPresentation)
            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            oReady = My.Component.PreTest.SlidesOk(Me.Resources, oPresentation, 4)
            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            ' The shape state for slide 4 is written into the oReturn field, not into a local
            ' variable.
            oReady = My.Component.PreTest.TagShapeOk(Me.Resources, oPresentation, 4, Resources.GetStringValue("Var_TagName_Slide4"), Me.oReturn, False)
            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5608_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx
        Finally
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' result is replaced with a new object before any check runs, so the caller always receives a
    ''' fresh Result. Any outcome that is scored returns an Ok ReadyState, whatever the score.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oTag As New Tools.Tag
        Dim oReturn As New Tools.Tag.ShapeState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' The presentation is looked up by its file name in the open Presentations collection.
        ' This lookup sits outside the Try, so an error here is not wrapped with the Test error
        ' number.
        oPresentation = My.Component.ApplicationManager.Application.Presentations(Resources.GetStringValue("File_DestinationName_1"))

        Try
            ' Reads the tagged shape state for slide 2. Only its LessShape value is used in the
            ' decision below.
            oReturn = oTag.CheckPresentationShape(oPresentation, 2, Resources.GetStringValue("Var_TagName_Slide2"), False)

            ' Take LessShape as True/False and W as "slide 4's first shape is watermark-coloured".
            ' Both halves of this condition require W to be false, so any non-watermark picture
            ' gives response A. For example, LessShape True with a grayscale picture gives A, and
            ' LessShape False with a grayscale picture also gives A.
            If (oReturn.LessShape And oPresentation.Slides(4).Shapes.Item(1).PictureFormat.ColorType <> Microsoft.Office.Core.MsoPictureColorType.msoPictureWatermark) OrElse _
                Not oReturn.LessShape And Not (oPresentation.Slides(4).Shapes.Item(1).PictureFormat.ColorType = Microsoft.Office.Core.MsoPictureColorType.msoPictureWatermark) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf (oReturn.LessShape And oPresentation.Slides(4).Shapes.Item(1).PictureFormat.ColorType = Microsoft.Office.Core.MsoPictureColorType.msoPictureWatermark) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The only remaining case is a watermark picture with LessShape False, which scores
            ' 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5608_Test_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oEx
        Finally
            oPresentation = Nothing
            oReturn = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oReady As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' When CommonTasks returns None, a cleanup of the working folders is still attempted.
            ' A failure in that cleanup takes precedence, and otherwise the original non-Ok state
            ' is returned.
            oReady = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oReady.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oReady2 As Client.Plugin.Base.AssignedUnit.ReadyState
                    oReady2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If oReady2.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReady2
                    End If

                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReady
            End If

            ' Presentation settings are restored and the working file is closed before other files
            ' are closed. Application settings are restored last, just before the application
            ' manager is disposed.
            My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 2)

            oReady = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReady
            End If

            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)
            My.Component.ApplicationManager.Dispose()

            ' Files in the working and template folders are closed only after the application
            ' manager has been disposed.
            oReady = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReady
            End If

            oReady = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReady
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5608_TestComplete_Error

            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx
        Finally
            ' This clears the oReturn field set in PreTest, whether TestComplete succeeds or
            ' fails.
            oReturn = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function
#End Region
End Class
