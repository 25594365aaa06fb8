' Runs one PowerPoint exercise through its life cycle: PreInit, Init, InitComplete, PreTest, Test
' and TestComplete, each overriding AssignedUnitModel and calling the base method last once its
' own steps succeed. PreInit stores the user's application settings in pioUserParameters; Init and
' TestComplete reuse them, so PreInit must run first. InitComplete records the paragraph count of
' slide 3 in iCountPar. PreTest fills oReturn2 with the tagged shape on slide 3, which Test then
' grades. TestComplete closes the files, restores the settings and clears oReturn2. Every phase
' keeps one error rule: WindowsApplicationException passes through unchanged, and any other
' exception is wrapped with that phase's number from enuExceptionNumber.
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.Tag
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common.Component
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.UserParameters
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
'***********************************************************************************'
'                       Class de l'unité affectée                                   '
'***********************************************************************************'
Friend Class AU2x5112
    Inherits AssignedUnitModel

    ''' <summary>
    ''' One error number per phase, set only on the wrapper exception built in that phase's general
    ''' Catch. The values are consecutive, from PreInit to TestComplete, so a logged number shows
    ''' which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x5112_PreInit_Error = 2214036
        AU2x5112_Init_Error = 2214037
        AU2x5112_InitComplete_Error = 2214038
        AU2x5112_PreTest_Error = 2214039
        AU2x5112_Test_Error = 2214040
        AU2x5112_TestComplete_Error = 2214041
    End Enum
    '*******************************************************************************'
    '                 Déclaration des variables et objets                           '
    '*******************************************************************************'
    Private pioUserParameters As UserParameters
    ''' <summary>
    ''' Filled by the TagShapeOk call in PreTest and read for ShapeIndex in Test. TestComplete sets
    ''' it to Nothing in its Finally block, so it holds a usable value only from PreTest until the
    ''' end of the exercise.
    ''' </summary>
    Private oReturn2 As ShapeState
    ''' <summary>
    ''' Set in InitComplete to the paragraph count of the second shape on slide 3, read before the
    ''' user edits anything. PreTest later compares that shape's paragraphs against this count.
    ''' </summary>
    Private iCountPar As Integer = 0

    ''' <summary>
    ''' Créer un guid
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim tmpReturn As New System.Guid()
            Return tmpReturn
        End Get
    End Property

    ''' <summary>
    ''' Chemins du projet
    ''' </summary>
    ''' <remarks></remarks>
    Protected Shadows Property Paths() As Paths
        Get
            ' Shadows hides any base member named Paths. The getter and setter work directly on
            ' the base field pioPaths, so they never pass through a base property of the same
            ' name.
            Return MyBase.pioPaths
        End Get
        Set(ByVal Value As Paths)
            MyBase.pioPaths = Value
        End Set
    End Property

#Region "Public Methods"

    '************************************************************'
    '                 Temps de pré-initialisation                '
    '************************************************************'
    Public Overrides Function PreInit() As ReadyState
        ' Runs three readiness checks in a fixed order: component resources, PowerPoint installed,
        ' startup dialogs closed. The first result that is not Ok is returned at once, so later
        ' checks and the settings save are skipped. Only after all three pass are the common tasks
        ' run and the user's application settings captured into pioUserParameters for the later
        ' phases.
        Dim tmpReturn As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Every early return below first closes the trace opened above, so each DebutTrace is
            ' paired with exactly one FinTrace on every exit path.
            tmpReturn = My.Component.PreInit.initAU(Resources)
            If tmpReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return tmpReturn
            End If
            ' "Vérification de l'installation du logiciel Microsoft Powerpoint"
            tmpReturn = My.Component.PreInit.isApplicationInstalled(Resources)
            If tmpReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return tmpReturn
            End If
            'Vérification que l'utilisateur a fermé les messages d'initialisation au démarrage
            tmpReturn = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If tmpReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return tmpReturn
            End If
            'Common Tasks
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)
            ' Sauvegarde des paramètres de l'application
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch exJalralorCommun As WindowsApplicationException
            ' Exceptions already of the project's type are rethrown with Throw alone, which keeps
            ' their original number and stack trace. Only the trace is closed here.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a WindowsApplicationException.
            ' Callers therefore see a single exception type with the PreInit error number, and the
            ' full text goes to the trace log before it is thrown.
            Dim exJalralor As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exJalralor.ErrorNumber = enuExceptionNumber.AU2x5112_PreInit_Error
            Trace.TraceError("Error : " & exJalralor.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exJalralor
        End Try
        ' This point is reached only when every check returned Ok and no exception escaped. The
        ' base PreInit result then becomes this method's result.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()

    End Function

    '************************************************************'
    '                    Temps d'initialisation                  '
    '************************************************************'
    ''' <summary>
    ''' Initialisation de l'unité affectée
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Init() As ReadyState
        'Déclaration des variables
        Dim tmpPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        ' Prepares the working file. The exercise file named by File_SourceName_1 is copied from
        ' the source folder into the user's personal folder under File_DestinationName_1, and the
        ' copy is opened in PowerPoint with a window. The presentation view settings are then
        ' saved into the pioUserParameters object that PreInit filled, so PreInit must have run.
        Dim foldersInfos As FolderInfos
        Dim tmpFileInfos As FileInfos
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        '***********************************************************************'
        '                       Corps de la fonction                            '
        '***********************************************************************'
        Try
            '*************************************************************************************'
            '                           Copie des fichiers                                        '
            '*************************************************************************************'
            foldersInfos = New FolderInfos()
            ' The destination folder here is the same personal path that PreTest and TestComplete
            ' rebuild later. Those phases find the working copy only if both paths resolve
            ' identically.
            foldersInfos.SourceFolder = Paths.SourceFilePath
            foldersInfos.DestinationFolder = Paths.FullPersonalPath(Resources)
            tmpFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' Only one file pair is queued, so one file is copied.
            foldersInfos.FileInfosList.Add(tmpFileInfos)
            FileSystem.FileCopy(foldersInfos, False)
            '*************************************************************************************'
            '                           Ouverture du fichier courant: Exercice10                  '
            '*************************************************************************************'
            My.Component.ApplicationManager.Application.Activate()
            ' Presentations.Open takes FileName, ReadOnly, Untitled and WithWindow in that order.
            ' The copy therefore opens editable, keeps its file name so it can be saved in place,
            ' and gets a visible window. The activation just above brings PowerPoint to the front
            ' before the file opens.
            tmpPresentation = My.Component.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(foldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' Mise en plein ecran
            If Not tmpPresentation Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            '*************************************************************************************'
            '                           SAUVEGARDE DES PARAMS                                     '
            '*************************************************************************************'
            ' Sauvegarde du mode de vue et de la visibilité du document
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            '*************************************************************************************'
            '                 TACHE DE FIN                                                        '
            '*************************************************************************************'
            ' Tâches de fin
            My.Component.Init.FinalTasks(CType(Resources, V1.ResourceManager), Paths, pioUserParameters)
        Catch exJalralorCommun As WindowsApplicationException

            ' Reaching this handler means a project exception was raised during the copy, the open
            ' or the settings save. The trace is closed before rethrowing, because the Finally
            ' block only drops references.
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            '******************************************'
            '             Erreur classe Jalralor            '
            '******************************************'
            Throw

        Catch ex As Exception

            ' Wraps anything else, such as a COM error raised by the open call, with the Init
            ' error number.
            Dim exJalralor As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            exJalralor.ErrorNumber = enuExceptionNumber.AU2x5112_Init_Error
            Trace.TraceError(String.Concat("Error : ", exJalralor.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            '******************************************'
            '            Erreur autre type             '
            '******************************************'
            Throw exJalralor

        Finally
            '******************************************'
            '               Destruction des objets     '
            '******************************************'
            foldersInfos = Nothing
            ' These references are set to Nothing on every path. This only drops this method's
            ' hold on the objects; the presentation stays open in PowerPoint.
            tmpFileInfos = Nothing
            tmpPresentation = Nothing
        End Try
        ' Reached only when no exception was thrown. The base Init result is returned as this
        ' method's result.
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    '************************************************************'
    '                    Temps de fin d'initialisation           '
    '************************************************************'
    ''' <summary>
    ''' Suite a initialisé
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As ReadyState
        ' Brings slide 3 up in normal view, runs the common slide tasks, tags the shapes on slide
        ' 3 and records the starting paragraph count, then saves the file. The order matters:
        ' iCountPar must be read from the unedited slide so that PreTest can compare against it.
        Dim retour As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        '******************************************************'
        '                   Corps de la méthode                '
        '******************************************************'
        Try
            '*********************************************************************************************'
            '                   AFFICHAGE DE LA DIAPOSITIVE                                       '
            '*********************************************************************************************'
            ' Affichage de la dia 3 en mode normal et navigateur de diapositive'
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 3, True)
            '*********************************************************************************************'
            '                   TACHES COMMUNES                                        '
            '*********************************************************************************************'
            ' Appel a la tache commune pour ajouter un numero de dia qui se met a jour etc...
            My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)
            '*********************************************************************************************'
            '                   AFFECTATION DES TAGS                                       '
            '*********************************************************************************************'
            ' Appel a la tache commune pour affecter le tag 1 : TAG_1
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 3, False)
            ' recuperation du nb d chiffre
            iCountPar = My.Component.ApplicationManager.Application.ActivePresentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs().Count
            ' Sauvegarde pour palier au bug de la diapo3 : dans l'aperçu on ne voit pas les modifs
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            ' A non-Ok result from the final tasks is returned as is, and the base InitComplete is
            ' not called. Only an Ok result goes on to MyBase.InitComplete.
            retour = My.Component.InitComplete.FinalTasks(CType(Resources, V1.ResourceManager), Paths)
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return retour
            End If
        Catch exJalralorCommun As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            '******************************************'
            '             Erreur classe Jalralor            '
            '******************************************'
            Throw

        Catch ex As Exception

            Dim exJalralor As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exJalralor.ErrorNumber = enuExceptionNumber.AU2x5112_InitComplete_Error
            Trace.TraceError("Error : " & exJalralor.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            '******************************************'
            '            Erreur autre type             '
            '******************************************'
            Throw exJalralor
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    '*********************************************************************************'
    '   Elle permet d'exécuter un ensemble d'instructions avant d'afficher la page    '
    '                  de l'énoncé dans le navigateur                                 '
    '*********************************************************************************'
    Public Overrides Function PreTest() As ReadyState
        '*******************************************************************************'
        '                 Déclaration des variables et objets                           '
        '*******************************************************************************'
        Dim pioPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        ' Checks, in order, that the work file is fit to grade before the question page is shown,
        ' and stops at the first check that is not Ok: common tasks, the presentation found at the
        ' personal-folder path used by Init, that presentation being active, the first tag, a
        ' count of 5 slides, the JALRALOR2 tag on slide 3, and the paragraph count. Each check
        ' relies on the ones before it, for example pioPres from GetPresentation.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            '*******************************************************************************'
            '                 Déclaration du terme générique                                '
            '*******************************************************************************'
            Dim tmp As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' A non-Ok state is returned as the phase result so the caller can react, rather than
            ' being thrown. The same pattern repeats for every check below.
            If tmp.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmp
            End If


            '**********************************************************************************************'
            '                   PASSAGE DE L'APPLICATION POUR ACTIVER LES FEN DE DIALOG                   '
            '**********************************************************************************************'
            ' Affichage de l'application
            My.Component.ApplicationManager.Activate(False)

            '**********************************************************************************************'
            '                   VERIFICATION DE LA PRESENTATION                                          '
            '**********************************************************************************************'
            tmp = My.Component.PreTest.GetPresentation(Resources, pioPres, Path.GetFullPath(Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' GetPresentation receives pioPres and the full path of the working copy. The later
            ' checks use pioPres, so this step must come first.
            If tmp.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmp
            End If
            '**********************************************************************************************'
            '                   VERIFICATION DE LA PRESENTATION ACTIVE                                   '
            '**********************************************************************************************'
            tmp = My.Component.PreTest.IsPresentationActive(Resources, pioPres)
            If tmp.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmp
            End If
            '**********************************************************************************************'
            '                   VERIFICATION DES TAGS  & Get the shape index dia                         '
            '**********************************************************************************************'
            ' Vérification de l'affectation du TAG 1 : TAG_1
            tmp = My.Component.PreTest.TagOk(Resources, pioPres)
            If tmp.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmp
            End If
            '**********************************************************************************************'
            '                   VERIFICATION DU NBRE DE DIA                          '
            '**********************************************************************************************'
            ' Vérification du nbre de dia
            tmp = My.Component.PreTest.SlidesOk(Resources, pioPres, 5)
            ' The number 5 is passed as the expected slide count, so a presentation whose slides
            ' were added or deleted stops here.
            If tmp.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmp
            End If
            ' Vérification du tag sur la 3ème diapositive
            tmp = My.Component.PreTest.TagShapeOk(Resources, pioPres, 3, "JALRALOR2", oReturn2, False)
            ' oReturn2 is passed to TagShapeOk and its ShapeIndex is read on the next call and
            ' again in Test. The paragraph check and grading therefore work on the shape found by
            ' its tag, not on a fixed position.
            If tmp.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmp
            End If
            ' verification du nb de para dan sle textrange
            tmp = My.Component.PreTest.IsNumberparagraphOK(Resources, pioPres, 3, oReturn2.ShapeIndex, iCountPar)
            ' Compares the paragraph count of the tagged shape on slide 3 against iCountPar from
            ' InitComplete. Example: if InitComplete counted 4 paragraphs, a shape the user has
            ' split into 5 stops here with the returned state.
            If tmp.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmp
            End If

        Catch exJalralorCommun As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            '******************************************'
            '             Erreur classe Jalralor            '
            '******************************************'
            Throw

        Catch ex As Exception

            Dim exJalralor As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exJalralor.ErrorNumber = enuExceptionNumber.AU2x5112_PreTest_Error
            Trace.TraceError("Error : " & exJalralor.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            '******************************************'
            '            Erreur autre type             '
            '******************************************'
            Throw exJalralor

        Finally
            '******************************************'
            '               Destruction des objets     '
            '******************************************'
            pioPres = Nothing
        End Try
        ' Reached only when every check was Ok. pioPres has already been cleared by the Finally
        ' block.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    '*********************************************************************************'
    '       Elle permet de vérifier les données saisies par l'utilisateur             '
    '                   Dans le navigateur                                            '
    '*********************************************************************************'
    ''' <summary>
    ''' Vérifie si l'utilisateur a répondu correctement sur l'ensemble de l'exercice
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        ' Grades the second line of the tagged shape on slide 3 using three ordered checks. The
        ' first failing check sets score 0 and the matching response message, then returns Ok, so
        ' a wrong answer is never an error. When all three pass, the score is 100 with the
        ' well-done message. The text comparisons are case-insensitive because both sides are
        ' lowercased.
        Dim iShapeIndex As Integer = 0
        Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oTextFrame As Microsoft.Office.Interop.PowerPoint.TextFrame = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The ByRef result is replaced with a new object before anything else, so the caller never
        ' sees a previous grade, even when an exception follows.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        ' This read sits outside the Try. A failure here is therefore neither wrapped nor traced
        ' as the end of Test.
        oPres = My.Component.ApplicationManager.Application.ActivePresentation
        Try
            '*******************************************************************************'
            '                 Recuperation de l'index du shape                              '
            '*******************************************************************************'
            iShapeIndex = oReturn2.ShapeIndex
            '*******************************************************************************'
            '                 Idx de la ligne1                              '
            '*******************************************************************************'
            oTextFrame = oPres.Slides(3).Shapes.Item(iShapeIndex).TextFrame

            ' A second line only one character long counts as empty, and response A is returned.
            ' This check must come before the text comparisons, which would otherwise report it as
            ' wrong text through response C.
            If oTextFrame.TextRange.Lines(2, 1).Length = 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' TextRange.Lines is called here with a length of -1 rather than 1, so this range
            ' differs from the one checked above and below. Its text is compared with
            ' Var_TextLine1 followed by a carriage return. A match gives response B, so this case
            ' wins over the line-2 comparison below.
            If oTextFrame.TextRange.Lines(2, -1).Text.ToLower = Resources.GetStringValue("Var_TextLine1").ToLower & vbCr Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            '*******************************************************************************'
            '                 test du contenu de la ligne1                              '
            '*******************************************************************************'
            If oTextFrame.TextRange.Lines(2, 1).Text.ToLower <> Resources.GetStringValue("Var_TextLine2").ToLower & vbCr Then
                result.Score = 0
                ' The #1 marker in response C is replaced with the user's second line, trimmed.
                ' Example: if Var_TextLine2 is "Total" and the line holds "Totals", the comparison
                ' of "totals" + vbCr with "total" + vbCr fails, and the message shows "Totals".
                result.Message = Resources.GetStringValue("Html_Response_C").Replace("#1", oTextFrame.TextRange.Lines(2, 1).TrimText().Text)
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Félicitations
            result.Score = 100
            ' Reached only when the line is not empty, does not match the Var_TextLine1 case and
            ' equals Var_TextLine2 plus a carriage return, ignoring case.
            result.Message = Resources.HtmlWellDone


        Catch exJalralorCommun As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            '******************************************'
            '             Erreur classe Jalralor            '
            '******************************************'
            Throw

        Catch ex As Exception

            Dim exJalralor As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exJalralor.ErrorNumber = enuExceptionNumber.AU2x5112_Test_Error
            Trace.TraceError("Error : " & exJalralor.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            '******************************************'
            '            Erreur autre type             '
            '******************************************'
            Throw exJalralor

        Finally
            '******************************************'
            '               Destruction des objets     '
            '******************************************'
            oPres = Nothing
            oTextFrame = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' The success path ends here with trace label Ok. The early returns above log their
        ' response key instead, so the trace shows which branch graded the answer.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As ReadyState
        ' Closes the exercise and restores the user's environment, in order: common tasks,
        ' presentation settings, working file, other files, application settings, all files in the
        ' personal and template folders, final tasks. Any non-Ok state is returned at once and
        ' skips the remaining steps. oReturn2 is cleared on every path, including after an
        ' exception.
        Dim tmpReturn As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        '******************************************************'
        '                   Corps de la méthode                '
        '******************************************************'
        Try
            ' Tâches communes
            tmpReturn = My.Component.TestComplete.CommonTasks(Resources)
            If tmpReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Only a None state from the common tasks triggers closing every file in the
                ' personal and template folders before returning. If that close is not Ok, its
                ' state is returned instead. Otherwise the original non-Ok state from the common
                ' tasks is returned. Any other non-Ok state returns without closing anything.
                If tmpReturn.ReadyState = ReadyState.EnuReadyState.None Then
                    '*************************************************************************************'
                    '                       FERMETURE DES FICHIERS OUVERTS DANS LES DOSSIERS EN COURS     '
                    '*************************************************************************************'
                    Dim tmpMsgState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
                    ' Both branches end the trace before returning, so each exit records the end
                    ' of TestComplete exactly once.
                    If tmpMsgState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return tmpMsgState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return tmpReturn
            End If
            ' Restauration des paramèters de l'application
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            ' The presentation settings were restored and file 1 was closed just above. Unlike
            ' those two calls, this one is checked, and any non-Ok result stops the remaining
            ' cleanup, including restoring the application settings.
            tmpReturn = My.Component.TestComplete.CloseOtherFiles(Resources)
            If tmpReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return tmpReturn
            End If

            ' Restauration des paramèters de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            '*************************************************************************************'
            '                       FERMETURE DES FICHIERS OUVERTS DANS LES DOSSIERS EN COURS     '
            '*************************************************************************************'
            tmpReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' This runs after the application settings are restored, so a failure here leaves the
            ' settings restored while the final tasks are skipped.
            If tmpReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return tmpReturn
            End If
            '*******************************'
            '       TERME GENERIQUE         '
            '*******************************'
            tmpReturn = My.Component.TestComplete.FinalTasks(CType(Resources, V1.ResourceManager), Paths)
            ' The base TestComplete runs only when this last step returns Ok.
            If tmpReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return tmpReturn
            End If
        Catch exJalralorCommun As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            '******************************************'
            '             Erreur classe Jalralor            '
            '******************************************'
            Throw

        Catch ex As Exception

            Dim exJalralor As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
            exJalralor.ErrorNumber = enuExceptionNumber.AU2x5112_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", exJalralor.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            '******************************************'
            '            Erreur autre type             '
            '******************************************'
            Throw exJalralor

        Finally
            '******************************************'
            ' Destruction des variables et objets locaux
            '******************************************'
            oReturn2 = Nothing
        End Try
        ' Reached only when every step returned Ok. The Finally block has already cleared oReturn2
        ' at this point.
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function
#End Region

End Class
