' Drives one PowerPoint exercise in which the learner must place a single sound action button on
' the first slide, through the base unit's phase methods. PreInit checks the workstation and the
' application, then captures application settings into pioUserParameters. Init copies two resource
' files into the learner's folder and opens the first one as a maximized presentation.
' InitComplete tags that presentation's slide master and layout and saves it. PreTest finds and
' checks the presentation again, Test grades the button that CountActionButton finds, and
' TestComplete restores the captured settings and closes files. Every phase stops at the first
' non-Ok ready state and otherwise returns the base class's result.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

''' <summary>
''' The phases share state through fields and through the open application. PreInit fills
''' pioUserParameters, which Init and TestComplete consume. Init opens the presentation that
''' InitComplete and Test later read as the application's ActivePresentation.
''' </summary>
Friend Class AU2x5515 : Inherits AssignedUnitModel

    ''' <summary>
    ''' Set only in PreInit from SaveParamApplication. Init passes it to SaveParamPresentation and
    ''' FinalTasks, and TestComplete hands it back to RestoreParamPresentation and
    ''' RestoreParamApplication. If PreInit has not run first, those calls receive Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Receives the value returned by TagDesignSM during InitComplete.
    ''' </summary>
    Private iShapeCount As Integer = 0

#Region " Déclaration des Routines"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Wraps the pioPaths field. Init, PreTest and TestComplete build the learner's folder paths
    ''' from it, and the common-task helpers receive it directly.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

    '/============================================================================================\
    '|                   Routine Pre-Init de lancement des controles pour l'unité                  |
    '|============================================================================================|
    '| But : Contient les chapitres permettant de vérifier certaines conditions à remplir avant   |
    '|       l'initialisation de l'unité                                                          |
    '\============================================================================================/
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Each check below returns its ready state as soon as it is not Ok, so the later checks
        ' and the settings capture only run on a workstation that passed the earlier ones.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            'Lancement des premiers contrôles liés à l'environnement du poste (trop de fichiers, contrôle sur des fichiers/dossiers ...)
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Me.Resources)
            ' Environment problems found by initAU end PreInit here, before the application is
            ' even looked for.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return oReadyState
            End If

            'Lancement du premier controle pour voir si le produit lié à l'unité peut être lancé
            oReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            '----------------------------- Appel des contrôles d'environnement -----------------------------------

            'Lancement du second controle pour voir si le produit lié à l'unité peut être lancé
            '------------ C'est l'utilisateur ou bien l'unité de la session précédente qui est dans l'attente d'une action ----------
            'Pour contrôler si le produit n'est pas en train d'attendre de l'utilisateur d'effectuer une action ou de clore une fenêtre lancée par l'application
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If


            '----------------------------- Appel des tâches communes  -----------------------------------
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths)


            '----------------------------- Tâches spécifiques à l'unité  -----------------------------------
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)


        Catch ex As Common.Exceptions.WindowsApplicationException

            ' An exception that is already a WindowsApplicationException is rethrown unchanged
            ' after closing the trace, so an error raised by a helper keeps its own number and is
            ' not wrapped a second time.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As System.Exception

            ' Any other exception is wrapped with this class's PreInit number and logged before it
            ' is rethrown, so callers only ever see WindowsApplicationException from this method.
            Dim badExc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            badExc.ErrorNumber = AU2x5515.enuExceptionNumber.AU2x5515_PreInit_Error
            Trace.TraceError("Error : " + badExc.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw badExc

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok and no exception occurred.
        Return MyBase.PreInit()


    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            oFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' Files are copied from the unit's source folder into the learner's personal folder.
            ' The list holds two pairs: the presentation (pair 1) and a second file whose
            ' destination name Test later expects as the button's sound name.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.FullPersonalPath(Me.Resources)

            oFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            oFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_2"), Me.Resources.GetStringValue("File_DestinationName_2"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' Copies both listed files in one call. The second argument is passed as False as it
            ' stands.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)

            My.Component.ApplicationManager.Application.Activate()

            ' Opens the learner's copy of the first file, not the source, so all work and grading
            ' happen on the personal copy. The two MsoTriState arguments pass msoFalse for
            ' ReadOnly and Untitled.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse)

            ' The window is maximized only when Open returned a presentation. ActiveWindow is
            ' expected to be the window Open just created.
            If Not oPresentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            '----------------------------- Appel des tâches communes spécifiques à l'unité -----------------------------------
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            ' Receives the settings that PreInit captured.
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, pioUserParameters)

        Catch ex As Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As System.Exception
            Dim badExc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            badExc.ErrorNumber = AU2x5515.enuExceptionNumber.AU2x5515_Init_Error
            Trace.TraceError("Error : " + badExc.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw badExc

        Finally

            ' The Finally clears the local references on every path out of the Try, including the
            ' rethrows.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    '/============================================================================================\
    '| Routine d'initialisation complète                                                                |
    '|============================================================================================|
    '| But : Ajouter du code si une action doit être réalisée en fin d'initialisation complète    |
    '|       (Uniquement si aucun apprenant n'a lancé l'unité)                                    |
    '\============================================================================================/
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim oReadyState As AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oTag As New Tools.Tag
        Dim oCommon As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            '----------------------------- Tâches spécifiques à l'unité  -----------------------------------
            oPresentation = My.Component.ApplicationManager.Application.ActivePresentation
            ' The common tasks and slide activation run on the presentation that Init opened,
            ' which is read here as the active one.
            My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            ' Tags the slide master design of the presentation. The count it returns is kept in
            ' iShapeCount.
            iShapeCount = oTag.TagDesignSM(oPresentation, 0)
            ' Looks up the master layout that matches the name of slide 1's layout and tags it.
            ' The tagging must happen before the save below so that the stored file carries the
            ' tags that PreTest later checks with TagOk.
            oTag.TagSlideMasterLayout(oCommon.GetMasterCustomLayout(oPresentation.Slides(1).CustomLayout.Name, oPresentation, 2))

            ' Saves through the ribbon's FileSave command, the same path a user save would take.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            '----------------------------- Appel des tâches communes spécifique à l'unité  -----------------------------------
            oReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            ' A non-Ok state from the final tasks is returned in place of the base class's
            ' InitComplete result.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oReadyState
            End If


        Catch ex As Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As System.Exception

            Dim badExc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            badExc.ErrorNumber = AU2x5515.enuExceptionNumber.AU2x5515_InitComplete_Error
            Trace.TraceError("Error : " + badExc.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw badExc

        Finally
            oPresentation = Nothing
            oTag = Nothing
            oCommon = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        'Appel du InitComplete de la classe supérieure (progressionelement)
        Return MyBase.InitComplete()


    End Function

    '/============================================================================================\
    '|                   Routine Pre-Test de lancement des controles pour l'unité                 |
    '|============================================================================================|
    '| But : Contient les chapitres permettant de vérifier certaines conditions à remplir avant   |
    '|       l'exécution du test propre à la classe                                               |
    '\============================================================================================/
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            '----------------------------- Appel des contrôles d'environnement au PreTest -----------------------------------
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' The application is activated after the environment checks and before the
            ' presentation is looked up, because GetPresentation and the checks that follow act on
            ' the running application.
            My.Component.ApplicationManager.Activate(False)

            'Récupération de la Présentation
            oReadyState = My.Component.PreTest.GetPresentation(Me.Resources, oPresentation, IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, oPresentation)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' The tag check relies on the tags that InitComplete wrote and saved.
            oReadyState = My.Component.PreTest.TagOk(Me.Resources, oPresentation)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' The checks run in a fixed order: active presentation, tags, slides, then new shapes
            ' in the master. The first failure decides the state that is returned. The numeric
            ' arguments are passed through as they stand.
            oReadyState = My.Component.PreTest.SlidesOk(Me.Resources, oPresentation, 8)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.NewShapeInMask(Me.Resources, 2, oPresentation, 1, 0, 0)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As System.Exception

            Dim badExc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            badExc.ErrorNumber = AU2x5515.enuExceptionNumber.AU2x5515_PreTest_Error
            Trace.TraceError("Error : " + badExc.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw badExc

        Finally
            oPresentation = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")


        'Appel du PreTest de la classe supérieure (progressionelement)
        Return MyBase.PreTest()


    End Function

    '/============================================================================================\
    '|                          Routine d'exécution du test propre à l'unité                      |
    '|============================================================================================|
    '| But : Vérifier que tous les ajouts et modifications nécessaires ont été réalisés par       |
    '|       l'apprenant                                                                          |
    '\============================================================================================/
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim iNbButton As Integer = 0
        Dim oShape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A fresh Result is assigned before any check, so the caller gets a new object even when
        ' an exception follows.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            ' oShape comes back as the last action button found on slide 1. The checks below use
            ' it only when exactly one button exists, so it is then that button.
            iNbButton = CountActionButton(oPresentation, oShape)

            'On vérifie tout d'abord que seulement un bouton a été créé
            If iNbButton = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            ElseIf iNbButton > 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)

            End If
            'On vérifie ensuite que c'est le bon bouton (sinon il a mis un bouton web, home, etc.)
            If oShape.AutoShapeType <> Microsoft.Office.Core.MsoAutoShapeType.msoShapeActionButtonSound Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If
            'Troisième test: sur le paramètre son
            If oShape.ActionSettings(Microsoft.Office.Interop.PowerPoint.PpMouseActivation.ppMouseOver).SoundEffect.Type <> Microsoft.Office.Interop.PowerPoint.PpSoundEffectType.ppSoundFile Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            Else
                If oShape.ActionSettings(Microsoft.Office.Interop.PowerPoint.PpMouseActivation.ppMouseOver).SoundEffect.Name <> Me.Resources.GetStringValue("File_DestinationName_2") Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_F")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
                End If
                'Quatrième test: si le bouton n'active pas de lien logique
            End If
            ' This check is reached only after the sound checks pass. The mouse-over must trigger
            ' no action, so a button that also jumps or links gets Html_Response_E.
            If oShape.ActionSettings(Microsoft.Office.Interop.PowerPoint.PpMouseActivation.ppMouseOver).Action <> Microsoft.Office.Interop.PowerPoint.PpActionType.ppActionNone Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' Full marks come only after all five checks pass. The message is the resources'
            ' well-done HTML.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As System.Exception

            Dim badExc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            badExc.ErrorNumber = AU2x5515.enuExceptionNumber.AU2x5515_Test_Error
            Trace.TraceError("Error : " + badExc.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw badExc
        Finally
            oPresentation = Nothing
            oShape = Nothing
        End Try

        ' This trace end is reached only on success. Each early return above closes its own trace
        ' with the response key.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)

    End Function

    '/============================================================================================\
    '|                   Routine de fin complet du test propre à l'unité                          |
    '|============================================================================================|
    '| But : Si l'unité de contenu est bien terminée, réinitialisation du produit de contenu     |
    '|       (qui l'était au lancement du test complet propre à l'unité)                          |
    '\============================================================================================/
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim oReadyState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            '----------------------------- Appel des contrôles d'environnement à la fin complète du test-----------------------------------
            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' When the common tasks are not Ok, the rest of the cleanup is skipped. Only a None
            ' state triggers closing every file in the personal and template folders. A failure of
            ' that close is returned in preference to the original state.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then

                If oReadyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.None Then
                    Dim oCloseReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.FullPersonalPath(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If oCloseReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            '----------------------------- Appel des tâches communes spécifique à l'unité  -----------------------------------
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' This closing pass over the learner's and template folders runs after both restores,
            ' just before the final tasks.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.FullPersonalPath(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            '----------------------------- Appel des tâches communes à la fin de l'unité ----------------------------------- 
            oReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If


        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As System.Exception

            Dim badExc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            badExc.ErrorNumber = AU2x5515.enuExceptionNumber.AU2x5515_TestComplete_Error
            Trace.TraceError("Error : " + badExc.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw badExc

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")


        'Appel du TestComplete de la classe supérieure (progressionelement)
        Return MyBase.TestComplete()
    End Function

#End Region 'Terminée

'-------------------------------------------------------------------------------------------------------------------

#Region "Routines Privées communes à cette classe"

    ''' <summary>
    ''' Counts the shapes on slide 1 whose AutoShapeType lies between msoShapeActionButtonCustom and
    ''' msoShapeActionButtonMovie inclusive, a range that includes the sound button. Other slides
    ''' are not examined. The oShape argument is overwritten on each match, so it ends as the last
    ''' match, and it keeps its incoming value when nothing matches.
    ''' </summary>
    Private Function CountActionButton(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByRef oShape As Microsoft.Office.Interop.PowerPoint.Shape) As Integer
        Dim iCount As Integer = 0

        TraceHelp.DebutTrace(Me.GetType.ToString, "CountActionButton")

        Try
            ' Shapes are indexed from 1 as in the PowerPoint object model. An empty slide gives a
            ' count of 0.
            For i As Integer = 1 To oPresentation.Slides(1).Shapes.Count
                ' Both comparisons are evaluated because And does not short-circuit. AutoShapeType
                ' is read twice per shape.
                If (oPresentation.Slides(1).Shapes(i).AutoShapeType >= Microsoft.Office.Core.MsoAutoShapeType.msoShapeActionButtonCustom) And (oPresentation.Slides(1).Shapes(i).AutoShapeType <= Microsoft.Office.Core.MsoAutoShapeType.msoShapeActionButtonMovie) Then
                    oShape = oPresentation.Slides(1).Shapes(i)
                    iCount += 1
                End If
            Next
            TraceHelp.FinTrace(Me.GetType.ToString, "CountActionButton", "iCount")
            ' The count is returned without any check on which button type was found. Test judges
            ' the type afterwards.
            Return iCount

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CountActionButton")
            Throw

        Catch ex As System.Exception
            Dim badExc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CountActionButton du point : " & Me.GetType.ToString, ex)
            badExc.ErrorNumber = AU2x5515.enuExceptionNumber.AU2x5515_CountActionButton_Error
            Trace.TraceError("Error : " & badExc.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "CountActionButton")
            Throw badExc

        End Try

    End Function

#End Region

#Region "Enumération"

    ''' <summary>
    ''' Each phase and the helper wrap their unexpected exceptions with their own number here, so a
    ''' logged error identifies the method in which it arose.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU2x5515_PreInit_Error = 2214629

        AU2x5515_Init_Error = 2214630

        AU2x5515_InitComplete_Error = 2214631

        AU2x5515_PreTest_Error = 2214632

        AU2x5515_Test_Error = 2214633

        AU2x5515_TestComplete_Error = 2214634

        ''' <summary>
        ''' Used only by CountActionButton. When it fails inside Test, that wrapped exception is
        ''' rethrown unchanged by Test's first Catch.
        ''' </summary>
        AU2x5515_CountActionButton_Error = 2214677

    End Enum

#End Region

End Class
