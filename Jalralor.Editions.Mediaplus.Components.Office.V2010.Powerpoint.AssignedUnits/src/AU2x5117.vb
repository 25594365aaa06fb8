' Grades one PowerPoint exercise: the student must have a slide show running for the copied
' working presentation, standing at show position 3. The class follows the AssignedUnitModel
' lifecycle. PreInit checks the environment and stores the application's user settings in
' pioUserParameters. Init copies and opens the working file, InitComplete prepares and saves it,
' and PreTest validates it. Test scores it, and TestComplete restores the settings and closes
' files. Init and TestComplete read the settings PreInit stored, so PreInit must run first. Every
' phase lets WindowsApplicationException through unchanged and wraps any other exception with that
' phase's error number.
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports AssignedUnit = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit

''' <summary>
''' One assigned unit whose phase overrides each end by handing back the base class's own phase
''' result once their local steps succeed.
''' </summary>
Friend Class AU2x5117
    Inherits AssignedUnitModel

#Region "Enumerations"

    ''' <summary>
    ''' Error numbers set on wrapped exceptions. Members without a value count up from the first
    ''' one, so PreInit is 2214103, Init 2214104, InitComplete 2214105, PreTest 2214106, Test
    ''' 2214107 and TestComplete 2214108. SlideShowOK is set apart at 2214856.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5117_PreInit_Error = 2214103
        AU2x5117_Init_Error
        AU2x5117_InitComplete_Error
        AU2x5117_PreTest_Error
        AU2x5117_Test_Error
        AU2x5117_TestComplete_Error
        AU2x5117_SlideShowOK_Error = 2214856
    End Enum
#End Region

#Region "Properties"

    ''' <summary>
    ''' Application settings captured in PreInit. Init and TestComplete pass this same object back
    ''' to the helpers, so it stays Nothing if PreInit failed or was skipped.
    ''' </summary>
    Private pioUserParameters As UserParameters
    Public Overrides ReadOnly Property Guid As Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths so the stored pioPaths is seen as a Component.Paths. Paths(Resources)
    ''' is used as the destination folder that receives the working copy.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region


#Region "Methods"

    ''' <summary>
    ''' Runs environment checks in order: unit resources, whether the application is installed, and
    ''' whether dialog boxes are closed. Each check returns early with its non-Ok state, so later
    ''' steps and the settings snapshot happen only when all of them pass.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim rs = My.Component.PreInit.InitAU(Resources)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rs

            'On verifie que l'application est bien powerpoint
            rs = My.Component.PreInit.IsApplicationInstalled(Resources)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rs
            End If

            'On vérifie que les boites de dialogue sont fermés
            rs = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rs
            End If

            'On fait les tachés du composant
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            'On sauvegarde les paramètres utilisateur de l'application
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch exWin As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch exc As Exception
            ' Any exception other than WindowsApplicationException is wrapped here, so callers
            ' only ever see that type, carrying the PreInit error number.
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, exc)
            ex.ErrorNumber = CInt(enuExceptionNumber.AU2x5117_PreInit_Error)

            Trace.TraceError("Error : " & ex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Only reached when no check failed, so the phase's final state comes from the base
        ' implementation.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the source file into the destination folder and opens that copy, never the original.
    ''' The student therefore always works on a fresh copy named by File_DestinationName_1.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim fileInfos As FileInfos
        Dim folderInfos As FolderInfos
        Dim presentation As Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            folderInfos = New FolderInfos
            folderInfos.SourceFolder = Paths.SourceFilePath
            ' The destination folder computed here must match the one PreTest rebuilds from
            ' Paths(Resources) and the same resource name. Otherwise PreTest would look for the
            ' file elsewhere.
            folderInfos.DestinationFolder = Paths(Resources)

            fileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)

            FileSystem.FileCopy(folderInfos, False)

            'On active PowerPoint
            My.Component.ApplicationManager.Application.Activate()

            'On ouvre la présentation qui se trouve dans le dossier de destination
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(folderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            ' The window is maximized only when Open returned a presentation. ActiveWindow is
            ' assumed to be the window just opened with the window option set to true.
            If presentation IsNot Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized

            ' Stores the presentation's settings into the object that PreInit created.
            ' TestComplete later passes it to RestoreParamPresentation.
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'On appelle cette méthode pour effectuer les traitements communsau niveau du composant
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch exWin As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch exc As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exc)
            ex.ErrorNumber = CInt(enuExceptionNumber.AU2x5117_Init_Error)

            Trace.TraceError("Error : " & ex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ex
        Finally
            'On libère la mémoire des objets
            folderInfos = Nothing
            fileInfos = Nothing
            ' Clearing the locals drops the .NET references in every outcome, including the
            ' throwing paths, whether or not the copy and open succeeded.
            presentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Prepares the already opened active presentation and then saves it through the FileSave
    ''' ribbon command. Because the save comes after ActiveSlide, CommonTasks and TagShapes, the
    ''' file on disk includes whatever those calls changed.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 2, True)
            My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 4, False)

            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'On appelle cette méthode pour effectuer les opérations communes au composant
            Dim rs = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' A non-Ok state from FinalTasks ends the phase without calling the base InitComplete.
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return rs
            End If

        Catch exWin As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch exc As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exc)
            ex.ErrorNumber = CInt(enuExceptionNumber.AU2x5117_InitComplete_Error)

            Trace.TraceError("Error : " & ex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function


    ''' <summary>
    ''' Validates the working copy before grading. Each helper's state is checked in turn: common
    ''' tasks, locating the presentation at the destination path, whether it is active, TagOk and
    ''' SlidesOk. The first non-Ok state is returned and the remaining checks are skipped.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oPresentation As Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim rs = My.Component.PreTest.CommonTasks(Resources)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

            ' Brings the application forward before the presentation is looked up and its active
            ' state is checked.
            My.Component.ApplicationManager.Activate(False)

            ' The path is built the same way as in Init: destination folder plus
            ' File_DestinationName_1, made absolute. oPresentation goes in as Nothing and is then
            ' handed to the checks that follow.
            rs = My.Component.PreTest.GetPresentation(Resources, oPresentation, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

            'Vérifie que le document en train d'être évalué est le document actif
            rs = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

            rs = My.Component.PreTest.TagOk(Resources, oPresentation)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

            ' Constant value handed to SlidesOk for this exercise.
            Const intNombreDiapos As Integer = 5

            rs = My.Component.PreTest.SlidesOk(Resources, oPresentation, intNombreDiapos)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

        Catch exWin As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch exc As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exc)
            ex.ErrorNumber = CInt(enuExceptionNumber.AU2x5117_PreTest_Error)

            Trace.TraceError("Error : " & ex.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ex
        Finally
            'On libère la mémoire
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grading order: no slide show window gives Html_Response_A, no show window for the working
    ''' file gives Html_Response_C, and a show not at position 3 gives Html_Response_B. Each of
    ''' these scores 0, and passing all three scores 100. A wrong answer is still a normal result,
    ''' so every path returns an Ok state and only exceptions signal failure.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim oPresentation As Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A new Result is created before any check, so the caller's ByRef variable never keeps an
        ' older result, even on the early returns.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            'a- Absence d'élément dans l'onglet diaporama
            If My.Component.ApplicationManager.Application.SlideShowWindows.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A show can be running for another presentation. In that case SlideShowWindows.Count
            ' is not 0, but no window matches the working file.
            If SlideShowOK() Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' SlideShowOK is called again here, so the windows are scanned a second time. With a
            ' matching show at position 2, for example, the answer is Html_Response_B.
            If SlideShowOK.View.CurrentShowPosition <> 3 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when a show window matches the working file and its view stands at
            ' position 3.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch exWin As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch exc As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exc)
            ex.ErrorNumber = CInt(enuExceptionNumber.AU2x5117_Test_Error)
            Trace.TraceError("Error : " & ex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ex
        Finally
            'On libère la mémoire du document.
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>
    ''' Cleans up after grading. If the common tasks are not Ok, restoration is skipped. Otherwise
    ''' the presentation settings are restored, the working file and other files are closed, the
    ''' application settings are restored, everything in the unit's folders is closed and FinalTasks
    ''' runs. The first non-Ok state stops the sequence.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim rs = My.Component.TestComplete.CommonTasks(Resources)
            ' On this early path neither RestoreParamPresentation nor RestoreParamApplication
            ' runs, so the settings saved in PreInit stay unapplied.
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only Nok triggers the long close of every file in the Jalralor folders. Any
                ' other non-Ok state is returned as is. If that close fails, its state is returned
                ' instead of rs.
                If rs.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'les fichiers dans les dossiers Jalralor appartiennent à l'eleve : longue fermeture
                    Dim rsClose = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If rsClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return rsClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rs
            End If

            'On restaure les paramètres de la présentation
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Presentation settings are restored just before this call, while the working file is
            ' still open.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Ferme des fichiers autres que le working file
            rs = My.Component.TestComplete.CloseOtherFiles(Resources)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rs
            End If

            'On restaure les paramètres de l'application [méthode interactive]
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Ferme tous les fichiers dans les dossiers Enis
            rs = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rs
            End If

            'On copy les fichiers obligatoires [Methode non interactive]
            rs = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rs
            End If

        Catch exWin As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch exc As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exc)
            ex.ErrorNumber = CInt(enuExceptionNumber.AU2x5117_TestComplete_Error)

            Trace.TraceError("Error : " & ex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every helper state above was Ok.
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Returns the first slide show window, in collection order, whose presentation is the working
    ''' copy, or Nothing. The collection is 1-based, hence the loop from 1 to Count. A name matches
    ''' either directly, ignoring case, or after AppExt is appended. For example, a Name of "deck"
    ''' with AppExt ".pptx" matches "Deck.pptx". Because Or is not short-circuiting, both
    ''' comparisons are always evaluated.
    ''' </summary>
    Private Function SlideShowOK() As SlideShowWindow
        TraceHelp.DebutTrace(Me.GetType.ToString, "SlideShowOK")
        Dim s As Integer
        Try
            For s = 1 To My.Component.ApplicationManager.Application.SlideShowWindows.Count
                If My.Component.ApplicationManager.Application.SlideShowWindows(s).Presentation.Name.ToLower = Resources.GetStringValue("File_DestinationName_1").ToLower Or My.Component.ApplicationManager.Application.SlideShowWindows(s).Presentation.Name.ToLower & Resources.GetBaseStringValue("AppExt") = Resources.GetStringValue("File_DestinationName_1").ToLower Then
                    Trace.TraceInformation("Retour : ok")
                    TraceHelp.FinTrace(Me.GetType.ToString, "SlideShowOK", "Retour : ok")
                    Return My.Component.ApplicationManager.Application.SlideShowWindows(s)
                End If
            Next s
            TraceHelp.FinTrace(Me.GetType.ToString, "SlideShowOK", "Retour : Nothing")
            Return Nothing

        Catch exWin As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "SlideShowOK")
            Throw
        Catch ex As Exception
            ' Wraps unexpected errors under the SlideShowOK error number. Test lets this exception
            ' propagate, so a failure here becomes a thrown error, not a score.
            Dim exapp As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction IsParagraphsCorrect", ex)
            exapp.ErrorNumber = CInt(enuExceptionNumber.AU2x5117_SlideShowOK_Error)
            Trace.TraceError("Error : " & exapp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "SlideShowOK")
            Throw exapp
        End Try
    End Function

#End Region

End Class
