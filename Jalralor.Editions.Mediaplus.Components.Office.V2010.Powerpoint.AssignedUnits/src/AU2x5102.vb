' Runs one PowerPoint exercise through a fixed lifecycle of PreInit, Init, InitComplete, PreTest,
' Test and TestComplete. PreInit runs readiness checks and saves the application settings. Init
' copies the exercise file into the personal folder, records the presentations already open and
' adds a new maximized presentation. InitComplete inserts a title-layout slide and stores a
' baseline tag value that Test compares against, along with the open presentations, to score 0 or
' 100. TestComplete restores the saved settings and closes files, so the fields filled in the
' early phases must be set before the later phases read them.
Imports System.Windows.Forms
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Common.Exceptions

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.My.Component

Friend Class AU2x5102
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled in PreInit by SaveParamApplication, passed to SaveParamPresentation and FinalTasks in
    ''' Init, and read back in TestComplete to restore presentation and then application parameters,
    ''' so TestComplete relies on PreInit having completed on this instance.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Baseline returned by InitComplete.CommonTasks for the session presentation; Test compares it
    ''' with oTag.TagPresentationSlides on the active presentation and scores Html_Response_E when
    ''' they differ.
    ''' </summary>
    Private iStartTag As Integer
    ''' <summary>
    ''' Full names of presentations open before Init adds its own; it is created with the instance
    ''' and only appended to in Init, and TestComplete passes it to CloseNewFilesCreated.
    ''' </summary>
    Private oListPresentation As New List(Of String)

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get

    End Property

    ''' <summary>
    ''' Shadows the base Paths with the PowerPoint component's Paths type, backed by pioPaths, so
    ''' calls such as FullPersonalPath and SourceFilePath resolve against that type.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The checks run in sequence and the first state that is not Ok is returned at once, skipping
    ''' the later checks; the application parameters are saved only after every check has passed.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim oReturnState As Client.Plugin.Base.AssignedUnit.ReadyState

            'We initialize the component with basic tests
            oReturnState = My.Component.PreInit.initAU(Me.Resources)
            If oReturnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReturnState
            End If

            oReturnState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If oReturnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReturnState
            End If

            'We test if there are no dialog box open
            oReturnState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If oReturnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReturnState
            End If

            'We do some general tests
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths)

            'On enregistre les parametres d’exécution pour restitution a la fin
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch eAppEx As WindowsApplicationException
            ' A WindowsApplicationException from a helper is rethrown unchanged; any other
            ' exception is wrapped below with this phase's error number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Wrapping with AU2x5102_PreInit_Error (2213953) lets the caller tell which phase
            ' failed from ErrorNumber, with the original exception kept as the inner exception.
            Dim eWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            eWinEx.ErrorNumber = enuExceptionNumber.AU2x5102_PreInit_Error
            Trace.TraceError("Error : " & eWinEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw eWinEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every check returned Ok; the base class then supplies the final state.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        'Launch FileCopy for "PueblaTestws" file
        Dim oFolderInfos As FolderInfos = Nothing
        Dim oFileInfos As FileInfos = Nothing
        Dim powerpointPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try
            ' Builds a one-file copy job: File_SourceName_1 in SourceFilePath is copied as
            ' File_DestinationName_1 into the personal folder, the same name and folder that Test
            ' later looks for.
            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)

            oFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), _
                                       Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            FileSystem.FileCopy(oFolderInfos, False)

            'on recupere la liste des fichier ouvert a l initialisation (per default normalement aucun)
            For Each pres As Microsoft.Office.Interop.PowerPoint.Presentation In ApplicationManager.Application.Presentations
                ' The snapshot is taken before Presentations.Add below, so the presentation
                ' created here is not in the list handed to CloseNewFilesCreated.
                oListPresentation.Add(pres.FullName)
            Next

            ApplicationManager.Application.Activate()

            ' Add(True) opens the new presentation with a window, which then becomes the
            ' ActivePresentation that InitComplete works on.
            powerpointPresentation = ApplicationManager.Application.Presentations.Add(True)

            If Not powerpointPresentation Is Nothing Then
                ' The window is maximized only when Add returned a presentation.
                ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'On enregistre les parametres d'execution des powerpoint pour restitution à la fin
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'We do some general tasks
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, pioUserParameters)

        Catch eAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            ' Same wrapping as PreInit, with AU2x5102_Init_Error (2213954).
            Dim eWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            eWinEx.ErrorNumber = enuExceptionNumber.AU2x5102_Init_Error
            Trace.TraceError("Error : " & eWinEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw eWinEx
        Finally
            ' Clears the local references to the copy job and the COM presentation on every exit
            ' path, including after an exception.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            powerpointPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Dim customLayoutEmpty As Microsoft.Office.Interop.PowerPoint.CustomLayout
        Dim oResultState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oSession As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try
            ' Relies on Init having made its new presentation the active one.
            oSession = ApplicationManager.Application.ActivePresentation

            ' The ppLayoutTitle enum value converts to its integer and is used as a 1-based index
            ' into the master's CustomLayouts, so the layout is chosen by position.
            customLayoutEmpty = ApplicationManager.Application.ActiveWindow.Presentation.SlideMaster.CustomLayouts(Microsoft.Office.Interop.PowerPoint.PpSlideLayout.ppLayoutTitle)
            ' AddSlide(1, ...) inserts the slide at position 1, ahead of any slides already
            ' present.
            ApplicationManager.Application.ActiveWindow.Presentation.Slides.AddSlide(1, customLayoutEmpty)

            ' Taken after the slide is inserted, so the baseline already includes it.
            iStartTag = My.Component.InitComplete.CommonTasks(oSession)

            ' Reset before FinalTasks runs.
            My.Component.InitComplete.testSave = False

            oResultState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            ' A non-Ok FinalTasks result is returned instead of the base class state.
            If oResultState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oResultState
            End If

        Catch eAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim eWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            eWinEx.ErrorNumber = enuExceptionNumber.AU2x5102_InitComplete_Error
            Trace.TraceError("Error : " & eWinEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw eWinEx
        Finally
            oSession = Nothing
            customLayoutEmpty = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim resultCommonTasks As Client.Plugin.Base.AssignedUnit.ReadyState

        Try

            ' Only an Ok result from CommonTasks lets the application be activated.
            resultCommonTasks = My.Component.PreTest.CommonTasks(Me.Resources)
            If resultCommonTasks.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultCommonTasks
            End If

            ' Activates the application through ApplicationManager with False before the learner
            ' works in it.
            ApplicationManager.Activate(False)

        Catch eAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim eWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            eWinEx.ErrorNumber = enuExceptionNumber.AU2x5102_PreTest_Error
            Trace.TraceError("Error : " & eWinEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw eWinEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Checks run in a fixed order: no presentation (A), name not found (B), not in the working
    ''' folder (D), not active (C), then tag or slide count mismatch (E). Each failure sets Score 0
    ''' with its message and still returns an Ok ReadyState, so the outcome lies in result, not in
    ''' the state.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oTag As New Tag
        Dim blnFound As Boolean = False
        Dim blnFoundInWorkingFolder As Boolean = False
        Dim blnIsActivePresentation As Boolean = False

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' result is replaced on entry, so a caller's earlier Result is never carried over.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            'files exists
            If ApplicationManager.Application.Presentations.Count = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The COM Presentations collection is 1-based, hence the 1 To Count range; all
            ' presentations are scanned, with no early exit.
            For i As Integer = 1 To ApplicationManager.Application.Presentations.Count

                ' Matches case-insensitively, with or without an added ".pptx": a resource
                ' "Report.pptx" matches a Name of "Report" through the first comparison and a Name
                ' of "Report.pptx" through the second. Or evaluates both sides.
                If CStr(ApplicationManager.Application.Presentations(i).Name & ".pptx").ToLower = Me.Resources.GetStringValue("File_DestinationName_1").ToLower Or _
                   ApplicationManager.Application.Presentations(i).Name.ToLower = Me.Resources.GetStringValue("File_DestinationName_1").ToLower Then
                    blnFound = True
                End If

                ' Normalizes the personal folder joined with the destination name through
                ' GetFullPath and compares it case-insensitively. A file with the right name saved
                ' elsewhere sets blnFound but not this flag, which leads to Html_Response_D.
                If ApplicationManager.Application.Presentations(i).FullName.ToLower = Path.GetFullPath(Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))).ToLower Then
                    blnFoundInWorkingFolder = True
                    ' The Is check compares references, so only the working-folder presentation
                    ' itself counts as active.
                    If ApplicationManager.Application.Presentations(i) Is ApplicationManager.Application.ActivePresentation Then
                        blnIsActivePresentation = True
                    End If
                End If
            Next

            If blnFound = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'working file exists ?
            If blnFoundInWorkingFolder = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'working file is active ?
            If Not blnIsActivePresentation Then
                result.Score = 0
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks need both the tag value unchanged from the InitComplete baseline and a
            ' slide count equal to the Var_SlideCount resource string, converted for the numeric
            ' comparison. OrElse skips reading the count once the tag differs.
            If iStartTag <> oTag.TagPresentationSlides(ApplicationManager.Application.ActivePresentation) OrElse _
               ApplicationManager.Application.ActivePresentation.Slides.Count <> Me.Resources.GetStringValue("Var_SlideCount") Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If

        Catch eAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim eWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            eWinEx.ErrorNumber = enuExceptionNumber.AU2x5102_Test_Error
            Trace.TraceError("Error : " & eWinEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw eWinEx
        Finally
            oTag = Nothing
        End Try

        ' Reached only after Score 100, because every failing branch returns earlier.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleanup runs in order: presentation parameters are restored, the working file and the
    ''' presentations added since Init are closed, the learner's other files are closed, application
    ''' parameters are restored, files in the personal and template folders are closed, and then the
    ''' final tasks run.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim resultCommonTasks As Client.Plugin.Base.AssignedUnit.ReadyState

        Try
            'We execute some general tasks relative to the class AssignedUnitModel.ts
            resultCommonTasks = My.Component.TestComplete.CommonTasks(Me.Resources)
            If resultCommonTasks.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Ok closes the files in the working and template folders, then returns
                ' early. The parameter restores and other closing steps below are skipped on
                ' this path.
                If resultCommonTasks.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    'execute specific code here
                    Dim resultCloseFiles As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.FullPersonalPath(Me.Resources), _
                                                                                                                               Me.Paths.FullTemplatePath(Me.Resources), _
                                                                                                                               Me.Resources)
                    If resultCloseFiles.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return resultCloseFiles
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return resultCommonTasks
            End If

            'On restaure les parametres d'excution des powerpoint pour restitution a la fin
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Runs after RestoreParamPresentation. CloseNewFilesCreated then receives the full
            ' names recorded in Init before the new presentation was added.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            My.Component.TestComplete.CloseNewFilesCreated(oListPresentation)

            'on ferme les fichier ouvert par l'apprenant
            resultCommonTasks = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' A non-Ok result here returns before RestoreParamApplication, so the application
            ' parameters saved in PreInit are not put back on this path.
            If resultCommonTasks.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return resultCommonTasks
            End If

            'On restaure les parametres d'excution de l'application pour restitution a la fin
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'on ferme le document template
            resultCommonTasks = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.FullPersonalPath(Me.Resources), _
                                                                       Me.Paths.FullTemplatePath(Me.Resources), _
                                                                       Me.Resources)

            ' A non-Ok result from closing the personal and template folder files skips
            ' FinalTasks.
            If resultCommonTasks.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return resultCommonTasks
            End If

            'we do some general tasks
            resultCommonTasks = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If resultCommonTasks.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return resultCommonTasks
            End If

        Catch eAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            ' Same wrapping as the other phases, with AU2x5102_TestComplete_Error (2213958).
            Dim eWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            eWinEx.ErrorNumber = enuExceptionNumber.AU2x5102_TestComplete_Error
            Trace.TraceError("Error : " & eWinEx.ToString)
            Throw eWinEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Returns the base class state only after every cleanup step has reported Ok.
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' One consecutive number per lifecycle phase, set as ErrorNumber on the wrapped exception in
    ''' that phase's catch block.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x5102_PreInit_Error = 2213953
        AU2x5102_Init_Error = 2213954
        AU2x5102_InitComplete_Error = 2213955
        AU2x5102_PreTest_Error = 2213956
        AU2x5102_Test_Error = 2213957
        AU2x5102_TestComplete_Error = 2213958
    End Enum

End Class
