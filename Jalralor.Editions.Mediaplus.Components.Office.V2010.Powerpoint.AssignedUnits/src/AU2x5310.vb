Imports Abstract = Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component
Imports MpClientPG = Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports MpClientPGC = Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports MpClientPGI = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports MpClientPGP = Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.My.Component
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports MpComPG = Jalralor.Editions.Common

Friend Class AU2x5310
    Inherits AssignedUnitModel

#Region "Déclarations"

    ' Déclaration des paramètres spécifiques de l'application
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Set in PreTest and read in Test. It carries the tagged shape lookup between the two
    ''' phases.
    ''' </summary>
    Private oReturn As Tools.Tag.ShapeState
    ''' <summary>
    ''' Created once per instance and used by PreTest to find the tagged shape. It is set to
    ''' Nothing in TestComplete.
    ''' </summary>
    Private oTag As New Tools.Tag

#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows re-types the base pioPaths as Abstract.Paths. Code holding a base-typed
    ''' reference still uses the base member. The Get cast throws InvalidCastException if
    ''' pioPaths holds another type.
    ''' </summary>
    Protected Shadows Property Paths() As Abstract.Paths
        Set(ByVal value As Abstract.Paths)
            Me.pioPaths = value
        End Set
        Get
            Return CType(Me.pioPaths, Abstract.Paths)
        End Get
    End Property

#End Region

#Region "Méthodes"

#Region "Méthodes publiques"
#Region "Méthodes internes (friend)"

    ''' <summary>
    ''' Pré-Initialisation, teste si les conditions sont réunies à l'exécution de l'UA.	
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As MpClientPG.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim oReadyState As MpClientPG.AssignedUnit.ReadyState
        Try

            ' Initialisation de la librairie et des ressources
            oReadyState = MpClientPGP.PreInit.initAU(Me.Resources)
            ' The library and resources must be ready before the installation check. Any
            ' non-Ok state is returned as it is.
            If oReadyState.ReadyState <> MpClientPG.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' Test si l'application est installée
            oReadyState = MpClientPGP.PreInit.isApplicationInstalled(Me.Resources)

            ' Si pas installée alors fin
            If oReadyState.ReadyState <> MpClientPG.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' Si non bloquante, fermeture de toutes les fenêtres MS Office (fichier + Application)
            ' et attendre que toutes les fenêtres soient fermées
            oReadyState = MpClientPGP.PreInit.IsDialogBoxClosed(Me.Resources)
            ' A blocking dialog or window returns its state here, before any file is copied or
            ' opened.
            If oReadyState.ReadyState <> MpClientPG.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If
            ' Runs only once the application is installed and no Office dialog blocks the run.
            MpClientPGP.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths)
            ' Saved only after every check above returned Ok. Init and TestComplete use this
            ' value, so it stays Nothing if PreInit returns early.
            pioUserParameters = MpClientPGP.PreInit.SaveParamApplication(Me.Resources)

        Catch moCi As MpComPG.Exceptions.WindowsApplicationException
            '' Erreur ne devant pas générer un rapport d'erreur
            '' Sauvegarde dans les traces
            '' Log dans la base EVENTLOG NT
            '' Pas de transmission du rapport d'erreur
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Already a WindowsApplicationException, so it is rethrown unchanged and keeps its
            ' own ErrorNumber. Any other exception is wrapped below with this phase's number.
            ' The same pattern repeats in every phase.
            Throw
        Catch moEx As Exception
            '' Erreur ne devant pas générer un rapport d'erreur
            '' Sauvegarde dans les traces
            '' Log dans la base EVENTLOG NT
            '' Pas de transmission du rapport d'erreur
            Dim moAppExep As New MpComPG.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, moEx)
            moAppExep.ErrorNumber = enuExceptionNumber.AU2x5310_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", moAppExep.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw moAppExep
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit result is returned only when every check above returned Ok.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Initialisation à l'exécution de l'UA.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As MpClientPG.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim oFolderInfos As MpClientPGC.FolderInfos = Nothing
        Dim oFileInfos As MpClientPGC.FileInfos = Nothing
        Dim oPresentation As Presentation = Nothing
        Try

            ' Copie des fichiers vers le répertoire de travail
            oFolderInfos = New MpClientPGC.FolderInfos
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)
            ' The File_DestinationName_1 key also names the file opened below and the one
            ' PreTest looks up. Changing the resource affects all of them together.
            oFileInfos = New MpClientPGC.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            MpClientPGC.FileSystem.FileCopy(oFolderInfos, False)

            ' Ouverture de l'application
            MpClientPGP.ApplicationManager.Application.Activate()

            ' Ouverture d'une présentation
            oPresentation = MpClientPGP.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' Maximise only when Open returned a presentation. ActiveWindow is taken to be
            ' that presentation's window.
            If oPresentation IsNot Nothing Then
                MpClientPGP.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            ' Modification des paramètres application.
            MpClientPGP.Init.SaveParamPresentation(Me.pioUserParameters)
            ' Presentation settings are saved once the file is open. TestComplete restores
            ' them before the application settings.
            MpClientPGP.Init.FinalTasks(Me.Resources, Me.Paths, Me.pioUserParameters)
        Catch moCi As MpComPG.Exceptions.WindowsApplicationException
            '' Erreur ne devant pas générer un rapport d'erreur
            '' Sauvegarde dans les traces
            '' Log dans la base EVENTLOG NT
            '' Pas de transmission du rapport d'erreur
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch moEx As Exception
            '' Erreur ne devant pas générer un rapport d'erreur
            '' Sauvegarde dans les traces
            '' Log dans la base EVENTLOG NT
            '' Pas de transmission du rapport d'erreur
            Dim moAppExep As New MpComPG.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, moEx)
            moAppExep.ErrorNumber = enuExceptionNumber.AU2x5310_Init_Error
            Trace.TraceError("Error : " & moAppExep.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw moAppExep
        Finally
            ' Libération de la mémoire
            oFolderInfos = Nothing
            oFileInfos = Nothing
            ' Only the local references are dropped. The presentation stays open for
            ' InitComplete.
            oPresentation = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Initialisation à l'exécution de l'UA.	
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As MpClientPG.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim oReadyState As MpClientPG.AssignedUnit.ReadyState
        Try
            ' Relies on Init having opened the working file so that it is the active
            ' presentation. The steps below show slide 1 in Normal view, tag its shapes and
            ' save the file, so PreTest finds the tags in the file it reopens by path.
            Dim oPresentation As Presentation = MpClientPGP.ApplicationManager.Application.ActivePresentation

            ' Tâches communes
            MpClientPGP.InitComplete.CommonTasks(oPresentation)

            ' Activation d'une fenêtre
            MpClientPGP.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)

            'Tag shapes
            MpClientPGP.InitComplete.TagShapes(MpClientPGP.ApplicationManager.Application.ActivePresentation, 1, False)

            ' Sauvegarde des modifications réalisées dans un fichier
            MpClientPGP.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' Tâches finales
            oReadyState = MpClientPGP.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If oReadyState.ReadyState <> MpClientPG.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oReadyState
            End If

        Catch moCi As MpComPG.Exceptions.WindowsApplicationException
            '' Erreur ne devant pas générer un rapport d'erreur
            '' Sauvegarde dans les traces
            '' Log dans la base EVENTLOG NT
            '' Pas de transmission du rapport d'erreur
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch moEx As Exception
            '' Erreur ne devant pas générer un rapport d'erreur
            '' Sauvegarde dans les traces
            '' Log dans la base EVENTLOG NT
            '' Pas de transmission du rapport d'erreur
            Dim moAppExep As New MpComPG.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, moEx)
            moAppExep.ErrorNumber = enuExceptionNumber.AU2x5310_InitComplete_Error
            Trace.TraceError("Error : " & moAppExep.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw moAppExep
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Pré-Test, teste si les conditions sont réunies pour réaliser le test.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As MpClientPG.AssignedUnit.ReadyState

        Dim poPresentation As Presentation = Nothing
        Dim oReadyState As MpClientPG.AssignedUnit.ReadyState
        Dim enuAutoShapeTypeSouhaite As MsoAutoShapeType = 0

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            ' Vérification des éléments communs
            oReadyState = MpClientPGP.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> MpClientPG.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Activattion de l'application
            MpClientPGP.ApplicationManager.Activate(False)
            ' The file is reopened from the same folder and File_DestinationName_1 key used in
            ' Init, so both must resolve to the same path.
            oReadyState = MpClientPGP.PreTest.GetPresentation(Me.Resources, poPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> MpClientPG.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Vérifie si la présentation est active
            oReadyState = MpClientPGP.PreTest.IsPresentationActive(Me.Resources, poPresentation)
            If oReadyState.ReadyState <> MpClientPG.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Teste si la présentation a ben été taguée
            oReadyState = MpClientPGP.PreTest.TagOk(Me.Resources, poPresentation)
            ' The tags checked here are the ones written on slide 1 and saved in InitComplete.
            If oReadyState.ReadyState <> MpClientPG.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Teste le nombre de diapositives
            oReadyState = MpClientPGP.PreTest.SlidesOk(Me.Resources, poPresentation, 4)
            ' 4 is passed to SlidesOk as the slide count for this exercise. A non-Ok state
            ' stops PreTest before the shape lookup.
            If oReadyState.ReadyState <> MpClientPG.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' On récupère le tag de la forme sur la diapositive 1
            Me.oReturn = Me.oTag.CheckPresentationShape(poPresentation, 1, Me.Resources.GetStringValue("Var_TagRectangle"), True)

            ' Teste si une forme a été taguée comme il se doit, et est supprimée
            enuAutoShapeTypeSouhaite = MsoAutoShapeType.msoShapeRectangle
            ' oReturn comes from looking up the Var_TagRectangle tag on slide 1 just above. It
            ' is checked here against msoShapeRectangle and then for grouping. Each failure
            ' returns its own state, so Test never sees an unchecked oReturn after a
            ' successful PreTest.
            oReadyState = MpClientPGP.PreTest.IsFormDeleted(Me.Resources, poPresentation, 1, Me.oReturn, enuAutoShapeTypeSouhaite)
            If oReadyState.ReadyState <> MpClientPG.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = MpClientPGP.PreTest.IsFormGrouped(Me.Resources, poPresentation, 1, Me.oReturn)
            If oReadyState.ReadyState <> MpClientPG.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch moCi As MpComPG.Exceptions.WindowsApplicationException
            '' Erreur ne devant pas générer un rapport d'erreur
            '' Sauvegarde dans les traces
            '' Log dans la base EVENTLOG NT
            '' Pas de transmission du rapport d'erreur
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch moEx As Exception
            '' Erreur ne devant pas générer un rapport d'erreur
            '' Sauvegarde dans les traces
            '' Log dans la base EVENTLOG NT
            '' Pas de transmission du rapport d'erreur
            Dim moAppExep As New MpComPG.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, moEx)
            moAppExep.ErrorNumber = enuExceptionNumber.AU2x5310_PreTest_Error
            Trace.TraceError("Error : " & moAppExep.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw moAppExep
        Finally
            poPresentation = Nothing
            enuAutoShapeTypeSouhaite = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Test de l'exécution de l'UA.	
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As MpClientPGI.AssignedUnit.Result) As MpClientPG.AssignedUnit.ReadyState

        Dim ioPresentation As Presentation = Nothing
        Dim iIndexShape As Integer = 0
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The caller's result is replaced on entry, so any earlier content is discarded even
        ' if the test later throws.
        result = New MpClientPGI.AssignedUnit.Result

        ' This is read before the Try, so a failure here reaches the caller unwrapped, without
        ' the AU2x5310_Test_Error number.
        ioPresentation = MpClientPGP.ApplicationManager.Application.ActivePresentation
        Try

            ' Test reads ShapeIndex from the oReturn that PreTest stored, so PreTest must have
            ' run on this instance first. The index is a position in Slides(1).Shapes, so
            ' shapes added to or removed from slide 1 after PreTest shift which shape it
            ' points at.
            iIndexShape = Me.oReturn.ShapeIndex
            'Test
            If CType(ioPresentation, _Presentation).Slides(1).Shapes(iIndexShape).ThreeD.PresetCamera <> MsoPresetCamera.msoCameraPerspectiveFront Or CType(ioPresentation, _Presentation).Slides(1).Shapes(iIndexShape).ThreeD.PresetLighting <> MsoLightRigType.msoLightRigSoft Then
                ' Reached when either condition holds. Or evaluates both 3D properties, so the
                ' answer counts as right only when the camera is msoCameraPerspectiveFront and
                ' the lighting is msoLightRigSoft together. A wrong answer is still a normal
                ' run: score 0, its message and state Ok, not an error.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Return New MpClientPG.AssignedUnit.ReadyState(MpClientPG.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Bonne réponse
            result.Score = 100
            ' Score 100 only when both 3D settings matched above.
            result.Message = Me.Resources.HtmlWellDone

        Catch moCi As MpComPG.Exceptions.WindowsApplicationException
            '' Erreur ne devant pas générer un rapport d'erreur
            '' Sauvegarde dans les traces
            '' Log dans la base EVENTLOG NT
            '' Pas de transmission du rapport d'erreur
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch moEx As Exception
            '' Erreur ne devant pas générer un rapport d'erreur
            '' Sauvegarde dans les traces
            '' Log dans la base EVENTLOG NT
            '' Pas de transmission du rapport d'erreur
            Dim moAppExep As New MpComPG.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, moEx)
            moAppExep.ErrorNumber = enuExceptionNumber.AU2x5310_Test_Error
            Trace.TraceError("Error : " & moAppExep.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw moAppExep
        Finally
            ioPresentation = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New MpClientPG.AssignedUnit.ReadyState(MpClientPG.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Fin de test de l'exécution de l'UA.	
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As MpClientPG.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim oReadyState As MpClientPG.AssignedUnit.ReadyState = MpClientPGP.TestComplete.CommonTasks(Me.Resources)
            If oReadyState.ReadyState = MpClientPG.AssignedUnit.ReadyState.EnuReadyState.Ok Then

            Else
                ' Ok takes a short path. Files in the working and template folders are
                ' closed, then Ok itself is returned and every restore and close step
                ' below is skipped. Any other non-Ok state is returned as it is, with nothing
                ' closed.
                If oReadyState.ReadyState = MpClientPG.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    'Fermeture de tous les fichiers ouverts présents dans les dossiers GTi
                    Dim oReadyState_IsAllFilesClosed As MpClientPG.AssignedUnit.ReadyState = MpClientPGP.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If Not oReadyState_IsAllFilesClosed.ReadyState = MpClientPG.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyState_IsAllFilesClosed
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
            ' Restauration des paramètres utilisateur
            MpClientPGP.TestComplete.RestoreParamPresentation(Me.pioUserParameters)

            ' Fermeture des fichiers de travail
            MpClientPGP.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Fermeture des fichiers résiduels
            oReadyState = MpClientPGP.TestComplete.CloseOtherFiles(Me.Resources)
            ' Presentation settings are already restored above. Returning here leaves the
            ' application settings saved in PreInit unrestored and the folder files open.
            If oReadyState.ReadyState <> MpClientPG.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Restauration des paramètres utilisateur de l'application MS Office
            MpClientPGP.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Fermeture de tous les fichiers ouverts présents dans les dossiers GTi
            oReadyState = MpClientPGP.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            ' Runs after the application settings are restored. A failure here returns before
            ' FinalTasks.
            If oReadyState.ReadyState <> MpClientPG.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Tâches finales
            oReadyState = MpClientPGP.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If oReadyState.ReadyState <> MpClientPG.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch moCi As MpComPG.Exceptions.WindowsApplicationException
            '' Erreur ne devant pas générer un rapport d'erreur
            '' Sauvegarde dans les traces
            '' Log dans la base EVENTLOG NT
            '' Pas de transmission du rapport d'erreur
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch moEx As Exception
            '' Erreur ne devant pas générer un rapport d'erreur
            '' Sauvegarde dans les traces
            '' Log dans la base EVENTLOG NT
            '' Pas de transmission du rapport d'erreur
            Dim moAppExep As New MpComPG.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, moEx)
            moAppExep.ErrorNumber = enuExceptionNumber.AU2x5310_TestComplete_Error
            Trace.TraceError("Error : " & moAppExep.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw moAppExep
        Finally
            ' Cleared in every outcome, including after an exception. oTag is only created
            ' where the field is declared, so this instance cannot run PreTest again after
            ' TestComplete.
            Me.oReturn = Nothing
            Me.oTag = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function
#End Region
#End Region

#End Region

#Region "Types internes"

#Region "Enumérations"
    ''' <summary>
    ''' One number per phase, consecutive from PreInit to TestComplete, so a logged error shows
    ''' which phase of this class failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x5310_PreInit_Error = 2214195
        AU2x5310_Init_Error = 2214196
        AU2x5310_InitComplete_Error = 2214197
        AU2x5310_PreTest_Error = 2214198
        AU2x5310_Test_Error = 2214199
        AU2x5310_TestComplete_Error = 2214200
    End Enum
#End Region

#End Region

End Class
