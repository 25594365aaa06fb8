Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions


''' <summary>
''' Cette classe désigne le Point 2x5513
''' </summary>
''' <remarks></remarks>
Friend Class AU2x5513
    Inherits AssignedUnitModel

#Region "Propriétés"


    ''' <value>Guid unique de l'unité affectée</value>
    ''' <returns>Guid unique de l'unité affectée</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

            Dim oGuid As New System.Guid
            Return oGuid
            'Ce Guid est identique à celui qui est dans la table AssignedUnit de mediaplus. ATTENTION : à ne pas modifier.
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member only where the object is typed as AU2x5513; code that reaches
    ''' it through an AssignedUnitModel reference still uses the base Paths. Both read and write
    ''' pioPaths.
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

#Region "Variables"
    'pioUserParameters : pioUserParameters est déclarée au niveau de la classe afin de pouvoir
    ' être utilisée dans les différents sous programme Friend de la classe. En effet, les
    ' paramètres utilisateurs sont invariables, ils seront donc init au niveau de PreInit
    Private pioUserParameters As UserParameters

    'iShapeCount : Variable qui stocke le nombre d'objet Shape contenu dans la 1ère diapositive

    Private iShapeCount As Int32 = 0
#End Region

#Region "Gestion de la pré initialisation"

    ''' <summary>
    ''' PreInit est utilisée pour :
    '''   1 - Charger les fichiers de ressources dans l'objet "Resources" (si cet objet n'est plus utilisé, il doit être supprimé)
    '''   2 - Définir les informations des différents paths. La partie "Path" de l'objet "Paths" est renseigné automatiquament.
    '''      La partie "Ressource" de l'objet "Paths" doit impérativement être renseigné dans cette méthode.
    '''   3 - Tester si PowerPoint est installé 
    '''   ATTENTION : Aucune opération de copie ou installation sur le poste client ne peut se faire ici. 
    '''               Les opérations de copie et d'installation doivent se faire exclusivement dans la méthode Init
    '''   
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oReadyState As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' Each check returns the first non-Ok state. Later checks run only once the earlier ones
        ' pass, so the installation check never runs before initAU has loaded Resources.
        Try
            oReadyState = My.Component.PreInit.initAU(Resources)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            'Enregistrement des paramètres utilisateur powerpoint qui seront modifiés
            'lors du passage du test dans la méthode susnommée
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)


        Catch myException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            Dim myException As New WindowsApplicationException _
               ("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)

            'Référencement du numéro d'erreur qui permet
            '   - d'identifier l'erreur
            '   - de documenter l'erreur dans un fichier xml de ressource
            myException.ErrorNumber = enuExceptionNumber.AU2x5513_PreInit_Error
            Trace.TraceError("Error : " & myException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function
#End Region


#Region "Gestion de l'initialisation"

    ''' <summary>
    ''' C'est dans la méthode Init que doivent être ajoutées les éléments qui sont :
    '''   - nécessaires à l'affichage de la page html
    '''   - nécessaires au passage du test
    '''   
    ''' ATTENTION : Dans le cadre de Powerpoint, la méthode Init ne fait noramlement rien. 
    '''   Si les diaporamas doivent être copiés, ou qu'un presse papier doit être mis en place, 
    '''   c'est obligatoirement dans la méthode Init_Complete (une fois l'application démarrée et 
    '''   connue du pool de MediaplusClient) qu'il faudra le faire.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim sfi As FolderInfos
        Dim fi As FileInfos
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            'Copie du pptx dans "mes documents"
            sfi = New FolderInfos()
            sfi.SourceFolder = Paths.SourceFilePath
            sfi.DestinationFolder = Paths(Resources)

            'Record de source et destination dans l'objet qui gère le
            'record des sources et destinations
            fi = New FileInfos( _
                            Resources.GetStringValue("File_SourceName_1"), _
                            Resources.GetStringValue("File_DestinationName_1"))
            sfi.FileInfosList.Add(fi)

            fi = New FileInfos( _
                               Resources.GetStringValue("File_SourceName_2"), _
                               Resources.GetStringValue("File_DestinationName_2"))
            sfi.FileInfosList.Add(fi)

            'Copie des fichiers
            Client.Plugin.Base.Component.FileSystem.FileCopy(sfi, False)

            'Démarrage de l'application.
            'Cette méthode est obligatoire et doit précéder l'ouverture des fichiers powerpoint
            My.Component.ApplicationManager.Application.Activate()

            'Chargement de la première présentation
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(sfi.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            'Mise en mode "agrandi" de la fenêtre de l'application
            If Not oPresentation Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized

            'Sauvegarde des paramètres du powerpoint
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'Les actions spécifiques à la classe seront placées dans cette méthode si besoin
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch myException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            'Référencement du numéro d'erreur qui permet
            '   - d'identifier l'erreur
            '   - de documenter l'erreur dans un fichier xml de ressource
            myException.ErrorNumber = enuExceptionNumber.AU2x5513_Init_Error
            Trace.TraceError("Error : " + myException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myException
        Finally
            sfi = Nothing
            fi = Nothing
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Cette méthode a pour objectif d'ajouter tous les éléments nécessaires à la 
    ''' bonne réalisation du test sur la page html, une fois que l'application est lancée
    '''   
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oStag As New AssignedUnits.Tools.Tag
        Dim oReadyState As AssignedUnit.ReadyState
        Dim oCommon As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' This relies on the presentation opened in Init still being the active one.
            oPresentation = My.Component.ApplicationManager.Application.ActivePresentation()

            My.Component.InitComplete.CommonTasks(oPresentation)

            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)
            ' Slide 8 is the slide used by SlidesOk and NewShapeInMask in PreTest and by
            ' CountTagShape in Test. Any change to the slide number must be made in all of these
            ' places.
            My.Component.InitComplete.TagShapes(oPresentation, 8, False)

            ' iShapeCount is the baseline that PreTest hands to NewShapeInMask. It lives only on
            ' this instance, so PreTest must run on the same object after InitComplete. Otherwise
            ' the baseline stays at 0.
            iShapeCount = oStag.TagDesignSM(oPresentation, 0)

            ' Slides(8) fails if the presentation has fewer than 8 slides. That error is wrapped
            ' as InitComplete_Error. The 2 matches the design count checked by NumberDesignsOk and
            ' NewShapeInMask.
            oStag.TagSlideMasterLayout(oCommon.GetMasterCustomLayout(oPresentation.Slides(8).CustomLayout.Name, oPresentation, 2))

            'Enregistrer du document
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            oReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oReadyState
            End If

        Catch myException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            'Référencement du numéro d'erreur qui permet
            '   - d'identifier l'erreur
            '   - de documenter l'erreur dans un fichier xml de ressource
            myException.ErrorNumber = enuExceptionNumber.AU2x5513_InitComplete_Error
            Trace.TraceError("Error : " + myException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myException

        Finally
            oPresentation = Nothing
            oStag = Nothing
            oCommon = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function
#End Region


#Region "Gestion de la pré-validation"

    ''' <summary>
    ''' Les tests de prévalidation éventuels doivent se faire dans cette méthode.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' The checks run in a fixed order. The slide count and design count are confirmed before
        ' NewShapeInMask indexes slide 8 and design 2.
        Try
            Dim oReadyState As AssignedUnit.ReadyState

            'Vérification de la bonne installation des ressources et génération d'erreur si besoin
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Activation de l'application
            My.Component.ApplicationManager.Activate(False)

            'Vérification de l'ouverture de la première présentation.
            oReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


            'Vérification que le powerpoint concerné est bien le document actif
            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Vérification de la présence et de la validité des tags
            oReadyState = My.Component.PreTest.TagOk(Resources, oPresentation)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Vérification du nombre de diapositives
            oReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 8)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Vérification du nombre de masques
            oReadyState = My.Component.PreTest.NumberDesignsOk(Resources, oPresentation, 2)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Vérifier que dans le masque le designné il n'y pas eu ajout d'objet
            oReadyState = My.Component.PreTest.NewShapeInMask(Resources, 2, oPresentation, 8, iShapeCount)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
        Catch myException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            'Référencement du numéro d'erreur qui permet
            '   - d'identifier l'erreur
            '   - de documenter l'erreur dans un fichier xml de ressource
            myException.ErrorNumber = enuExceptionNumber.AU2x5513_PreTest_Error
            Trace.TraceError("Error : " + myException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myException
        Finally
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Test de la validité de la diapositive, c'est à dire, vérifier que l'élève a ajouté 
    ''' un seul clip vidéo dans le masque de la huitième diapositive, que son nom est conforme
    ''' et que le clip se lance automatiquement.
    ''' </summary>
    ''' <param name="result">Résultat du test</param>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oStag As New AssignedUnits.Tools.Tag
        Dim intIdShapesDesign As Integer = 0
        Dim oMonObjet As Microsoft.Office.Interop.PowerPoint.Shape = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A new Result is created before any check. Every return below sets both Score and Message
        ' on this object.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            'Vérifier qu'un objets est bien posé dans le masque du designé
            intIdShapesDesign = oStag.CountTagShape(oPresentation, 8, "", oMonObjet)

            ' Each wrong answer still returns an Ok ready state. A wrong answer is a graded result
            ' scored 0, not an error.
            If intIdShapesDesign = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            If intIdShapesDesign > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifier qu'il s'agit bien du bon type d'objets
            If oMonObjet.Type = Microsoft.Office.Core.MsoShapeType.msoEmbeddedOLEObject Or oMonObjet.Type = Microsoft.Office.Core.MsoShapeType.msoOLEControlObject Or oMonObjet.Type = Microsoft.Office.Core.MsoShapeType.msoLinkedOLEObject Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If oMonObjet.Type = Microsoft.Office.Core.MsoShapeType.msoAutoShape Then
                ' A movie action button is an AutoShape, not a media shape. It is caught here so
                ' that it gets message D.
                If oMonObjet.AutoShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeActionButtonMovie Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_D")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            'Vérifier qu'il s'agit bien d'un objets vidéo
            If ObjectVideo(oMonObjet) = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifier que le nom du clip video est conforme
            If oMonObjet.Name <> Resources.GetStringValue("File_DestinationName_2") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifier que le clip est lancé automatiquement
            If oMonObjet.AnimationSettings.PlaySettings.PlayOnEntry <> Microsoft.Office.Core.MsoTriState.msoTrue OrElse oMonObjet.AnimationSettings.PlaySettings.StopAfterSlides <> 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The score is 100 only when every check above passes. There is no partial credit;
            ' every failure scores 0.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch myException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            'Référencement du numéro d'erreur qui permet
            '   - d'identifier l'erreur
            '   - de documenter l'erreur dans un fichier xml de ressource
            myException.ErrorNumber = enuExceptionNumber.AU2x5513_Test_Error
            Trace.TraceError("Error : " + myException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw myException

        Finally
            oPresentation = Nothing
            oStag = Nothing
            oMonObjet = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Les traitements effectués dans TestComplete suivent le principe suivant :
    '''   1 - Pour toutes les tâches strictement liées à la classe en cours, elles le seront 
    '''   dans cette même classe
    '''   2- Pour toutes les tâches commune à toutes les classes, c'est la méthode CommonTasks
    '''   qui sera utilisée
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim oReadyState As AssignedUnit.ReadyState

            'Vérification de la bonne installation des ressources et génération d'erreur si besoin
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oState As Client.Plugin.Base.AssignedUnit.ReadyState
                    oState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Rétablissement des paramètres utilisateur powerpoint
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'Fermeture du fichier de travail et sauvegarde de la présentation
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Suppression des doublons
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Application settings are restored only after the working file and any other files
            ' are closed. All of them come from the pioUserParameters saved in PreInit.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Fermeture de tous les fichiers ouverts directement ou indirectement par PowerPoint
            ' dans les répertoires Jalralor ou dans un répertoire temporaire
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If


            'Les actions spécifique à la classe seront placées dans cette méthode si besoin
            oReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch myException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            'Référencement du numéro d'erreur qui permet
            '   - d'identifier l'erreur
            '   - de documenter l'erreur dans un fichier xml de ressource
            myException.ErrorNumber = enuExceptionNumber.AU2x5513_TestComplete_Error
            Trace.TraceError("Error : " + myException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function
#End Region

#Region "Fonctions Couches métier"

    ''' <summary>
    ''' Fonction permettant de savoir si l'objet est un clip vidéo.
    ''' </summary>
    ''' <param name="oShape">objet à tester.</param>
    ''' <returns>True si c'est le bon objets False dans les autres cas.</returns>
    ''' <remarks></remarks>
    Private Function ObjectVideo(ByVal oShape As Microsoft.Office.Interop.PowerPoint.Shape) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "ObjectSound")

        Try
            'Vérifie qu'il s'agit bien du type écrit dans AssignedUnitChooser
            If oShape.Type <> Microsoft.Office.Core.MsoShapeType.msoMedia OrElse oShape.MediaType <> Microsoft.Office.Interop.PowerPoint.PpMediaType.ppMediaTypeMovie Then
                TraceHelp.FinTrace(Me.GetType.ToString, "ObjectSound", "False")
                Return False
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "ObjectSound", "True")
            Return True

        Catch myException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "ObjectSound")
            Throw

        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ObjectSound du point : " & Me.GetType.ToString, ex)
            'Référencement du numéro d'erreur qui permet
            '   - d'identifier l'erreur
            '   - de documenter l'erreur dans un fichier xml de ressource
            myException.ErrorNumber = enuExceptionNumber.AU2x5513_ObjectVideo_Error
            Trace.TraceError("Error : " & myException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "ObjectSound")
            Throw myException

        End Try

    End Function
#End Region

#Region "Numéros d'erreur"
    ''' <summary>
    ''' These numbers identify each failing phase, and the resource xml documents each error by its
    ''' number. Each value must stay unique and unchanged for its documentation to keep matching.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x5513_PreInit_Error = 2214616
        AU2x5513_Init_Error = 2214617
        AU2x5513_InitComplete_Error = 2214618
        AU2x5513_PreTest_Error = 2214619
        AU2x5513_Test_Error = 2214620
        AU2x5513_TestComplete_Error = 2214621
        AU2x5513_ObjectVideo_Error = 2214676
    End Enum
#End Region


End Class
