' Implements one graded PowerPoint exercise as lifecycle overrides that the framework calls in
' order: PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit checks the
' environment and stores application settings in pioUserParameters, Init copies the sample
' presentation into the work folder and opens it, and InitComplete tags slide 3, records reference
' counts and saves the file. PreTest checks the presentation against those recorded values,
' locates the tagged shape and, through CheckLayout, returns ShowDialogAndStartAgain if the body
' bullets of the slide master or custom layout were altered. Test grades the bullets of paragraphs
' 1 to 9 of that shape, and TestComplete restores settings, closes files and clears the shared
' fields. Every phase rethrows WindowsApplicationException unchanged and wraps any other exception
' with its own number from enuExceptionNumber.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions
Imports System.IO
Imports System.Windows.Forms
Imports OfficeCore = Microsoft.Office.Core
Imports MsPpt = Microsoft.Office.Interop.PowerPoint
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
''' <summary>
''' Phases pass state to one another through fields, so they must run in framework order on the same
''' instance; only the PowerPoint object fields are reset, in TestComplete's Finally block.
''' </summary>
Class AU2x5206
    Inherits AssignedUnitModel
    '------------------------------------------------------------------------------
    '   AU2x5206
    '-----------------------------------------------------------------------------
    ' Framework V4.0
    ' Nom de la classe : AU2x5206
    ' Namespace : Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits
    '------------------------------------------------------------------------------
#Region "Declaration"
    '------------------------------------------------------------------------------
    '   Declarations
    '------------------------------------------------------------------------------

    'Données spécifiques à l'unité
    Private pioUserParameters As UserParameters

    'declaration des variables nécessaire pour le test 
    Dim iShapeCount As Integer = 0
    ''' <summary>
    ''' Both this value and iShapeCount just above are set in InitComplete from the tagging helpers
    ''' and handed to IsSlideMasterOK in PreTest as reference values.
    ''' </summary>
    Dim iShapeLayout As Integer = 0

    ''' <summary>
    ''' In this class it is only passed to IsSlideMasterOK in PreTest, right before CheckLayout
    ''' reads its second shape, and it is reset to Nothing in TestComplete.
    ''' </summary>
    Dim oCustomlayout As Microsoft.Office.Interop.PowerPoint.CustomLayout = Nothing
    ''' <summary>
    ''' PreTest fills it through TagShapeOk and Test reads it, so Test depends on a successful
    ''' PreTest on this same instance.
    ''' </summary>
    Dim oShapeStateJALRALOR2_3 As Tag.ShapeState

    ''' <summary>
    ''' One number per phase, stored in ErrorNumber of the WindowsApplicationException that wraps an
    ''' unexpected exception, so the log shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5206_PreInit_Error = 2214143
        AU2x5206_Init_Error = 2214144
        AU2x5206_InitComplete_Error = 2214145
        AU2x5206_PreTest_Error = 2214146
        AU2x5206_Test_Error = 2214147
        AU2x5206_TestComplete_Error = 2214148
        AU2x5206_CheckLayout_Error = 2214149
    End Enum
#End Region

#Region "Déclaration des propriétés"
    '------------------------------------------------------------------------------
    '   Déclaration des propriétés 
    '--- DE-------------------------------------------------------------------------
    'Propriétés non surchargeables
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with a property over pioPaths; Me.Paths(Resources) is used as the
    ''' work folder that Init copies the sample into and PreTest reopens it from.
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

#Region "Déclaration des méthodes"
    '------------------------------------------------------------------------------
    '   Déclaration des méthodes
    '------------------------------------------------------------------------------
    'Méthodes surchargeables
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Dim oReturn As AssignedUnit.ReadyState

        Try
            'Initialisation des composants
            oReturn = My.Component.PreInit.initAU(Me.Resources)
            ' Checks run in order, and the first non-OK state goes straight back to the framework,
            ' skipping the later checks and MyBase.PreInit.
            If oReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return oReturn
            End If

            'Contrôle Installation office
            oReturn = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If oReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReturn
            End If

            'vérifie si la boite de dialogue est fermée
            oReturn = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If oReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReturn
            End If

            'Traitements de Fin d'unité
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths)

            'Traitement spécifique
            'sauvegarde des paramètres de l'application
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch ex As WindowsApplicationException
            ' Exceptions already of the framework type pass through unchanged, keeping their own
            ' error number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            'levek'exception telle que 
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the PreInit number, logged, and thrown, with the
            ' original passed as the inner exception.
            Dim winEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            winEx.ErrorNumber = enuExceptionNumber.AU2x5206_PreInit_Error
            Trace.TraceError("Error : " & winEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw winEx
        End Try

        ' Reached only when every check passed and pioUserParameters holds the saved application
        ' settings, which the later phases read and TestComplete restores.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' After a successful run, the base implementation supplies the final ready state.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        'ouverture du fichier exemple
        Dim oFolderInfos As FolderInfos = Nothing
        Dim oFileInfos As FileInfos = Nothing
        Dim oPresentation As MsPpt.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            'ajoute le fichier exemple
            oFolderInfos = New FolderInfos
            ' Copies File_SourceName_1 from the source folder into the work folder as
            ' File_DestinationName_1; PreTest rebuilds this same path to find the file again.
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths(Resources)
            oFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            ' The copy must finish before Open below, which reads the destination file.
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)

            'ouvre la présentation ppt
            ApplicationManager.Application.Activate()
            ' Opens the copy read-write (ReadOnly false), as a titled file (Untitled false) and in
            ' a window (WithWindow true); GetFullPath makes the combined path absolute.
            oPresentation = ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), OfficeCore.MsoTriState.msoFalse, OfficeCore.MsoTriState.msoFalse, OfficeCore.MsoTriState.msoTrue)
            ' The active window is maximized only when Open returned a presentation.
            If oPresentation IsNot Nothing Then
                ApplicationManager.Application.ActiveWindow.WindowState = MsPpt.PpWindowState.ppWindowMaximized
            End If

            'Traitement spécifique
            My.Component.Init.SaveParamPresentation(Me.pioUserParameters)

            'Traitement de fin 
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.pioUserParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim winEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            winEx.ErrorNumber = enuExceptionNumber.AU2x5206_Init_Error
            Trace.TraceError("Error : " & winEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw winEx
        Finally
            ' Clearing these locals only drops references; the presentation stays open for
            ' InitComplete, which takes it back from ActivePresentation.
            If oFolderInfos IsNot Nothing Then
                oFolderInfos = Nothing
            End If

            If oFileInfos IsNot Nothing Then
                oFileInfos = Nothing
            End If

            If oPresentation IsNot Nothing Then
                oPresentation = Nothing
            End If
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim oReturn As AssignedUnit.ReadyState
        Dim oPresentation As MsPpt.Presentation = Nothing
        Dim oTag As Tag = New Tag
        Dim oCommon As Tools.Common = New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Relies on the file opened in Init still being the active presentation.
            oPresentation = ApplicationManager.Application.ActivePresentation

            My.Component.InitComplete.CommonTasks(oPresentation)
            ' Slide 3 is the slide exercised throughout: it is passed here, tagged next, and its
            ' tagged shape is graded in Test.
            My.Component.InitComplete.ActiveSlide(MsPpt.PpViewType.ppViewNormal, 3, True)
            My.Component.InitComplete.TagShapes(oPresentation, 3, False)

            ' The count returned here becomes iShapeCount, one of the reference values
            ' IsSlideMasterOK receives in PreTest.
            iShapeCount = oTag.TagDesignSM(oPresentation, 0)
            ' The master layout is obtained through GetMasterCustomLayout from the name of slide
            ' 3's layout, and the result of tagging it is kept in iShapeLayout for PreTest.
            iShapeLayout = oTag.TagSlideMasterLayout(oCommon.GetMasterCustomLayout(oPresentation.Slides(3).CustomLayout.Name, oPresentation, 1))

            'enregistre le userparameter
            Me.pioUserParameters.NumberParagraph = oPresentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs.Count
            ' The paragraph count stored just above is what IsNumberparagraphOK compares against
            ' in PreTest. ExecuteMso runs the built-in FileSave command, so the tags set here are
            ' written to the work file that PreTest may reopen from disk.
            ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            ' A non-OK result from FinalTasks is returned before MyBase.InitComplete runs.
            oReturn = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If oReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oReturn
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim winEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            winEx.ErrorNumber = enuExceptionNumber.AU2x5206_InitComplete_Error
            Trace.TraceError("Error : " & winEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw winEx
        Finally

            If oPresentation IsNot Nothing Then
                oPresentation = Nothing
            End If

            If oTag IsNot Nothing Then
                oTag = Nothing
            End If

            If oCommon IsNot Nothing Then
                oCommon = Nothing
            End If

        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim oPresentation As MsPpt.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim oReturn As AssignedUnit.ReadyState

            'Traitements de Fin d'unité
            oReturn = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            'active l'application 
            ApplicationManager.Activate(False)


            'récuperation et / ou ouverture de la présentation
            oReturn = My.Component.PreTest.GetPresentation(Me.Resources, oPresentation, Path.GetFullPath(Path.Combine(Me.Paths(Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' GetPresentation receives oPresentation and the work-file path built exactly as in
            ' Init; every check below reads oPresentation after this call.
            If oReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            'vérification si blackbox active 
            oReturn = My.Component.PreTest.IsPresentationActive(Me.Resources, oPresentation)
            If oReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            'test si le jalralor 1_2 existe 
            oReturn = My.Component.PreTest.TagOk(Me.Resources, oPresentation)
            If oReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            'test si on a bien le nombre de slide minimum
            oReturn = My.Component.PreTest.SlidesOk(Me.Resources, oPresentation, 5)
            ' The checks that follow address slide 3 directly, and IsSlideMasterOK is given this
            ' same 5.
            If oReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            'Recupère le shape taggé JALRALOR 2_3
            oReturn = My.Component.PreTest.TagShapeOk(Me.Resources, oPresentation, 3, "JALRALOR2", oShapeStateJALRALOR2_3, False)
            ' From here on, oShapeStateJALRALOR2_3.ShapeIndex locates the graded shape, both for
            ' the paragraph count check and in Test.
            If oReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            'vérifie si le nombre de paragraphes dans le shape est correct 
            oReturn = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, oPresentation, 3, oShapeStateJALRALOR2_3.ShapeIndex, Me.pioUserParameters.NumberParagraph)
            ' The reference count was taken from slide 3's Shapes(2) in InitComplete, whereas here
            ' the shape is chosen by ShapeIndex.
            If oReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return oReturn
            End If

            'vérifie si tous les shapes oeuvrés n'ont pas été touchés
            oReturn = My.Component.PreTest.IsSlideMasterOK(Me.Resources, oPresentation, iShapeCount, 3, 5, oCustomlayout, iShapeLayout)
            ' Receives the two reference counts from InitComplete together with the oCustomlayout
            ' field, which CheckLayout reads next.
            If oReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            'Demande à l'utilisateur de vérifier le modèle de document
            oReturn = CheckLayout(Me.Resources, oPresentation, oCustomlayout)
            ' A ShowDialogAndStartAgain state from CheckLayout carries the warning box for the
            ' framework to show.
            If oReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'si l'utilisateur choisit de revenir au test, sort de cette méthode
                Return oReturn
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim ExWin As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ExWin.ErrorNumber = enuExceptionNumber.AU2x5206_PreTest_Error
            Trace.TraceError("Error : " & ExWin.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ExWin

        Finally
            If oPresentation IsNot Nothing Then
                oPresentation = Nothing
            End If

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades the exercise. It relies on PreTest having filled oShapeStateJALRALOR2_3 and checked
    ''' the paragraph count, because paragraphs 1 to 9 of that shape are read directly. result is
    ''' replaced by a new object before anything is read.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim oPresentation As MsPpt.Presentation = Nothing
        Dim oTextFrame As MsPpt.TextFrame = Nothing
        Dim iIndex As Integer
        ' Set when any of paragraphs 1 to 7 or 9 uses one of the two bullet codes accepted for
        ' paragraph 8; it leads to response F.
        Dim bCheckingBullet As Boolean = False

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' Taken before the Try, so a failure here is not wrapped with the Test error number.
        oPresentation = ApplicationManager.Application.ActivePresentation

        Try

            'on récupére le texframe de la dernière forme 
            oTextFrame = oPresentation.Slides(3).Shapes(oShapeStateJALRALOR2_3.ShapeIndex).TextFrame

            'Tests si le paragraphe est puces
            If oTextFrame.TextRange.Paragraphs(8).ParagraphFormat.Bullet.Visible = OfficeCore.MsoTriState.msoFalse Then
                ' Response C: paragraph 8 shows no bullet. Checks stop at the first failing rule,
                ' each returning OK with a zero score, so only one message is given.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            Else
                'Test si le caractère de la puce est correct
                If CInt(oTextFrame.TextRange.Paragraphs(8).ParagraphFormat.Bullet.Character) = CInt(Me.Resources.GetStringValue("Var_InitialBullet_8")) And _
                   oTextFrame.TextRange.Paragraphs(8).ParagraphFormat.Bullet.Font.Name = Me.Resources.GetStringValue("Var_InitialFont_8") And _
                   oTextFrame.TextRange.Paragraphs(8).ParagraphFormat.Bullet.Type = MsPpt.PpBulletType.ppBulletUnnumbered Then
                    'le paragraphe porte les caractéristiques de la puce du masterslide si le script est ignoré
                    result.Score = 0
                    ' Response A: paragraph 8 still has an unnumbered bullet whose character and
                    ' font equal Var_InitialBullet_8 and Var_InitialFont_8, the same values
                    ' CheckLayout expects on the master. VB's And does not short-circuit, so all
                    ' three properties are read.
                    result.Message = Me.Resources.GetStringValue("Html_Response_A")

                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
                ElseIf CInt(oTextFrame.TextRange.Paragraphs(8).ParagraphFormat.Bullet.Character) <> CInt(Me.Resources.GetStringValue("Var_BulletCode_8")) And _
                CInt(oTextFrame.TextRange.Paragraphs(8).ParagraphFormat.Bullet.Character) <> CInt(Me.Resources.GetStringValue("Var1_BulletCode_8")) Or _
                oTextFrame.TextRange.Paragraphs(8).ParagraphFormat.Bullet.Font.Name <> Me.Resources.GetStringValue("Var_BulletFont_8") Then
                    ' Response B: And binds tighter than Or, so this fires when the character
                    ' matches neither Var_BulletCode_8 nor Var1_BulletCode_8, or when the font
                    ' differs from Var_BulletFont_8; for example, an accepted code in another font
                    ' still gives B.
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_B")

                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")

                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
                End If
            End If

            'Test si les cibles suivantes notamment jusqu'à la cible 7 doivent être des puces
            For iIndex = 1 To 7
                ' The loop does not exit early; a single paragraph among 1 to 7, or paragraph 9
                ' below, using either accepted code is enough for response F, because only
                ' paragraph 8 may carry that bullet.
                If oTextFrame.TextRange.Paragraphs(iIndex).ParagraphFormat.Bullet.Character = CInt(Me.Resources.GetStringValue("Var_BulletCode_8")) Or _
                   oTextFrame.TextRange.Paragraphs(iIndex).ParagraphFormat.Bullet.Character = CInt(Me.Resources.GetStringValue("Var1_BulletCode_8")) Then
                    bCheckingBullet = True
                End If
            Next
            If oTextFrame.TextRange.Paragraphs(9).ParagraphFormat.Bullet.Character = CInt(Me.Resources.GetStringValue("Var_BulletCode_8")) Or _
               oTextFrame.TextRange.Paragraphs(9).ParagraphFormat.Bullet.Character = CInt(Me.Resources.GetStringValue("Var1_BulletCode_8")) Then
                bCheckingBullet = True
            End If

            If bCheckingBullet Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            'Teste si le paragraphe requis ne s'affiche pas comme une puceet ne contient pas 
            If oTextFrame.TextRange.Paragraphs(9).ParagraphFormat.Bullet.Character <> CInt(Me.Resources.GetStringValue("Var_InitialBullet_9")) And oTextFrame.TextRange.Paragraphs(9).ParagraphFormat.Bullet.Visible = OfficeCore.MsoTriState.msoTrue Then
                ' Paragraph 9 must end with its bullet hidden. A visible bullet gives E when its
                ' character differs from Var_InitialBullet_9.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)

            ElseIf oTextFrame.TextRange.Paragraphs(9).ParagraphFormat.Bullet.Visible = OfficeCore.MsoTriState.msoTrue Then
                ' Reached only with a visible bullet whose character equals Var_InitialBullet_9,
                ' because the branch above took every other visible case; a hidden bullet passes
                ' both branches.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)

            End If

            'vérifie si le premier niveau du masterslide n'a pas été modifié
            For iIndex = 1 To 7
                ' Response G: paragraphs 1 to 7 must keep visible bullets, and the loop returns at
                ' the first hidden one; for example, a hidden bullet on paragraph 4 stops here
                ' without looking at 5 to 7.
                If oTextFrame.TextRange.Paragraphs(iIndex).ParagraphFormat.Bullet.Visible = OfficeCore.MsoTriState.msoFalse Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_G")

                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
                End If
            Next

            'Affiche un message d'erreur ou of donnant son score à l'utilisateur 
            result.Score = 100
            ' Full score only when paragraph 8 has an accepted bullet, no other graded paragraph
            ' uses those codes, paragraph 9's bullet is hidden and paragraphs 1 to 7 still show
            ' theirs.
            result.Message = Me.Resources.HtmlWellDone


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As System.Exception
            Dim ExWin As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ExWin.ErrorNumber = enuExceptionNumber.AU2x5206_Test_Error
            Trace.TraceError("Error : " & ExWin.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ExWin
        Finally
            If oPresentation IsNot Nothing Then
                oPresentation = Nothing
            End If

            If oTextFrame IsNot Nothing Then
                oTextFrame = Nothing
            End If
        End Try

        ' Only the full-score path reaches this point; the early returns above log their own
        ' response key.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        'Retourne au framework que l'on peut passer à la phase suivante
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)

    End Function


    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim oReturn As AssignedUnit.ReadyState

            'Traitements de Fin d'unité

            oReturn = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' Cleanup below runs only when the common tasks report OK.
            If oReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                If oReturn.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' On None, files in the work and template folders are closed first. If
                    ' that fails, its result is returned instead of None. Any other non-OK
                    ' state is returned without closing anything.
                    Dim oReturnClose As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Me.Resources)
                    If oReturnClose.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReturnClose
                    End If
                End If

                Return oReturn
            End If

            'Traitement spécifique
            'restore les paramètres de la présentation active
            My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)

            'ferme le projet de démonstration 
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'ferme les autres fichiers ppts restants
            oReturn = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Presentation settings are restored before the working file closes, and application
            ' settings only after the remaining files are closed.
            If oReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReturn
            End If

            'restore les paramètres de l'application
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            ' Closes what is still open in the work and template folders before FinalTasks handles
            ' those files.
            oReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Me.Resources)
            If oReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReturn
            End If

            'supprime les rapports, les fichiers exemples et template 
            oReturn = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If oReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReturn
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            'levek'exception telle que 
            Throw
        Catch ex As Exception
            Dim winEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            winEx.ErrorNumber = enuExceptionNumber.AU2x5206_TestComplete_Error
            Trace.TraceError("Error : " & winEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw winEx
        Finally
            ' Runs on every exit, including early returns and exceptions, so a later run starts
            ' without this run's tagged shape or layout.
            oShapeStateJALRALOR2_3 = Nothing
            oCustomlayout = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Returns ShowDialogAndStartAgain when body bullets were altered on the slide master or on the
    ''' given custom layout, and OK otherwise, with the same message box attached in both cases. The
    ''' message text comes from oResources, but the reference values come from Me.Resources.
    ''' </summary>
    Private Function CheckLayout(ByVal oResources As V1.ResourceManager, ByVal oPresentation As MsPpt.Presentation, ByVal oCustomLayout As MsPpt.CustomLayout) As AssignedUnit.ReadyState

        Dim msgBox As New MessageBoxContent

        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckLayout")

        Try

            ' The box is filled before any check so that every return path can hand it over.
            With msgBox
                .Message = oResources.GetStringValue("General_Message_N")
                .Title = oResources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Exclamation

            End With

            'verifie si le slidemaster ou le custom layout ont été modifiés
            If CInt(oPresentation.SlideMaster.TextStyles(MsPpt.PpTextStyleType.ppBodyStyle).Levels(1).ParagraphFormat.Bullet.Character) <> CInt(Me.Resources.GetStringValue("Var_InitialBullet_8")) Or _
               oPresentation.SlideMaster.TextStyles(MsPpt.PpTextStyleType.ppBodyStyle).Levels(1).ParagraphFormat.Bullet.Font.Name <> Me.Resources.GetStringValue("Var_InitialFont_8") Or _
               oPresentation.SlideMaster.TextStyles(MsPpt.PpTextStyleType.ppBodyStyle).Levels(2).ParagraphFormat.Bullet.Visible = OfficeCore.MsoTriState.msoFalse Then
                ' Reached when level 1 of the body master style has a different bullet
                ' character than Var_InitialBullet_8 or a different font than Var_InitialFont_8,
                ' or when level 2 hides its bullet. Changing only the character, or only the
                ' font, is enough to trigger the dialog. For example, a new character in the
                ' original font does not pass this check.
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgBox)
            End If

            ' Applies the same three checks to the custom layout's second shape: paragraph 1 for
            ' character and font, and paragraph 2 for visibility, mirroring levels 1 and 2 of the
            ' master body style.
            If CInt(oCustomLayout.Shapes(2).TextFrame.TextRange.Paragraphs(1).ParagraphFormat.Bullet.Character) <> CInt(Me.Resources.GetStringValue("Var_InitialBullet_8")) Or _
               oCustomLayout.Shapes(2).TextFrame.TextRange.Paragraphs(1).ParagraphFormat.Bullet.Font.Name <> Me.Resources.GetStringValue("Var_InitialFont_8") Or _
               oCustomLayout.Shapes(2).TextFrame.TextRange.Paragraphs(2).ParagraphFormat.Bullet.Visible = OfficeCore.MsoTriState.msoFalse Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgBox)
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "OK")
            ' OK is returned with the same box attached.
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK, msgBox)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw
        Catch ex As System.Exception
            ' PreTest's WindowsApplicationException handler rethrows this unchanged, so the
            ' CheckLayout number reaches the log instead of the PreTest one.
            Dim ExWin As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckLayout", ex)
            ExWin.ErrorNumber = enuExceptionNumber.AU2x5206_CheckLayout_Error
            Trace.TraceError("Error : " & ExWin.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw ExWin
        End Try

    End Function
#End Region

#Region "Déclaration des méthodes surchargées"
    '------------------------------------------------------------------------------
    '   Déclaration des méthodes surchargées
    '------------------------------------------------------------------------------
#End Region

End Class
