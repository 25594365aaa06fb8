' Runs one PowerPoint exercise through the plugin lifecycle. PreInit checks that the application
' can be used and saves its settings. Init copies the exercise file into the working folder and
' opens it, and InitComplete prepares and saves it. PreTest confirms the expected presentation is
' open and active, Test grades its slide show settings, and TestComplete restores the saved
' settings and closes files. The pioUserParameters field carries the saved settings from PreInit
' through Init to TestComplete, so the phases must run in that order; each phase returns the first
' non-Ok ReadyState from its chain of checks and wraps unexpected exceptions with its own error
' number.
Imports System.Runtime.InteropServices.Marshal
Imports Microsoft.Office.Interop.PowerPoint
Imports jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports jalralor.Editions.Common
Imports jalralor.Editions.Common.Exceptions

Friend Class AU2x5523 : Inherits AssignedUnitModel


    ''' <summary>
    ''' Set only by PreInit, then passed to Init's save and final steps and to both restore steps in
    ''' TestComplete; if PreInit has not run, those calls receive Nothing.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.UserParameters


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property


    ''' <summary>
    ''' Typed view over the base field pioPaths; the indexed form Paths(Resources) supplies the
    ''' working folder and SourceFilePath the folder the exercise file is copied from.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            ' DirectCast does no conversion, so this throws InvalidCastException if pioPaths holds
            ' any type other than Component.Paths.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Checks that the application is ready, then records its settings; the success result comes
    ''' from the base class, not from a local Ok.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim loReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try

            ' The checks run in a fixed order and each stops the phase at its first non-Ok state,
            ' so later checks can assume the earlier ones passed.
            loReadyState = My.Component.PreInit.initAU(Resources)
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return loReadyState
            End If

            loReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return loReadyState
            End If

            loReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return loReadyState
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            ' Captures the application settings before the exercise touches them; TestComplete
            ' hands the same object to RestoreParamApplication.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            ' Already a WindowsApplicationException, so a bare Throw passes it on with its error
            ' number and stack trace unchanged.
            Throw

        Catch e As Exception

            ' Any other failure is wrapped with this class's name and the PreInit error number, so
            ' callers see a single exception type from every phase.
            Dim lioException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                                                           & Me.GetType().ToString, e)
            lioException.ErrorNumber = enuExceptionNumber.AU2x5523_PreInit_Error

            Trace.TraceError("Error : " + lioException.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw lioException

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the exercise file into the working folder, opens the copy in PowerPoint and records
    ''' the presentation settings.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim loFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim loFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim lioPresentation As Presentation = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Try

            loFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            loFolderInfos.SourceFolder = Paths.SourceFilePath
            ' Paths(Resources) is the working folder; PreTest and TestComplete build their paths
            ' from the same value, so all phases find the same copy.
            loFolderInfos.DestinationFolder = Paths(Resources)
            ' One source/destination file-name pair read from resources; the same
            ' File_DestinationName_1 key is used again when opening here and in PreTest.
            loFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                                                     Resources.GetStringValue("File_DestinationName_1"))
            loFolderInfos.FileInfosList.Add(loFileInfos)
            ' The copy must finish before Open below, which reads the file from the destination
            ' folder, not the source.
            Client.Plugin.Base.Component.FileSystem.FileCopy(loFolderInfos)
            My.Component.ApplicationManager.Application.Activate()
            ' GetFullPath turns the combined folder and name into an absolute path for PowerPoint;
            ' WithWindow:=True gives the presentation a window so it can become the ActiveWindow
            ' maximized next.
            lioPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(loFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), WithWindow:=True)
            ' The window is maximized only when Open returned a presentation; on failure Open
            ' throws and the outer handler wraps the error.
            If lioPresentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If


            ' Stores presentation-level settings in the same object that already holds the
            ' application settings from PreInit.
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch e As Exception
            Dim lioException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, e)
            lioException.ErrorNumber = enuExceptionNumber.AU2x5523_Init_Error
            Trace.TraceError("Error : " + lioException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw lioException

        Finally
            ' Only drops the local references to the helper objects and the COM presentation;
            ' nothing here closes the presentation.
            loFolderInfos = Nothing
            loFileInfos = Nothing
            lioPresentation = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()

    End Function


    ''' <summary>
    ''' Prepares the presentation opened by Init and saves it, so the working file starts in a known
    ''' state.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Dim loReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        Try

            ' Takes whatever presentation is active, which relies on Init having just opened and
            ' activated the copy.
            Dim lioPresentation As Presentation = My.Component.ApplicationManager.Application.ActivePresentation

            My.Component.InitComplete.CommonTasks(lioPresentation)

            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)

            ' Runs the ribbon Save command on the active presentation, so the changes from the two
            ' calls above are written to the working file.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            loReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return loReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw

        Catch e As Exception
            Dim lioException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                                                          & Me.GetType().ToString, e)

            lioException.ErrorNumber = enuExceptionNumber.AU2x5523_InitComplete_Error

            Trace.TraceError("Error : " + lioException.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw lioException

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Before grading, checks step by step that the working copy is the presentation found, that it
    ''' is active, and that its tag and slides pass their checks.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim lioPresentation As Presentation = Nothing
        Dim loReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try

            loReadyState = My.Component.PreTest.CommonTasks(Resources)
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return loReadyState
            End If

            My.Component.ApplicationManager.Activate(False)

            ' The path is rebuilt exactly as in Init; lioPresentation starts as Nothing and the
            ' later checks receive whatever it holds after this call.
            loReadyState = My.Component.PreTest.GetPresentation(Resources, lioPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return loReadyState
            End If


            loReadyState = My.Component.PreTest.IsPresentationActive(Resources, lioPresentation)
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return loReadyState
            End If

            loReadyState = My.Component.PreTest.TagOk(Resources, lioPresentation)
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return loReadyState
            End If

            loReadyState = My.Component.PreTest.SlidesOk(Resources, lioPresentation, 8)
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return loReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch e As Exception
            Dim lioException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, e)
            lioException.ErrorNumber = enuExceptionNumber.AU2x5523_PreTest_Error
            Trace.TraceError("Error : " + lioException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw lioException

        Finally
            lioPresentation = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades the slide show settings into result; a wrong answer is not an error, it still returns
    ''' Ok with score 0 and a message naming the case.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim lioPresentation As Presentation = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' Read before the Try, so a failure to get the active presentation is not wrapped and
        ' skips the closing trace.
        lioPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            With lioPresentation
                ' Order matters: a named show or all slides is rejected before the range is looked
                ' at, so only other range types reach the start and end check.
                If .SlideShowSettings.RangeType = PpSlideShowRangeType.ppShowNamedSlideShow Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")

                    Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                ElseIf .SlideShowSettings.RangeType = PpSlideShowRangeType.ppShowAll Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")

                    Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                ' Only a range of exactly 1 to 4 passes; for example start 2 and end 4 gives
                ' response B, and start 1 and end 5 also gives B. Or evaluates both sides, which
                ' is harmless here.
                ElseIf .SlideShowSettings.EndingSlide <> 4 Or .SlideShowSettings.StartingSlide <> 1 Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")

                    Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    ' With the range right, each of slides 1 to 4 must be visible; the first
                    ' hidden one ends grading with response D.
                    For i As Integer = 1 To 4
                        If .Slides(i).SlideShowTransition.Hidden = Microsoft.Office.Core.MsoTriState.msoTrue Then
                            result.Score = 0
                            result.Message = Resources.GetStringValue("Html_Response_D")

                            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                        End If
                    Next
                    ' Reached only when the range is 1 to 4 and none of those slides is hidden.
                    result.Score = CInt(100)
                    result.Message = Resources.HtmlWellDone
                End If
            End With

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw

        Catch e As Exception
            Dim lioException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, e)

            lioException.ErrorNumber = enuExceptionNumber.AU2x5523_Test_Error

            Trace.TraceError("Error : " + lioException.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw lioException

        Finally

            lioPresentation = Nothing

        End Try

        ' Reached only after the full-score branch, since every other branch returns from inside
        ' the With block.
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Restores the settings saved in PreInit and Init and closes the files the exercise opened,
    ''' stopping at the first non-Ok state.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim loReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try

            loReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' On None the files in the working and template folders are closed. If
                ' that succeeds, its Ok state is what gets returned and the restore steps
                ' below are skipped. Other non-Ok states are returned unchanged, with no
                ' cleanup.
                If loReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    loReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)

                    If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return loReadyState
                    End If

                End If

                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return loReadyState
            End If

            ' Presentation settings are restored while the working file is still open, before
            ' CloseWorkingFile closes it.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            loReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return loReadyState
            End If

            ' Application settings are restored only after the working file and other files are
            ' closed, the reverse of the order in which PreInit and Init saved them.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' The same folder-wide close used in the None branch above, run here as part of the
            ' normal path.
            loReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return loReadyState
            End If

            loReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return loReadyState
            End If


        Catch ex As jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch e As Exception
            Dim lioException As New jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " _
                                                                                                                & Me.GetType().ToString, e)
            lioException.ErrorNumber = enuExceptionNumber.AU2x5523_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " + lioException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw lioException

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

    ''' <summary>
    ''' One distinct error number per lifecycle phase, set on the wrapped exception so a logged
    ''' failure shows which phase raised it.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x5523_PreInit_Error = 2214735
        AU2x5523_Init_Error = 2214736
        AU2x5523_InitComplete_Error = 2214737
        AU2x5523_PreTest_Error = 2214738
        AU2x5523_Test_Error = 2214739
        AU2x5523_TestComplete_Error = 2214740
    End Enum

End Class
