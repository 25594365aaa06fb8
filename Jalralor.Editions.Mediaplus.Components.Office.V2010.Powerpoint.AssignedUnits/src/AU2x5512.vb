' Runs one graded PowerPoint exercise through its lifecycle stages: it checks that the application
' is ready, copies a source presentation into a working folder and opens it maximized, then saves
' it. Before scoring, it checks the presentation; it then scores the section layout and finally
' restores settings and closes files. Each stage returns at once with the first non-Ok ReadyState
' from a helper, and otherwise ends by returning the base implementation's result.
' WindowsApplicationException is rethrown unchanged, while any other exception is wrapped with
' that stage's error number. pioUserParameters is captured in PreInit, used in Init and restored
' in TestComplete, so PreInit must run before both.
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports System.IO

Imports Jalralor.Editions.Mediaplus.Client
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.OfficeStandard
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

Friend Class AU2x5512
    Inherits AssignedUnitModel

#Region "Declare "
    ''' <summary>
    ''' Error numbers for the stage wrappers, counting up from 2214610, so Init is 2214611 and
    ''' TestComplete is 2214615; each is set only in its own stage's generic catch.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5512_PreInit_Error = 2214610
        AU2x5512_Init_Error
        AU2x5512_InitComplete_Error
        AU2x5512_PreTest_Error
        AU2x5512_Test_Error
        AU2x5512_TestComplete_Error
    End Enum

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, passed to Init's SaveParamPresentation and
    ''' FinalTasks, and handed back to both Restore calls in TestComplete; it stays Nothing if
    ''' PreInit returned or threw before that point.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Properties"


    'Get the GUID that identify the AssignedUnit
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property


    ''' <summary>
    ''' Shadows the inherited member and reads and writes pioPaths directly; elsewhere it is used
    ''' both through methods (SourceFilePath, FullTemplatePath) and through its default member with
    ''' Resources, which yields the working folder.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Public"

#Region "PreInit"
    ''' <summary>
    ''' Runs initAU, then the installed-application check, then the dialog-box check, returning the
    ''' first non-Ok state; only when all three pass are CommonTasks run and application settings
    ''' saved.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Dim ReadyState As AssignedUnit.ReadyState
        Dim ReadySub As AssignedUnit.ReadyState

        ' Each stage uses the same handler pair: an already wrapped WindowsApplicationException
        ' passes through with its own number, and anything else is wrapped with this stage's
        ' number and logged.
        Try

            'init AU
            ReadySub = My.Component.PreInit.initAU(Me.Resources)

            If ReadySub.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ReadySub
            End If

            'Check the existence of the Application
            ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)

            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return ReadyState
            End If

            ReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)

            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return ReadyState
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName(), Me.Resources, Paths)

            ' Saved only after every readiness check has passed, so TestComplete restores settings
            ' captured from a ready application.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' A bare Throw keeps the original stack trace of the already wrapped exception.
            Throw
        Catch e As Exception
            Dim Exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), e)
            Exception.ErrorNumber = enuExceptionNumber.AU2x5512_PreInit_Error
            Trace.TraceError("Error : " + Exception.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' The original exception travels as the inner exception of the wrapper, which carries
            ' AU2x5512_PreInit_Error.
            Throw Exception
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        Return MyBase.PreInit()

    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Copies the exercise file into the working folder, opens the copy in PowerPoint, maximizes
    ''' its window, then records presentation settings and runs the shared final tasks.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim FolderInfos As FolderInfos
        Dim FileInfos As FileInfos
        Dim Presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try

            FolderInfos = New FolderInfos()
            ' The destination is the same working folder that PreTest and TestComplete later use
            ' to find and close the copy.
            FolderInfos.SourceFolder = Me.Paths.SourceFilePath()
            FolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' Only one source/destination file pair is registered; the destination name is reused
            ' below and in PreTest to build the full path of the opened file.
            FileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            FolderInfos.FileInfosList.Add(FileInfos)

            ' The copy must finish before Open, because the opened path points into the
            ' destination folder rather than at the source.
            FileSystem.FileCopy(FolderInfos, False)

            My.Component.ApplicationManager.Application.Activate()

            'Open Files
            Presentation = My.Component.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(FolderInfos.DestinationFolder(), Me.Resources.GetStringValue("File_DestinationName_1"))))

            ' Maximizing goes through ActiveWindow, so it relies on the just-opened presentation
            ' being the active window.
            If Not Presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Receives the parameters captured in PreInit; TestComplete later passes the same
            ' object to RestoreParamPresentation.
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            My.Component.Init.FinalTasks(Me.Resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch e As Exception
            Dim Exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), e)
            Exception.ErrorNumber = enuExceptionNumber.AU2x5512_Init_Error
            Trace.TraceError("Error : " + Exception.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw Exception
        Finally
            ' Only the local references are dropped; the presentation stays open in PowerPoint for
            ' the later stages.
            FolderInfos = Nothing
            FileInfos = Nothing
            Presentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Prepares the presentation Init opened (read back as the active one): common tasks, then
    ''' normal view on slide 1, then a save, so the file on disk holds this starting state before
    ''' the final tasks run.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim ReadyState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            Dim BuffPresentations As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application().ActivePresentation()

            My.Component.InitComplete.CommonTasks(BuffPresentations)

            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)


            ' Runs the FileSave ribbon command on the active presentation, the same as the user
            ' pressing Save.
            My.Component.ApplicationManager.Application().CommandBars.ExecuteMso("FileSave")

            ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)

            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return ReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch e As Exception
            Dim Exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), e)
            Exception.ErrorNumber = enuExceptionNumber.AU2x5512_InitComplete_Error
            Trace.TraceError("Error : " + Exception.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw Exception
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Runs the readiness checks in a fixed order: common tasks, finding the working copy by its
    ''' full path, whether it is active, its tag, and its slides. The first non-Ok state is returned
    ''' and the later checks are skipped.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim BuffPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            Dim ReadyState As AssignedUnit.ReadyState

            ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)

            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ' Brings the application forward before the presentation is looked up.
            My.Component.ApplicationManager.Activate()

            'Get Presentation
            ReadyState = My.Component.PreTest.GetPresentation(Me.Resources, BuffPresentation, Path.GetFullPath(Path.Combine(Paths(Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))

            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, BuffPresentation)

            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ' TagOk and SlidesOk inspect the presentation that GetPresentation found, so they must
            ' follow it.
            ReadyState = My.Component.PreTest.TagOk(Me.Resources, BuffPresentation)

            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If


            ReadyState = My.Component.PreTest.SlidesOk(Me.Resources, BuffPresentation, 7)

            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch aex As Exception
            Dim Exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), aex)
            Exception.ErrorNumber = enuExceptionNumber.AU2x5512_PreTest_Error
            Trace.TraceError("Error : " + Exception.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw Exception
        Finally
            BuffPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' A wrong answer is not an error: every scored outcome, right or wrong, returns Ok, and
    ''' only exceptions signal failure.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' Test reads whatever presentation is active, so it depends on earlier stages having left
        ' the working copy active.
        Dim Presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' The caller's result is replaced with a fresh Result before any check, so no earlier
        ' score or message survives.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        Presentation = My.Component.ApplicationManager.Application.ActivePresentation()

        Try

            'Checking presence of the contained section
            If Presentation.SectionProperties().Count() = 0 Then
                ' No sections at all gives response A; the count check below is reached only when
                ' at least one section exists.
                Result.Score = 0
                Result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'chacking number of sections is correct
            If Presentation.SectionProperties().Count <> 2 Then
                ' Any count other than two, such as 1 or 3, gives response B; for example, three
                ' sections pass the zero check and fail this one.
                Result.Score = 0
                Result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'checking position is correct
            If Presentation.SectionProperties().FirstSlide(2) <> 5 Then
                ' FirstSlide(2) is the slide index where the second section starts; it must be 5,
                ' so slides 1–4 form the first section. A split before slide 6 gives 6 and
                ' response C.
                Result.Score = 0
                Result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'checking name is correct
            If Presentation.SectionProperties().Name(2).ToLower <> Me.Resources.GetStringValue("Var_NameSection").ToLower Then
                ' Both names are lowercased before the comparison, so it ignores case: "Summary"
                ' matches an expected "summary".
                Result.Score = 0
                Result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when all four section checks pass; each earlier failure has already
            ' returned Ok with score 0.
            Result.Score = 100
            Result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ext As Exception
            Dim Exception As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ext)
            Exception.ErrorNumber = enuExceptionNumber.AU2x5512_Test_Error
            Trace.TraceError("Error : " + Exception.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw Exception
        Finally
            ' Only the local reference is released; nothing is closed here.
            Presentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Cleans up in order: common tasks, restoring presentation settings, closing the working file
    ''' and then other files, restoring application settings, closing files in the working and
    ''' template folders, then the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim ReadyState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Files are closed only on None; any other non-ready state is passed back at
                ' once.
                If ReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    ' A failed close here is returned in place of the None state that led to it;
                    ' if the close succeeds, None is still returned below.
                    Dim CloseState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)

                    If CloseState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return CloseState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyState
            End If

            ' Runs while the working file is still open, before CloseWorkingFile closes it.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'close working file
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'close other presentation
            ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyState
            End If

            ' Runs after all other presentations are closed, using the parameters saved in
            ' PreInit.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Closes anything left open in the working folder and under the template path; this
            ' also runs on the normal path, not just after None.
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)

            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyState
            End If

            ReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)

            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch e As Exception
            Dim Exception As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), e)
            Exception.ErrorNumber = enuExceptionNumber.AU2x5512_TestComplete_Error
            Trace.TraceError("Error : " + Exception.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw Exception
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only when every cleanup helper returned Ok.
        Return MyBase.TestComplete()

    End Function
#End Region

#End Region

End Class
