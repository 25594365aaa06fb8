Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Microsoft.Office.Interop.PowerPoint
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms


''' <summary>
''' Grading unit for one PowerPoint exercise. The host calls PreInit, Init, InitComplete, PreTest,
''' Test and TestComplete in that order, and state kept in the fields passes between them.
''' </summary>
Class AU2x5313
    Inherits AssignedUnitModel

#Region "Declaration des variables"

    ''' <summary>
    ''' Captured in PreInit and restored in TestComplete, so the learner's PowerPoint settings come
    ''' back after the exercise.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Filled during PreTest and read by Test to find the title shape on slide 1.
    ''' </summary>
    Private oShapeStateTitle As Tools.Tag.ShapeState
    ''' <summary>
    ''' Set in InitComplete from the master tagging and passed to IsSlideMasterOK in PreTest.
    ''' </summary>
    Private iShapeCount As Integer = 0
    ''' <summary>
    ''' CheckMask reads Shapes(1) of this layout, so it must not be Nothing when PreTest reaches
    ''' that call.
    ''' </summary>
    Private oCustomlayout As CustomLayout = Nothing
    Private oCommon As New Tools.Common()

#End Region

#Region "Déclaration des Id"

#Region "Champs protégés"

    ''' <summary>
    '''   ID UNIQUE DE L'UNITE
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    '''   Chemin true
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows hides the base Paths. Every step here reads and writes paths through
            ' pioPaths.
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region

#End Region

#Region "Etape AssignedUnit"

    ''' <summary>
    '''   Etape de pré-initialisation qui vérifie l'installation de Office : PowerPoint doit être installé
    ''' </summary>
    Public Overrides Function PreInit() As Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Initialisation
            Dim oResultInit As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Me.Resources)
            ' Each check returns the first non-ready state it meets, and later checks are skipped.
            ' pioUserParameters is only captured once all of them pass.
            If oResultInit.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Installation du logiciel Office
                Dim ostate As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
                If Not ostate.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    FinTrace(Me.GetType.ToString, "PreInit")
                    Return ostate
                End If
                'Vérification d'une boite de dialogue active
                ostate = My.Component.PreInit.IsDialogBoxClosed(Resources)
                If Not ostate.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    FinTrace(Me.GetType.ToString, "PreInit")
                    Return ostate
                End If
                'Execution des tâches communes et AU specifiques 
                My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths)
                'Sauvegarde des param de l'application
                pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
            Else
                Return oResultInit
            End If
        Catch ex As WindowsApplicationException 'On catche l'exception précèdement levée 
            'Trace déjà effectuée donc on la renvoie
            FinTrace(Me.GetType.ToString, "PreInit")
            ' Already traced where it was raised, so it is rethrown unchanged.
            Throw
        Catch ex As Exception
            'Catch des erreurs générées par le framework .net
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            ' Any other exception is wrapped with this step's own error number, so a log line
            ' names the failing step.
            oException.ErrorNumber = enuExceptionNumber.AU2x5313_PreInit_Error
            Trace.TraceError("Error : " + oException.ToString())
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw oException
        End Try
        FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function
    ''' <summary>
    '''   Etape d'initialisation
    ''' </summary>
    Public Overrides Function Init() As Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "Init")
        Dim oFolderInfos As Base.Component.FolderInfos
        Dim oFileInfos As Base.Component.FileInfos
        Dim oPresentationOpen As Presentation = Nothing

        Try
            'Copie du fichier en local  
            oFolderInfos = New Base.Component.FolderInfos()
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)
            'Fichier 1'
            oFileInfos = New Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            Base.Component.FileSystem.FileCopy(oFolderInfos, False)

            'Ouverture des fichiers
            ApplicationManager.Application.Activate()
            ' Opened editable (ReadOnly false), under its own file name (Untitled false) and in a
            ' window (WithWindow true), so the learner works on the copied file directly.
            oPresentationOpen = ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            'Affichage du fichier
            If oPresentationOpen IsNot Nothing Then
                ' Maximizing is done only when Open returned a presentation, since ActiveWindow is
                ' that presentation's window.
                ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If
            'Sauvegarde des parametres spécifiques à la présentation
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            'Finalisation de la phase d'initialisation
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)
            
        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5313_Init_Error
            Trace.TraceError("Error : " & oException.ToString())
            FinTrace(Me.GetType.ToString, "Init")
            Throw oException
        Finally
            ' Libération de la mémoire
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oPresentationOpen = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
    ''' <summary>
    '''   Etape qui suit l'initialisation
    ''' </summary>
    Public Overrides Function InitComplete() As Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Presentation = Nothing
        Dim oTagDesign As New Tools.Tag()

        DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'Recupération du fichier'
            oPresentation = ApplicationManager.Application.ActivePresentation
            'Affichage de la Normal view
            'appel de la fonction passant les paramètres pré-réglés
            'Fermer tous les volets si ouverts et positionner le volet office si Aucun
            My.Component.InitComplete.CommonTasks(oPresentation)
            'Positionner la diapo courante
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)
            'Selectionner les shapes titre des diapos pour la PWP
            My.Component.InitComplete.TagShapes(oPresentation, 1, False)
            'Taguer le bloc d'objets de la Slide Master pour la PWP
            iShapeCount = oTagDesign.TagDesignSM(oPresentation, 0)
            'Taguer le Layout de la diapo 1'
            oTagDesign.TagSlideMasterLayout(oCommon.GetMasterCustomLayout(oPresentation.Slides(1).CustomLayout.Name, oPresentation, 1))
            ' Saves the working file right after tagging, so the tagged state is in the file the
            ' learner edits.
            ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            'Finalisation de la phase d'initialisation
            Dim oState As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If Not oState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "InitComplete")
                Return oState
            End If
        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5313_InitComplete_Error
            Trace.TraceError("Error : " & oException.ToString())
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oException
        Finally
            ' Libération de la mémoire
            oPresentation = Nothing
            oTagDesign = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "Etape Test"

    ''' <summary>
    '''   Etape préalable au test, permet de vérifier que le test p-e exécuté
    ''' </summary>
    Public Overrides Function PreTest() As Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Presentation = Nothing

        DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'Execution des vérifications communes
            Dim oReadystate As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            'les conditions ne sont pas réunies pour exécuter le test
            If Not oReadystate.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadystate
            End If
            'Activer l'Application
            ApplicationManager.Activate(False)
            'Vérification ou récupération présentation Powerpoint
            oReadystate = My.Component.PreTest.GetPresentation(Resources, oPresentation, Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If Not oReadystate.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadystate
            End If
            'Vérification si la presentation est active
            oReadystate = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If Not oReadystate.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadystate
            End If
            'Vérification si au moins un shape est taggé 
            oReadystate = My.Component.PreTest.TagOk(Resources, oPresentation)
            If Not oReadystate.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadystate
            End If
            ' Verification qu'il existe 4 diapos
            oReadystate = My.Component.PreTest.SlidesOk(Resources, oPresentation, 4)
            If Not oReadystate.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadystate
            End If
            'Vérification que ll'objet premier titre est bien taggé sur la diapo 1
            oReadystate = My.Component.PreTest.TagShapeOk(Resources, oPresentation, 1, Resources.GetStringValue("Var_TagTitle"), oShapeStateTitle, True)
            If Not oReadystate.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadystate
            End If
            'premier objet produit par un master et sans ombre portee
            oReadystate = My.Component.PreTest.IsSlideMasterOK(Resources, oPresentation, iShapeCount, 1, oCustomlayout, 0, 1)
            If Not oReadystate.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadystate
            End If
            'Controle Shape layout, shape master et confirmation prise en compte layout
            oReadystate = Me.CheckMask(Resources, oPresentation, oCustomlayout)
            If Not oReadystate.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadystate
            End If
        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5313_PreTest_Error
            Trace.TraceError("Error : " & oException.ToString())
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw oException
        Finally
            'Libération de la mémoire
            oPresentation = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function
    ''' <summary>
    '''   Etape de test
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Presentation = Nothing
        Dim oShape As Shape = Nothing
        ' This local oCommon shadows the field, and the Finally clears only the local one.
        Dim oCommon As New Tools.Common()

        DebutTrace(Me.GetType.ToString, "Test")

        'Recuperation de la presentation'
        result = New Interfaces.AssignedUnit.Result
        oPresentation = ApplicationManager.Application.ActivePresentation
        Try
            'Début du test
            oShape = oPresentation.Slides(1).Shapes(oShapeStateTitle.ShapeIndex)
            ' Verifier que l'objet a l'ombre portee visible'
            If oShape.TextFrame2.TextRange.Font.Shadow.Visible = Microsoft.Office.Core.MsoTriState.msoFalse Then
                ' A failed check still returns Ok. The outcome is carried by Score
                ' and Message, not by the ready state.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Contrôle que l'objet ait le même style d'ombre que la corrigée"
            If Me.ShapeSameStyle(oShape) = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Contrôle que l' ombre portée ait bien subi la modification de décalage
            If oShape.TextFrame2.TextRange.Font.Shadow.Style <> Microsoft.Office.Core.MsoShadowStyle.msoShadowStyleOuterShadow Or _
               Math.Round(oShape.TextFrame2.TextRange.Font.Shadow.OffsetX, 4) <> oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_ShadowX")) Or _
               Math.Round(oShape.TextFrame2.TextRange.Font.Shadow.OffsetY, 5) <> oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_ShadowY")) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' All three checks passed: full score with the standard congratulation message.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5313_Test_Error
            Trace.TraceError("Error : " & oException.ToString())
            FinTrace(Me.GetType.ToString, "Test")
            Throw oException
        Finally
            oPresentation = Nothing
            oShape = Nothing
            oCommon = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
    ''' <summary>
    '''   Etape propre à la fin du test
    ''' </summary>
    Public Overrides Function TestComplete() As Plugin.Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Début du testComplete
            'Met l'application en premier plan
            Dim oReadyState As AssignedUnit.ReadyState
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only None closes the files in the working folders. Other non-ready
                ' states return at once and leave them open.
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'close tous les fichiers 
                    Dim oReadystate2 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If Not oReadystate2.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString, "TestComplete")
                        ' A failure while closing is returned in place of the original state.
                        Return oReadystate2
                    End If
                End If
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
            'Fermeture du fichier
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            ' Fermer les fichiers qui ne sont pas dans le dossier de travail
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
            'Restauration des parametres communs          
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
            ' Fermer les fichiers qui sont dans le dossier JALRALOR/Fichiers MAXI/Formation/Dossier formation/Dossier action/etudiant
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
            'Finalisation de la phase d'initialisation
            oReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5313_TestComplete_Error
            Trace.TraceError("Error : " & oException.ToString())
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oException
        Finally
            ' Per-run state is cleared even when a step throws, so a later run starts without a
            ' stale title index or layout.
            oShapeStateTitle = Nothing
            oCustomlayout = Nothing
            oCommon = New Tools.Common()
        End Try
        FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Méthodes privées"

    ''' <summary>
    '''   Permet de tester si l'objet oShape a le même style d'ombre que le shape correspondant dans la corrigée
    ''' </summary>
    ''' <param name="oShape">L'objet ciblé dans la présentation</param>
    Private Function ShapeSameStyle(ByVal oShape As Shape) As Boolean
        ' iOffset holds the lowest Integer value, stored as a Double for the offset comparison.
        Dim iOffset As Double = -2147483648
        DebutTrace(Me.GetType.ToString, "ShapeSameStyle")
        Try
            ' Mixed style means the text runs in the title do not share one shadow style, which
            ' never counts as matching.
            If oShape.TextFrame2.TextRange.Font.Shadow.Style = Microsoft.Office.Core.MsoShadowStyle.msoShadowStyleMixed Then
                FinTrace(Me.GetType.ToString, "ShapeSameStyle", "False")
                Return False
            End If
            ' An outer shadow whose two offsets both equal iOffset is rejected. Any other style,
            ' including a non-outer one, returns True here and is checked again in Test.
            If oShape.TextFrame2.TextRange.Font.Shadow.Style = Microsoft.Office.Core.MsoShadowStyle.msoShadowStyleOuterShadow And _
               oShape.TextFrame2.TextRange.Font.Shadow.OffsetX = iOffset And oShape.TextFrame2.TextRange.Font.Shadow.OffsetY = iOffset Then
                FinTrace(Me.GetType.ToString, "ShapeSameStyle", "False")
                Return False
            End If

            FinTrace(Me.GetType.ToString, "ShapeSameStyle", "True")
            Return True

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "ShapeSameStyle")
            Throw

        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ShapeSameStyle du point : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5313_ShapeSameStyle_Error
            Trace.TraceError("Error : " & oException.ToString())
            FinTrace(Me.GetType.ToString, "ShapeSameStyle")
            Throw oException
        End Try
    End Function
    ''' <summary>
    '''   Permet de verifier le Style layout et la Bonne Application de styles par reference pour les éléments de la SlideMaster
    ''' </summary>
    Private Function CheckMask(ByVal pResources As Plugin.Base.V1.ResourceManager, ByVal oPresentation As Presentation, ByVal oCustomLayout As CustomLayout) As Plugin.Base.AssignedUnit.ReadyState
        Dim oMessageBox As New MessageBoxContent()
        DebutTrace(Me.GetType.ToString, "CheckMask")
        Try
            'Shape Layout et shape master
            With oMessageBox

                .Message = pResources.GetStringValue("General_Message_N")
                .Title = pResources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = Windows.Forms.MessageBoxButtons.OK
                .Icon = Windows.Forms.MessageBoxIcon.Exclamation
            End With

            ' This fires when the master's third shape or the layout's first shape already has the
            ' expected outer shadow and offsets. In that case the learner changed the master or
            ' layout instead of the slide title. The learner gets a warning and must adjust before
            ' the test runs.
            If (oPresentation.SlideMaster.Shapes(3).TextFrame2.TextRange.Font.Shadow.Style = Microsoft.Office.Core.MsoShadowStyle.msoShadowStyleOuterShadow And _
               Math.Round(oPresentation.SlideMaster.Shapes(3).TextFrame2.TextRange.Font.Shadow.OffsetX, 4) = oCommon.convertDecimalSeparator(Me.Resources.GetStringValue("Var_ShadowX")) And _
               Math.Round(oPresentation.SlideMaster.Shapes(3).TextFrame2.TextRange.Font.Shadow.OffsetY, 5) = oCommon.convertDecimalSeparator(Me.Resources.GetStringValue("Var_ShadowY"))) Or _
               (oCustomLayout.Shapes(1).TextFrame2.TextRange.Font.Shadow.Style = Microsoft.Office.Core.MsoShadowStyle.msoShadowStyleOuterShadow And _
               Math.Round(oCustomLayout.Shapes(1).TextFrame2.TextRange.Font.Shadow.OffsetX, 4) = oCommon.convertDecimalSeparator(Me.Resources.GetStringValue("Var_ShadowX")) And _
               Math.Round(oCustomLayout.Shapes(1).TextFrame2.TextRange.Font.Shadow.OffsetY, 5) = oCommon.convertDecimalSeparator(Me.Resources.GetStringValue("Var_ShadowY"))) Then
                FinTrace(Me.GetType.ToString, "CheckMask", "ShowDialogAndStartAgain")
                ' ShowDialogAndWaitForManualAction carries the warning box back through PreTest, so Test
                ' is not reached while the master or layout holds the answer.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMessageBox)
            End If
            FinTrace(Me.GetType.ToString, "CheckMask", "OK")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok, oMessageBox)
        Catch exc As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "CheckMask")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckLayout", ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5313_CheckMask_Error
            Trace.TraceError("Error : " + oException.ToString())
            FinTrace(Me.GetType.ToString, "CheckMask")
            Throw oException
        End Try
    End Function

#End Region

#Region " Exceptions "
    ''' <summary>
    ''' Classe définissant les exceptions levées par la class
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each step wraps unexpected errors with its own number. Keep the values distinct so a
        ''' logged number identifies the step.
        ''' </summary>
        AU2x5313_PreInit_Error = 2214221
        AU2x5313_Init_Error = 2214222
        AU2x5313_InitComplete_Error = 2214223
        AU2x5313_PreTest_Error = 2214224
        AU2x5313_Test_Error = 2214225
        AU2x5313_TestComplete_Error = 2214226
        AU2x5313_ShapeSameStyle_Error = 2214227
        AU2x5313_CheckMask_Error = 2214859
    End Enum
#End Region
End Class
