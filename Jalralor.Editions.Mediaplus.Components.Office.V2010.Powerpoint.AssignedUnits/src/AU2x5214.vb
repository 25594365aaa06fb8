Imports System.IO
Imports System.Windows.Forms
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

''' <summary>
''' This is the grading unit for the outline-view exercise. PreInit and Init prepare PowerPoint and
''' the working copy, Test scores the outline state of slides 1 to 5, and TestComplete restores the
''' learner's settings.
''' </summary>
Friend Class AU2x5214 : Inherits AssignedUnitModel

#Region "Variables"

    'Structure contenant le nombre de puces minimum attendu dans chacun des paragraphes du texte
    Private Structure ParagraphCount
        ''' <summary>
        ''' The same four fields hold match counts in CheckParagraphs and 1-based positions in
        ''' GetIndexParagraph. Zero means the text was not found.
        ''' </summary>
        Public IndexParagraph1 As Integer
        Public IndexParagraph2 As Integer
        Public IndexParagraph3 As Integer
        Public IndexParagraph4 As Integer
    End Structure

    'Variable contenant la sauvegarde des paramètres de l'utilisateur pour la phase de restauration
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Exceptions"

    'Liste des erreurs du composant (clsError) à remplir dans le cahier des charges technique de la phase de conception
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each method wraps unexpected exceptions with its own number here. The numbers run
        ''' consecutively from PreInit to GetIndexParagraph.
        ''' </summary>
        AU2x5214_PreInit_Error = 2214433
        AU2x5214_Init_Error = 2214434
        AU2x5214_InitComplete_Error = 2214435
        AU2x5214_PreTest_Error = 2214436
        AU2x5214_Test_Error = 2214437
        AU2x5214_TestComplete_Error = 2214438
        AU2x5214_CheckParagraphs_Error = 2214439
        AU2x5214_HasExpandTitle2_Error = 2214440
        AU2x5214_HasCollapseTitleOther2_Error = 2214441
        AU2x5214_ReInitView_Error = 2214442
        AU2x5214_GetIndexParagraph_Error = 2214443
    End Enum

#End Region

#Region "Initialisation et pré-initialisation du composant : AU2x5214"

    ''' <summary>
    ''' Permet de spécifier l'identifiant du composant mediaplus dans mediaplus
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' This identifier is how the host finds the unit, so it must stay constant.
            Return New Guid("314fc10d-2b2d-47c3-8b86-b29b8ecb943d")
        End Get
    End Property

    'Instanciation de la classe contenant les chemins de navigation du stagiaire
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' The base field pioPaths is exposed through the component's own Paths type. The cast
            ' assumes it holds a Component.Paths.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Pré-initialisation d'une unité accessible par le stagiaire
    ''' </summary>
    ''' <returns>Enumeration indiquant si la pré-initialisation a fonctionné ou non</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Dim oReadyState As AssignedUnit.ReadyState

        Try
            '-------- PRE- INITIALISATION -------
            ' Déclaration de l'objet contenant l'état de la pré-initialisation
            'Pré-initialisation du composant
            oReadyState = My.Component.PreInit.initAU(Resources)
            ' Each check returns its own ReadyState when not Ok, and later steps are skipped.
            If (Not (oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok)) Then Return oReadyState

            'Test : l'application est-elle installée 
            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If (Not (oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok)) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return oReadyState
            End If

            ' Test si une boite de dialogue est visible à l'écran
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If (Not (oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok)) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return oReadyState
            End If

            'Tâches nécesaires à la phase de pré-initialisation, le commentaire de la procédure doit expliquer le pourquoi de cet appel
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            'Sauvegarde des paramètres utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            ' A WindowsApplicationException is rethrown as is, so an error number set deeper is
            ' kept. Other exceptions are wrapped with this method's number.
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5214_PreInit_Error
            Trace.TraceError("Error : " & oException.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw oException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Initialisation de l'unité
    ''' </summary>
    ''' <returns>Enumeration indiquant si l'initialisation a fonctionné ou non</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oFileInfos As Base.Component.FileInfos
        Dim oFolderInfosList As Base.Component.FolderInfos
        Dim oPresentationWork As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Try
            '---------- COPIE DES FICHIERS SOURCES -------------
            ' Déclaration de l'objet contenant les informations des dossiers
            oFolderInfosList = New Base.Component.FolderInfos
            oFolderInfosList.SourceFolder = Paths.SourceFilePath
            oFolderInfosList.DestinationFolder = Paths.FullPersonalPath(Me.Resources)

            'Déclaration de l'objet contenant les informations des fichiers à copier
            oFileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfosList.FileInfosList.Add(oFileInfos)

            'Copie du fichier dans jalralor_work
            Base.Component.FileSystem.FileCopy(oFolderInfosList, False)

            '---------- CHARGEMENT DE LA PRESENTATION -------------
            'Ouverture du fichier dans powerpoint
            My.Component.ApplicationManager.Application.Activate()
            ' Presentations.Open arguments are read-write, not untitled, and with a window. The
            ' copy in the destination folder is opened, never the source file.
            oPresentationWork = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfosList.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            ' The window is maximized only when the open returned a presentation.
            If Not (oPresentationWork Is Nothing) Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized

            '-------- INITIALISATION -------
            'Sauvegarde des paramètres utilisateur
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'Tâches nécessaires à la phase de initialisation, le commentaire de la procédure doit expliquer le pourquoi de cet appel
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)
        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5214_Init_Error
            Trace.TraceError("Error : " & oException.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw oException
        Finally
            oFolderInfosList = Nothing
            oFileInfos = Nothing
            oPresentationWork = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Initialisation complète
    ''' </summary>
    ''' <returns>Enumération indiquant si l'initialisationcomplete a fonctionné ou non</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Dim oReadyState As AssignedUnit.ReadyState
        Try
            Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation

            oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

            'Tâches communes entre les unités composées de fichiers Word et multimédia
            My.Component.InitComplete.CommonTasks(oPresentation)
            ' Slide 2 is shown in normal view, which is the slide the exercise works on.
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)

            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("OutlineThumbnailsShowHide")

            ' Every slide is tagged before FileSave, so the saved working file carries the tags
            ' that PreTest and Test check later.
            For i As Integer = 1 To My.Component.ApplicationManager.Application.ActivePresentation.Slides.Count
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, i, False)
            Next

            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            '-------- INITIALISATIONCOMPLETE -------
            'Tâches nécessaires à la phase de initialisationcomplete, le commentaire de la procédure doit expliquer le pourquoi de cet appel
            oReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return oReadyState
            End If
        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5214_InitComplete_Error
            Trace.TraceError("Error : " & oException.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw oException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

#End Region

#Region "Pré-test et test de l'unité par le stagiaire : AU2x5214"

    ''' <summary>
    ''' Pré-test
    ''' </summary>
    ''' <returns>Enumération indiquant si le pré-test a fonctionné ou non</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        'On ecrit dans le fichier trace, la notion de debut de la fonction
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try
            '-------- PRE- TEST -------
            ' Déclaration de l'objet contenant l'état de la phase de pré-test
            Dim oReadyState As AssignedUnit.ReadyState
            'Tâches communes entre les unités composées de fichiers Word et multimédia
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            'Activation de l'application au premier plan
            My.Component.ApplicationManager.Activate(False)

            'Récupération de la présentation PowerPoint
            oReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullPersonalPath(Me.Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            'Test si la presentation design est la presentation active
            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            'Test si la présentation comporte le bon tag
            oReadyState = My.Component.PreTest.TagOk(Resources, oPresentation)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            'Test si le nombre de diapositives est correct
            oReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 5)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If
        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5214_PreTest_Error
            Trace.TraceError("Error : " & oException.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw oException
        Finally
            oPresentation = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Test
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns>Un objet résultat, rempli par le composant. Syntaxe ByRef obligatoire</returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim iPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim iPane As Microsoft.Office.Interop.PowerPoint.Pane = Nothing
        Dim iSlide As Microsoft.Office.Interop.PowerPoint.Slide
        Dim iTag As Tools.Tag
        Dim iTextRange As Microsoft.Office.Interop.PowerPoint.TextRange = Nothing
        Dim iViewTypeON As Microsoft.Office.Interop.PowerPoint.PpViewType
        Dim iParagraphCount As ParagraphCount = Nothing
        Dim i As Integer
        Dim iNumSlide As Integer
        Dim ActivePaneModified As Boolean = False
        Dim iTitle As String = ""
        Dim iWindow As Microsoft.Office.Interop.PowerPoint.DocumentWindow = Nothing

        iTag = New Tools.Tag

        'On écrit dans le fichier trace, la notion de début de la fonction test
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        ' result is ByRef and replaced on every call, so the caller always gets a fresh object
        ' even when Test exits early.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        'récupération de la présentation active
        iPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            Try
                ' ActiveWindow raises a COMException when no document window is open. That is
                ' graded as a failure, not thrown as an error.
                iWindow = My.Component.ApplicationManager.Application.ActiveWindow
            Catch Err As System.Runtime.InteropServices.COMException
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                ' A failed check returns Ok with a score of 0. A graded failure is a result, not
                ' an error.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End Try

            'Choix de la vue " Plan " active (i.e. celle contenant le volet)
            'iPane est l'objet qui contient la vue active
            For i = 1 To iWindow.Panes.Count
                If iWindow.Panes(i).ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewOutline Then
                    iPane = iWindow.Panes(i)
                    Exit For
                End If
            Next i

            'si iPane contient Nothing --> la vue " Plan " est désactivée par défaut (pas de vue active)
            'le paramètre ViewType vaut la valeur 0 (la valeur par défaut étant 1) et il n'y a pas de vues imbriquées dans la vue supérieure (mode normal)
            If iPane Is Nothing Or iWindow.SplitHorizontal = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'le nombre de  formes est inchangé
            For i = 1 To 5
                ' Shapes 1 and 2 are read below, so fewer than two shapes must fail here before
                ' any Item call.
                If (iPresentation.Slides(i).Shapes.Count < 2) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    'le tag des zones de textes n'est pas modifié
                    If ((iTag.CheckTag(iPresentation.Slides(i).Shapes.Item(1), "JALRALOR1") = Nothing) Or (iTag.CheckTag(iPresentation.Slides(i).Shapes.Item(2), "JALRALOR2") = Nothing)) Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_A")
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                    'le texte des zones de textes n'est pas effacé
                    If iPresentation.Slides(i).Shapes.Item(1).TextFrame.HasText = Microsoft.Office.Core.MsoTriState.msoFalse Or iPresentation.Slides(i).Shapes.Item(2).TextFrame.HasText = Microsoft.Office.Core.MsoTriState.msoFalse Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_A")
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                End If
            Next i

            'on vérifie si iPane est la vue active pour l'utilisateur.
            'C'est lui qui va définir en premier (si utilisation des raccourcis clavier) la vue active, pas nous.
            If (iWindow.ActivePane.ViewType <> Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewOutline) Then
                iViewTypeON = My.Component.ApplicationManager.Application.ActiveWindow.ActivePane.ViewType
                'ActivePaneModified permet de savoir que la vue "plan" n'etait pas la vue active sur l'ecran du stagiaire lors du test
                'il sera alors de nouveau activée lors de la réinitialisation à la fin de la fonction.
                ActivePaneModified = True
                iPane.Activate()
            End If

            'Récuperation du numéro de la toute première slide visible sur l'écran (celle en haut à gauche)
            iNumSlide = iWindow.Selection.SlideRange.SlideNumber

            'la diapositive " 2 - Menu des cours " contient les modifications en mode brute
            iSlide = iPresentation.Slides(2)

            ' Every failure path calls ReInitView before returning, so the learner's view is
            ' restored whatever the outcome.
            If Not CheckParagraphs(iSlide) Then
                ReInitView(iNumSlide, ActivePaneModified, iViewTypeON)
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                iSlide.Select()
                ' This selection is captured right after slide 2 is selected and before
                ' HasCollapseTitleOther2 selects the other slides. Moving this line below that
                ' call would test another slide's selection.
                iTextRange = iWindow.Selection.TextRange

                'le texte est  "1.1 Office 2007 pour tous" a été agrandi et n'est pas modifié
                If Not HasExpandTitle2(oSlide:=iSlide, sTitle:=iTitle, oTextRange:=iTextRange) Then
                    ReInitView(iNumSlide, ActivePaneModified, iViewTypeON)
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_G")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                'Les autres sous-titre doivent être réduits et non modifié
                If Not HasCollapseTitleOther2(oPresentation:=iPresentation, sTitle:=iTitle, oTextRange:=iTextRange) Then
                    ReInitView(iNumSlide, ActivePaneModified, iViewTypeON)
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_H")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                'vérification de l'ordre des paragraphes 
                iParagraphCount = GetIndexParagraph(iSlide)

                '4ème paragraphe déplacé
                If iParagraphCount.IndexParagraph4 = 4 Then
                    ReInitView(iNumSlide, ActivePaneModified, iViewTypeON)
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_E")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    '4ème paragraphe mal déplacé
                ElseIf iParagraphCount.IndexParagraph4 <> 2 Then
                    ReInitView(iNumSlide, ActivePaneModified, iViewTypeON)
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_D")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    'Mauvais ordre des paragraphes
                ElseIf iParagraphCount.IndexParagraph1 <> 1 Or iParagraphCount.IndexParagraph2 <> 3 Or iParagraphCount.IndexParagraph3 <> 4 Then
                    ReInitView(iNumSlide, ActivePaneModified, iViewTypeON)
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    'OK - Tous les critères ont été validés
                    ReInitView(iNumSlide, ActivePaneModified, iViewTypeON)
                    ' This is the only path that gives a nonzero score.
                    result.Score = 100
                    result.Message = Resources.HtmlWellDone
                End If
            End If

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5214_Test_Error
            Trace.TraceError("Error : " & oException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw oException
        Finally
            iPresentation = Nothing
            iSlide = Nothing
            iTextRange = Nothing
            iPane = Nothing
            iParagraphCount = Nothing
            iTag = Nothing
            iWindow = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Test complet
    ''' </summary>
    ''' <returns>Enumération indiquant si le test complet a fonctionné ou non</returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oReadyState As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                If (oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then
                    Dim o2ReadyState As AssignedUnit.ReadyState
                    o2ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If (o2ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return (o2ReadyState)
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return (oReadyState)
            End If


            '-------- TESTCOMPLETE -------

            'restauration des paramètres par défaut de l'utilisateur
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return (oReadyState)
            End If

            'restauration des paramètres originaux
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Permet de s'assurer que la page active dans l'application ne soit pas Jalralor
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Me.Resources), Paths.FullTemplatePath(Me.Resources), Resources)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return (oReadyState)
            End If

            ' Appel du FinalTasks pour effectuer certaines tâches finales
            oReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return (oReadyState)
            End If

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5214_TestComplete_Error
            Trace.TraceError("Error : " & oException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw oException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Fonctions Privés"

    ''' <summary>
    ''' This is true only when every paragraph of shape 2 is one of the four expected texts and each
    ''' text appears exactly once.
    ''' </summary>
    Private Function CheckParagraphs(ByVal oSlide As Microsoft.Office.Interop.PowerPoint.Slide) As Boolean
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "CheckParagraphs")
        Dim Item As ParagraphCount
        Try
            'compte le nombre de puces pour chacum des quatre paragraphes
            For i As Integer = 1 To oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(-1, -1).Count
                ' Every paragraph of shape 2 must match one of the four texts. Texts 1, 2 and 4
                ' must match whole once carriage returns are removed, and text 3 only needs to be
                ' contained in the paragraph. A paragraph matching none fails at once.
                If oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(i).Text.Replace(Chr(13), "") <> Resources.GetStringValue("Var_StartText_1").Replace(Chr(13), "") And oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(i).Text.Replace(Chr(13), "") <> Resources.GetStringValue("Var_StartText_2").Replace(Chr(13), "") And oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(i).Text.Replace(Chr(13), "").IndexOf(Resources.GetStringValue("Var_StartText_3").Replace(Chr(13), "")) = -1 And oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(i).Text.Replace(Chr(13), "") <> Resources.GetStringValue("Var_StartText_4").Replace(Chr(13), "") Then
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString, "CheckParagraphs", "False")
                    Return False
                End If
                If oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(i).Text.Replace(Chr(13), "") = Resources.GetStringValue("Var_StartText_1").Replace(Chr(13), "") Then
                    Item.IndexParagraph1 += 1
                End If
                If oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(i).Text.Replace(Chr(13), "") = Resources.GetStringValue("Var_StartText_2").Replace(Chr(13), "") Then
                    Item.IndexParagraph2 += 1
                End If
                If oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(i).Text.Replace(Chr(13), "").IndexOf(Resources.GetStringValue("Var_StartText_3").Replace(Chr(13), "")) <> -1 Then
                    Item.IndexParagraph3 += 1
                End If
                If oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(i).Text.Replace(Chr(13), "") = Resources.GetStringValue("Var_StartText_4").Replace(Chr(13), "") Then
                    Item.IndexParagraph4 += 1
                End If
            Next i
            ' Each of the four texts must be found exactly once. A duplicated paragraph gives a
            ' count of 2 and fails.
            If Item.IndexParagraph1 <> 1 Or Item.IndexParagraph2 <> 1 Or Item.IndexParagraph3 <> 1 Or Item.IndexParagraph4 <> 1 Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "CheckParagraphs", "False")
                Return False
            End If
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "CheckParagraphs", "True")
            Return True
        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "CheckParagraphs")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckParagraphs", ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5214_CheckParagraphs_Error
            Trace.TraceError("Error : " & oException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "CheckParagraphs")
            Throw oException
        End Try
    End Function

    ''' <summary>
    ''' This returns where each of the four expected texts sits in shape 2 of the slide, as 1-based
    ''' paragraph numbers.
    ''' </summary>
    Private Function GetIndexParagraph(ByVal oSlide As Microsoft.Office.Interop.PowerPoint.Slide) As ParagraphCount
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "GetIndexParagraph")
        Dim iIndexParagraph As New ParagraphCount
        Try
            ' If a text matched several paragraphs, the last position found would be kept.
            ' CheckParagraphs runs first and rules that out.
            For i As Integer = 1 To oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(-1, -1).Count
                If oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(i).Text.Replace(Chr(13), "") = Resources.GetStringValue("Var_StartText_1").Replace(Chr(13), "") Then
                    iIndexParagraph.IndexParagraph1 = i
                End If
                If oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(i).Text.Replace(Chr(13), "") = Resources.GetStringValue("Var_StartText_2").Replace(Chr(13), "") Then
                    iIndexParagraph.IndexParagraph2 = i
                End If
                If oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(i).Text.Replace(Chr(13), "").IndexOf(Resources.GetStringValue("Var_StartText_3").Replace(Chr(13), "")) <> -1 Then
                    iIndexParagraph.IndexParagraph3 = i
                End If
                If oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(i).Text.Replace(Chr(13), "") = Resources.GetStringValue("Var_StartText_4").Replace(Chr(13), "") Then
                    iIndexParagraph.IndexParagraph4 = i
                End If
            Next i
        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "GetIndexParagraph")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction GetIndexParagraph", ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5214_GetIndexParagraph_Error
            Trace.TraceError("Error : " & oException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "GetIndexParagraph")
            Throw oException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "GetIndexParagraph")
        Return iIndexParagraph
    End Function

    ''' <summary>
    ''' This is true only when slides 1, 3, 4 and 5 are collapsed in the outline, each showing just
    ''' its title.
    ''' </summary>
    Private Function HasCollapseTitleOther2(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByRef sTitle As String, ByRef oTextRange As Microsoft.Office.Interop.PowerPoint.TextRange) As Boolean
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "HasCollapseTitleOther2")
        Try
            'pour chaque diapositive du cours
            For i As Integer = 1 To 5
                'sauf la diapositive 2 vi le menu de cours
                If i <> 2 Then
                    'selection du premier titre et récupération de son texte grace à la zone de sélection
                    oPresentation.Slides(i).Select()
                    oTextRange = My.Component.ApplicationManager.Application.ActiveWindow.Selection.TextRange
                    sTitle = oPresentation.Slides(i).Shapes(1).TextFrame.TextRange.Text

                    'le nombre de textrange contenu dans la zone de sélection doit être égal a 1
                    If oTextRange.Count <> 1 Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "HasCollapseTitleOther2", "False")
                        Return False
                    End If

                    'les particules(textrange) contenu dans la zone de sélection doivent avoir comme contenu le titre
                    If (sTitle + Chr(13)).Replace(Chr(13), "").ToLower <> oTextRange.Text.Replace(Chr(13), "").ToLower Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "HasCollapseTitleOther2", "False")
                        Return False
                    End If
                End If
            Next i
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "HasCollapseTitleOther2", "True")
            Return True
        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "HasCollapseTitleOther2")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction HasCollapseTitleOther2", ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5214_HasCollapseTitleOther2_Error
            Trace.TraceError("Error : " & oException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "HasCollapseTitleOther2")
            Throw oException
        End Try
    End Function

    ''' <summary>
    ''' This is true when slide 2 is expanded in the outline, with its selection showing the title
    ''' followed by its four paragraphs.
    ''' </summary>
    Private Function HasExpandTitle2(ByVal oSlide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal oTextRange As Microsoft.Office.Interop.PowerPoint.TextRange, ByVal sTitle As String) As Boolean
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "HasExpandTitle2")
        Try
            'le nombre de textrange contenu dans la zone de sélection doit être égal a 1 ou deux
            If oTextRange.Count <> 1 And oTextRange.Count <> 2 Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "HasExpandTitle2", "False")
                Return False
            Else
                'si le nombre de texte range est de un alors les textrange doivent correspondre au titre et à ses paragraphes 
                If oTextRange.Count = 1 Then
                    ' sTitle is ByVal, so this assignment stays inside this function.
                    sTitle = oSlide.Shapes(1).TextFrame.TextRange.Text
                    Dim sParagraph1 As String = oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(1, -1).Text
                    Dim sParagraph2 As String = oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(2, -1).Text
                    Dim sParagraph3 As String = oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(3, -1).Text
                    Dim sParagraph4 As String = oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(4, -1).Text
                    'identique au test du 2
                    If (sTitle + Chr(13) + sParagraph1 + sParagraph2 + sParagraph3 + sParagraph4 + Chr(13)).ToLower <> oTextRange.Text.ToLower Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "HasExpandTitle2", "False")
                        Return False
                    End If
                End If
            End If
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "HasExpandTitle2", "True")
            Return True
        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "HasExpandTitle2")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction HasExpandTitle2", ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5214_HasExpandTitle2_Error
            Trace.TraceError("Error : " & oException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "HasExpandTitle2")
            Throw oException
        End Try
    End Function

    ''' <summary>
    ''' This puts back the slide and active pane the learner had before Test changed them. It is
    ''' called on every graded path once the outline pane may have been activated.
    ''' </summary>
    Private Sub ReInitView(ByVal iNumSlide As Integer, ByVal bChangeView As Boolean, ByVal iIndexPane As Microsoft.Office.Interop.PowerPoint.PpViewType)
        Dim i As Integer
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "ReInitView")
        Try
            'replace dans la vue d'origine

            'NOTE CETTE PROCEDURE REVIENT A VOIR LA DIAPOSITIVE proposé par le stagiaire
            'si le nombre de textrange contenu dans la zone de sélection du stagiaire est égal a 1 ou 2 
            'la diapositive alors le stagiaire voit la diapositive 2, sinon la diapositive 1

            'et si le stagiaire a double cliqué sur le titre pour supprimer l'épargne la réinitialisation ne change rien

            'Mais si le nombre de textrange sélectionnés par le stagiaire est différent de 1 ou 2
            '(10 dans le cas ou il a tout selectionner avec ctrlA par exemple cela revient à avoir deux paragraphe et deux
            'diapositives puisque le titre est un paragraphe) 
            'alors on va au travers des modifications inutiles en bas de page on ne sera donc pas en mesure de voir le texte barré 


            'BUT de cette fonction retourner sur la diapositive qui montre les modifications
            'vu que nous ne savons pas a l'avance si le stagiaire à modifier le texte ou le titre il y a deux retour possible
            'le BUT est donc de revenir à la page qui presente aux yeux du stagiaire les modifications (barré ou autre ) 
            'que ce soit le titre ou le contenu en texte.  
            'pour revenir a la diapo 1 puis 2 mets déjà le contenu barrée du stagiaire dans sa zone de vision il fait donc gotoslide deux fois
            If iNumSlide = 2 Then My.Component.ApplicationManager.Application.ActiveWindow.View.GotoSlide(iNumSlide - 1)
            My.Component.ApplicationManager.Application.ActiveWindow.View.GotoSlide(iNumSlide)

            'on replace le volet actif comme initialement visible par le stagiaire
            If bChangeView = True Then
                ' Every pane whose type matches the saved view type is activated. No Exit For is
                ' used.
                For i = 1 To My.Component.ApplicationManager.Application.ActiveWindow.Panes.Count
                    If My.Component.ApplicationManager.Application.ActiveWindow.Panes(i).ViewType = iIndexPane Then
                        My.Component.ApplicationManager.Application.ActiveWindow.Panes(i).Activate()
                    End If
                Next i
            End If
        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "ReInitView")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction ReInitView", ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5214_ReInitView_Error
            Trace.TraceError("Error : " & oException.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "ReInitView")
            Throw oException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "ReInitView")
    End Sub

#End Region

End Class
