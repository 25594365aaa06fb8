' Runs one PowerPoint exercise through the base class's PreInit, Init, InitComplete, PreTest, Test
' and TestComplete phases, each wrapped in trace calls and exception handling. PreInit checks the
' environment and saves the user's application settings. Init copies the exercise file into the
' working folder and opens it, and InitComplete tags slide 3 and records reference values (master
' shape count, layout tag result, paragraph count) in fields. PreTest runs an ordered chain of
' checks that stops at the first non-OK result, and Test then scores the fonts in one tagged text
' shape. The class fields carry state between phases, so the phases must run in that order;
' TestComplete restores settings, deletes the copied files and clears the slide-related fields.
Option Explicit On
Option Strict On

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.[Shared]
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component
Imports Jalralor.Editions.Common.Exceptions
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports System.Windows.Forms

''' <summary>
''' Keeps per-run state in fields because each phase is a separate call from the base-class driver.
''' iShapeCount, iShapeLayout and pioUserParameters.NumberParagraph are set in InitComplete and read
''' in PreTest. oShapeStateJALRALOR2_3, iWordPos1 and oCustomlayout are not assigned anywhere in
''' this class; they are only passed to PreTest checks, and Test and CheckLayout later read them.
''' </summary>
Friend Class AU2x5202
    Inherits AssignedUnitModel

#Region " Members "

    ''' <summary>
    ''' Contient les paramètres spécifiques à l'utilisateur
    ''' </summary>
    ''' <remarks></remarks>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary> Contient le nombre de shapes récupéré à partir des balises </summary>
    ''' <remarks></remarks>
    Dim iShapeCount As Integer = 0

    ''' <summary> Sert à infirmer si la la shape est présente dans layoutMaitre et si elle est rempli </summary>
    ''' <remarks></remarks>
    Dim iShapeLayout As Integer = 0

    ''' <summary> Layout de la diapositve maitre à étudier</summary>
    ''' <remarks></remarks>
    Dim oCustomlayout As Microsoft.Office.Interop.PowerPoint.CustomLayout = Nothing

    ''' <summary> Représente l'état de la shape dans la diapositive </summary>
    ''' <remarks></remarks>
    Dim oShapeStateJALRALOR2_3 As Tools.Tag.ShapeState

    ''' <summary> Sert à contenir la position du premier mot d'un énoncé</summary>
    ''' <remarks></remarks>
    Dim iWordPos1 As Integer

#End Region

#Region " IAssignedUnit "

    ''' <summary>
    ''' Implements Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.Guid
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim result As System.Guid

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Hides the base Paths with the PowerPoint-specific type so callers here can use its members,
    ''' such as FullTemplatePath, without casting. The getter and setter both go through the base
    ''' field pioPaths.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths
        Get
            ' CType throws InvalidCastException if pioPaths holds an object of another type. A
            ' Nothing value passes through as Nothing.
            Return CType(Me.pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths)
            ' Stores into the base field, so the base class and this class always see the same
            ' paths object.
            Me.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Implements Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.PreInit
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        '************************* BEGIN TRACE **************************************
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        '****************************************************************************

        Try

            ' Each preparatory check returns a ReadyState, and any value other than OK is handed
            ' straight back to the caller, so later steps never run on an unready environment.
            Dim oResult As AssignedUnit.ReadyState

            ' Initialisation generique de la classe AssignedUnit Powerpoint
            oResult = My.Component.PreInit.initAU(Me.Resources)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then Return oResult

            ' Determine l'application courrante et verifie qu'elle peut supporter l'UA
            oResult = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' Runs only after the generic initialisation succeeded; it checks that the running
            ' application can host this exercise.
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oResult
            End If

            ' Returns a non-OK state while a dialog box is open in the application, so the run
            ' does not start underneath it.
            oResult = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oResult
            End If

            ' Taches communes gerant le changement d'UA
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths)

            '*****************************************************************************
            '************************* DEBUT DU CODE SPECIFIQUE ******************************
            '*****************************************************************************

            '----------- Sauvegarde de l'état initiale de l'utilisateur ------------------
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            '*****************************************************************************
            '************************* FIN DU CODE SPECIFIQUE ********************************
            '*****************************************************************************
        Catch ex As WindowsApplicationException
            '************************* BEGIN TRACE **************************************
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            '****************************************************************************
            Throw
        Catch ex As Exception
            ' Any unexpected exception is wrapped with the class name and a PreInit-specific error
            ' number. WindowsApplicationException instances are rethrown unchanged by the previous
            ' Catch, which keeps their own number and stack.
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            ' The number comes from enuExceptionNumber, so the PreInit failure is reported as
            ' 2213959.
            oException.ErrorNumber = CInt(enuExceptionNumber.AU2x5202_PreInit_Error)
            Trace.TraceError("Error : " + oException.ToString())
            '************************* BEGIN TRACE **************************************
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            '****************************************************************************
            Throw oException
        End Try

        '************************* BEGIN TRACE **************************************
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        '****************************************************************************

        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Implements Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.Init
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        '************************* BEGIN TRACE **************************************
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        '****************************************************************************

        '*****************************************************************************
        '************************* DEBUT DU CODE SPECIFIQUE ******************************
        '*****************************************************************************

        'Copie le/les fichiers de travail dans le dossier de travail
        '**************************************************************
        Dim oFolderInfos As FolderInfos
        ' The copy is described as a folder pair plus a list of source/destination file names, and
        ' FileSystem.FileCopy consumes that description.
        Dim oFileInfos As FileInfos
        ' Declared outside the Try so the Finally block can drop the reference on every exit path.
        Dim oPowerPointPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        ' Init's steps depend on order: the file must be copied before it is opened, and the
        ' presentation must be open before the user parameters are saved and the final tasks run.
        Try
            oFolderInfos = New FolderInfos
            ' The source is the exercise's source file folder from Paths. The destination is the
            ' working folder that PreTest and TestComplete later rebuild with the same
            ' Paths(Resources) call.
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)
            ' Only one file is copied. The destination name read from resource key
            ' File_DestinationName_1 is reused below to open the copy and in PreTest to find it
            ' again.
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"),
                          Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' The second argument is passed as False. The copy must finish before
            ' Presentations.Open, which reads the destination file.
            FileSystem.FileCopy(oFolderInfos, False)

            ' Brings the PowerPoint application to the front before the working copy is opened in
            ' a window.
            My.Component.ApplicationManager.Application.Activate()
            ' Opens the copy by full path, read-write (ReadOnly msoFalse), under its real file
            ' name (Untitled msoFalse) and in a visible window (WithWindow msoTrue). The window is
            ' needed because the next line maximises ActiveWindow.
            oPowerPointPresentation = My.Component.ApplicationManager.Application().Presentations().Open((System.IO.Path.GetFullPath(
              System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1")))),
                                                                                                         Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            ' Maximises the window only when Open returned a presentation. Without this guard, a
            ' missing presentation would turn into a failure on ActiveWindow.
            If Not oPowerPointPresentation Is Nothing Then My.Component.ApplicationManager.Application().ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized

            'Sauvegarde des paramètres utilisateurs
            '*********************************************************************************************
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'Taches génériques de fin de fonction d'initialisation
            '*********************************************************************************************
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            '************************* BEGIN TRACE **************************************
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            '****************************************************************************
            Throw
        Catch ex As Exception
            ' Same wrapping scheme as PreInit, with error number 2213960 for this phase.
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            oException.ErrorNumber = CInt(enuExceptionNumber.AU2x5202_Init_Error)
            Trace.TraceError("Error : " + oException.ToString())
            '************************* BEGIN TRACE **************************************
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            '****************************************************************************
            Throw oException

        Finally
            ' Only the local references are released. The presentation stays open in PowerPoint
            ' for the learner to work on.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oPowerPointPresentation = Nothing
        End Try

        '*****************************************************************************
        '************************* FIN DU CODE SPECIFIQUE ********************************
        '*****************************************************************************

        '************************* BEGIN TRACE **************************************
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        '****************************************************************************
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Implements Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.InitComplete
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' InitComplete works on the active presentation, which is the copy Init just opened. It
        ' activates slide 3 in normal view, tags the shapes of slide 3 and stores reference values
        ' in fields. It then saves the file and runs the generic final tasks. Slide 3 and shape 2
        ' are hard-coded here and must match the indexes PreTest passes to its checks.
        Dim oresult As AssignedUnit.ReadyState
        Dim oPowerPointPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        ' Tools.Tag supplies TagDesignSM, which returns the shape count stored in iShapeCount, and
        ' TagSlideMasterLayout, which returns the value stored in iShapeLayout. PreTest passes
        ' both to IsSlideMasterOK.
        Dim oTags As New Tools.Tag
        ' Tools.Common is used to find, in slide master 1, the custom layout whose name matches
        ' slide 3's layout. That layout is kept in a local variable, not in the oCustomlayout
        ' field.
        Dim oCommon As New Tools.Common

        '************************* BEGIN TRACE **************************************
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        '****************************************************************************

        '*****************************************************************************
        '************************* DEBUT DU CODE SPECIFIQUE ******************************
        '*****************************************************************************

        Try
            ' Récupère la présentation active
            oPowerPointPresentation = My.Component.ApplicationManager.Application().ActivePresentation

            'Taches genériques
            '*****************************************************************************
            My.Component.InitComplete.CommonTasks(oPowerPointPresentation)

            'Active la troisième diapositive en mode normal
            '*****************************************************************************
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 3, True)

            'Ajout des balises aux formes
            '*****************************************************************************
            My.Component.InitComplete.TagShapes(oPowerPointPresentation, 3, False)

            '******************* recuperation du nombre de shape *************************
            'récupération du nombre de shape sur la diapositive maitre  -
            iShapeCount = oTags.TagDesignSM(oPowerPointPresentation, 0)

            'Récupère le layout la disposition de la diapositive
            '*****************************************************************************
            Dim oLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout = oCommon.GetMasterCustomLayout(oPowerPointPresentation.Slides(3).CustomLayout.Name,
                                                                                     oPowerPointPresentation, 1)


            '*************** Recherche le layout dans le design maitre *******************

            iShapeLayout = oTags.TagSlideMasterLayout(oLayout)

            'Sauvegarde le nombre de paragraphes
            '*****************************************************************************
            pioUserParameters.NumberParagraph = oPowerPointPresentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs(-1, -1).Count

            'Sauvegarde du fichier
            '*****************************************************************************
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")


            'Taches génériques de fin de fonction d'initialisation
            '*****************************************************************************
            oresult = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            ' Any non-OK result from the final tasks is returned as is. This happens after the
            ' file save, so the tagged presentation is already on disk even when initialisation
            ' reports a problem.
            If oresult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                '************************* BEGIN TRACE **************************************
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                '****************************************************************************
                Return oresult
            End If

        Catch ex As WindowsApplicationException
            '************************* BEGIN TRACE **************************************
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            '****************************************************************************
            Throw
        Catch ex As Exception
            ' Wraps unexpected failures with error number 2213961. A NullReferenceException ends
            ' up here, for example, if PreInit did not set pioUserParameters before
            ' NumberParagraph is stored.
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            oException.ErrorNumber = CInt(enuExceptionNumber.AU2x5202_InitComplete_Error)
            Trace.TraceError("Error : " + oException.ToString())
            '************************* BEGIN TRACE **************************************
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            '****************************************************************************
            Throw oException
        Finally
            ' Clears only local references. The fields set in the Try keep their values for
            ' PreTest.
            oPowerPointPresentation = Nothing
            oTags = Nothing
            oCommon = Nothing
        End Try

        '*****************************************************************************
        '************************* FIN DU CODE SPECIFIQUE ********************************
        '*****************************************************************************

        '************************* BEGIN TRACE **************************************
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        '****************************************************************************
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Implements Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.PreTest
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' The presentation is obtained in PreTest through GetPresentation, which receives this
        ' variable. No other line of PreTest assigns it before the checks below use it.
        Dim oPowerPointPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        '************************* BEGIN TRACE **************************************
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        '****************************************************************************

        Try

            '*****************************************************************************
            '************************* DEBUT DU CODE SPECIFIQUE ******************************
            '*****************************************************************************

            Dim oResult As AssignedUnit.ReadyState

            'L'apprenant à t-(il modifié les balises ?
            oResult = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Every check in PreTest follows the same pattern: the first result that is not OK is
            ' returned with its own state and message, and the remaining checks do not run.
            ' Changing the order changes which problem the learner is told about first.
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            '*************************************************************************************
            'Ouverture du fichier et sélection de la présentation
            '*************************************************************************************

            'l'utilisateur à t'il un autre fichier de travail ouvert ?
            My.Component.ApplicationManager.Activate(False)

            'Ouverture de la présentation
            oResult = My.Component.PreTest.GetPresentation(Resources, oPowerPointPresentation,
                                        (System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1")))))
            ' The path rebuilt here matches Init's destination (Paths(Resources) plus
            ' File_DestinationName_1), so GetPresentation looks for the same working copy that
            ' Init opened.
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            '*************************************************************************************

            'Le fichier de travail est t'il toujours ouvert en mode normal?
            oResult = My.Component.PreTest.IsPresentationActive(Me.Resources, oPowerPointPresentation)
            ' Checks that the working presentation is still the active one in normal mode before
            ' any slide content is read.
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            'AddIn : Taches génériques ratées
            oResult = My.Component.PreTest.TagOk(Resources, oPowerPointPresentation)
            ' Verifies the tags placed on shapes during InitComplete before any tag-based lookup
            ' below relies on them.
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            'L'apprenant à t'il laissé moins de 5 diapositives
            oResult = My.Component.PreTest.SlidesOk(Resources, oPowerPointPresentation, 5)
            ' Passes 5 as the slide count, the same number later given to IsSlideMasterOK. Slide
            ' 3, used by the shape checks, lies inside that range.
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            '*************************************************************************************
            'Recherche si le theme est urbain
            '*************************************************************************************
            oResult = My.Component.PreTest.isUrbainTheme(Resources, oPowerPointPresentation.SlideMaster.Theme)         'L'apprenant à t'il change le thème des diapos
            ' SlideMaster.Theme is read before the call, so a missing presentation fails here. The
            ' NullReferenceException is then wrapped as a PreTest error rather than returned as a
            ' state.
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            '*************************************************************************************
            'Test si la shape 2 est présente
            '*************************************************************************************
            oResult = My.Component.PreTest.TagShapeOk(Resources, oPowerPointPresentation, 3, "JALRALOR2", oShapeStateJALRALOR2_3, False)
            ' Looks up the shape tagged "JALRALOR2" on slide 3 and passes oShapeStateJALRALOR2_3.
            ' Test later indexes slide 3's shapes with that state's ShapeIndex.
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If


            'Test le nombre de paragraphes présents
            oResult = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, oPowerPointPresentation, 3, oShapeStateJALRALOR2_3.ShapeIndex, pioUserParameters.NumberParagraph)
            ' This check reads oShapeStateJALRALOR2_3.ShapeIndex, which is passed to
            ' TagShapeOk just above, so it must stay after that check. The expected count is
            ' the one InitComplete stored from Shapes(2) of slide 3, taken by position, while
            ' this check locates the shape through its tag.
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                ' Stops PreTest if the paragraph count differs. Test reads paragraph 3 of the same
                ' shape, so it needs that structure to be intact.
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            '*************************************************************************************
            'Teste si le premier mot est toujours présent
            '*************************************************************************************
            oResult = My.Component.PreTest.IsWordOK(Resources, oPowerPointPresentation, 3, 2, 3,
                                         (Resources.GetStringValue("Var_FindWord")), iWordPos1)
            ' Passes slide 3, shape 2 and paragraph 3 together with the word from resource key
            ' Var_FindWord and the field iWordPos1. Test uses iWordPos1 as its word start
            ' position.
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If


            '*************************************************************************************
            'Vérifie si le layout de la diapositive maitre #2 est utilisée
            '*************************************************************************************
            oResult = My.Component.PreTest.IsSlideMasterOK(CType(Resources,
                ResourceManager), oPowerPointPresentation, iShapeCount, 3, 5, oCustomlayout, iShapeLayout)
            ' Resources is cast to ResourceManager with CType, which throws if it is another type.
            ' The call receives the InitComplete values iShapeCount and iShapeLayout, slides 3 and
            ' 5, and the oCustomlayout field.
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            ' Runs last because it reads oCustomlayout, the field handed to IsSlideMasterOK just
            ' above. If that field is Nothing here, CheckLayout's access to its shapes throws and
            ' the error is wrapped.
            oResult = CheckLayout(Resources, oPowerPointPresentation, oCustomlayout)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If


        Catch ex As WindowsApplicationException
            '************************* BEGIN TRACE **************************************
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            '****************************************************************************
            Throw
        Catch ex As Exception
            ' Wraps unexpected failures with error number 2213962.
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            oException.ErrorNumber = CInt(enuExceptionNumber.AU2x5202_PreTest_Error)
            Trace.TraceError("Error : " + oException.ToString())
            '************************* BEGIN TRACE **************************************
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            '****************************************************************************
            Throw oException
        Finally
            ' Releases only the local reference. The working presentation stays open for Test,
            ' which takes it again from ActivePresentation.
            oPowerPointPresentation = Nothing
        End Try


        '*****************************************************************************
        '************************* FIN DU CODE SPECIFIQUE ********************************
        '*****************************************************************************

        '************************* BEGIN TRACE **************************************
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        '****************************************************************************
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Implements Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.Test
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Test reads the working presentation through ActivePresentation, so PreTest must have
        ' left it active.
        Dim oPowerPointPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        ' Holds the range of the tagged shape's text that starts at paragraph 3 and word
        ' iWordPos1. All the font checks in Test are made on this range or on the whole text of
        ' that shape.
        Dim oPara As Microsoft.Office.Interop.PowerPoint.TextRange = Nothing

        '************************* BEGIN TRACE **************************************
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        '****************************************************************************

        result = New Interfaces.AssignedUnit.Result
        ' This line sits outside the Try. A failure while reading ActivePresentation therefore
        ' propagates without the wrapping and without the closing trace.
        oPowerPointPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        ' The verdict is carried by result.Score and result.Message. Every path that finishes
        ' normally returns an OK ReadyState, whether the score is 0 or 100.
        Try
            '*****************************************************************************
            '************************* DEBUT DU CODE SPECIFIQUE ******************************
            '*****************************************************************************

            'Recuperation de l'index de  la shape
            '*********************************************************************************************
            oPara = oPowerPointPresentation.Slides(3).Shapes(oShapeStateJALRALOR2_3.ShapeIndex).TextFrame.TextRange.Paragraphs(3, -1).
                Words(iWordPos1, -1)

            ' First rule: if the font of the trimmed range equals the font named in
            ' Var_FontStartWord, the answer is scored 0 with response A, and no other rule is
            ' checked.
            If oPara.TrimText.Font.Name = Resources.GetStringValue("Var_FontStartWord") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                '************************* BEGIN TRACE **************************************
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                '****************************************************************************
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' sTextElement holds the font name of the first character of the trimmed range, the
            ' reference every later character is compared with.
            Dim sTextElement As String
            ' Second rule: the font of the whole shape text is read, and if it is anything other
            ' than an empty string the answer gets 0 with response C. Because this rule comes
            ' before the character loop, response B is reached only when that font name is empty.
            If oPowerPointPresentation.Slides(3).Shapes(oShapeStateJALRALOR2_3.ShapeIndex).TextFrame.TextRange.Font.Name <> "" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                '************************* BEGIN TRACE **************************************
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                '****************************************************************************
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' iParaIndex is a 1-based character position inside the trimmed range, matching the
            ' indexing of TextRange.Characters.
            Dim iParaIndex As Integer
            ' Characters(1, 1) is the first character of the trimmed range. Its font name is the
            ' reference value.
            sTextElement = oPara.TrimText.Characters(1, 1).Font.Name


            ' TrimEnd with an empty character array trims trailing white space. Example: for the
            ' text "abc " the bound is 3, so characters 2 and 3 are compared with character 1. For
            ' a one-character range the loop does not run.
            For iParaIndex = 2 To oPara.Text.TrimEnd(New Char() {}).Length

                ' Any character whose font name differs from the first character's ends the test
                ' at once with score 0 and response B. Later characters are not examined.
                If oPara.TrimText.Characters(iParaIndex, 1).Font.Name <> sTextElement Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    '************************* BEGIN TRACE **************************************
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    '****************************************************************************
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
                End If
            Next iParaIndex

            ' Reached only when none of the three rules applied, meaning every compared character
            ' shares the first character's font; the answer then gets full marks.
            result.Score = 100
            '*********************************************************************************************
            result.Message = Resources.HtmlWellDone


            '*****************************************************************************
            '************************* FIN DU CODE SPECIFIQUE ********************************
            '*****************************************************************************

        Catch ex As WindowsApplicationException
            '************************* BEGIN TRACE **************************************
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            '****************************************************************************
            Throw
        Catch ex As Exception
            ' Wraps unexpected failures with error number 2213963. An out-of-range ShapeIndex,
            ' paragraph or word position in the range lookup above ends up here.
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            oException.ErrorNumber = CInt(enuExceptionNumber.AU2x5202_Test_Error)
            Trace.TraceError("Error : " + oException.ToString())
            '************************* BEGIN TRACE **************************************
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            '****************************************************************************
            Throw oException
        Finally
            ' Drops only the COM references held by this method. The presentation itself is closed
            ' later, in TestComplete.
            oPowerPointPresentation = Nothing
            oPara = Nothing
        End Try

        '************************* BEGIN TRACE **************************************
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        '****************************************************************************
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
    End Function

    ''' <summary>
    ''' Implements Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.TestComplete
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        '************************* BEGIN TRACE **************************************
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        '****************************************************************************

        '*****************************************************************************
        '************************* DEBUT DU CODE SPECIFIQUE ******************************
        '*****************************************************************************
        Try

            'Actions communes 
            '*****************************************************************************************
            Dim oResult As AssignedUnit.ReadyState

            ' The common tasks decide whether cleanup continues. Any non-OK state ends
            ' TestComplete early and skips the restore and close steps below.
            oResult = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                ' Only None triggers the extra cleanup of the copied files. If that
                ' cleanup fails, its result replaces the original one; otherwise the
                ' None result is returned. On this path the presentation and
                ' application settings are not restored.
                If oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Holds the cleanup result separately so it does not overwrite the None state
                    ' unless the cleanup itself fails.
                    Dim oResult2 As AssignedUnit.ReadyState

                    ' Uses the same working folder as Init and PreTest, plus the template path, to
                    ' close and remove the copied files.
                    oResult2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oResult2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oResult2
                    End If
                End If
                ' The Finally block still runs on this early return, so the slide-related fields
                ' are cleared on this path as well.
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If

            'Restauration des paramètres utilisateurs
            '*********************************************************************************************
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'Ferme la présentation de travail
            '*********************************************************************************************
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Ferme toutes les presentations sauf celles de l'UA en cours
            '*********************************************************************************************
            oResult = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Stops before the application settings are restored and the files are removed if
            ' other open presentations could not be closed.
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If

            'Restauration de l'état de l'application
            '*********************************************************************************************
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Elimine les fichiers copiés sur le poste de l'apprenant
            '*********************************************************************************************
            oResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' Cleanup runs only after the working file and the other files are closed, because the
            ' deletion targets the folder that held the working copy.
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If

            'Taches génériques de fin de fonction de testcomplete
            '*********************************************************************************************
            oResult = My.Component.TestComplete.FinalTasks(Resources, Paths)
            ' FinalTasks is the last step. Its non-OK state is returned in place of the base-class
            ' TestComplete call.
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                '************************* BEGIN TRACE **************************************
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                '****************************************************************************
                Return oResult
            End If

            '*****************************************************************************
            '************************* FIN DU CODE SPECIFIQUE ********************************
            '*****************************************************************************
        Catch ex As WindowsApplicationException
            '************************* BEGIN TRACE **************************************
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            '****************************************************************************
            Throw
        Catch ex As Exception
            ' Wraps unexpected failures with error number 2213964.
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            oException.ErrorNumber = CInt(enuExceptionNumber.AU2x5202_TestComplete_Error)
            Trace.TraceError("Error : " + oException.ToString())
            '************************* BEGIN TRACE **************************************
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            '****************************************************************************
            Throw oException
        Finally
            ' Runs on every exit, including early returns and exceptions. A new run therefore
            ' starts without the previous tagged-shape state or layout, and PreTest has to fill
            ' them again before Test and CheckLayout use them.
            oShapeStateJALRALOR2_3 = Nothing
            oCustomlayout = Nothing

        End Try

        '************************* BEGIN TRACE **************************************
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        '****************************************************************************

        'Appel à la méthode de la classe de base
        '*****************************************************************************************
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Vérifie la police du deuxième paragraphe dans le masque des diapositives
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CheckLayout(ByVal oResources As ResourceManager,
                              ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal oLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout) As AssignedUnit.ReadyState
        'DEBUT DU BLOC DE TRACE
        Const _methodeName As String = "CheckLayout"
        ' CheckLayout is called only from PreTest, after IsSlideMasterOK. It checks the font of
        ' paragraph 2 in shape 2 of the given layout and in the slide master's body text style.
        TraceHelp.DebutTrace(Me.GetType.ToString, _methodeName)
        'FIN DU BLOC DE TRACE
        Dim Message As New MessageBoxContent
        ' The message box content is built before the check and attached to both the warning
        ' result and the OK result.
        Try

            '''''''''''''''''''
            '#3 : Vérification de la police du texte dans le masque
            '''''''''''''''''''
            With Message
                ' The message text and title come from the oResources parameter, while the
                ' expected font name below is read through the Resources property.
                .Message = oResources.GetStringValue("General_Message_N")
                .Title = oResources.GetStringValue("MessageBox_Title_Warning")
                ' A single OK button with an exclamation icon. The ShowDialogAndStartAgain state
                ' carries this content to the caller.
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Exclamation
            End With
            ' VB's Or evaluates both sides, so both fonts are always read even when the first
            ' already differs. Either font differing from Var_FontStartWord gives
            ' ShowDialogAndStartAgain; only when both match is OK returned.
            If oLayout.Shapes(2).TextFrame.TextRange.Paragraphs(2).Font.Name <> Resources.GetStringValue("Var_FontStartWord") _
                Or oPresentation.SlideMaster.TextStyles(Microsoft.Office.Interop.PowerPoint.PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(2).Font.Name <>
              Resources.GetStringValue("Var_FontStartWord") Then

                'DEBUT DU BLOC DE TRACE
                TraceHelp.FinTrace(Me.GetType.ToString, _methodeName, "ShowDialogAndStartAgain")
                'FIN DU BLOC DE TRACE

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, Message)
            End If

            '''''''''''''''''''

            'DEBUT DU BLOC DE TRACE
            TraceHelp.FinTrace(Me.GetType.ToString, _methodeName, "OK")
            'FIN DU BLOC DE TRACE
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK, Message)
        Catch ex As Common.Exceptions.WindowsApplicationException
            'DEBUT DU BLOC DE TRACE
            TraceHelp.FinTrace(Me.GetType.ToString, _methodeName)
            'FIN DU BLOC DE TRACE
            Throw
        Catch ex As Exception
            ' Wraps unexpected failures, including a Nothing layout or a missing shape or
            ' paragraph, with error number 2214846.
            Dim oException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fonction " & _methodeName, ex)
            oException.ErrorNumber = CInt(enuExceptionNumber.AU2x5202_CheckLayout_Error)
            Trace.TraceError("Error : " & oException.ToString())
            'DEBUT DU BLOC DE TRACE
            TraceHelp.FinTrace(Me.GetType.ToString, _methodeName)
            'FIN DU BLOC DE TRACE
            Throw oException
        End Try
    End Function

#End Region

#Region " Enums "

    ''' <summary>
    ''' Gives each phase its own error number so that a logged WindowsApplicationException shows
    ''' which method failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' The first member is 2213958 + 1 = 2213959. Each following member without a value adds
        ''' one, so Init is 2213960 and TestComplete is 2213964.
        ''' </summary>
        AU2x5202_PreInit_Error = 2213958 + 1
        AU2x5202_Init_Error
        AU2x5202_InitComplete_Error
        AU2x5202_PreTest_Error
        AU2x5202_Test_Error
        AU2x5202_TestComplete_Error
        ''' <summary>
        ''' Set explicitly, so this number does not follow the run of the members above. Adding a
        ''' member after TestComplete without a value would give 2213965.
        ''' </summary>
        AU2x5202_CheckLayout_Error = 2214846

    End Enum

#End Region

End Class
