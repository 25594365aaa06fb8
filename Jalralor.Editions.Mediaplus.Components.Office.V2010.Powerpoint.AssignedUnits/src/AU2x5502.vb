''' <summary>
''' Classe AU2x5502
''' </summary>
Friend Class AU2x5502
    Inherits AssignedUnitModel

#Region "Declaration des variables"
    ''' <summary>
    ''' Holds the user and PowerPoint settings returned by SaveParamApplication in PreInit. Init
    ''' passes the same object to SaveParamPresentation and FinalTasks. TestComplete reads it back
    ''' to restore the presentation settings first and the application settings after. PreInit
    ''' therefore has to run on this instance before Init and TestComplete can work with real saved
    ''' values.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Shape count that TagDesignSM returns for the slide master in InitComplete. PreTest passes it
    ''' to both IsSlideMasterOK calls as the reference for the master. As an Integer field it stays
    ''' 0 until InitComplete has run.
    ''' </summary>
    Private iShapeCount As Integer
    Private oCustomlayout As Microsoft.Office.Interop.PowerPoint.CustomLayout = Nothing
    ''' <summary>
    ''' Shape count that TagSlideMasterLayout returns for custom layout 1 of the first design.
    ''' PreTest compares against it in the first IsSlideMasterOK call.
    ''' </summary>
    Private iLayout1Shape As Integer
    ''' <summary>
    ''' Same as the field above, but for custom layout 2. It is used by the second IsSlideMasterOK
    ''' call in PreTest.
    ''' </summary>
    Private iLayout2Shape As Integer

    '---------------------------------------------------------------------
    'purpose: Error numbers
    '---------------------------------------------------------------------
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Each generic catch block copies one of these values into ErrorNumber on the
        ''' WindowsApplicationException it builds. A caller can then tell from the number alone
        ''' which method failed.
        ''' </summary>
        AU2x5502_PreInit_Error = 2214466
        AU2x5502_Init_Error = 2214467
        AU2x5502_InitComplete_Error = 2214468
        AU2x5502_PreTest_Error = 2214469
        AU2x5502_Test_Error = 2214470
        AU2x5502_TestComplete_Error = 2214471
        AU2x5502_AreaNOK_Error = 2214495
        AU2x5502_TextBox_Error = 2214496
    End Enum
#End Region

#Region "Declaration des proprietes"
    ''' <summary>
    ''' Constructeur
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Propriété Guid
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' API pour l'appel des lots dans SvcPluginManager 
            ' Elle retourne le guid de l'unité associée

            ' NOTE IMPORTANTE :
            ' Ne pas oublier de changer le guid a chaque copy/coller
        End Get
    End Property

    ''' <summary>
    ''' Propriéte Path
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Casts the base class field pioPaths to Component.Paths. Because the property is
            ' Shadows, code inside this class reaches the typed Paths object through it, including
            ' the indexed form Paths(Resources) used for the destination folder.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            ' Writes straight into the base field, so this class and the base class share one
            ' Paths object.
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Methodes Publiques"

    '------------------------------------------------------------------------------------
    'purpose :    PreInit 
    'in :         none
    'out :        ReadyState
    '------------------------------------------------------------------------------------
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' PreInit runs its checks in a fixed order: common initialisation, application installed,
        ' dialogs closed. The first check that does not report Ok has its ReadyState returned as
        ' is, and nothing after it runs. Only when every check passes are the instructor files
        ' closed and the user settings captured.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try

            'Appel du prétraitement commun permettant de faire un certain nombre
            'de vérifications préalables à l'exécution de l'unité assignée et au retour d'une erreur
            'potentielle ( cf. code dans le fichier component.vb )
            Dim objReturn As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            ' A non-Ok state from initAU goes back to the caller at once, so the later checks and
            ' the settings capture never run for it.
            If objReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return objReturn

            ' Vérification que l'application d'exécution est installée sur le poste.
            objReturn = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Stops here when the target application is missing, before any attempt to close its
            ' documents or read its settings.
            If objReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return objReturn
            End If

            ' Vérification que les boites de dialogue ont été fermées
            objReturn = My.Component.PreInit.IsDialogBoxClosed(Resources)
            ' Stops while a dialog is still open, because the following steps act on the running
            ' application.
            If objReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return objReturn
            End If

            'Fermeture des documents ouverts contenu dans le dossier Fichiers instructeur
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            'On sauvegarde des parametres du user / de powerpoint
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch eWae As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown unchanged.
            ' Its ErrorNumber and message are kept and it is not wrapped a second time.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw

        Catch e As Exception
            ' Any other exception is wrapped with the original kept as the inner exception. It is
            ' tagged with the PreInit error number, written to the trace, and then thrown.
            Dim eWin As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException(String.Format("Une erreur est survenue durant la phase de pré - initialisation de la classe : {0}", Me.GetType.ToString()), e)
            eWin.ErrorNumber = enuExceptionNumber.AU2x5502_PreInit_Error
            Trace.TraceError("Error : " & eWin.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw eWin
        End Try

        ' Reached only after every check passed and pioUserParameters was filled. The final
        ' ReadyState comes from the base class PreInit.
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        Return MyBase.PreInit()

    End Function

    '-----------------------------------------------------------------------------------------
    'purpose :    Init 
    'in :         none
    'out :        en readystate
    '-----------------------------------------------------------------------------------------
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Copy descriptors for one source and destination file pair. They are set to Nothing in
        ' the Finally block whether or not the copy succeeds.
        Dim oFolder As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oFile As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try
            ' Copies the source file from Paths.SourceFilePath into the folder Paths(Resources).
            ' The file names come from the resource keys File_SourceName_1 and
            ' File_DestinationName_1. PreTest later rebuilds the same destination path from the
            ' same resource key to find the presentation again.
            oFolder = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            oFolder.SourceFolder = Paths.SourceFilePath
            oFolder.DestinationFolder = Paths(Resources)
            oFile = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolder.FileInfosList.Add(oFile)

            ' copie de la présentation source dans le répetoire de l'application de l'utilisateur
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolder, False)

            ' The application is brought forward before the file opens. Open is called with
            ' ReadOnly and Untitled false and WithWindow true, so the copy opens as an editable,
            ' named file in its own window. That is why ActiveWindow can be maximised right after.
            My.Component.ApplicationManager.Application.Activate()
            ' Ouverture le la présentation de destination
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolder.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            ' The window is maximised only when Open returned a presentation object. The settings
            ' calls after this run either way.
            If oPresentation Is Nothing = False Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'sauvegarde des parametres de la presentation (template)
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'Appel des tahces d'initialisation du common
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)
        Catch eWae As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' Same rethrow and wrap pattern as PreInit, but with the Init error number.
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch e As Exception
            Dim eWin As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), e)
            eWin.ErrorNumber = enuExceptionNumber.AU2x5502_Init_Error
            Trace.TraceError("Error : " & eWin.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw eWin
        Finally
            ' These lines only drop the local references. The presentation itself stays open in
            ' PowerPoint for the later phases, which find it again as the active presentation.
            oFolder = Nothing
            oFile = Nothing
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        ' On success the final ReadyState comes from the base class Init.
        Return MyBase.Init()

    End Function
    '-----------------------------------------------------------------------------------------
    'purpose :    InitComplete 
    'in :         none
    'out :        en readystate
    '-----------------------------------------------------------------------------------------
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' One Tag helper serves all the tagging in this method and is released in Finally.
        Dim oTag As New Tag, iSlideNum As Integer, oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim objReturn As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try

            ' Works on whatever presentation is active. This relies on Init having just opened and
            ' activated the copied file.
            oPresentation = My.Component.ApplicationManager.Application.ActivePresentation
            My.Component.InitComplete.CommonTasks(oPresentation)

            ' Slides are numbered from 1 in PowerPoint. Each slide's shapes are tagged by
            ' TagShapes, and a presentation with no slides skips the loop.
            For iSlideNum = 1 To oPresentation.Slides.Count
                My.Component.InitComplete.TagShapes(oPresentation, iSlideNum, False)
            Next
            'Activation du mode Normal
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)
            'Tag du Slide Master
            iShapeCount = oTag.TagDesignSM(oPresentation, 0)

            'Tag Layout1
            iLayout1Shape = oTag.TagSlideMasterLayout(oPresentation.Designs.Item(1).SlideMaster.CustomLayouts.Item(1))
            'Tag Layout2
            iLayout2Shape = oTag.TagSlideMasterLayout(oPresentation.Designs.Item(1).SlideMaster.CustomLayouts.Item(2))

            ' Runs the ribbon's FileSave command. The tags just written to slides, master and
            ' layouts are then stored in the working file before the user starts editing.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' A non-Ok result from the common final tasks is returned instead of the base class
            ' result.
            objReturn = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If objReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return objReturn
            End If

        Catch eWae As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' Same rethrow and wrap pattern, with the InitComplete error number.
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch e As Exception
            Dim eWin As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), e)
            eWin.ErrorNumber = enuExceptionNumber.AU2x5502_InitComplete_Error
            Trace.TraceError("Error : " & eWin.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw eWin
        Finally
            ' Releases the Tag helper on every path, including the early return and the
            ' exceptions.
            oTag = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        ' On success the final ReadyState comes from the base class InitComplete.
        Return MyBase.InitComplete()

    End Function

    '-----------------------------------------------------------------------------------------
    'purpose :    PreTest 
    'in :         none
    'out :        en readystate
    '-----------------------------------------------------------------------------------------
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Filled by GetPresentation through its argument and cleared in Finally.
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        ' PreTest makes a sequence of guard checks, and the first one that is not Ok has its
        ' ReadyState returned. The order matters. The presentation must be found and active before
        ' its tags, slide count and master can be inspected.
        Try

            'Vérification préalables avant l'appel de pretest 
            'Contient deux verifications communes à l'appel des tests :
            '           - Que la boite de dialogue est fermée
            '           - Que le dialogue d'enregistrement est fermé
            Dim objReturn As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Stops while a dialog or the save dialog is still open, before focus is moved to the
            ' application.
            If objReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReturn
            End If

            'Le focus est mis sur l'application active ( PowerPoint par exemple )
            My.Component.ApplicationManager.Activate(False)

            'Récupération de la présentation de destination
            objReturn = My.Component.PreTest.GetPresentation(Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' Stops if the destination file cannot be found, and oPresentation is not used
            ' afterwards in that case. The path is built the same way Init built it:
            ' Paths(Resources) plus File_DestinationName_1.
            If objReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReturn
            End If

            'Vérifie que la présentation passé en parametre est bien active
            objReturn = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            ' Stops if the presentation that was found is not the active one.
            If objReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReturn
            End If

            'Verifie la présence de forme JALRALOR (identité dans le TAG)
            'sur le slide , les formes, Masters et Layouts
            objReturn = My.Component.PreTest.TagOk(Resources, oPresentation)
            ' Compares against the tags written in InitComplete on slides, shapes, master and
            ' layouts.
            If objReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReturn
            End If

            'Vérifie qu'il n'y a pas d'ajout de slide non autorisé ( selon la formule ) dans l'instruction
            objReturn = My.Component.PreTest.SlidesOk(Resources, oPresentation, 5)
            ' Stops when SlidesOk rejects the slide set. The call passes a fixed count as its
            ' third argument.
            If objReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReturn
            End If
            'Vérifie si le slide master n'a pas été modifié
            ' ici on vérifie si les formes si le slide master et sa mise en page n'ont pas été modifiées.
            ' par exemple : on vérifie si les titres sont toujours présents, leur mise en forme d'origine ou si le pied de page est toujours présent (date, numéro de slide...)
            objReturn = My.Component.PreTest.IsSlideMasterOK(Resources, oPresentation, iShapeCount, 1, oCustomlayout, iLayout1Shape, 1)
            ' First master check. It uses the master count iShapeCount together with layout 1 and
            ' its count iLayout1Shape, both recorded in InitComplete.
            If objReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReturn
            End If

            ' Second master check, on layout 2 against iLayout2Shape. It only runs when the layout
            ' 1 check passed, so when both fail the caller sees the layout 1 result.
            objReturn = My.Component.PreTest.IsSlideMasterOK(Resources, oPresentation, iShapeCount, 2, oCustomlayout, iLayout2Shape, 1)

            If objReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReturn
            End If

        Catch eWae As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' Same rethrow and wrap pattern, with the PreTest error number.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch e As Exception
            Dim eWin As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), e)
            eWin.ErrorNumber = enuExceptionNumber.AU2x5502_PreTest_Error
            Trace.TraceError("Error : " & eWin.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw eWin
        Finally
            oPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        ' When every guard passed, the final ReadyState comes from the base class PreTest.
        Return MyBase.PreTest()

    End Function

    '-----------------------------------------------------------------------------------------
    'purpose :    Test 
    'in :         none
    'out :        en readystate
    '-----------------------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oCustomLayouts As Microsoft.Office.Interop.PowerPoint.CustomLayouts = Nothing

        ' Result is replaced with a new object before anything else. The caller never sees the
        ' Result it passed in, even when the lookup below fails.
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim i As Integer, bNoSlidenumberAllowed As Boolean = False
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        'initialisation du retour du test
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        ' Read outside the Try block. A failure here reaches the caller without being wrapped
        ' under the Test error number.
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            oCustomLayouts = oPresentation.Designs.Item(1).SlideMaster.CustomLayouts

            'Vérifie s'il reste des zones de texte non utilisé
            If TextBox(oPresentation) = True Then
                ' A failing score still comes back with ReadyState Ok. The ReadyState only says
                ' the test ran, and the verdict is carried in result.Score and result.Message.
                ' Three checks run in order, and the first failure sets the message: leftover text
                ' box (A), missing slide number from slide 2 on (B), slide number on slide 1 (C).
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Verification que le N° de slide est present sur les slides suivant le premier
            For i = 2 To oPresentation.Slides.Count
                ' Only an explicit msoFalse fails here. With five slides where slide 3 hides its
                ' number, the loop stops at i = 3 with Response B, and slide 1 is never checked. A
                ' one-slide presentation skips the loop entirely.
                If oPresentation.Slides(i).HeadersFooters.SlideNumber.Visible = Microsoft.Office.Core.MsoTriState.msoFalse Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            'Verification qu'aucun N° de slide n'est present sur le premier slide
            If oPresentation.Slides(1).HeadersFooters.SlideNumber.Visible = Microsoft.Office.Core.MsoTriState.msoTrue Then
                ' Checked only after every later slide passed, so Response B takes precedence over
                ' C. For example, a deck where slide 1 shows a number and slide 2 hides its own
                ' gets B.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when no tagged text box remains, every slide from 2 on shows its
            ' number, and slide 1 does not.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch eWae As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch e As Exception
            ' Same rethrow and wrap pattern, with the Test error number. In this case result keeps
            ' whatever score was set before the failure.
            Dim eWin As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), e)
            eWin.ErrorNumber = enuExceptionNumber.AU2x5502_Test_Error
            Trace.TraceError("Error : " & eWin.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw eWin
        Finally
            ' Drops only the local references. The presentation stays open for TestComplete to
            ' close.
            oPresentation = Nothing
            oCustomLayouts = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        ' Unlike the other phases, Test returns its own Ok state and does not call the base class
        ' Test.
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    '------------------------------------------------------------------------------------
    'purpose :    TestComplete 
    'in :         none
    'out :        ReadyState
    '------------------------------------------------------------------------------------
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' The cleanup runs in a fixed order. Settings are restored in the reverse order they were
        ' saved: the presentation settings captured in Init come back before the application
        ' settings captured in PreInit. The working file is closed in between, and any other open
        ' files are closed before the application settings return.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            'Appel de la procedure de restauration des parametre
            Dim oReady1 As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            'Vérifie que tous les documents sont fermés
            Dim oReady As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' When the common check is not Ok, the restore steps are skipped for this call. For
            ' the None state, the files in the product folders are closed first. If that fails,
            ' its own state is returned. Otherwise the original None is still returned, so the
            ' caller has to call TestComplete again to finish. Any other non-Ok state is returned
            ' directly.
            If oReady.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oReady.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oReady2 As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oReady2.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return oReady2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReady
            End If

            ' Puts back the presentation-level settings before the working file is closed. The
            ' file argument passed to CloseWorkingFile is the constant 1.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            oReady1 = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A failure to close the other open files stops the cleanup before the application
            ' settings are restored.
            If oReady1.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReady1
            End If

            ' The application settings are restored only after the working file and the other
            ' files are closed.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' A second sweep over the user and template folders closes anything still open there.
            oReady = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If oReady.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReady
            End If

            ' A non-Ok result from the common final tasks is returned instead of the base class
            ' result.
            oReady = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If oReady.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReady
            End If

        Catch eWae As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' Same rethrow and wrap pattern, with the TestComplete error number.
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch e As Exception
            Dim eWin As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), e)
            eWin.ErrorNumber = enuExceptionNumber.AU2x5502_TestComplete_Error
            Trace.TraceError("Error : " & eWin.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw eWin
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' When every cleanup step succeeded, the final ReadyState comes from the base class
        ' TestComplete.
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Methodes Privées"

    '------------------------------------------------------------------------------------
    'purpose :    Contrôle si la mise en page est présente
    'in :         ByVal oCustomLayouts As Microsoft.Office.Interop.PowerPoint.CustomLayouts,
    'in :         ByVal nNumCustomLayout as integer,
    'in :         ByVal sTag as string
    'out :        Boolean
    '------------------------------------------------------------------------------------
    Private Function AreaNOK(ByVal oCustomLayouts As Microsoft.Office.Interop.PowerPoint.CustomLayouts, _
                             ByVal nNumCustomLayout As Integer, _
                             ByVal sTag As String) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString(), "AreaNOK")
        Try
            'Vérifie la présence d'une mise en page
            Dim j As Integer

            For j = oCustomLayouts.Item(nNumCustomLayout).Shapes.Count To 1 Step -1
                If oCustomLayouts.Item(nNumCustomLayout).Shapes.Item(j).Tags.Item("Identite") = sTag Then
                    TraceHelp.FinTrace(Me.GetType.ToString(), "AreaNOK", "True")
                    Return True
                End If
            Next
            TraceHelp.FinTrace(Me.GetType.ToString(), "AreaNOK", "False")
            Return False

        Catch eWae As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "AreaNOK")
            Throw
        Catch e As Exception
            Dim eWin As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction AreaNOK du point : " & Me.GetType.ToString(), e)
            eWin.ErrorNumber = enuExceptionNumber.AU2x5502_AreaNOK_Error
            Trace.TraceError("Error : " & eWin.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "AreaNOK")
            Throw eWin
        End Try
    End Function

    '----------------------------------------------------------------------------------------------
    'Purpose:    Verifie si une zone de texte taguée est présente dans la présentation
    'Inputs:     oPresentation as Microsoft.Office.Interop.PowerPoint.Presentation
    'Outputs:    Boolean
    '-----------------------------------------------------------------------------------------
    Private Function TextBox(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation) As Boolean
        ' One Tag helper is used for every CheckTag call in the scan and released in Finally.
        Dim oTag As New Tag
        Dim i As Integer
        Dim j As Integer
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TextBox")
        Try

            ' Scans slides and shapes in index order and returns True at the first match. With no
            ' slides, or no matching shape, the result is False.
            For i = 1 To oPresentation.Slides.Count
                For j = 1 To oPresentation.Slides(i).Shapes.Count
                    ' VB's And does not short-circuit, so both CheckTag and the shape type are
                    ' evaluated for every shape. A shape counts only when CheckTag accepts it with
                    ' the given tag argument and its type is msoTextBox.
                    If oTag.CheckTag(oPresentation.Slides(i).Shapes.Item(j), "") And _
                         oPresentation.Slides(i).Shapes.Item(j).Type = Microsoft.Office.Core.MsoShapeType.msoTextBox Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TextBox", "True")
                        Return True
                    End If
                Next
            Next
            TraceHelp.FinTrace(Me.GetType.ToString(), "TextBox", "False")
            Return False

        Catch eWae As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TextBox")
            Throw
        Catch e As Exception
            Dim eWin As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction TextBox du point : " & Me.GetType.ToString(), e)
            eWin.ErrorNumber = enuExceptionNumber.AU2x5502_TextBox_Error
            Trace.TraceError("Error : " & eWin.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "TextBox")
            Throw eWin
        Finally
            ' The helper is released on the True, False and exception paths alike.
            oTag = Nothing
        End Try
    End Function

#End Region

End Class
