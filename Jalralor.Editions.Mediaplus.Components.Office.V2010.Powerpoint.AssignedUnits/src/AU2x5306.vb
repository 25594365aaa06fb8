Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Client
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

''' <summary>
''' Exercise on slide 1 of a PowerPoint presentation. Each phase returns a ReadyState, and any
''' state other than Ok stops the phase at once. A WindowsApplicationException is rethrown
''' unchanged. Any other exception is wrapped with the error number of its phase.
''' </summary>
Friend Class AU2x5306
    Inherits AssignedUnitModel


#Region " Enumérateurs "

    ''' <summary>
    ''' One number per phase, set on the wrapping exception so the failing phase can be
    ''' identified.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5306_PreInit_Error = 2214171
        AU2x5306_Init_Error = 2214172
        AU2x5306_InitComplete_Error = 2214173
        AU2x5306_PreTest_Error = 2214174
        AU2x5306_Test_Error = 2214175
        AU2x5306_TestComplete_Error = 2214176
        AU2x5306_IsFormDeleted306_Error = 2214851
    End Enum

#End Region

#Region " Attributs "
    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit. It is then passed to Init and used again in
    ''' TestComplete to restore the settings, so PreInit must succeed first.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' This is set in PreTest and read in Test for ShapeIndex, so Test depends on PreTest
    ''' having run on this instance. TestComplete clears it on every exit path.
    ''' </summary>
    Private oReturn As Tools.Tag.ShapeState
    Dim oTag As New Tools.Tag
#End Region

#Region " Propriétés "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' New System.Guid() is the all-zero Guid, so every call returns the same value.
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member, so code that calls Paths through a base-typed reference
    ''' does not go through this property.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " Methodes "

    ' Vérification de l'application avant lancement de l'Assigned Unit
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' Initialisation des bibliothèques externes standards, ...
            Dim rReadyState As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return rReadyState
            End If

            ' Vérifications pour la présence du composant Interoperabilité
            rReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rReadyState
            End If

            rReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rReadyState
            End If

            ' Tâches à réaliser dans tous les exos (paramètre infobulle pptx, afficher les formes et le texte alternatif lors de l'infobulle , c'est dans les options office, mais ce n'est pas automatique partout...).
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            ' Sauvegarde des paramètres de l'application / utilisateur avant modification.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception

            ' A non-WindowsApplicationException is logged and rethrown wrapped, with the
            ' original kept as the inner exception.
            Dim NewEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU2x5306_PreInit_Error
            Trace.TraceError("Error : " & NewEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw NewEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit is reached only when every check returned Ok and the settings were
        ' saved.
        Return MyBase.PreInit()

    End Function

    ' Ouverture des fichiers de travail
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oFolderInfos As Plugin.Base.Component.FolderInfos = Nothing
        Dim oFileInfos As Plugin.Base.Component.FileInfos          'PPTX

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' Crée l'instance FolderInfos
            oFolderInfos = New Plugin.Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)

            ' Repertoire PPTX
            ' ------------------------------------------------------------------------------------------
            ' crée l'instance FileInfos des fichiers PPTX
            oFileInfos = New Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' The copy must come before the Open below, because Open reads the file from
            ' DestinationFolder.
            Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)      ' Copie du dossier PPTX ou du fichier PPTX de la template vers Eden
            My.Component.ApplicationManager.Application.Activate()  ' Fenetre PowerPoint au premier plan
            ' --------------------------------------------------------------------------------------------------------------------

            ' Ouverture du fichier PowerPoint
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            ' Maximizes the active window, which is assumed to be the one just opened with a
            ' window (WithWindow is msoTrue). ReadOnly and Untitled are msoFalse, so the copy
            ' is opened for editing under its own name.
            If oPresentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Sauvegarde des nouveaux paramètres de l'application / utilisateur
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ' Actions de fin d'initialisation
            ' > Bufferise la parametrization
            ' Que faire en cas d'erreur
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            Dim NewEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU2x5306_Init_Error
            Trace.TraceError("Error : " & NewEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw NewEx

        Finally

            ' Destruction des objets.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oPresentation = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ' Fin d'initialisation propre à l'exercice
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' This works on the active presentation, so it relies on the file opened in Init
            ' being active. The slide 1 tags are saved with FileSave before FinalTasks runs,
            ' so the saved file already holds them.
            Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation

            ' Tâches à réaliser pour toutes UI des exos Powerpoint 2010
            ' 1- Initialise l'environnement (Définition de la présentation comme active)
            ' 2- Vérifie la sélection de l'affichage de l'onglet Normal 
            My.Component.InitComplete.CommonTasks(oPresentation)

            ' Active la diapositive 1 en affichage normal
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            ' Taggue des shapes de la diapositive 1.
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

            ' Enregistre les changements fait sur la présentation.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' Fin d'initialisation propre à l'UI
            ' Bufferise les fichiers de travail. 
            ' Que faire en cas d'erreur 
            Dim rReadyState As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return rReadyState
            End If

        Catch ex As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            Dim NewEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU2x5306_InitComplete_Error
            Trace.TraceError("Error : " & NewEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw NewEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    'Vérification UI avant lancement du exo
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' After GetPresentation, every check uses oPresentation, the file at the destination
        ' path, and not the active presentation.
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' Test avant activation du maniement de l'exo
            Dim rReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)

            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rReadyState
            End If

            ' Ramène l'application au premier plan.
            My.Component.ApplicationManager.Activate(False)

            ' Test si l'application comporte des fichiers de travail
            rReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rReadyState
            End If

            ' Test si fenêtre active
            rReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rReadyState
            End If

            ' Test Tagage
            rReadyState = My.Component.PreTest.TagOk(Resources, oPresentation)
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rReadyState
            End If

            ' Controle le nombre de slides
            rReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 4)
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rReadyState
            End If

            'Détecte si une forme est insérée sur la diapo 1
            oReturn = oTag.CheckPresentationShape(oPresentation, 1, Resources.GetStringValue("Var_TagRectangle"), True)
            rReadyState = IsFormDeleted306(Resources, oPresentation, 1, oReturn, Resources.GetStringValue("Var_NameShape"))
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rReadyState
            End If

            'REM461-Vérifie si la forme n'est pas groupée.
            rReadyState = My.Component.PreTest.IsFormGrouped(Resources, oPresentation, 1, oReturn)
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rReadyState
            End If

        Catch ex As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim NewEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU2x5306_PreTest_Error
            Trace.TraceError("Error : " & NewEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw NewEx

        Finally
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' The base PreTest is reached only when every check returned Ok.
        Return MyBase.PreTest()

    End Function

    ' Test des résultats
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oComTest As New Tools.Common
        Dim dSize As Double

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Instanciation du retour.
        result = New Interfaces.AssignedUnit.Result()
        ' result is created before the Try, so the caller gets a fresh Result even when an
        ' exception is thrown. The shape is read from the active presentation at
        ' oReturn.ShapeIndex, so the index found in PreTest must still point to the same
        ' shape.
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            ' Teste si la shape convient
            If oPresentation.Slides(1).Shapes(oReturn.ShapeIndex).Type <> Microsoft.Office.Core.MsoShapeType.msoAutoShape OrElse oPresentation.Slides(1).Shapes(oReturn.ShapeIndex).AutoShapeType <> Microsoft.Office.Core.MsoAutoShapeType.msoShapeRectangle Then
                ' A wrong answer is a score, not an error, so these branches still return Ok.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Récupère la dimension suivant le contexte : métrique ou non.
            If Globalization.RegionInfo.CurrentRegion.IsMetric Then
                dSize = Convert.ToDouble(oComTest.convertDecimalSeparator(Resources.GetStringValue("Var_SideRectangle")))
            Else
                dSize = Convert.ToDouble(oComTest.convertDecimalSeparator(Resources.GetStringValue("Var_1SideRectangle")))
            End If

            ' Vérif de Height - La forme est elle de 1cm de côté, sans tenir compte des poignées de rotation.
            If Math.Round(oPresentation.Slides(1).Shapes(oReturn.ShapeIndex).Height, 3) <> dSize Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Vérif de Width - La forme est elle de 1cm de côté, sans tenir compte des poignées de rotation.
            If Math.Round(oPresentation.Slides(1).Shapes(oReturn.ShapeIndex).Width, 3) <> dSize Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Ok.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception

            Dim NewEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU2x5306_Test_Error
            Trace.TraceError("Error : " & NewEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw NewEx

        Finally
            oPresentation = Nothing
            oComTest = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)     'Impératif sinon le test n'est pas OK et ne rend pas l'accès aux UI de cet exo.

    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' Tâches à réaliser lors de toutes fin d'exo
            ' 1- Le setting ecran : Remet en affichage normal l'écran si en mode projection
            ' 2- Rafraichit la barre contextuelle plugin.
            Dim rReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only on UnExpectedError are the files in the folders closed before
                ' returning. Any other non-Ok state is returned as is.
                If rReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Ferme tous les documents de tous les dossier présents dans Eden ou contenant "JALRALOR" dans l'arborescence du dossier parent Eden.
                    Dim rReadyStateFiles As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If rReadyStateFiles.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return rReadyStateFiles
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rReadyState
            End If

            ' Remet les paramètres application/utilisateur comme avant le lancement
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Fermer le fichier de travail.
            ' N'enregistre pas les modifications.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)  'Ferme tous les fichiers sauf le xx.pptx

            ' Fermeture des autres fichiers pptx ouvert liés à cet exo
            rReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Must finish before RestoreParamApplication below. An early return here skips
            ' that restore and the final tasks.
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rReadyState
            End If

            ' Remet les paramètres application/utilisateur comme avant le lancement (Après car figé par le WordFile quand Ouverture modale fermée).
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Ferme les documents dans les dossier présent dans Eden ouverts dans le cadre de l'exo sur lequel l'utilisateur à cliqué sur le bouton GO.
            ' Permet de libére les fichiers de travail ouverts en lecture seule par PowerPoint.
            Dim rReadyStateAfterRestoreParamApp As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' This is the same close used on the UnExpectedError path, here run after the
            ' application settings are restored.
            If rReadyStateAfterRestoreParamApp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rReadyStateAfterRestoreParamApp
            End If

            ' Tâches à réaliser dans tous les exos
            ' 1- Restaure l'interface de PowerPoint comme avant le lancement de l'exo.
            ' 2- Référentialisation - Bufferisation des fichiers PowerPoint créés par l'apprenant
            ' 3- Referentialisation - Bufferisation des fichiers autres que PowerPoint créés par l'apprenant
            ' 4- Indexes - Mise à jour des indexes Eden suite aux changements dans les fichiers ci-dessus
            ' 5- ferme les fichiers Word de l'UI qui ont permis l'édition de texte dans PowerPoint
            ' 6- Arrete les WordFiles lancés par l'UI bien qu'en mode background
            ' 7- Arrete PowerPoint si c'est la seule application ouverte.
            rReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rReadyState
            End If

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim NewEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU2x5306_TestComplete_Error
            Trace.TraceError("Error : " & NewEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw NewEx
        Finally
            ' This runs on every exit, including early returns and exceptions, so the shape
            ' state from PreTest does not outlive TestComplete.
            oTag = Nothing
            oReturn = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

    'REM383 - Recherche si la forme a été effacée par l'apprenant.
    Private Function IsFormDeleted306(ByVal resources As Plugin.Base.V1.ResourceManager, ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation,
                              ByVal iSlide As Integer, ByVal oReturn As Tools.Tag.ShapeState, ByVal sNameForm As String) _
        As Plugin.Base.AssignedUnit.ReadyState

        ' Checks the tagged shape on slide iSlide. Both failure cases return
        ' ShowDialogAndStartAgain with the same warning message. The oReturn parameter hides
        ' the class field of the same name.
        Dim oMessageBoxContent As New Plugin.Base.V1.Forms.MessageBoxContent

        TraceHelp.DebutTrace(Me.GetType.ToString, "IsFormDeleted306")

        Try

            With oMessageBoxContent
                .Message = resources.GetStringValue("General_Message_D")
                .Title = resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                .Icon = System.Windows.Forms.MessageBoxIcon.Warning
            End With

            'Si moins d'1 rectangle
            If oReturn.LessShape Then

                ' LessShape is tested before any use of ShapeIndex, so no shape is indexed
                ' when fewer tagged shapes were found.
                TraceHelp.FinTrace(Me.GetType.ToString, "IsFormDeleted306", "ShowDialogAndStartAgain")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)

            End If

            ' Test autoshape.
            If oPresentation.Slides(iSlide).Shapes(oReturn.ShapeIndex).Name.ToLower <> sNameForm.ToLower And oPresentation.Slides(iSlide).Shapes(oReturn.ShapeIndex).AutoShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeRectangle Then

                ' This is reached only when the shape at ShapeIndex is a rectangle and its
                ' name differs from sNameForm, ignoring case. And evaluates both sides, so
                ' AutoShapeType is read even when the name matches. A shape that is not a
                ' rectangle passes here and is scored later in Test.
                TraceHelp.FinTrace(Me.GetType.ToString, "IsFormDeleted306", "ShowDialogAndStartAgain")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)

            End If

            'Diapo, ok
            TraceHelp.FinTrace(Me.GetType.ToString, "IsFormDeleted306", "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "IsFormDeleted306")
            Throw

        Catch ex As Exception

            Dim NewEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction IsFormDeleted", ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU2x5306_IsFormDeleted306_Error
            Trace.TraceError("Error : " & NewEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "IsFormDeleted306")

            Throw NewEx

        End Try

    End Function

#End Region

End Class
