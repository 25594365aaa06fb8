' Runs one PowerPoint exercise through the lifecycle phases of AssignedUnitModel: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit checks that the application is ready and
' captures the user's settings in pioUserParameters. Init then uses those settings and copies and
' opens the exercise file, and TestComplete restores them, so PreInit must run before both.
' InitComplete sets the slide size to on-screen and saves, and Test scores the learner by whether
' the active presentation now uses the on-screen 16:9 size. Each phase rethrows
' WindowsApplicationException unchanged and wraps any other exception with a phase-specific number
' from enuExceptionNumber.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

Friend Class AU2x5118
    Inherits AssignedUnitModel

#Region "Déclarations"

    ''' <summary>
    ''' Objet de paramètres de l'utilisateur
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Propriétés"


    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property


    ''' <summary>
    ''' Typed view of the base class field pioPaths. The getter casts with DirectCast, so the stored
    ''' object must be a Paths instance or the get throws InvalidCastException.
    ''' </summary>
    Protected Property Paths() As Paths
        Get
            Return DirectCast(pioPaths, Paths)
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property


#End Region

#Region "Méthodes"

#Region "PreInit"
    ''' <summary>
    ''' PreInit
    ''' </summary>
    ''' <returns>Ok</returns>
    ''' <remarks>Initialisation du composant</remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Each helper result is checked in turn. The first state that is not Ok is returned as is,
        ' so later steps and MyBase.PreInit run only when every check passes.
        Dim oUrState As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(PreInit))
        Try
            oUrState = My.Component.PreInit.initAU(Resources)
            If oUrState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return oUrState
            End If

            ' Runs only after initAU succeeds. The installation check must pass before the dialog
            ' check and before any process handling.
            oUrState = My.Component.PreInit.isApplicationInstalled(Resources)

            If oUrState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
                Return oUrState
            End If

            ' Vérifions si il n'y a aucun boite modale d'Office d'ouverte 
            oUrState = My.Component.PreInit.IsDialogBoxClosed(Resources)

            If oUrState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
                Return oUrState
            End If

            ' Killer process Office
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            ' Sauvegarde des paramètres de l'application 
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
            ' Exceptions already of the application type keep their own error number and pass up
            ' unchanged. Only the trace is closed here.
            Throw
        Catch ex As Exception
            ' Any other exception becomes a WindowsApplicationException with the original as inner
            ' exception. Its ErrorNumber lets a caller tell which phase failed (2214076 for
            ' PreInit).
            Dim odeException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            odeException.ErrorNumber = CInt(enuExceptionNumber.AU2x5118_PreInit_Error)
            Trace.TraceError("Error : " & odeException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
            Throw odeException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
        Return MyBase.PreInit()
    End Function
#End Region
#Region "Init"
    ''' <summary> 
    ''' Init
    ''' </summary>
    ''' <returns>Ok</returns>
    ''' <remarks>Initialisation de l'exercice</remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim osFileinfos As Base.Component.FileInfos
        Dim osFolderInfos As Base.Component.FolderInfos
        Dim osPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(Init))
        Try
            ' Builds a one-file copy job. The source is the file named by File_SourceName_1 in
            ' Paths.SourceFilePath, and the target is File_DestinationName_1 in the folder Paths
            ' yields for Resources. PreTest later rebuilds this same target path to find the
            ' learner's file.
            osFolderInfos = New Base.Component.FolderInfos()
            osFolderInfos.SourceFolder = Paths.SourceFilePath
            osFolderInfos.DestinationFolder = Paths(Resources)
            osFileinfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            osFolderInfos.FileInfosList.Add(osFileinfos)
            Base.Component.FileSystem.FileCopy(osFolderInfos, False)

            'Activation de l'application :
            My.Component.ApplicationManager.Application.Activate()

            ' Opens the copied file with PowerPoint's Presentations.Open: ReadOnly = msoFalse,
            ' Untitled = msoFalse and WithWindow = msoTrue. The learner therefore edits the copy
            ' under its own name in a visible window. The path is made absolute with GetFullPath.
            osPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(osFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            ' The window is maximized only when Open returned a presentation. Otherwise the
            ' settings are still saved and FinalTasks still runs.
            If osPresentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If
            ' Sauvegarde des paramètres de l'application 
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Init))
            Throw
        Catch ex As Exception
            Dim odeException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            odeException.ErrorNumber = CInt(enuExceptionNumber.AU2x5118_Init_Error)
            Trace.TraceError("Error : " & odeException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Init))
            Throw odeException
        Finally
            ' The locals are cleared on every exit path, including after an exception.
            osFolderInfos = Nothing
            osFileinfos = Nothing
            osPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Init))
        Return MyBase.Init()
    End Function
#End Region
#Region "InitComplete"
    ''' <summary>
    ''' InitComplete
    ''' </summary>
    ''' <returns>Ok</returns>
    ''' <remarks>Déplacement des fichiers, mise à jour des objets de substitution</remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim oUrState As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(InitComplete))
        Try
            ' Works on whichever presentation is active, which is expected to be the file Init
            ' just opened.
            Dim osPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation
            My.Component.InitComplete.CommonTasks(osPresentation)
            'Placer la scroll bar sur les thumbnails 
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 3, True)
            ' Sets a starting state that Test scores as wrong: ppSlideSizeOnScreen is not
            ' ppSlideSizeOnScreen16x9, so an unchanged file gets Html_Response_A.
            My.Component.ApplicationManager.Application.ActivePresentation.PageSetup.SlideSize = Microsoft.Office.Interop.PowerPoint.PpSlideSizeType.ppSlideSizeOnScreen
            ' Runs the ribbon Save command so the file on disk already carries the on-screen slide
            ' size before the learner begins.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            oUrState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' A state from FinalTasks that is not Ok is returned as is, and MyBase.InitComplete is
            ' then skipped.
            If oUrState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))
                Return oUrState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))
            Throw
        Catch ex As Exception
            Dim odeException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            odeException.ErrorNumber = CInt(enuExceptionNumber.AU2x5118_InitComplete_Error)
            Trace.TraceError("Error : " & odeException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))
            Throw odeException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))
        Return MyBase.InitComplete()
    End Function
#End Region
#Region "PreTest"
    ''' <summary>
    ''' PreTest
    ''' </summary>
    ''' <returns>Ok</returns>
    ''' <remarks>Vérifie que le fichier est bien modifié par le stagiaire</remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim osPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(PreTest))
        Try
            ' The gate checks run in a fixed order: common tasks, getting the presentation,
            ' checking that it is open, checking its project tag, then checking its slides. The
            ' first state that is not Ok stops the chain and is returned, so Test is reached only
            ' with a tagged presentation that passes every check.
            Dim osuState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If osuState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return osuState
            End If

            My.Component.ApplicationManager.Activate(False)

            ' Récupère la présentation
            osuState = My.Component.PreTest.GetPresentation(Resources, osPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            If osuState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return osuState
            End If

            ' Vérifie que la présentation est bien ouverte
            osuState = My.Component.PreTest.IsPresentationActive(Resources, osPresentation)

            If osuState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return osuState
            End If

            ' Vérifie que le fichier possède le tag du projet
            osuState = My.Component.PreTest.TagOk(Resources, osPresentation)

            If osuState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return osuState
            End If

            ' La présentation doit avoir 5 diapositives
            osuState = My.Component.PreTest.SlidesOk(Resources, osPresentation, 5)

            If osuState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return osuState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
            Throw
        Catch ex As Exception
            Dim odeException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            odeException.ErrorNumber = CInt(enuExceptionNumber.AU2x5118_PreTest_Error)
            Trace.TraceError("Error : " & odeException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
            Throw odeException
        Finally
            ' Only the local reference is cleared. The presentation itself stays open for Test,
            ' which reads ActivePresentation.
            osPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
        Return MyBase.PreTest()
    End Function
#End Region
#Region "Test"
    ''' <summary>
    ''' Test
    ''' </summary>
    ''' <returns>Ok</returns>
    ''' <remarks>Le test vérifie que le format de page est en plein Ã©cran</remarks>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim osPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(Test))
        ' A new Result is assigned to the ByRef argument first, so the caller always gets a fresh
        ' object and never its previous score.
        result = New Interfaces.AssignedUnit.Result
        ' Scores the active presentation, not a path, so it relies on the PreTest checks having
        ' run on that same presentation.
        osPresentation = My.Component.ApplicationManager.Application.ActivePresentation
        Try
            ' The custom size is checked first, so it always gets its own message
            ' (Html_Response_B), whatever its dimensions.
            If osPresentation.PageSetup.SlideSize = Microsoft.Office.Interop.PowerPoint.PpSlideSizeType.ppSlideSizeCustom Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Html_Response_B")
                ' The step returns Ok even for a wrong answer. Only Score and Message
                ' tell the outcomes apart.
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' Any other size that is not on-screen 16:9 gets Html_Response_A. For example, the
            ' ppSlideSizeOnScreen value set in InitComplete lands here with score 0.
            If osPresentation.PageSetup.SlideSize <> Microsoft.Office.Interop.PowerPoint.PpSlideSizeType.ppSlideSizeOnScreen16x9 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Html_Response_A")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' Full marks are given only for ppSlideSizeOnScreen16x9. Scores are all-or-nothing: 0
            ' or 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test))
            Throw
        Catch ex As Exception
            Dim odeException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            odeException.ErrorNumber = CInt(enuExceptionNumber.AU2x5118_Test_Error)
            Trace.TraceError("Error : " & odeException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test))
            Throw odeException
        Finally
            osPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Ok")
        ' Success also returns Ok, like both failure branches. The trace tag "Ok" separates it
        ' from the Html_Response_A and Html_Response_B traces.
        Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
    End Function
#End Region
#Region "TestComplete"
    ''' <summary>
    ''' TestComplete
    ''' </summary>
    ''' <returns>Ok</returns>
    ''' <remarks>Réinitialisation des paramètres de PowerPoint</remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(TestComplete))

        Try
            ' Vérifions si il n'y a aucun boite modale d'Office d'ouverte 
            Dim osuState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If osuState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Ok is handled apart from other non-success states: files in the working
                ' and template folders are closed first. The original state is still returned
                ' unless that closing fails.
                If osuState.ReadyState = ReadyState.EnuReadyState.Ok Then
                    Dim osuCloseState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)

                    If osuCloseState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
                        Return osuCloseState
                    End If
                End If
                ' A state that is not Ok from CommonTasks ends TestComplete here, before any
                ' settings are restored or files closed.
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
                Return osuState
            End If
            'Restauration des paramètres de l'application: 
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Files the learner opened apart from the exercise file are closed next. If this
            ' fails, the application settings below are not restored.
            osuState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If osuState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
                Return osuState
            End If
            'Restauration des paramètres de l'application: 
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Last cleanup step: closes anything still open from the working folder or the
            ' template folder before FinalTasks runs.
            osuState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)

            If osuState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
                Return osuState
            End If

            osuState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If osuState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
                Return osuState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
            Throw
        Catch ex As Exception
            Dim odeException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            odeException.ErrorNumber = CInt(enuExceptionNumber.AU2x5118_TestComplete_Error)
            Trace.TraceError("Error : " & odeException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
            Throw odeException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
        Return MyBase.TestComplete()
    End Function
#End Region
#End Region

    ''' <summary>
    ''' One error number per lifecycle phase, in consecutive order from 2214076 (PreInit) to 2214081
    ''' (TestComplete). Each number is set only in its own phase's catch block.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x5118_PreInit_Error = 2214076
        AU2x5118_Init_Error = 2214077
        AU2x5118_InitComplete_Error = 2214078
        AU2x5118_PreTest_Error = 2214079
        AU2x5118_Test_Error = 2214080
        AU2x5118_TestComplete_Error = 2214081
    End Enum
End Class
