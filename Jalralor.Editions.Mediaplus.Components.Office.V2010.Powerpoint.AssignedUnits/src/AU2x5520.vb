' Runs one PowerPoint exercise as a sequence of phases: PreInit, Init, InitComplete, PreTest, Test
' and TestComplete. PreInit checks the application and stores user settings in pioUserParameters,
' which Init and TestComplete later read. Init copies two resource-named files into the working
' folder and opens the first one. InitComplete normalises the view and saves the file, PreTest
' checks that the presentation is ready, and Test grades the slide transitions and their sound.
' Every phase stops at the first helper that returns a non-Ok ReadyState, otherwise returns the
' base implementation's result, and rethrows other failures as WindowsApplicationException
' carrying a number for that phase.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

Friend Class AU2x5520
    Inherits AssignedUnitModel

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the inherited pioPaths field: the getter casts it to the PowerPoint
    ''' Component.Paths type and the setter stores into the same field. Paths(Resources) gives the
    ''' working folder used by Init, PreTest and TestComplete.
    ''' </summary>
    Protected Property Paths As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths)
        End Get
        Set(value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit and read by Init (SaveParamPresentation,
    ''' FinalTasks) and TestComplete (both Restore calls). PreInit must therefore complete before
    ''' those phases run, or they receive Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' One error number per phase, consecutive from PreInit to TestComplete. The matching value is
    ''' set on the WindowsApplicationException that wraps an unexpected failure in that phase.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5520_PreInit_Error = 2214706
        AU2x5520_Init_Error = 2214707
        AU2x5520_InitComplete_Error = 2214708
        AU2x5520_PreTest_Error = 2214709
        AU2x5520_Test_Error = 2214710
        AU2x5520_TestComplete_Error = 2214711
    End Enum

    ''' <summary>
    ''' Runs the three readiness checks in order, and the first non-Ok state is returned unchanged.
    ''' Only when all of them pass does it run the common tasks, capture the user settings and
    ''' return the base PreInit result.
    ''' </summary>
    Public Overloads Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim rdsResult As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' initAU goes first; the installation and dialog-box checks after it use the same
            ' Resources.
            rdsResult = My.Component.PreInit.initAU(Resources)
            If rdsResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rdsResult

            rdsResult = My.Component.PreInit.isApplicationInstalled(Resources)
            If rdsResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rdsResult
            End If

            rdsResult = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If rdsResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rdsResult
            End If

            ' Runs only after every check passed, so user settings are captured only for an
            ' application that is installed and has no open dialog box.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)


        Catch ex1 As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim pioEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            pioEx.ErrorNumber = enuExceptionNumber.AU2x5520_PreInit_Error
            Trace.TraceError("Error : " & pioEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw pioEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise files, opens the first copy maximised, then saves the presentation
    ''' settings and runs the final tasks. Any failure is wrapped with the Init error number.
    ''' </summary>
    Public Overloads Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pioFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim pioFileInfo As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim appPowerPoint As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            'Copie des fichiers de l'exercice dans le dossier de destination
            pioFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            ' Files are copied from the component's source folder into the working folder returned
            ' by Paths(Resources); PreTest and TestComplete later look in that same folder.
            pioFolderInfos.SourceFolder = Paths.SourceFilePath
            pioFolderInfos.DestinationFolder = Me.Paths(Resources)

            ' Source and destination names come in numbered pairs from the resources. Copy 1 is
            ' the presentation that gets opened; destination name 2 is also the sound file name
            ' that Test expects on every slide.
            pioFileInfo = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            pioFolderInfos.FileInfosList.Add(pioFileInfo)
            pioFileInfo = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
            pioFolderInfos.FileInfosList.Add(pioFileInfo)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(pioFolderInfos, False)

            'Activation de l'application Power Point
            My.Component.ApplicationManager.Application.Activate()

            'Open Power Point Presentation
            appPowerPoint = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(pioFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            ' Presentations.Open received the absolute path of copy 1 with ReadOnly and Untitled
            ' off and WithWindow on. The window is maximised only when Open returned a
            ' presentation.
            If appPowerPoint IsNot Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized

            ' Runs after the presentation is open, so the settings saved here are taken with the
            ' exercise file loaded, along with the application settings from PreInit.
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex1 As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim pioEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            pioEx.ErrorNumber = enuExceptionNumber.AU2x5520_Init_Error
            Trace.TraceError("Error : " & pioEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw pioEx
        Finally
            ' Clears the local references on every exit path, including after an exception.
            pioFolderInfos = Nothing
            pioFileInfo = Nothing
            appPowerPoint = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Works on whatever presentation is active, expected to be the one Init just opened. It
    ''' switches to Normal view on slide 1, saves, and returns FinalTasks' state if that is not Ok.
    ''' </summary>
    Public Overloads Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim rdsResult As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            Dim appPowerPoint As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation

            My.Component.InitComplete.CommonTasks(appPowerPoint)
            ' Normal view at slide 1, with True passed as the third argument.
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            'Enregistrement du fichier au format classique Power Point
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' Runs after the file has been saved through the FileSave ribbon command, so the copy
            ' on disk matches what was just set up.
            rdsResult = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If rdsResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return rdsResult
            End If

        Catch ex1 As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim pioEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            pioEx.ErrorNumber = enuExceptionNumber.AU2x5520_InitComplete_Error
            Trace.TraceError("Error : " & pioEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw pioEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Readiness gate before grading. Each helper's non-Ok state is returned at once, so a later
    ''' check never runs on a presentation that failed an earlier one.
    ''' </summary>
    Public Overloads Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim appPowerPoint As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim rdsResult As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            rdsResult = My.Component.PreTest.CommonTasks(Resources)
            If rdsResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rdsResult
            End If

            'Activation de l'application si c'est possible (plugin)
            My.Component.ApplicationManager.Activate(False)

            'Get Presentation
            rdsResult = My.Component.PreTest.GetPresentation(Resources, appPowerPoint, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' GetPresentation received the same absolute path that Init opened (working folder
            ' plus destination name 1) and the appPowerPoint variable. The checks below use that
            ' variable, so a change to either file name must stay in step with Init.
            If rdsResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rdsResult
            End If


            ' After the presentation is found, the checks run in this order: it is active, its tag
            ' is correct, and then SlidesOk runs with the literal 8 passed as its last argument.
            rdsResult = My.Component.PreTest.IsPresentationActive(Resources, appPowerPoint)
            If rdsResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rdsResult
            End If

            rdsResult = My.Component.PreTest.TagOk(Resources, appPowerPoint)
            If rdsResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rdsResult
            End If

            rdsResult = My.Component.PreTest.SlidesOk(Resources, appPowerPoint, 8)
            If rdsResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rdsResult
            End If

        Catch ex1 As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim pioEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            pioEx.ErrorNumber = enuExceptionNumber.AU2x5520_PreTest_Error
            Trace.TraceError("Error : " & pioEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw pioEx
        Finally
            ' Drops the local reference on every exit path.
            appPowerPoint = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the active presentation. A failed check sets Score 0 and a response message, yet
    ''' still returns ReadyState Ok; the grade travels in result, and only a non-Ok state or an
    ''' exception means the test itself could not run.
    ''' </summary>
    Public Overloads Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim appPowerPoint As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' The caller's result is always replaced first, so any value passed in is discarded.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        ' This is read before the Try, so a failure here is not wrapped with the Test error
        ' number.
        appPowerPoint = My.Component.ApplicationManager.Application.ActivePresentation

        ' Slides.Range with no argument covers all slides, so each transition property read from
        ' it describes the whole deck. The first check that fails decides the message, so changing
        ' the order changes which response a student sees.
        Try

            'Vérification des transitions des diapos et du bruitage de même type
            If appPowerPoint.Slides.Range.SlideShowTransition.EntryEffect = Microsoft.Office.Interop.PowerPoint.PpEntryEffect.ppEffectNone Then
                ' First failure: the deck as a whole reports no entry effect.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' The value -2 gets its own response, C, and is tested before the general mismatch
            ' check so it never reaches response D.
            If appPowerPoint.Slides.Range.SlideShowTransition.EntryEffect = -2 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Any other effect than 3846 fails with D. For example, an effect value of 3845 passes
            ' both earlier tests and stops here.
            If appPowerPoint.Slides.Range.SlideShowTransition.EntryEffect <> 3846 Then
                'Red.Diapos(5.B)
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only once the entry effect equals 3846. A mixed sound type across the range
            ' gives F, the same response the per-slide name loop gives.
            If appPowerPoint.Slides.Range.SlideShowTransition.SoundEffect.Type = Microsoft.Office.Interop.PowerPoint.PpSoundEffectType.ppSoundEffectsMixed Then
                'Red.Diapos(7.B)
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Anything other than a sound taken from a file gives B. Only the Else branch goes on
            ' to compare names.
            If appPowerPoint.Slides.Range.SlideShowTransition.SoundEffect.Type <> Microsoft.Office.Interop.PowerPoint.PpSoundEffectType.ppSoundFile Then
                'Red.Diapos(6.B)
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Slide 1's sound name, lower-cased, is the reference. Slides(1) needs at least
                ' one slide; otherwise the COM call fails and the error is wrapped with the Test
                ' number.
                Dim flag_membre_groupe As String = appPowerPoint.Slides(1).SlideShowTransition.SoundEffect.Name.ToLower
                'Test si c'est bien le même type de bruitage pour toutes les diapos
                For i As Integer = 1 To appPowerPoint.Slides.Count
                    ' The comparison is case-insensitive because both sides are lower-cased. The
                    ' loop also compares slide 1 with itself, which always matches.
                    If appPowerPoint.Slides(i).SlideShowTransition.SoundEffect.Name.ToLower <> flag_membre_groupe Then
                        'Red.Diapos(7.B)
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_F")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                Next
            End If

            ' All slides now share one sound name, so checking slide 1 is enough. It must equal
            ' destination name 2 from Init, case-insensitively; for example "Bell.wav" against
            ' "bell.wav" passes.
            If appPowerPoint.Slides(1).SlideShowTransition.SoundEffect.Name.ToLower <> Resources.GetStringValue("File_DestinationName_2").ToLower Then
                'Red.Diapos(6.B)
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when every check passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex1 As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim pioEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            pioEx.ErrorNumber = enuExceptionNumber.AU2x5520_Test_Error
            Trace.TraceError("Error : " & pioEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw pioEx
        Finally
            appPowerPoint = Nothing
        End Try

        ' Success path. Its Ok state matches the one returned by the failed-check branches.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleanup after grading: restores the presentation settings, closes files, restores the
    ''' application settings, then closes everything in the two folders and runs the final tasks.
    ''' Each step's non-Ok state is returned at once, skipping the steps after it.
    ''' </summary>
    Public Overloads Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim rdsResult As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' Its state decides whether cleanup runs at all; see the rule below.
            rdsResult = My.Component.TestComplete.CommonTasks(Resources)

            ' None still closes the files in both folders before returning. If closing
            ' fails, the close result is returned instead of the original one. Any other non-Ok
            ' state returns without closing anything.
            If rdsResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If rdsResult.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Répertoire source et depot de la planche
                    Dim rdsCloseResult As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If rdsCloseResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return rdsCloseResult
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rdsResult
            End If


            ' The presentation settings saved in Init are restored while working file 1 is still
            ' open; only then is that file closed. The state returned by CloseWorkingFile is not
            ' checked.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Closes any other open files; a non-Ok state leaves the application settings
            ' unrestored.
            rdsResult = My.Component.TestComplete.CloseOtherFiles(Resources)
            If rdsResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rdsResult
            End If

            ' Application settings from PreInit are restored only after the exercise documents are
            ' closed. After that, every file in the working folder and the template folder is
            ' closed, the same call used on the None path above.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)


            'Répertoire source et depot de la planche
            rdsResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If rdsResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rdsResult
            End If


            ' Final step; only when it returns Ok does TestComplete return the base result.
            rdsResult = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If rdsResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rdsResult
            End If

        Catch ex1 As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim pioEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            pioEx.ErrorNumber = enuExceptionNumber.AU2x5520_TestComplete_Error
            Trace.TraceError("Error : " & pioEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw pioEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

End Class
