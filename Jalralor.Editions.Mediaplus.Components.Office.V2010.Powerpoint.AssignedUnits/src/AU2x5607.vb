Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.MediaPlus.Client.Plugin.Base.Common
Imports Jalralor.Editions.MediaPlus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.MediaPlus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office

Friend Class AU2x5607
    Inherits AssignedUnitModel

#Region "Déclarations"

    ''' <summary>Objet gérant les valeurs utilisateur modifiées</summary>
    '''<history>Création  31/07/2013</history>
    Private pioUserParameters As Tools.UserParameters

#Region "Enumérations"

    ''' <summary>Enumération des numéros d'erreurs utilisés</summary>
    ''' <remarks>Les numéros sont de type : yxxcccc</remarks>
    ''' <remarks>Le x0xxxx (troisième digit) correspond au fait que cela concerne la partie AssignedUnit</remarks>
    ''' <history>0.0.0.1     12/01/2011  </history>
    Friend Enum enuExceptionNumber
        ''' <summary>Erreur dans la méthode PreInit de la classe AU2x5607</summary>
        ''' <remarks>2214517 : y = 2, xxx = 21, cccc = 4517</remarks>
        AU2x5607_PreInit_Error = 2214517
        ''' <summary>Erreur dans la méthode Init de la classe AU2x5607</summary>
        ''' <remarks>2214518 : y = 2, xxx = 21, cccc = 4518</remarks>
        AU2x5607_Init_Error = 2214518
        ''' <summary>Erreur dans la méthode InitComplete de la classe AU2x5607</summary>
        ''' <remarks>2214519 : y = 2, xxx = 21, cccc = 4519</remarks>
        AU2x5607_InitComplete_Error = 2214519
        ''' <summary>Erreur dans la méthode PreTest de la classe AU2x5607</summary>
        ''' <remarks>2214520 : y = 2, xxx = 21, cccc = 4520</remarks>
        AU2x5607_PreTest_Error = 2214520
        ''' <summary>Erreur dans la méthode Test de la classe AU2x5607</summary>
        ''' <remarks>2214521 : y = 2, xxx = 21, cccc = 4521</remarks>
        AU2x5607_Test_Error = 2214521
        ''' <summary>Erreur dans la méthode TestComplete de la classe AU2x5607</summary>
        ''' <remarks>2214522 : y = 2, xxx = 21, cccc = 4522</remarks>
        AU2x5607_TestComplete_Error = 2214522

    End Enum

#End Region
#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property [Guid]() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    Protected Property Paths() As Component.Paths
        Get
            ' The base field pioPaths is exposed as Component.Paths. CType throws if it holds
            ' an unrelated type.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Initialisations"

    ''' <summary> Tâches à effectuer avant le lancement d'application</summary>
    ''' <returns>Le statut du bon déroulement de l'opération</returns>
    ''' <history> 20/07/2011    Création</history>
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' Etape 0 : Initialisations des composants
            ' Cette étape doit préceder l'utilisation des composants dans le bloc Preinit

            Dim initResult As ReadyState = My.Component.PreInit.initAU(Resources)
            ' Any status other than Ok is returned as is, and the remaining steps are skipped.
            ' Step 0 must come first because the later steps rely on components it
            ' initialises.
            If initResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return initResult
            End If

            ' Etape 1 : Controle de la présence de PowerPoint
            Dim result As ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' PowerPoint must be installed and the dialog box closed before common tasks run.
            ' The first failing check's status is returned to the caller.
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            ' Etape 2 : Controle de la fermeture de la boite de dialogue
            result = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            ' Etape 3 : Actions communes
            Call My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            ' Etape 4 : Récupération des paramètres de l'application (si besoin)
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch exp As WindowsApplicationException
            ' Exceptions already of type WindowsApplicationException are rethrown unchanged so
            ' they keep their own ErrorNumber. Any other exception is wrapped with this
            ' method's number, and all the phases follow the same pattern.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch exp As Exception
            Dim wexp = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), exp)
            wexp.ErrorNumber = enuExceptionNumber.AU2x5607_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", wexp.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wexp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit status is returned only after every step has succeeded.
        Return MyBase.PreInit
    End Function

#End Region

#Region "Méthodes Public"

    ''' <summary> Tâches à effectuer avant l'initialisation de l'exercice de pré-test</summary>
    ''' <returns>Le statut du bon déroulement de l'opération</returns>
    ''' <history> 20/07/2011   Création</history>
    Public Overrides Function Init() As ReadyState

        Dim FilesInfoCopyForOpen As FileInfos = Nothing
        Dim FoldDeclarations As FolderInfos = Nothing
        Dim oPresentationOpen As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            FoldDeclarations = New FolderInfos
            FoldDeclarations.SourceFolder = Paths.SourceFilePath
            FoldDeclarations.DestinationFolder = Paths(Resources)

            ' Création des objets FileInfos
            FilesInfoCopyForOpen = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            FoldDeclarations.FileInfosList.Add(FilesInfoCopyForOpen)

            Call Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(FoldDeclarations, False)

            My.Component.ApplicationManager.Application.Activate()

            ' This path must resolve to the same file that PreTest rebuilds from
            ' Paths(Resources) and File_DestinationName_1. The second argument opens the copy
            ' with ReadOnly set to False so it can be edited and saved.
            oPresentationOpen = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(FoldDeclarations.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), False)
            ' The window is maximised only when Open returned a presentation. ActiveWindow is
            ' assumed to be the window of the file just opened.
            If oPresentationOpen IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Les paramètres modifiés par l'utilisateur après le lancement de l'application deviennent effectifs
            Call My.Component.Init.SaveParamPresentation(pioUserParameters)

            'Initialisation des tâches de la CQ 21 - 57 selon le test
            Call My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch exp As Exception
            Dim wexp = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), exp)
            wexp.ErrorNumber = enuExceptionNumber.AU2x5607_Init_Error
            Trace.TraceError(String.Concat("Error : ", wexp.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wexp
        Finally
            ' Only the local references are cleared. The presentation stays open in PowerPoint
            ' for the exercise.
            FoldDeclarations = Nothing
            FilesInfoCopyForOpen = Nothing
            oPresentationOpen = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function


    ''' <summary> Tâches à effectuer après l'initialisation de l'exercice de pré-test</summary>
    ''' <returns>Le statut du bon déroulement de l'opération</returns>
    ''' <history>20/07/2011    Création</history>
    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            Dim PresentationActive As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation

            'Initialisation des tâches de la CQ 21 - 57 selon la fin du test
            Call My.Component.InitComplete.CommonTasks(PresentationActive)
            ' Slide 4 is shown in normal view before tagging. The same slide number is passed
            ' to SlidesOk in PreTest and read in Test.
            Call My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 4, True)

            'Ticket 159 initialisation des tags et enregistrement du fichier : Slide 4
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 4, False)
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Initialisation des tâches de la CQ 21 - 57 selon la fin du test
            Dim Result As ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' A non-Ok status from FinalTasks is returned in place of the base InitComplete
            ' result.
            If Result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return Result
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch exp As Exception
            Dim wexp = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), exp)
            wexp.ErrorNumber = enuExceptionNumber.AU2x5607_InitComplete_Error
            Trace.TraceError(String.Concat("Error : ", wexp.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wexp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

#End Region

#Region "Tests"

    ''' <summary> Tâches à effectuer avant le test de l'exercice de pré-test</summary>
    ''' <returns>Le statut du bon déroulement de l'opération</returns>
    ''' <history>20/07/2011    Création</history>
    Public Overrides Function PreTest() As ReadyState

        Dim Presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Etape 1 : Actions communes
            Dim Result As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Each PreTest step runs only if the one before returned Ok. The first failing
            ' status is returned, and Test is expected to run only after an Ok PreTest.
            If Result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

            ' Etape 2 : Activation de l'application & récupération de la présentation
            My.Component.ApplicationManager.Activate(False)
            ' The presentation is looked up by the full path of the copied file. This must
            ' stay in step with the path opened in Init.
            Result = My.Component.PreTest.GetPresentation(Resources, Presentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If Result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

            ' Etape 3 : Présentation active ?
            Result = My.Component.PreTest.IsPresentationActive(Resources, Presentation)
            If Result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

            ' Etape 4 : Tags au niveau de la présentation
            Result = My.Component.PreTest.TagOk(Resources, Presentation)
            If Result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

            ' Etape 5 : Slides imprimables de la présentation actives
            Result = My.Component.PreTest.SlidesOk(Resources, Presentation, 4)
            If Result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch exp As Exception
            Dim wexp = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), exp)
            wexp.ErrorNumber = enuExceptionNumber.AU2x5607_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", wexp.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wexp
        Finally
            Presentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function

    ''' <summary> Tâches à effectuer pour vérifier la réussite de l'exercice de pré-test</summary>
    ''' <returns>Le statut du bon déroulement de l'opération</returns>
    ''' <history> 20/07/2011  Création</history>
    ''' <history> 15/01/2013 Ajout des tags sur les shapes</history>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim PresentationActive As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim slid As Microsoft.Office.Interop.PowerPoint.Slide = Nothing
        Dim newClass As New Tools.Tag()
        Dim lngNbFalse As Integer = 0
        Dim increment As Integer = 0

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' result is replaced before any check, so the caller always receives a new object,
        ' even when an exception follows.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        ' This is read outside the Try, so a failure here is not wrapped with
        ' AU2x5607_Test_Error.
        PresentationActive = My.Component.ApplicationManager.Application.ActivePresentation
        Try
            ' Slides is 1-based, so this is the fourth slide. A presentation with fewer slides
            ' makes this throw, and the error is wrapped with AU2x5607_Test_Error.
            slid = PresentationActive.Slides(4)
            'Test du tag sur shape
            With slid
                For i As Integer = 1 To .Shapes.Count
                    Try
                        ' A missing "Identite" tag reads as an empty string and is counted as
                        ' a failure. An ArgumentOutOfRangeException from the lookup is counted
                        ' the same way. Shapes are 1-based, and a slide with no shapes counts
                        ' zero failures.
                        If .Shapes(i).Tags("Identite") = "" Then
                            lngNbFalse = lngNbFalse + 1
                            increment = i
                        End If
                    Catch ex As ArgumentOutOfRangeException
                        lngNbFalse = lngNbFalse + 1
                        increment = i
                    End Try
                Next
            End With

            ' The Integer count converts to Boolean, so any nonzero value fails. One untagged
            ' or unreadable shape is enough to score 0 with Html_Response_B, before any other
            ' check runs.
            If lngNbFalse Then
                ' A failed exercise still returns ReadyState Ok. Ok reports that grading ran;
                ' pass or fail is carried only by result.Score and result.Message.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Test du texte dans la page de notes
            If slid.NotesPage.Count > 0 Then
                ' Only the second shape on the first notes page is read. If there is no notes
                ' page or it holds one shape or fewer, the notes check passes and grading
                ' moves on to comments.
                If slid.NotesPage(1).Shapes.Count > 1 Then
                    If slid.NotesPage(1).Shapes(2).TextFrame.TextRange.Text <> "" Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_A")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                        Return New ReadyState(ReadyState.EnuReadyState.Ok)
                    End If
                End If
            End If

            ' The comment checks run in this order (none, then more than one, then empty text)
            ' so Comments(1) below is read only when exactly one comment exists. Each case
            ' returns its own response key.
            If slid.Comments.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If slid.Comments.Count > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If slid.Comments(1).Text = "" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Score 100 is set only when every check above has passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch exp As Exception
            Dim wexp = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType.ToString), exp)
            wexp.ErrorNumber = enuExceptionNumber.AU2x5607_Test_Error
            Trace.TraceError(String.Concat("Error : ", wexp.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wexp
        Finally
            PresentationActive = Nothing
            slid = Nothing
            newClass = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "Fermeture"

    ''' <summary> Tâches à effectuer avant la terminaison de l'exercice de pré-test</summary>
    ''' <returns>Le statut du bon déroulement de l'opération</returns>
    ''' <history> 20/07/2011  Création</history>
    ''' <history> 31/07/2011  Ajout de la restauration des paramètres utilisateur</history>
    ''' <history> 11/04/2012  Appel de la méthode CloseAllFilesInJalralorFolders pour forcer la fermeture des fichiers ouverts</history>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Etape 1 : Terminaison : Avant fermeture application
            Dim ReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' With None, the files in the working folders are still closed.
                ' The original non-Ok status is then returned unless that close fails, in
                ' which case its own status is returned. Either way, parameters are not
                ' restored on this path.
                If ReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Appel systématique car aucun fichier ouvert
                    Dim ReadyState2 As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If ReadyState2.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ReadyState2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            'Restauration des paramètres modifiés par l'utilisateur
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Etape 2 : Ferme la présentation "utilisateur"
            Call My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Etape 3 : Ferme toutes les fichiers ouverts (Letemplate, Simulation...)
            ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A failure to close the other files stops teardown here. Application settings are
            ' then not restored, and the working folders are not closed.
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            'Restauration des paramètres modifiés par l'utilisateur
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Ferme l'application (légé - en arrière plan - lancé par le Test) et tous les fichiers ouverts dans ses répertoires et sous-répertoires
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            'Etape 4 : Autres tâches
            ReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If
        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch exp As Exception
            Dim wexp = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), exp)
            wexp.ErrorNumber = enuExceptionNumber.AU2x5607_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", wexp.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wexp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

End Class
