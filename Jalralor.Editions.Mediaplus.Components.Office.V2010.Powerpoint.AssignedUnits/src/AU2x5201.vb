Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
''' <summary>
'''    Unité exercice 2x5201 : AU Powerpoint
''' </summary>
Friend Class AU2x5201
    Inherits AssignedUnitModel
#Region " Enumeration "
    ''' <summary>
    ''' List personnalisée des exceptions spécifique à cette classe
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Members without a value take the previous one plus 1, so Init is 2213946 up to
        ''' TestComplete at 2213950. JustWordUnderline and CheckLayout have explicit values.
        ''' </summary>
        AU2x5201_PreInit_Error = 2213945
        AU2x5201_Init_Error
        AU2x5201_InitComplete_Error
        AU2x5201_PreTest_Error
        AU2x5201_Test_Error
        AU2x5201_TestComplete_Error
        AU2x5201_JustWordUnderline_Error = 2213952
        AU2x5201_CheckLayout_Error = 2214845
    End Enum
#End Region

#Region " Variable "
    ''' <summary>
    ''' Contient les paramètres utilisateurs de l'Application et de la Présentation
    ''' </summary>
    Private pioUserParameters As UserParameters
    ''' <summary>
    ''' Indique le nombre de shapes du fichier solution
    ''' </summary>
    Private iShapeCount As Integer = 0
    ''' <summary>
    ''' Indique le nombre de shapes du fichier template
    ''' </summary>
    Private iShapeLayout As Integer = 0
    ''' <summary>
    ''' Objet CustomLayout
    ''' </summary>
    Private oCustomlayout As Microsoft.Office.Interop.PowerPoint.CustomLayout = Nothing
    ''' <summary>
    ''' Structure contenant l'index de la shape avec le tag "JALRALOR2_3"
    ''' </summary>
    Private oShapeStateJALRALOR2_3 As Tag.ShapeState

    ''' <summary>
    ''' Position du premier mot de la deuxieme zone à souligner
    ''' </summary>
    Private iWordPos1 As Integer
#End Region

#Region " Propriétés "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member by name. Code that reaches this object through the base type
    ''' gets the base property, not this cast.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal oPaths As Component.Paths)
            pioPaths = oPaths
        End Set
    End Property
#End Region

#Region " METHODES PUBLIQUES "

#Region " Méthode Machine à Etat "

    ''' <summary>
    ''' Prepares the environment for the exercise. The first state that is not Ok is returned as is,
    ''' and MyBase.PreInit runs only when every step passed. pioUserParameters saved here is
    ''' restored in TestComplete.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Tracing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim oReadyState As AssignedUnit.ReadyState
        Try
            ' Etape 1)  Initialisation du Template Component
            oReadyState = My.Component.PreInit.initAU(Me.Resources)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            ' Etape 2) Vérifier que l'application est installée
            oReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Tracing
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' Etape 3) Vérifier qu'aucune fenetre de dialogue ou assistant non résolu ne soit ouverts à la fin du constructeur.
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Tracing
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' Etape 4) Taches Communes
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths)

            ' Etape 5) Sauvegarder les options paramétrables
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch oWinEx As WindowsApplicationException
            ' Tracing
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException is rethrown untouched, so the error number set where
            ' it arose is kept. Any other exception is wrapped with this phase's number. Every
            ' method of the class follows this pattern.
            Throw
        Catch ex As Exception
            Dim oEx As WindowsApplicationException
            oEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                                                   Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5201_PreInit_Error
            Trace.TraceError("Error : " & oEx.ToString)
            ' Tracing
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx
        End Try

        ' Tracing
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the exercise file into the learner's folder and opens it in PowerPoint. The file
    ''' stays open after Init and is closed in TestComplete.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        ' Tracing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            oFolderInfos = New FolderInfos
            ' Récupération des dossiers ENISTUDIO
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' PreTest and TestComplete rebuild this folder from Paths(Resources), and PreTest also
            ' uses File_DestinationName_1. Keep these in step, or PreTest looks for the file
            ' elsewhere.
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' Fichiers d'exercice utilisables pour la classe
            oFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            ' Ajouter ce fichier à la liste
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' Copie en ReadOnly les fichiers du dossier template vers le dossier de Travail de l'utilisateur.
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)

            ' Ouvrir dans l'application Powerpoint 1 fichier à modifier
            My.Component.ApplicationManager.Application.Activate()
            ' The arguments are ReadOnly=msoFalse, Untitled=msoFalse and WithWindow=msoTrue. The
            ' copy is opened editable under its own name, with a window to maximise.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open( _
                            System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, _
                                                                              Me.Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            ' Fenêtre en plein écran sur le document 1
            If Not oPresentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Sauvegarder les options paramétrables de la présentation
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ' Etape 4) Vérification userLanguage
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, pioUserParameters)

        Catch oWinEx As WindowsApplicationException
            ' Tracing
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oEx As WindowsApplicationException
            oEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5201_Init_Error
            Trace.TraceError("Error : " & oEx.ToString)
            ' Tracing
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx
        Finally
            ' Libérer les objets
            oFolderInfos = Nothing
            oFileInfos = Nothing
            ' This only drops the local references. The presentation stays open in PowerPoint.
            oPresentation = Nothing
        End Try

        ' Tracing
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Records the starting state of the opened file. The file is saved afterwards, so the tags
    ''' written during this phase are in the copy on disk.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim oTag As New Tag()
        Dim oCommon As New Tools.Common()
        Dim oReadyState As AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        ' Tracing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        ' Slide 3 is the slide every later check reads. The shape counts taken here are the
        ' untouched baselines later handed to IsSlideMasterOK.
        Try
            ' Récupérer la Présentation ouverte
            oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

            ' Etape 1) Initialiser la présentation : Fermer les dialogues et panneaux                    
            My.Component.InitComplete.CommonTasks(oPresentation)

            '' Etape 2) Activation du Design 1
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 3, True)

            '' Etape 3) Tag des SHAPES
            My.Component.InitComplete.TagShapes(oPresentation, 3, False)

            '' Etape 4) Récupérer les nombre de SHAPES du Diapo 3 du Designn1                        
            iShapeCount = oTag.TagDesignSM(oPresentation, 0)

            ''' Etape 5) Récupérer le nombre de SHAPES du Diapo 3 du Designn1  
            iShapeLayout = oTag.TagSlideMasterLayout(oCommon.GetMasterCustomLayout(oPresentation.Slides(3).CustomLayout.Name, oPresentation, 1))

            ' Etape 6) Récupérer le nombre de paragraphs pour la valeur à saisir
            pioUserParameters.NumberParagraph = CInt(oPresentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs(-1, -1).Count)

            ' Etape 6) Sauvegarde avant lancement 
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' Etape 7) Vérification userLanguage
            oReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Tracing
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oReadyState
            End If

        Catch oWinEx As WindowsApplicationException
            ' Tracing
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oEx As WindowsApplicationException
            oEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5201_InitComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx
        Finally
            ' Libérer les objets
            oPresentation = Nothing
            oTag = Nothing
            oCommon = Nothing
        End Try
        ' Tracing
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs the checks in order and returns the first state that is not Ok unchanged. Later steps
    ''' use values that earlier ones set: the tagged shape, the word position and the custom layout.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oReadyState As AssignedUnit.ReadyState
        ' Tracing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Etape 1) Tache communes
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Tracing
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Etape 2) Activation de l'application
            My.Component.ApplicationManager.Activate(False)

            ' Etape 3) Test de la présence de la presentation
            oReadyState = My.Component.PreTest.GetPresentation(Me.Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Tracing
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Etape 4) Test de la presentation active
            oReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, oPresentation)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Tracing
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Etape 5) Vérification du fichier Tag
            oReadyState = My.Component.PreTest.TagOk(Me.Resources, oPresentation)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Tracing
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Etape 6) Test le nombre de diapos du fichier solution
            oReadyState = My.Component.PreTest.SlidesOk(Me.Resources, oPresentation, 5)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Tracing
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Etape 7) Verifie si le design est bien le design 1
            oReadyState = My.Component.PreTest.isUrbainTheme(Me.Resources, oPresentation.SlideMaster.Theme)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Tracing
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Etape 3) Tester la présence du champ balisé : JALRALOR2
            oReadyState = My.Component.PreTest.TagShapeOk(Me.Resources, oPresentation, 3, "JALRALOR2", oShapeStateJALRALOR2_3, False) ' Pas de contrôle sur le texte.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Tracing
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


            ' Etape 5) Tester le nombre de paragraphes dans le champ balisé : JALRALOR2            
            oReadyState = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, oPresentation, 3, oShapeStateJALRALOR2_3.ShapeIndex, pioUserParameters.NumberParagraph)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Tracing
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            'Etape 6) Tester le mot devant être souligné dans le champ balisé : JALRALOR2
            oReadyState = My.Component.PreTest.IsWordOK(Me.Resources, oPresentation, 3, oShapeStateJALRALOR2_3.ShapeIndex, 8, Me.Resources.GetStringValue("Var_UnderlineWord"), iWordPos1)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Tracing
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Etape 8) Verifie le masque et la disposition du diaporama 3
            oReadyState = My.Component.PreTest.IsSlideMasterOK(Me.Resources, oPresentation, iShapeCount, 3, 5, oCustomlayout, iShapeLayout)
            ' CheckLayout below reads oCustomlayout.Shapes(2). The field starts as Nothing and is
            ' cleared in TestComplete, and IsSlideMasterOK is the only step here that is handed
            ' it, so IsSlideMasterOK must stay before CheckLayout.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Tracing
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            '' Etape 6 : Test le placeholder 2 du layout du diaporama 3

            oReadyState = CheckLayout(Me.Resources, oPresentation, oCustomlayout)


            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Tracing
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch oWinEx As WindowsApplicationException
            ' Tracing
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oEx As WindowsApplicationException
            oEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5201_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx
        Finally
            ' Libérer les objets
            oPresentation = Nothing
        End Try
        ' Tracing
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades slide 3 using oShapeStateJALRALOR2_3 and iWordPos1, which PreTest fills. It therefore
    ''' depends on a PreTest that got past TagShapeOk and IsWordOK.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oTextRange As Microsoft.Office.Interop.PowerPoint.TextRange = Nothing
        Dim enuWordUnderline As MsoTriState


        Dim iColorWordUnderline As Integer

        ' Tracing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        result = New Result

        ' Récupération du Document actif
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            'Sommaire des tests :
            '1) Test si le premier mot  est souligné.
            '===================================
            '2) Test si le reste de la chaine n'est pas soulignée 
            '===================================
            '3) Test si le mot n'a pas d'autre mise en forme 
            '===================================
            '4) Test de la couleur du premier mot
            '===================================
            '5) Test de la couleur du reste de la chaine 
            '====================================

            ' Test si le premier mot  est souligné.
            oTextRange = oPresentation.Slides(3).Shapes(oShapeStateJALRALOR2_3.ShapeIndex).TextFrame.TextRange.Paragraphs(8, -1).Words(iWordPos1, -1)
            ' The first letter's underline is the reference for the loop below. The loop runs to
            ' the length of Var_UnderlineWord, so characters of the range past that length are
            ' never compared. A one-letter word skips the loop.
            enuWordUnderline = oTextRange.Characters(1, 1).Font.Underline
            ' Test le soulignement de chaque lettre du mot
            For i As Integer = 2 To Me.Resources.GetStringValue("Var_UnderlineWord").Length
                If oTextRange.Characters(i, 1).Font.Underline <> enuWordUnderline Then
                    ' Failing the exercise is a normal outcome. The score is 0, the message names
                    ' the first failed check, and the ready state is still Ok. Only errors throw.
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' This check comes after the per-letter loop. A partly underlined word is answered
            ' with Html_Response_B, and only a word that is consistently not underlined reaches
            ' Html_Response_A. A range whose characters differ reads msoTriStateMixed, so only a
            ' range underlined throughout equals msoTrue.
            If oTextRange.TrimText.Font.Underline <> MsoTriState.msoTrue Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Test si le reste de la chaine n'est pas soulignée 
            If oPresentation.Slides(3).Shapes(oShapeStateJALRALOR2_3.ShapeIndex).TextFrame.TextRange.Font.Underline = MsoTriState.msoTrue Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Test si le mot n'a pas d'autre mise en forme
            If JustWordUnderline(oTextRange.TrimText) = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Test de la couleur du premier mot
            If oTextRange.TrimText.Font.Color.RGB = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            '' Verifie la couleur de la police de la chaine
            If (oPresentation.Slides(3).Shapes(oShapeStateJALRALOR2_3.ShapeIndex).TextFrame.TextRange.Font.Color.RGB <> CInt(Me.Resources.GetStringValue("Var_UndefinedColor"))) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Teste si toutes les lettres du mot ont la même couleur
            iColorWordUnderline = oTextRange.TrimText.Characters(1, 1).Font.Color.RGB
            ' Test la couleur de chaque lettre du mot
            For i As Integer = 2 To Me.Resources.GetStringValue("Var_UnderlineWord").Length
                If oTextRange.TrimText.Characters(i, 1).Font.Color.RGB <> iColorWordUnderline Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_E")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' Reached only when every check above passed. The checks run in a fixed order and the
            ' first failure decides the message.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch oWinEx As WindowsApplicationException
            ' Tracing
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception

            Dim oEx As WindowsApplicationException
            oEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5201_Test_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oEx

        Finally
            ' Libérer les objets
            oPresentation = Nothing
            oTextRange = Nothing
        End Try
        ' Tracing
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' On Ko from CommonTasks, every file in the exercise folders is closed before returning. Any
    ''' other state that is not Ok returns without closing. Presentation settings are restored while
    ''' the working file is still open, and application settings only after the other files are
    ''' closed.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim oReadyState As AssignedUnit.ReadyState
        ' Tracing
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' Etape 1) Taches communes
            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Etape 2) Fermeture du fichier en cours de travail sans sauvegarde
                    oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        ' Tracing
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyState
                    End If
                End If

                ' Tracing
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
            ' Etape 3) Restaurer les parametres utilisateurs de la presentation
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Etape 4) Fermer le Document de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Etape 5) Fermer les autres Documents
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Tracing
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If


            ' Etape 6) Restaurer les parametres utilisateurs de l'Application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Etape 7) Fermeture du fichier en cours de travail sans sauvegarde
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Tracing
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Etape 8) Vérification userLanguage
            oReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Tracing
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch oWinEx As WindowsApplicationException
            ' Tracing
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oEx As WindowsApplicationException
            oEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5201_TestComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx
        Finally
            ' Libérer les objets
            Me.oShapeStateJALRALOR2_3 = Nothing
            ' The Finally block runs on every exit, so the next attempt starts with oCustomlayout
            ' and the shape state cleared.
            Me.oCustomlayout = Nothing

        End Try
        ' Tracing
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function


#End Region

#End Region

#Region " METHODES PRIVEES "


    ''' <summary>
    ''' Returns False when the range is bold, embossed, italic or shadowed throughout. It also
    ''' returns False when any of these, or underline, is mixed across it. True means none of the
    ''' four styles applies and the underline is uniform.
    ''' </summary>
    Private Function JustWordUnderline(ByVal oWord As Microsoft.Office.Interop.PowerPoint.TextRange) As Boolean
        ' Tracing
        TraceHelp.DebutTrace(Me.GetType.ToString, "JustWordUnderline")
        Try
            ' Test si la police est en gras, en relief, en italique ou ombrée
            If oWord.TrimText.Font.Bold = MsoTriState.msoTrue _
            Or oWord.TrimText.Font.Emboss = MsoTriState.msoTrue _
            Or oWord.TrimText.Font.Italic = MsoTriState.msoTrue _
            Or oWord.Words(-1, -1).Font.Shadow = MsoTriState.msoTrue Then
                ' Tracing
                TraceHelp.FinTrace(Me.GetType.ToString, "JustWordUnderline", "False")
                Return False
            End If
            ' Test si la police n'est pas en gras => mis à indeterminé = plusieurs mots en style differents 
            If oWord.TrimText.Font.Bold = MsoTriState.msoTriStateMixed _
            Or oWord.TrimText.Font.Emboss = MsoTriState.msoTriStateMixed _
            Or oWord.TrimText.Font.Italic = MsoTriState.msoTriStateMixed _
            Or oWord.TrimText.Font.Shadow = MsoTriState.msoTriStateMixed _
            Or oWord.TrimText.Font.Underline = MsoTriState.msoTriStateMixed Then
                ' Tracing
                TraceHelp.FinTrace(Me.GetType.ToString, "JustWordUnderline", "False")
                ' A mixed state means part of the word carries the style, which fails as well. A
                ' mixed underline is caught here too.
                Return False
            End If
            ' Tracing
            TraceHelp.FinTrace(Me.GetType.ToString, "JustWordUnderline", "True")
            Return True

        Catch oWinEx As WindowsApplicationException
            ' Tracing
            TraceHelp.FinTrace(Me.GetType.ToString, "JustWordUnderline")
            Throw
        Catch ex As Exception
            Dim oEx As WindowsApplicationException
            oEx = New WindowsApplicationException("Une erreur est survenue durant la phase de la fonction JustWordUnderline", ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5201_JustWordUnderline_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "JustWordUnderline")
            Throw oEx
        End Try
    End Function

    ''' <summary>
    ''' Returns a Worning state carrying the dialog when placeholder 2 of the layout or the master
    ''' body style is underlined or has a colour other than 0. Formatting done through the layout or
    ''' master is thus turned back for another try instead of being graded.
    ''' </summary>
    Private Function CheckLayout(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal oCustomLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout) As AssignedUnit.ReadyState
        Dim oDialogBox As New MessageBoxContent
        ' Tracing
        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckLayout")
        Try
            ' The dialog content is built before the test because both outcomes return it,
            ' including the Ok one.
            With oDialogBox
                .Message = resources.GetStringValue("General_Message_N")
                .Title = resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Warning
            End With

            ' Test le SLide Master
            If oCustomLayout.Shapes(2).TextFrame.TextRange.Paragraphs(1, -1).Font.Underline = MsoTriState.msoTrue Or oPresentation.SlideMaster.TextStyles(Microsoft.Office.Interop.PowerPoint.PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(1, -1).Font.Underline = MsoTriState.msoTrue Or oCustomLayout.Shapes(2).TextFrame.TextRange.Paragraphs(1, -1).Font.Color.RGB <> 0 Or oPresentation.SlideMaster.TextStyles(Microsoft.Office.Interop.PowerPoint.PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(1, -1).Font.Color.RGB <> 0 Then
                ' Tracing
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oDialogBox)
            Else
                ' Tracing
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "OK")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok, oDialogBox)
            End If

        Catch oWinEx As WindowsApplicationException
            ' Tracing
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw
        Catch ex As Exception
            Dim oEx As WindowsApplicationException
            oEx = New WindowsApplicationException("Une erreur est survenue durant la fonction CheckLayout", ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5201_CheckLayout_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw oEx
        End Try

    End Function

#End Region

End Class
