' Grades one PowerPoint exercise through the staged methods of AssignedUnitModel. PreInit checks
' the environment and saves the user's application settings. Init copies the exercise file and
' opens it, InitComplete saves it ready for work, and PreTest checks that the opened presentation
' is the expected one. Test scores the slide show and transition settings, and TestComplete
' restores settings and closes files. The saved settings live in pioUserParameters, which only
' PreInit fills and which Init and TestComplete read, so PreInit has to come first. Every stage
' rethrows WindowsApplicationException as is and wraps any other exception with its own number
' from enuExceptionNumber.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

''' <summary>
''' Each stage override ends its success path by returning the matching base result, except Test,
''' which returns its own Ok state.
''' </summary>
Friend Class AU2x5521
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Session settings captured in PreInit by SaveParamApplication. Init hands them to
    ''' SaveParamPresentation and FinalTasks, and TestComplete passes them back to
    ''' RestoreParamPresentation and RestoreParamApplication.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Error numbers put on wrapped exceptions, one per stage. Only the first member has a value,
    ''' so each later one is one above the one before: AU2x5521_Test_Error is 2214720 + 4 = 2214724
    ''' and AU2x5521_CheckTransition_Error is 2214726.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5521_PreInit_Error = 2214720
        AU2x5521_Init_Error
        AU2x5521_InitComplete_Error
        AU2x5521_PreTest_Error
        AU2x5521_Test_Error
        AU2x5521_TestComplete_Error
        AU2x5521_CheckTransition_Error
    End Enum

    Public Overrides ReadOnly Property Guid() As System.Guid

    ''' <summary>
    ''' Shadows the base Paths member with a property backed by pioPaths. Calls such as
    ''' Paths(Resources) and Paths.FullTemplatePath(Resources) below all go through the
    ''' Component.Paths object it returns.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Runs the gate checks in a fixed order (initAU, installed application, closed dialog boxes)
    ''' and returns the first non-Ok state unchanged, so later checks and setup never run.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim oResults As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            oResults = My.Component.PreInit.initAU(Resources)
            If oResults.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oResults
            End If

            oResults = My.Component.PreInit.isApplicationInstalled(Resources)
            If oResults.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oResults
            End If

            oResults = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oResults.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oResults
            End If

            ' Reached only after all three checks pass, and is given the application's process
            ' name from Resources.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            'sauvegarde des parametres de la session utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            ' Exceptions already of the project's own type are rethrown with Throw, so the number
            ' and stack trace set where they arose stay intact.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other failure is wrapped with this stage's number, logged through Trace, and
            ' thrown in place of the original, which stays reachable as the inner exception.
            Dim oEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex) With {.ErrorNumber = enuExceptionNumber.AU2x5521_PreInit_Error}
            Trace.TraceError(String.Concat("Error : ", oEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when nothing failed; the base result becomes this stage's result.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oSourceFile As FileInfos
        Dim oFoldersToCopy As FolderInfos
        Dim oPresentation As Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            'definition des emplacements source et destination
            oFoldersToCopy = New FolderInfos
            ' The file is copied from the source path into the folder given by Paths(Resources).
            ' PreTest and TestComplete later rebuild that folder from Paths(Resources) too, so all
            ' of them point at the same place.
            oFoldersToCopy.SourceFolder = Paths.SourceFilePath
            oFoldersToCopy.DestinationFolder = Paths(Resources)

            ' FileInfos pairs the source name with the name the copy gets. The destination name is
            ' reused below to open the copy and again in PreTest to locate it.
            oSourceFile = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFoldersToCopy.FileInfosList.Add(oSourceFile)
            FileSystem.FileCopy(oFoldersToCopy, False)

            My.Component.ApplicationManager.Application.Activate()

            ' Opens the copy, not the source, by joining the destination folder and destination
            ' name and making the result absolute; a folder Work and name Ex.pptx give
            ' Work\Ex.pptx resolved against the current directory.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(oFoldersToCopy.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' The active window is maximized only when Open returned a presentation; otherwise the
            ' stage carries on without touching the window.
            If oPresentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            ' Runs after the presentation is open and receives the settings saved in PreInit,
            ' which FinalTasks then also receives.
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ' Instructions communes à la méthode Init
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex) With {.ErrorNumber = enuExceptionNumber.AU2x5521_Init_Error}
            Trace.TraceError(String.Concat("Error : ", oEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx

        Finally
            ' Drops the local references, including the COM presentation, on every exit path,
            ' whether the stage succeeded or threw.
            oFoldersToCopy = Nothing
            oSourceFile = Nothing
            oPresentation = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim oResults As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Instructions communes à la méthode InitComplete
            Dim oActivePresentation As Presentation
            ' Takes the active presentation afresh instead of keeping one from Init, since Init
            ' clears its reference in Finally.
            oActivePresentation = My.Component.ApplicationManager.Application.ActivePresentation
            My.Component.InitComplete.CommonTasks(oActivePresentation)

            'identification du slide visible
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)

            ' Runs the built-in Save command through CommandBars.ExecuteMso after the view and
            ' visible slide are set, so the working copy on disk holds that state.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' Instructions communes à la méthode InitComplete
            oResults = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' A non-Ok result from FinalTasks is returned in place of the base result.
            If oResults.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oResults
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU2x5521_InitComplete_Error}
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Starts as Nothing and is handed to GetPresentation; the active, tag and slide checks
        ' that follow all inspect it.
        Dim oPresentation As Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Instructions communes à la méthode PreTest
            Dim pioReadyState As AssignedUnit.ReadyState
            ' Checks run in order: common tasks, finding the presentation, whether it is active,
            ' its tag, then its slides. The first non-Ok state is returned and the rest are
            ' skipped.
            pioReadyState = My.Component.PreTest.CommonTasks(Resources)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            ' Activation de l'application
            My.Component.ApplicationManager.Activate(False)

            'Récupère la présentation
            pioReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The path given to GetPresentation is built the same way as in Init, from
            ' Paths(Resources) and File_DestinationName_1, so it names the copied file.
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            'On vérifie que la présentation est l'active 
            pioReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            'Methode permettant de vérifier le tag
            pioReadyState = My.Component.PreTest.TagOk(Resources, oPresentation)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            'Methode permettant de vérifier le nombre de diapositive
            pioReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 8)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex) With {.ErrorNumber = enuExceptionNumber.AU2x5521_PreTest_Error}
            Trace.TraceError(String.Concat("Error : ", oEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx

        Finally
            ' Clears the reference on every exit path; Test later reads the active presentation
            ' anew.
            oPresentation = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Keys into Resources for the message of each failed check. D is shared by the range check
        ' and the hidden-slide check.
        Const HTML_RESULT_RESPONSE_A As String = "Html_Response_A"
        Const HTML_RESULT_RESPONSE_B As String = "Html_Response_B"
        Const HTML_RESULT_RESPONSE_C As String = "Html_Response_C"
        Const HTML_RESULT_RESPONSE_D As String = "Html_Response_D"
        Const HTML_RESULT_RESPONSE_E As String = "Html_Response_E"

        Dim oPresentation As Presentation = Nothing
        ' Flags set by the slide loop. bHidden and bAuto start False and end the loop once set,
        ' while bDuration starts True and can only turn False.
        Dim bHidden As Boolean = False
        Dim bAuto As Boolean = False
        Dim bDuration As Boolean = True
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' result is replaced before any check, so the caller gets a fresh Result even when an
        ' exception follows.
        result = New Interfaces.AssignedUnit.Result
        ' Read before the Try, so a failure here leaves the method without the wrapping and
        ' tracing done in the Catch blocks.
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation
        Try
            'Slideshow - PAS Diapositive automatique
            If oPresentation.SlideShowSettings.AdvanceMode <> PpSlideShowAdvanceMode.ppSlideShowUseSlideTimings Then
                result.Score = 0
                result.Message = Resources.GetStringValue(HTML_RESULT_RESPONSE_A)
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", HTML_RESULT_RESPONSE_A)
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Slideshow - PAS Auto avancer par défaut et rangy diapositive de 1 à la dernière diapo
            If oPresentation.SlideShowSettings.RangeType <> PpSlideShowRangeType.ppShowAll Then
                result.Score = 0
                result.Message = Resources.GetStringValue(HTML_RESULT_RESPONSE_D)
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", HTML_RESULT_RESPONSE_D)
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Transition - Diapositives masquées - Avancer et Durée déterminées "DEBUT"
            For i As Integer = 1 To oPresentation.Slides.Count
                If oPresentation.Slides.Item(i).SlideShowTransition.Hidden = MsoTriState.msoTrue Then
                    bHidden = True
                    Exit For

                ElseIf oPresentation.Slides.Item(i).SlideShowTransition.AdvanceOnTime = MsoTriState.msoFalse Then
                    bAuto = True
                    Exit For
                End If
                ' Compared as exactly 1, so values such as 0 or 1.5 clear bDuration.
                If oPresentation.Slides(i).SlideShowTransition.AdvanceTime <> 1 Then
                    bDuration = False
                End If
            Next
            'Transition - Diapositives masquées : FALSE
            If bHidden Then
                result.Score = 0
                result.Message = Resources.GetStringValue(HTML_RESULT_RESPONSE_D)
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", HTML_RESULT_RESPONSE_D)
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Transition - Avancer diapositives automatiquement : TRUE
            If bAuto Then
                result.Score = 0
                result.Message = Resources.GetStringValue(HTML_RESULT_RESPONSE_B)
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", HTML_RESULT_RESPONSE_B)
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf Not bDuration Then
                result.Score = 0
                result.Message = Resources.GetStringValue(HTML_RESULT_RESPONSE_C)
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", HTML_RESULT_RESPONSE_C)
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'Transition - Effet et son de transition
            If Not CheckTransition(oPresentation) Then
                result.Score = 0
                result.Message = Resources.GetStringValue(HTML_RESULT_RESPONSE_E)
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", HTML_RESULT_RESPONSE_E)
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks only when every earlier check passed; there is no partial score, since
            ' each failure gives 0.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU2x5521_Test_Error}
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oEx

        Finally
            oPresentation = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim pioReadyState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Instructions communes à la méthode TestComplete
            pioReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' Only a None state triggers closing the files in the working folders before the
            ' original state is returned. Other non-Ok states are returned directly.
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If pioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Closes the files under Paths(Resources) and the full template path. If that
                    ' fails, its own state is returned in place of the None state.
                    Dim readyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return readyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If

            'restitution des paramètres utilisateurs
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            ' Presentation settings are restored while the working file is still open, and the
            ' working file is closed before other files are handled.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Other open files are closed before application settings are restored. A non-Ok state
            ' here skips the restore and every remaining step.
            pioReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If

            'restitution des paramètres utilisateurs
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' The same close used in the None branch runs on the normal path too, once the
            ' application settings are back.
            pioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If

            ' Instructions communes à la méthode TestComplete
            pioReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            ' FinalTasks runs last; only when it is Ok does the base TestComplete result get
            ' returned.
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex) With {.ErrorNumber = enuExceptionNumber.AU2x5521_TestComplete_Error}
            Trace.TraceError(String.Concat("Error : ", oEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Returns True only when every slide uses the diamond-out entry effect and a sound file whose
    ''' name matches Var_SoundTransition ignoring case. A presentation with no slides passes, since
    ''' the loop body never runs.
    ''' </summary>
    Private Function CheckTransition(ByVal oPresentation As Presentation) As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckTransition")

        Try
            'Transition - Effet losange et son personnalisé
            For i As Integer = 1 To oPresentation.Slides.Count
                ' The first slide failing either rule ends the check with False, so later slides
                ' are not read.
                If Not oPresentation.Slides.Item(i).SlideShowTransition.EntryEffect = PpEntryEffect.ppEffectDiamondOut Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "CheckTransition", "False")
                    Return False
                ElseIf Not oPresentation.Slides.Item(i).SlideShowTransition.SoundEffect.Type = PpSoundEffectType.ppSoundFile OrElse oPresentation.Slides.Item(i).SlideShowTransition.SoundEffect.Name.ToLower <> Resources.GetStringValue("Var_SoundTransition").ToLower Then
                    ' OrElse keeps the sound name from being read when the sound is not a file.
                    ' Both names are lowered with ToLower before comparing, so Chime.WAV matches
                    ' chime.wav.
                    TraceHelp.FinTrace(Me.GetType.ToString, "CheckTransition", "False")
                    Return False
                End If
            Next

            TraceHelp.FinTrace(Me.GetType.ToString, "CheckTransition", "True")
            Return True

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckTransition")
            Throw

        Catch ex As Exception
            ' Wrapped with its own number, so a failure here is told apart from one in Test.
            ' Test's WindowsApplicationException branch then rethrows it unchanged.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CheckTransition du point : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU2x5521_CheckTransition_Error}
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckTransition")
            Throw oEx

        End Try
    End Function

End Class
