Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports System.Windows.Forms

''' <summary>
''' Exercise step run in phase order PreInit, Init, InitComplete, PreTest, Test, TestComplete. State
''' for later phases is kept in instance fields.
''' </summary>
Friend Class AU2x5305
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Each phase wraps unexpected exceptions with its own number here, so the number identifies
    ''' the failing phase.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5305_PreInit_Error = 2214165
        AU2x5305_Init_Error = 2214166
        AU2x5305_InitComplete_Error = 2214167
        AU2x5305_PreTest_Error = 2214168
        AU2x5305_Test_Error = 2214169
        AU2x5305_TestComplete_Error = 2214170
        AU2x5305_IsFormDeleted305_Error = 2214852

    End Enum


#Region " Public fields and properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
#End Region

#Region "Fields"

    'Déclaration des variables
    Dim iShapeDM As Integer = 0
    ''' <summary>
    ''' Baseline counts taken in InitComplete from the freshly tagged slide master and layout.
    ''' PreTest passes them to NewShapeInMask and IsSlideMasterOK, so InitComplete must run before
    ''' PreTest or both stay 0.
    ''' </summary>
    Dim iShapeDispo As Integer = 0
#End Region

#Region "Properties"
    'Déclaration de différents paramètres
    Private pioUserParameters As UserParameters

    'Déclaration de la variable de retour de la fonction IsFormDeleted()
    'Appel à IsFormDeleted
    Private oReturn As Tag.ShapeState

    ''' <summary>
    ''' Kept across phases so the tagging done in InitComplete and the checks in PreTest and Test
    ''' share one instance.
    ''' </summary>
    Private oTag As New Tag
    ''' <summary>
    ''' Starts as Nothing and is only handed to IsSlideMasterOK in PreTest.
    ''' </summary>
    Private oCustomlayout As Microsoft.Office.Interop.PowerPoint.CustomLayout = Nothing

    ''' <summary>
    ''' Used both as an object, through SourceFilePath and FullTemplatePath, and indexed with
    ''' Resources for the working folder.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Initializers"

    ''' <summary>
    ''' Checks stop at the first non-Ready state and return it. The user's application settings are
    ''' saved last, only when every check passed. Init and TestComplete rely on pioUserParameters
    ''' being filled here.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        'Début de trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")


        Dim oReadyState As AssignedUnit.ReadyState
        'Exécution des tâches de pré-Init concernant l'Application
        Try


            '-------------------------------------------------------------------
            oReadyState = My.Component.PreInit.initAU(Resources)
            '-------------------------------------------------------------------
            'Evaluation du retour
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If
            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            '-------------------------------------------------------------------
            'Evaluation du retour
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            '-------------------------------------------------------------------
            'Evaluation du retour
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If


            'Appel des tâches communes pour cette Unité Assignée
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            'Sauvegarde des paramètres de l'application
            '---------------------------------------------------------------------------------
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch exp As WindowsApplicationException
            'Fin de trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException is rethrown unchanged so its own error number
            ' survives. Any other exception is wrapped with this phase's number; every phase below
            ' follows the same pattern.
            Throw
        Catch exp As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exp)
            oException.ErrorNumber = enuExceptionNumber.AU2x5305_PreInit_Error
            Trace.TraceError("Error : " & oException.ToString)

            'Fin de trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oException

        End Try


        'Fin de trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")


        ' Reached only when every check returned Ready.
        Return MyBase.PreInit()
    End Function


    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim objFolderInfos As FolderInfos = Nothing
        Dim objFileInfos As FileInfos = Nothing
        Dim oWorkingPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            'Déclaration et instanciation de la variable objFolderInfos
            'Cette variable contiendra le chemin d'accès du fichier Powerpoint modèle ainsi que le chemin de destination
            'du fichier Powerpoint modèle
            objFolderInfos = New FolderInfos

            'Assignation à la variable objFolderInfos.SourceFolder et objFolderInfos.DestinationFolder des variables Paths.SourceFilePath
            'et Paths contenant respectivement le chemin du fichier source et le chemin de destination
            objFolderInfos.SourceFolder = Paths.SourceFilePath
            ' Paths(Resources) is the working folder. PreTest and TestComplete rebuild the same
            ' path from it and File_DestinationName_1, so all three must agree.
            objFolderInfos.DestinationFolder = Paths(Resources)

            'Déclaration et instanciation de la variable objFileInfos
            objFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            'Ajout de la variable objFileInfos à la liste d'objets objFolderInfos.FileInfosList
            objFolderInfos.FileInfosList.Add(objFileInfos)


            'Copie du fichier modèle issue de l'objet objFolderInfos
            'de la solution vers le dossier de destination
            Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfos, False)

            'Activer l'application Powerpoint.
            My.Component.ApplicationManager.Application.Activate()

            'Ouvrir le fichier copié dans le dossier de destination si celui-ci est indiqué dans objFolderInfos
            oWorkingPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(objFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            'S'assurer avant de modifier l'état d'affichage de l'application que la présentation n'est pas nulle
            If Not oWorkingPresentation Is Nothing Then
                ' The file was opened with a window, so ActiveWindow is the one just opened and
                ' can be maximized.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized

            End If

            'Sauvegarde des paramètres de présentation
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'Appel des tâches communes pour cette Unité Assignée
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch exp As WindowsApplicationException
            'Fin de trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch exp As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            oException.ErrorNumber = enuExceptionNumber.AU2x5305_Init_Error
            Trace.TraceError("Error : " & oException.ToString)

            'Fin de trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oException

        Finally
            'Libération de la mémoire en mettant les variables à Nothing
            '-------------------------------------------------------------------
            objFolderInfos = Nothing
            objFileInfos = Nothing
            ' Dropping the reference does not close the presentation; it stays open for the
            ' learner.
            oWorkingPresentation = Nothing
        End Try


        'Fin de trace
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")


        Return MyBase.Init()
    End Function


    ''' <summary>
    ''' Slide 1 is tagged and the master and layout baselines are recorded. The file is then saved
    ''' so the copy on disk holds the tags the later checks look for.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        '-------------------------------------------------------------------
        Dim oCommon As New Tools.Common
        '-------------------------------------------------------------------
        ' INITIALISATION
        '-------------------------------------------------------------------
        '-------------------------------------------------------------------
        Dim objPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        'Début de trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'Déclaration des objets Application et Présentation
            '---------------------------------------------------------------------------------
            objPresentation = My.Component.ApplicationManager.Application.ActivePresentation

            'lancer les tâches et les vues
            '---------------------------------------------------------------------------------
            My.Component.InitComplete.CommonTasks(objPresentation)
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)
            ' Slide 1 is the exercise slide. Its layout name at this point selects the master
            ' layout whose shapes are counted for iShapeDispo.
            My.Component.InitComplete.TagShapes(objPresentation, 1, False)
            '-------------------------------------------------------------------
            ' Vérification choix design sur Slide Maitre
            '-------------------------------------------------------------------
            iShapeDM = oTag.TagDesignSM(objPresentation, 0)
            '-------------------------------------------------------------------
            ' Vérification Layouts sur Slide Maitre
            '-------------------------------------------------------------------
            iShapeDispo = oTag.TagSlideMasterLayout(oCommon.GetMasterCustomLayout(objPresentation.Slides(1).CustomLayout.Name, objPresentation, 1))

            'Sauvegarde du document
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' A non-Ready state from the final tasks is returned as is, and the base InitComplete
            ' is skipped.
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            '-------------------------------------------------------------------
            'Evaluation du retour
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oReadyState
            End If


        Catch exp As WindowsApplicationException
            'Fin de trace
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch exp As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            oException.ErrorNumber = enuExceptionNumber.AU2x5305_InitComplete_Error
            Trace.TraceError("Error : " & oException.ToString)

            'Fin de trace
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oException

        Finally
            'Libération de la mémoire en mettant les variables à Nothing
            '-------------------------------------------------------------------
            objPresentation = Nothing
            oCommon = Nothing
        End Try

        '-------------------------------------------------------------------

        'Fin de trace
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")


        Return MyBase.InitComplete()
    End Function
#End Region

#Region "Pre Test"
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim objPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        'Trace
        '--------------------------------------------------------------------
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' The checks run in a fixed order, and each returns its non-Ready state at once. The
        ' presentation must be found before it is checked as active, and TagOk runs before oReturn
        ' is built. IsFormDeleted305 must pass before IsFormGrouped reuses oReturn.ShapeIndex. All
        ' the shape checks target slide 1.
        Try

            'Lance les vérifications globales de pre-test
            '-------------------------------------------------------
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            '-------------------------------------------------------
            'Evaluation du retour
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Réactive l'application PPT
            '-------------------------------------------------------
            My.Component.ApplicationManager.Activate(False)
            'Verifie si la présentation est ouverte et recupere cette presentation
            '-------------------------------------------------------
            oReadyState = My.Component.PreTest.GetPresentation(Resources, objPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            '-------------------------------------------------------
            'Evaluation du retour
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            '-------------------------------------------------------
            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, objPresentation)
            '-------------------------------------------------------
            'Evaluation du retour
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


            '-------------------------------------------------------
            oReadyState = My.Component.PreTest.TagOk(Resources, objPresentation)
            '-------------------------------------------------------
            'Evaluation du retour
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            '-------------------------------------------------------
            'Vérifie à l'aide de la fonction Slidesok que le nombre de diapositives de cette présentation est supérieur ou égal à 4
            '-------------------------------------------------------
            oReadyState = My.Component.PreTest.SlidesOk(Resources, objPresentation, 4)
            '-------------------------------------------------------
            'Evaluation du retour
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Affectation de la variable de retour de la fonction CheckPresentationShape() à la variable oReturn
            oReturn = oTag.CheckPresentationShape(objPresentation, 1, Resources.GetStringValue("Var_TagRectangle"), True)


            'Vérifie à l'aide de la fonction IsFormDeleted305() que la forme marquée n'a pas été supprimée
            'On passe en argument à la fonction la variable oReturn contenant le résultat de la fonction CheckPresentationShape()
            oReadyState = IsFormDeleted305(Resources, objPresentation, 1, oReturn)

            '-------------------------------------------------------
            'Evaluation du retour
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Vérifie à l'aide de la fonction IsFormGrouped() que la forme marquée qui n'a pas été supprimée
            'n'a pas été groupée
            'On passe en argument à la fonction la variable oReturn contenant le résultat de la fonction CheckPresentationShape()
            oReadyState = My.Component.PreTest.IsFormGrouped(Resources, objPresentation, 1, oReturn)

            '-------------------------------------------------------
            'Evaluation du retour
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Vérifie à l'aide de la fonction NewShapeInMask() que les formes créées par l'apprenant
            'sont contenues dans le Slide Maître
            '-------------------------------------------------------
            oReadyState = My.Component.PreTest.NewShapeInMask(Resources, 1, objPresentation, 1, iShapeDM, iShapeDispo)

            '-------------------------------------------------------
            'Evaluation du retour
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


            '-------------------------------------------------------
            'vérif customlayout
            '-------------------------------------------------------
            oReadyState = My.Component.PreTest.IsSlideMasterOK(Resources, objPresentation, iShapeDM, 1, oCustomlayout, 0, 1)
            '-------------------------------------------------------
            'Evaluation du retour
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch exp As WindowsApplicationException
            'Fin de trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch exp As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exp)
            oException.ErrorNumber = enuExceptionNumber.AU2x5305_PreTest_Error
            Trace.TraceError("Error : " & oException.ToString)

            'Fin de trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oException

        Finally
            'libération de la mémoire en réinitialisant les variables
            '----------------------------------------------------------------
            objPresentation = Nothing
        End Try

        'Fin trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")


        ' Reached only when every pre-test check returned Ready.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' result is replaced before anything else, so the caller never keeps a score or message from
    ''' an earlier run.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim iAssignedUnitCount As Integer = 0

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        '--------------------------------------------------------------------
        'Initialisation du résultat
        result = New Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()


        Dim objPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        ' This is read outside the Try, so a failure here leaves without the Test error number and
        ' without the end trace.
        objPresentation = My.Component.ApplicationManager.Application.ActivePresentation


        Try

            'Initialisation de la variable iAssignedUnitCount contenant le nombre d'occurence de la forme marquée
            Dim oTagShape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing
            ' Counts the shapes on slide 1 that carry the rectangle tag.
            iAssignedUnitCount = oTag.CountTagShape(objPresentation, 1, Resources.GetStringValue("Var_TagRectangle"), oTagShape)
            'Evaluation du nombre d'occurence égal à 1
            If iAssignedUnitCount = 1 Then
                ' A tagged rectangle count of exactly one scores 0 with response A. Every other
                ' count falls through to the full score below.
                result.Score = 0

                result.Message = Resources.GetStringValue("Html_Response_A")

                'Trace
                '--------------------------------------------------------------------

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' Returning here skips the "Ok" trace at the end of the method.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            'Aucun des cas ci-dessus, le contrôle s'est bien passé
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch exp As WindowsApplicationException
            'Fin de trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch exp As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exp)
            oException.ErrorNumber = enuExceptionNumber.AU2x5305_Test_Error
            Trace.TraceError("Error : " & oException.ToString)
            'Fin de trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw oException

        Finally

            objPresentation = Nothing

        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region
#Region "Complete test"
    ''' <summary>
    ''' Teardown order is kept: presentation settings are restored while the working file is still
    ''' open. Other files are closed before the application settings are restored. The folder sweep
    ''' and final tasks run last, each stopping on a non-Ready state.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'Lance les vérifications globales de fin de test

            Dim oReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On Reinit the working folders are closed before Reinit is passed back; if
                ' closing fails, that state is returned instead. Any other non-Ready state is
                ' returned without closing anything, and the user's settings are not restored.
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Reached only on Reinit, closing the working and template folders before
                    ' Reinit is returned.
                    oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)

                    If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'Fin de trace
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyState
                    End If
                End If
                'Fin de trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If


            'Restauration des paramètres de présentation
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'Fermeture du fichier modèle
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)


            '-------------------------------------------------------
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            '-------------------------------------------------------
            'Evaluation du retour
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Restauration des paramètres de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)


            'Ferme les fichiers des dossiers de travail
            '------------------------------------------------------
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If


            'Appel des tâches finales
            '-------------------------------------------------------
            oReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch exp As WindowsApplicationException
            'Fin de trace
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch exp As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exp)
            oException.ErrorNumber = enuExceptionNumber.AU2x5305_TestComplete_Error
            Trace.TraceError("Error : " & oException.ToString)

            'Fin de trace
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")


            Throw oException

        Finally
            ' This Finally runs on every exit, including the early Reinit and non-Ready returns,
            ' so oTag and oReturn are always Nothing once TestComplete has run. A later PreTest or
            ' Test on the same instance would then fail on oTag.
            oTag = Nothing
            oReturn = Nothing

        End Try

        'Fin de trace
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")


        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Methods"
    'Vérifie que la forme marquée existe toujours 
    'si ce n'est pas le cas la fonction est interrompue
    Private Function IsFormDeleted305( _
            ByVal resources As Mediaplus.Client.Plugin.Base.V1.ResourceManager, _
            ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, _
            ByVal iSlide As Integer, _
            ByVal oReturn As Tag.ShapeState) As AssignedUnit.ReadyState


        ' Built before the checks so both failure branches return the same warning. The Ready
        ' result carries no content.
        Dim InstructionsBoxContent As New MessageBoxContent
        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsFormDeleted305")
        Try
            'Mise à jour de l'objet
            With InstructionsBoxContent
                .Message = resources.GetStringValue("General_Message_D")
                .Title = resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Exclamation
            End With

            ' Checked before ShapeIndex is used, so a missing tagged shape returns the warning
            ' instead of indexing the slide's shapes.
            If oReturn.LessShape Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "IsFormDeleted305", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, InstructionsBoxContent)
            End If

            ' Shapes is 1-based in PowerPoint. The shape at ShapeIndex must still be a rectangle
            ' autoshape; one changed to another autoshape type gets the same warning as a deleted
            ' one. An index no longer on the slide throws and is wrapped with the IsFormDeleted305
            ' number.
            If oPresentation.Slides(iSlide).Shapes(oReturn.ShapeIndex).AutoShapeType <> Microsoft.Office.Core.MsoAutoShapeType.msoShapeRectangle Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "IsFormDeleted305", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, InstructionsBoxContent)
            End If

            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "IsFormDeleted305", "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch Exp As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "IsFormDeleted305")
            Throw
        Catch Exp As Exception
            'Message d'erreur
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction IsFormDeleted" _
                            , Exp)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5305_IsFormDeleted305_Error
            Trace.TraceError("Error : " & oEx.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "IsFormDeleted305")
            Throw oEx
        End Try
    End Function

#End Region

End Class
