' Runs one PowerPoint exercise through a fixed lifecycle in which each phase overrides the base
' model and returns a ReadyState: PreInit, Init, InitComplete, PreTest, Test and TestComplete.
' PreInit checks the preconditions and stores the user's application preferences in
' pioUserParameters. Init and TestComplete later read that field, so PreInit must run first. Init
' copies a source file into the working folder and opens it, and InitComplete turns SnapToGrid on
' and saves. Test scores the learner on whether SnapToGrid was turned back off, and TestComplete
' restores the saved settings and closes files. In every phase, any exception that is not a
' WindowsApplicationException is wrapped in one that carries that phase's number from
' enuExceptionNumber.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.My.Component

Friend Class AU2x5303
    Inherits AssignedUnitModel

#Region "DECLARATIONS"

#Region "Types"

#End Region

#Region "Variables"

	''' <summary>
	''' Filled by PreInit from SaveParamApplication. Init passes it to SaveParamPresentation and
	''' FinalTasks, and TestComplete hands it to both restore calls. If PreInit exits early or
	''' throws before its last step, the field stays Nothing for those later phases.
	''' </summary>
	Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Guid"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
#End Region

#Region "Propriétés"

	''' <summary>
	''' Shadows hides the base member only when it is reached through this class's type.
	''' Paths(Resources) elsewhere in this class indexes the returned Component.Paths with
	''' Resources, and that value is used as the working folder.
	''' </summary>
	Protected Shadows Property Paths() As Component.Paths
		Get
			Return pioPaths
		End Get
		Set(ByVal Value As Component.Paths)
			pioPaths = Value
		End Set
	End Property

#End Region

#End Region

#Region "FONCTIONS"

#Region "PreInit"
	''' <summary>
	''' The three checks run in order, and each returns its non-Ok result at once, so later checks
	''' and the preference save are skipped. FinTrace is called before every exit so that each
	''' DebutTrace stays paired.
	''' </summary>
	Public Overrides Function PreInit() As AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")


        Try

            Dim PreInitResult As AssignedUnit.ReadyState

            'inits
            PreInitResult = My.Component.PreInit.initAU(Resources)
            ' initAU must succeed before the installation and modal-dialog checks are worth
            ' running.
            If PreInitResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'on sort et on retourne le réultat négatif
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return PreInitResult
            End If

            'Test partie bloquante - installation du logiciel ?
            PreInitResult = My.Component.PreInit.isApplicationInstalled(Resources)
            If PreInitResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return PreInitResult
            End If

            'test partie bloquante - présence de fenêtre modale ?
            PreInitResult = My.Component.PreInit.IsDialogBoxClosed(Resources)
            ' Once this check passes, CommonTasks sets up the process name and paths, and
            ' SaveParamApplication captures the preferences into pioUserParameters, in that order.
            If PreInitResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return PreInitResult
            End If

            'Derniers traitements : Instanciation des variables, des chemins de dossiers ... (bloquants)
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            'sauvegarde des preferences utilisateur applicatives
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ExWindowsApplication As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged with Throw, which keeps its own
            ' ErrorNumber and stack; only other exceptions are wrapped below.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch Ex As Exception
            ' The original exception becomes the inner exception, so its details stay in the
            ' traced ToString output.
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), Ex)
            ioEx.ErrorNumber = CInt(enuExceptionNumber.AU2x5303_PreInit_Error)
            Trace.TraceError("Error : " & ioEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ioEx
        End Try
        'traces de fin
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ''REMARQUE : dans les composants , il ne peut pas y avoir de "Return" dans l'unité originelle

        Return MyBase.PreInit()

    End Function
#End Region

#Region "Init"

    ''' <summary>
    ''' Copies one source file into the working folder, opens the copy in PowerPoint and maximizes
    ''' its window, then records presentation settings and runs the shared final tasks.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        'TRACE.DEBUTTRACE 
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim pioFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim pioFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim pioPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try

            'Dims
            pioFolderInfos = New Client.Plugin.Base.Component.FolderInfos()
            ' Source and destination come from two different members of Paths: SourceFilePath for
            ' the original, and the Resources-indexed value for the working copy.
            pioFolderInfos.SourceFolder = Paths.SourceFilePath()
            pioFolderInfos.DestinationFolder = Paths(Resources)
            ' File_DestinationName_1 is also used to open the copy here and to locate it again in
            ' PreTest, so the working file keeps the same name across phases.
            pioFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            pioFolderInfos.FileInfosList.Add(pioFileInfos)

            'copie des fichiers dans le dossier de travail
            Client.Plugin.Base.Component.FileSystem.FileCopy(pioFolderInfos, False)

            'ACTIVE AND OPEN THE FILE
            ApplicationManager.Application.Activate()
            ' The full path is rebuilt from DestinationFolder plus the destination name, the
            ' ReadOnly argument is left at its default, and the third argument passes False.
            pioPres = ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(pioFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), , False)
            ' ActiveWindow is maximized only when Open returned a presentation.
            If Not (pioPres Is Nothing) Then
                ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'SAUVEGARDES DES VARIABLES GLOBALES POUR LE FICHIER
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'TACHES COMMUNES FINALES
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)


        Catch ExWindowsApplication As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch Ex As Exception
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), Ex)
            ioEx.ErrorNumber = CInt(enuExceptionNumber.AU2x5303_Init_Error)
            Trace.TraceError("Error : " & ioEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ioEx
        Finally
            ' Runs on both success and failure. It only drops the local references; the opened
            ' presentation is not closed here.
            pioFolderInfos = Nothing
            pioFileInfos = Nothing
            pioPres = Nothing
        End Try

        'TRACE.FinTRACE
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' Reached only when every step above completed without throwing; the base class's Init
        ' result becomes this phase's result.
        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Prepares the starting state: common tasks on the active presentation, slide 1 shown in
    ''' normal view, shapes on slide 1 tagged, then SnapToGrid set on and the file saved.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        'trace de début
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            'Dims
            Dim asResult As AssignedUnit.ReadyState
            Dim pioPres As Microsoft.Office.Interop.PowerPoint.Presentation
            ' Relies on Init having left the working copy as the active presentation.
            pioPres = ApplicationManager.Application.ActivePresentation


            'Tâches communes
            My.Component.InitComplete.CommonTasks(pioPres)
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)
            My.Component.InitComplete.TagShapes(ApplicationManager.Application.ActivePresentation, 1, False)

            'Instructions

            ApplicationManager.Application.ActivePresentation.SnapToGrid = True

            ' The FileSave ribbon command is run through ExecuteMso, so the saved working file
            ' holds SnapToGrid on before FinalTasks runs.
            ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Tâches finales : Sauvegardes du fichier, des variables globales, des paramètres applicatifs.
            asResult = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' A non-Ok result from FinalTasks is returned as is, and MyBase.InitComplete is
            ' skipped.
            If asResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return asResult
            End If


        Catch ExWindowsApplication As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch Ex As Exception
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), Ex)
            ioEx.ErrorNumber = CInt(enuExceptionNumber.AU2x5303_InitComplete_Error)
            Trace.TraceError("Error : " & ioEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ioEx
        End Try

        'trace de fin
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        ''REMARQUE : dans les composants , il ne peut pas y avoir de "Return" dans l'unité originelle

        Return MyBase.InitComplete

    End Function

#End Region

#Region "PreTest"
    ''' <summary>
    ''' Checks in order: common tasks, getting the working presentation, whether it is the active
    ''' one, the tag check, then the slides check. The first non-Ok result stops the phase and is
    ''' returned.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        'trace de début
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        'Dims
        Dim pioPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        ' pioPres is passed in as Nothing. The later checks receive whatever GetPresentation
        ' leaves in it.
        Try

            'Dim
            Dim asResult As AssignedUnit.ReadyState

            'Tâches communes
            asResult = My.Component.PreTest.CommonTasks(Resources)
            If asResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return asResult
            End If

            'TIP (RECUPERER L'APPLICATION SI NECESSAIRE) REMARQUE : cela arrive quelque fois que l'appli soit fermée 

            'ACTIVE AND OPEN THE FILE
            ApplicationManager.Activate(False)

            ' The path is built the same way Init built it: the Resources-indexed working folder
            ' combined with File_DestinationName_1.
            asResult = My.Component.PreTest.GetPresentation(Resources, pioPres, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If asResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return asResult
            End If

            'sur la bonne présentation ?
            asResult = My.Component.PreTest.IsPresentationActive(Resources, pioPres)
            If asResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return asResult
            End If

            'tag déjà supprimé ?
            asResult = My.Component.PreTest.TagOk(Resources, pioPres)
            If asResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return asResult
            End If

            'présence du diaporama en mode saisie ?
            asResult = My.Component.PreTest.SlidesOk(Resources, pioPres, 4)
            If asResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return asResult
            End If


        Catch ExWindowsApplication As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch Ex As Exception
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), Ex)
            ioEx.ErrorNumber = CInt(enuExceptionNumber.AU2x5303_PreTest_Error)
            Trace.TraceError("Error : " & ioEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ioEx
        Finally
            ' Only clears the local reference; the presentation stays open for Test.
            pioPres = Nothing
        End Try

        'trace de fin
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ''REMARQUE : dans les composants , il ne peut pas y avoir de "Return" dans l'unité originelle
        Return MyBase.PreTest

    End Function
#End Region

#Region "Test"

    ''' <summary>
    ''' result is replaced with a new Result before anything else, so any earlier value the caller
    ''' passed in is discarded.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        'trace de début
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        'Dims
        Dim pioPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        'instanciation de la class resultat
        result = New AssignedUnit.Result()

        pioPres = ApplicationManager.Application.ActivePresentation

        Try

            'test de la vérification de la case
            If pioPres.SnapToGrid = True Then
                ' SnapToGrid still on means the state set in InitComplete was not changed. The
                ' score is 0, Html_Response_A is shown, and Ok is returned at once without the
                ' final trace.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                ' The third argument records which response branch ended the trace.
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                'pas de passage à l'AU suivante (cas identique avec les pptx)
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Example: the learner switches snapping off, so SnapToGrid reads False, the score
                ' becomes 100 and the well-done HTML message is used.
                result.Score = 100
                result.Message = Resources.HtmlWellDone()
            End If

        Catch ExWindowsApplication As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch Ex As Exception
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), Ex)
            ioEx.ErrorNumber = CInt(enuExceptionNumber.AU2x5303_Test_Error)
            Trace.TraceError("Error : " & ioEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ioEx
        Finally
            pioPres = Nothing
        End Try

        'trace de fin
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Both scoring outcomes return Ok; the score is carried in result, not in the ReadyState.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Unless CommonTasks stops it, restores presentation settings, closes the working file and
    ''' other files, restores application settings, closes every file in the working and template
    ''' folders, then runs final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        'trace de début
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'Dim
            Dim asResult As AssignedUnit.ReadyState

            'Tâches en commun
            asResult = My.Component.TestComplete.CommonTasks(Resources)
            ' Any non-Ok result ends the phase here, but a None result first gets an attempt at
            ' closing the folder files.
            If asResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                If asResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    asResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    ' If the close fails, its result replaces the None and is returned instead.
                    If asResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return asResult
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return asResult
            End If

            'Tâches Spécifiques  à l'unité

            'on restaure les paramètres parametres de présentation à l'identique de leur état initial
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'on ferme le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            'on ferme tout fichier
            asResult = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' By this point, presentation settings were restored while the working file was still
            ' open, before CloseWorkingFile. Application settings are restored only after other
            ' files close successfully.
            If asResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return asResult
            End If

            'on restaure les paramètres application  à l'identique de leur état initial
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'on ferme tous les fichiers des dossiers de travail
            asResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' The same folder-wide close as in the None branch, now on the normal path, after both
            ' restores.
            If asResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return asResult
            End If

            'tâches finales communes
            asResult = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If asResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return asResult
            End If

        Catch ExWindowsApplication As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch Ex As Exception
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), Ex)
            ioEx.ErrorNumber = CInt(enuExceptionNumber.AU2x5303_TestComplete_Error)
            Trace.TraceError("Error : " & ioEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ioEx
        End Try

        'trace de fin
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ''REMARQUE : dans les composants , il ne peut pas y avoir de "Return" dans l'unité originelle
        Return MyBase.TestComplete

    End Function

#End Region

#End Region

#Region "ENUMERATIONS"
    ''' <summary>
    ''' One value per phase, assigned through CInt to ErrorNumber on the wrapped exception, so a
    ''' logged error shows which phase failed. The values run consecutively from 2214151 to 2214156.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5303_PreInit_Error = 2214151
        AU2x5303_Init_Error = 2214152
        AU2x5303_InitComplete_Error = 2214153
        AU2x5303_PreTest_Error = 2214154
        AU2x5303_Test_Error = 2214155
        AU2x5303_TestComplete_Error = 2214156

    End Enum
#End Region

End Class
