Imports System.Windows.Forms
Imports Jalralor.Editions.Common.Exceptions

Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

''' <summary>
''' Graded unit run as phases: PreInit, Init, InitComplete, PreTest, Test, TestComplete. State
''' measured in one phase is kept in fields for the later ones, so the phases must run in this
''' order.
''' </summary>
Friend Class AU2x5207
    Inherits AssignedUnitModel

#Region "Declarations"

    ''' <summary>
    ''' Paramètres personalisés pour cette unité
    ''' </summary>
    ''' <remarks></remarks>
    Dim pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Ce contient le nombre de shapes qui se situent dans le MasterSlide 
    ''' </summary>
    ''' <remarks></remarks>
    Dim iShapeCount As Integer = 0

    ''' <summary>
    ''' Ce contient le nombre de shapes qui se situent dans le layout créer
    ''' </summary>
    ''' <remarks></remarks>
    Dim iShapeLayout As Integer = 0

    ''' <summary>
    ''' Layout dans lequel se trouve le layout créer par l'utilisateur
    ''' </summary>
    ''' <remarks></remarks>
    Dim oCustomlayout As CustomLayout = Nothing

    ''' <summary>
    ''' Etat de la shape taguée sur la slide 3
    ''' </summary>
    ''' <remarks></remarks>
    Dim oShapeStateJALRALOR2_3 As Tools.Tag.ShapeState
    ''' <summary>
    ''' Each value is set as ErrorNumber on the exception that wraps an unexpected error in the
    ''' matching phase. Keep the values distinct so a logged number points to one phase.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Erreur lors la pré-initialisation
        ''' </summary>
        ''' <remarks></remarks>
        AU2x5207_PreInit_Error = 2214201

        ''' <summary>
        ''' Erreur lors de l'initialisation
        ''' </summary>
        ''' <remarks></remarks>
        AU2x5207_Init_Error = 2214202

        ''' <summary>
        ''' Erreur lors du re-initialisation
        ''' </summary>
        ''' <remarks></remarks>
        AU2x5207_InitComplete_Error = 2214203

        ''' <summary>
        ''' Erreur lors du PreTest
        ''' </summary>
        ''' <remarks></remarks>
        AU2x5207_PreTest_Error = 2214204

        ''' <summary>
        ''' Erreur lors du test
        ''' </summary>
        ''' <remarks></remarks>
        AU2x5207_Test_Error = 2214205

        ''' <summary>
        ''' Erreur lors du TestComplete
        ''' </summary>
        ''' <remarks></remarks>
        AU2x5207_TestComplete_Error = 2214206

        ''' <summary>
        ''' Erreur lors du CheckLayout
        ''' </summary>
        ''' <remarks></remarks>
        AU2x5207_CheckLayout_Error = 2214207

    End Enum

#End Region

#Region "Properties"

    ''' <summary>
    ''' Guid de la classe
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' CType throws InvalidCastException if pioPaths holds anything other than Component.Paths.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get

        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Methods"


#Region "New Client v3.2"

    ''' <summary>
    ''' Etape "PreInit"
    ''' </summary>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Dim iofrReadyState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' Initialise le composant (TOUJOURS EN 1ère LIGNE).
            Dim ioInitReadyState As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)

            ' Test si l'initialisation a échoué
            If ioInitReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return ioInitReadyState
            End If


            ' Vérifie si l'application est bien installée et récupère son chemin d'installation.
            iofrReadyState = My.Component.PreInit.isApplicationInstalled(Resources)

            If iofrReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return iofrReadyState
            End If

            ' Vérification que la Messageboxcontent est fermé
            iofrReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If iofrReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return iofrReadyState
            End If

            ' Créez ici les objets qui seront utilisés tout au long des phases.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            'Obtient les paramètres de l'utilisateur pour l'application 
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Exceptions that are already WindowsApplicationException are rethrown unchanged,
            ' keeping their own ErrorNumber. Only other exceptions are wrapped with this
            ' phase's number.
            Throw

        Catch ex As Exception

            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, _
               ex)
            appEx.ErrorNumber = enuExceptionNumber.AU2x5207_PreInit_Error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw appEx

        End Try

        ' The base PreInit runs only when every check above returned OK.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Appelle la méthode du client.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Etape "Init".
    ''' Généralement, on récupère tous les éléments nécessaires à l'exercice via le TestServer par un appel à la méthode GetData.
    ''' </summary>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim ioFileInfos As Client.Plugin.Base.Component.FileInfos = Nothing
        Dim ioFolderInfos As Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim ioBookOfWork As Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' Copy physique des fichiers
            ioFolderInfos = New Client.Plugin.Base.Component.FolderInfos

            ioFolderInfos.SourceFolder = Paths.SourceFilePath
            ioFolderInfos.DestinationFolder = Paths(Resources)

            ' The destination name must match the one passed to Presentations.Open below and
            ' the path rebuilt in PreTest. Otherwise PreTest looks for a file that was never
            ' copied.
            ioFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                                  Resources.GetStringValue("File_DestinationName_1"))

            ioFolderInfos.FileInfosList.Add(ioFileInfos)
            ' The copy must finish before the presentation is opened from the destination
            ' folder.
            Client.Plugin.Base.Component.FileSystem.FileCopy(ioFolderInfos, False)

            ' Activation de l'application pour utiliser la technique des automations
            My.Component.ApplicationManager.Application.Activate()

            ' Ouverture de la présentation via les automations.

            ioBookOfWork = My.Component.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(ioFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            ' Permet de mettre en mode "agrandi" la fenêtre de l'application (réduite, agrandie, normale).
            If ioBookOfWork IsNot Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized

            ' Sauvegarde les paramètres utilisateurs de la présentation ouverte au click 
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'taches finales
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception

            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, _
               ex)
            appEx.ErrorNumber = enuExceptionNumber.AU2x5207_Init_Error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw appEx

        Finally
            ' Clearing these references does not close the presentation. It stays open for
            ' InitComplete, PreTest and Test, which reach it through ActivePresentation.
            ioFolderInfos = Nothing
            ioFileInfos = Nothing
            ioBookOfWork = Nothing
        End Try
        ' Appelle la méthode du client.
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Elément à positionner sur le dernier onglet. 
    ''' </summary>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim ioPresentation As Presentation = Nothing
        Dim oTagClass As New Tools.Tag
        Dim oToolsClass As New Tools.Common
        Dim ioReadyState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ioPresentation = My.Component.ApplicationManager.Application.ActivePresentation
            My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

            ' Rendre visible la slide active.
            ' Toujours en début de phase.

            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 3, True)

            ' positionne les tags sur les shapes 
            My.Component.InitComplete.TagShapes(ioPresentation, 3, False)

            '-------------------------------------------
            'Prise des informations avant manipulation
            '------------------------------------------------------------

            iShapeCount = oTagClass.TagDesignSM(ioPresentation, 0)

            ' iShapeLayout is the baseline for the layout slide 3 uses, found by its layout
            ' name. It must be taken here, before the learner edits anything.
            iShapeLayout = oTagClass.TagSlideMasterLayout(oToolsClass.GetMasterCustomLayout(ioPresentation.Slides(3).CustomLayout.Name, ioPresentation, 1))

            ' This counts every paragraph of slide 3's second shape by position. PreTest and
            ' Test locate the shape through the tag state's ShapeIndex instead.
            pioUserParameters.NumberParagraph = ioPresentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs(-1, -1).Count

            ' Saves through the ribbon command after tagging and measuring. Moving it earlier
            ' would leave the file on disk without the tags written above.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ioReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' A non-OK state returns before the base InitComplete is called.
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ioReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception

            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, _
               ex)
            appEx.ErrorNumber = enuExceptionNumber.AU2x5207_InitComplete_Error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw appEx

        Finally
            ioPresentation = Nothing
            oToolsClass = Nothing
            oTagClass = Nothing

        End Try

        ' Appelle la méthode du client.
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Etape "Pretest".
    ''' </summary>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    ''' 
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' Ajoutez ici le code nécessaire au prétest de l'unité.
        ' La phase de PreTest doit être optimisée et la plupart du temps doit se baser sur les valeurs stockées lors de la phase d'initialisation. 
        ' Il est déconseillé de faire appel au TestServer lors de cette phase. La portion de code ci dessous sert à vérifier que le programme client
        ' ainsi que les fichiers sources sont toujours présents sur le disque dur.

        Dim ioPresentation As Presentation = Nothing
        Dim ioReadyState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            '--------------------
            '   Prétest commun
            '--------------------

            ioReadyState = My.Component.PreTest.CommonTasks(Resources)

            ' Each check returns at its first non-OK state, so later checks may assume the
            ' earlier ones passed, for example that slide 3 exists.
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            '--------------------
            '   Prétest spécifique
            '--------------------

            'Affiche le powerpoint
            My.Component.ApplicationManager.Activate(False)

            ' This path must match the destination built in Init from Paths(Resources) and
            ' File_DestinationName_1.
            ioReadyState = My.Component.PreTest.GetPresentation(Resources, ioPresentation, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.IsPresentationActive(Resources, ioPresentation)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            'Test si Tag Ok
            ioReadyState = My.Component.PreTest.TagOk(Resources, ioPresentation)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            'Test du nombre de slides
            ioReadyState = My.Component.PreTest.SlidesOk(Resources, ioPresentation, 5)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            'Test si la shape taguée est présente
            ioReadyState = My.Component.PreTest.TagShapeOk(Resources, ioPresentation, 3, "JALRALOR2", oShapeStateJALRALOR2_3, False)
            ' Both IsNumberparagraphOK and Test read oShapeStateJALRALOR2_3.ShapeIndex. This
            ' check must stay ahead of them.
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            'Test du nombre de paragraphe
            ioReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, ioPresentation, 3, oShapeStateJALRALOR2_3.ShapeIndex, pioUserParameters.NumberParagraph)
            ' Compares against NumberParagraph, which InitComplete recorded before the learner
            ' worked. An added or removed paragraph stops the test here, before the fixed
            ' paragraph numbers 8 and 9 are read in Test.
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            'Test si le SlideMaster à était modifier 
            ioReadyState = My.Component.PreTest.IsSlideMasterOK(Resources, ioPresentation, iShapeCount, 3, 5, oCustomlayout, iShapeLayout)
            ' iShapeCount and iShapeLayout are the baselines taken in InitComplete, and slides
            ' 3 and 5 are passed as numbers. CheckLayout reads oCustomlayout.Shapes(2) next,
            ' so the field must hold a layout by then. This class itself never assigns it.
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            'Test si la slide layout à était modifier 
            ioReadyState = CheckLayout(Resources, ioPresentation, oCustomlayout)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception

            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, _
               ex)
            appEx.ErrorNumber = enuExceptionNumber.AU2x5207_PreTest_Error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw appEx

        Finally
            ioPresentation = Nothing

        End Try

        ' Appelle la méthode du client.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Etapes "Test" et "TestComplete".
    ''' En cas de test de type "composition", la méthode EvalData renvoit un objet "Result" (fourni par l'unité) contenant le score et les commentaires associés.
    ''' La méthode Test est appelée en premier, c'est donc à ce niveau qu'il faut tester l'exercice.
    ''' En cas de test de type "exercice", cette méthode ne sert a priori à rien.
    ''' </summary>
    ''' <returns>boolean</returns>
    ''' <remarks></remarks>
    ''' 
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim iShapeIndex As Integer

        Dim ioPresentation As Presentation = Nothing

        Dim ioTextFrame As TextFrame = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A new Result replaces the caller's reference before any check runs. The caller
        ' therefore gets a fresh object even if a check throws.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        ' This read sits outside the Try, so an exception here is not wrapped with Test_Error.
        ioPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            ' Depends on PreTest having run, since the shape is found on slide 3 through the
            ' tagged shape's index.
            ioTextFrame = ioPresentation.Slides(3).Shapes(oShapeStateJALRALOR2_3.ShapeIndex).TextFrame

            ' iShapeIndex holds a line count here, not a shape index. Paragraphs(8, -1) is
            ' paragraph 8 alone, and Lines(-1, -1).Count is its number of lines.
            iShapeIndex = ioTextFrame.TextRange.Paragraphs(8, -1).Lines(-1, -1).Count
            ' This fails only when paragraph 8 wraps onto more than one line and its last line
            ' is one character long. For example, with 3 lines whose third is one character,
            ' the score is 0. And evaluates both operands, so the Lines call runs even for a
            ' one-line paragraph, where iShapeIndex is 1.
            If iShapeIndex <> 1 And ioTextFrame.TextRange.Paragraphs(8, -1).Lines(iShapeIndex, -1).Length = 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            iShapeIndex = ioTextFrame.TextRange.Paragraphs(9, -1).Lines(-1, -1).Count
            ' Unlike paragraph 8, this checks the first line of paragraph 9, not the last. The
            ' failure gives the same Html_Response_A message.
            If iShapeIndex <> 1 And ioTextFrame.TextRange.Paragraphs(9, -1).Lines(1, -1).Length = 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' Paragraph 9 must sit at indent level 2, otherwise the message is
            ' Html_Response_G.
            If ioTextFrame.TextRange.Paragraphs(9, -1).IndentLevel <> 2 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' Var_Interligne must hold a numeric string for CInt. A non-numeric value throws,
            ' and the generic handler reports it as Test_Error. Paragraphs 8 and 9 must both
            ' match, and either mismatch gives Html_Response_E.
            If ioTextFrame.TextRange.Paragraphs(8, -1).ParagraphFormat.SpaceWithin <> CInt(Resources.GetStringValue("Var_Interligne")) Or ioTextFrame.TextRange.Paragraphs(9, -1).ParagraphFormat.SpaceWithin <> CInt(Resources.GetStringValue("Var_Interligne")) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' Checks run in a fixed order and the first failure sets the message. Reordering
            ' them changes which message a learner with several mistakes sees.
            If ioTextFrame.TextRange.Paragraphs(8, -1).ParagraphFormat.SpaceAfter <> 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            If ioTextFrame.TextRange.Paragraphs(9, -1).ParagraphFormat.SpaceAfter <> 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' Exactly 6 points before paragraph 9 is required, and any other value gives
            ' Html_Response_C.
            If ioTextFrame.TextRange.Paragraphs(9, -1).ParagraphFormat.SpaceBefore <> 6 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' Paragraphs(-1, -1) covers the whole text of the shape. A single value of 6 here
            ' means the spacing was applied to all paragraphs rather than to paragraph 9 only.
            If ioTextFrame.TextRange.Paragraphs(-1, -1).ParagraphFormat.SpaceBefore = 6 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' 100 is reached only when every check above passes. Each failing check scores 0
            ' and returns at once.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception

            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, _
               ex)
            appEx.ErrorNumber = enuExceptionNumber.AU2x5207_Test_Error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw appEx

        Finally
            ioPresentation = Nothing
            ioTextFrame = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

    End Function

    ''' <summary>
    ''' Cette étape intervient juste avant la finalisation de l'unité
    ''' </summary>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim ioReadyState As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            ' Tâches communes
            ioReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' S'il y a une erreur on quitte la méthode et on ne restaure pas les paramètres.
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                ' Only the Reset state closes the files in the working folders before
                ' returning. Other non-OK states return without closing files or restoring
                ' settings.
                If ioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oAr As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oAr.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oAr
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            ' Restaure les paramètres utilisateurs de la présentation ouverte au click 
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Ferme la présentation 1
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Ferme les autres présentations 
            ioReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            ' Restaure les paramètres de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' This second sweep of the working folders runs on the normal path. The Reset
            ' branch above performs its own.
            ioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            ' Mes tâches finales
            ioReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception

            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, _
               ex)
            appEx.ErrorNumber = enuExceptionNumber.AU2x5207_TestComplete_Error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw appEx

        Finally
            ' Finally also runs on the early returns above. The tag state and layout are
            ' therefore cleared whenever TestComplete ends, and a later PreTest cannot reuse
            ' them.
            oShapeStateJALRALOR2_3 = Nothing
            oCustomlayout = Nothing

        End Try

        ' Appelle la méthode de la classe de base pour le passage à la classe suivante.
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function
    ''' <summary>
    ''' Shadows hides any base member named CheckLayout. VB identifiers ignore case, so the
    ''' parameter oCustomLayout hides the field oCustomlayout inside this method, and only the
    ''' argument passed in is read.
    ''' </summary>
    Private Shadows Function CheckLayout(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oPresentation As Presentation, ByVal oCustomLayout As CustomLayout) As AssignedUnit.ReadyState
        Dim oMsgBoxContent As New MessageBoxContent
        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckLayout")
        Try
            With oMsgBoxContent
                .Message = resources.GetStringValue("General_Message_N")
                .Title = resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Exclamation
            End With
            'control si l'utilisation a modifier le layout 
            If oCustomLayout.Shapes(2).TextFrame.TextRange.Paragraphs(2, -1).ParagraphFormat.SpaceBefore <> 3 Or oPresentation.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(2, -1).ParagraphFormat.SpaceBefore <> 3 Then
                ' Reached when paragraph 2 has something other than 3 points of space before
                ' it, either in the layout's second shape or in the master's body text style.
                ' The slide itself is graded for 6 before paragraph 9, so changing the layout
                ' or master instead ends up here. The Error state carries the warning box
                ' built above.
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.None, oMsgBoxContent)
            Else
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "OK")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK, oMsgBoxContent)
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw
        Catch ex As Exception
            Dim oApp As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckLayout", ex)
            oApp.ErrorNumber = enuExceptionNumber.AU2x5207_CheckLayout_Error
            Trace.TraceError("Error : " & oApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw oApp
        End Try
    End Function


#End Region


#End Region

End Class
