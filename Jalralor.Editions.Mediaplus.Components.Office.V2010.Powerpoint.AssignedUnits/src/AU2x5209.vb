' Sets up, checks and grades a PowerPoint exercise on the indentation of the text on slide 3. The
' lifecycle overrides share state through fields. PreInit fills pioUserParameters. Init copies the
' exercise file into the personal folder and opens it. InitComplete tags shapes, finds slide 3's
' custom layout and records its level-2 ruler margins and the paragraph count of slide 3's second
' shape. PreTest runs a chain of guard checks that ends by comparing the layout against those
' recorded margins, and it fills oShapeStateJALRALOR2, which Test then scores against indent
' bounds read from resources. TestComplete restores the saved settings and closes files, so the
' fields hold valid values only when the methods run in that order.
Imports System.Globalization
Imports Microsoft.Office.Interop.PowerPoint
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
''' <summary>
''' Each lifecycle override traces its entry and exit and rethrows a WindowsApplicationException
''' unchanged. Any other exception is wrapped in a new WindowsApplicationException that carries this
''' method's number from enuExceptionNumber. On success, each override returns whatever the matching
''' base method returns.
''' </summary>
Friend Class AU2x5209
    Inherits AssignedUnitModel

#Region " Attributes, properties and constructors "
    ''' <summary>
    ''' Set by SaveParamApplication at the end of PreInit, then passed to SaveParamPresentation and
    ''' FinalTasks in Init and to both restore calls in TestComplete. InitComplete also stores
    ''' NumberParagraph in it for PreTest. If PreInit returns early, it stays Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Shape count returned by TagDesignSM in InitComplete, passed to IsSlideMasterOK in PreTest as
    ''' its baseline.
    ''' </summary>
    Private iShapeCount As Integer = 0
    ''' <summary>
    ''' Value returned by TagSlideMasterLayout for oCustomLayout in InitComplete, handed to
    ''' IsSlideMasterOK together with that layout.
    ''' </summary>
    Private iShapeLayout As Integer = 0
    ''' <summary>
    ''' Left and first margins of level 2 of the slide master's body text style, read in
    ''' InitComplete before the user works on the file.
    ''' </summary>
    Private fTabMasterLeft As Single
    Private fTabMasterFirst As Single
    ''' <summary>
    ''' Level-2 ruler margins of the layout's second shape, captured in InitComplete.
    ''' IsIndentLevelModified compares them for exact equality, so any later change to that layout's
    ''' level-2 margins fails PreTest.
    ''' </summary>
    Private fTabLayoutLeft As Single
    Private fTabLayoutFirst As Single
    ''' <summary>
    ''' Test reads ShapeIndex from this field to find the graded shape on slide 3. Test therefore
    ''' needs a PreTest run that got past TagShapeOk. TestComplete clears the field.
    ''' </summary>
    Private oShapeStateJALRALOR2 As Tools.Tag.ShapeState
    ''' <summary>
    ''' Used by InitComplete for the layout lookup and by Test to parse the indent bounds.
    ''' TestComplete sets this field and oTag to Nothing, so those calls cannot be repeated on the
    ''' same instance after TestComplete.
    ''' </summary>
    Private oCommon As New Tools.Common
    Private oTag As New Tools.Tag
    ''' <summary>
    ''' The master custom layout whose name matches slide 3's layout. It is found in InitComplete
    ''' and reused by IsSlideMasterOK and IsIndentLevelModified in PreTest.
    ''' </summary>
    Private oCustomLayout As CustomLayout = Nothing

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Shadows rather than overrides, so calls made through an AssignedUnitModel reference reach
    ''' the base member, while code in this class goes through this accessor. Both directions work
    ''' directly on pioPaths.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property


#End Region

#Region " Component Publics layer "
    ''' <summary>
    ''' Function used to initialize the AssignedUnit before initializing it.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tools.TraceHelp.debutTrace(Me.GetType.ToString, "PreInit")

        ' Three readiness checks run in order, and the first non-Ok state goes back to the caller
        ' as it is. Common tasks and the saving of application settings run only when all three
        ' pass.
        Try
            Dim oReturn As ReadyState = My.Component.PreInit.initAU(Resources)
            If (oReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return oReturn
            End If
            oReturn = My.Component.PreInit.IsApplicationInstalled(Resources)
            If (oReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.finTrace(Me.GetType.ToString, "PreInit")
                Return oReturn
            End If
            oReturn = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If (oReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.finTrace(Me.GetType.ToString, "PreInit")
                Return oReturn
            End If
            ' pioUserParameters is first assigned here. Init, InitComplete and TestComplete all
            ' read it, so those phases depend on PreInit having reached this line.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.finTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim ex2 As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5209_PreInit_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Tools.TraceHelp.finTrace(Me.GetType.ToString, "PreInit")
            Throw ex2
        End Try
        Tools.TraceHelp.finTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Init function of the AssignedUnit.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tools.TraceHelp.debutTrace(Me.GetType.ToString, "Init")
        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oPresentation As Presentation = Nothing
        Try
            'Definir les fichiers d'origine et leur destination
            oFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' Exactly one file pair, File_SourceName_1 to File_DestinationName_1, is copied from
            ' the source path into the user's personal folder.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)
            'Instanciation de l'objet FileInfos qui va contenir le (ou les) fichiers à copier 
            oFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            'On l'ajoute a la collection FileInfosList
            oFolderInfos.FileInfosList.Add(oFileInfos)
            'Copie des Fichiers
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)
            'ouverture déplacée de la méthode PREINIT
            My.Component.ApplicationManager.Application.Activate()
            ' The copy is opened from the destination folder combined with File_DestinationName_1.
            ' PreTest rebuilds the same path for GetPresentation, so both places must use the same
            ' folder and key.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            'Mise en plein écran de la fenêtre PowerPoint pour avoir une homogénité graphique
            If oPresentation IsNot Nothing Then
                ' The active window is maximized only when Open returned a presentation.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            '3------------Sauvegarder parametres Presentation dans AU--------------
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            '4-----------Réinitialiser parametres Presentation dans AU----------------------------------
            My.Component.Init.FinalTasks(Resources, Paths, Me.pioUserParameters)
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.finTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim ex2 As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5209_Init_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Tools.TraceHelp.finTrace(Me.GetType.ToString, "Init")
            Throw ex2
        Finally
            ' These assignments drop only the local references. The opened presentation stays open
            ' in PowerPoint for InitComplete to pick up as the active presentation.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oPresentation = Nothing
        End Try
        Tools.TraceHelp.finTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' InitComplete function of the AssignedUnit.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.debutTrace(Me.GetType.ToString, "InitComplete")
        Dim oPresentation As Presentation = Nothing
        Try

            ' Relies on Init having activated PowerPoint and opened the copied file, so that it is
            ' the active presentation.
            oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

            'affiche  l’onglet « Home » (Accueil) du large ruban.
            My.Component.InitComplete.CommonTasks(oPresentation)

            'Affiche la diapo n°3 en mode normal
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 3, True)

            'Tags
            My.Component.InitComplete.TagShapes(oPresentation, 3, False)
            ' The counts and the layout captured here serve as baselines for the master and layout
            ' checks in PreTest. Running this step twice on a changed file would shift those
            ' baselines.
            iShapeCount = oTag.TagDesignSM(oPresentation, 0)
            ' The layout is looked up by the name of slide 3's own layout, so later checks inspect
            ' the layout that slide 3 actually uses.
            oCustomLayout = oCommon.GetMasterCustomLayout(oPresentation.Slides.Item(3).CustomLayout.Name, oPresentation, 1)
            iShapeLayout = oTag.TagSlideMasterLayout(oCustomLayout)

            'Display of the PowerPoint ruler if it is not!
            If My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("ViewRulerPowerPoint") = False Then
                ' The ruler command is executed only when GetPressedMso reports it off. Calling it
                ' while the ruler is already shown would hide it again.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("ViewRulerPowerPoint")
            End If

            'save of the user parameters
            'Parameters in the Master
            fTabMasterLeft = CType(oPresentation.SlideMaster, Microsoft.Office.Interop.PowerPoint.Master).TextStyles.Item(Microsoft.Office.Interop.PowerPoint.PpTextStyleType.ppBodyStyle).Ruler.Levels.Item(2).LeftMargin
            ' Level 2 is the outline level that Test later requires for paragraphs 5 to 7.
            fTabMasterFirst = CType(oPresentation.SlideMaster, Microsoft.Office.Interop.PowerPoint.Master).TextStyles.Item(Microsoft.Office.Interop.PowerPoint.PpTextStyleType.ppBodyStyle).Ruler.Levels.Item(2).FirstMargin

            'Parameters in the CustomLayout
            fTabLayoutLeft = oCustomLayout.Shapes(2).TextFrame.Ruler.Levels.Item(2).LeftMargin
            ' Both layout values come from shape 2's ruler before any edit. IsIndentLevelModified
            ' compares against them, so this capture must happen before the user can change the
            ' layout.
            fTabLayoutFirst = oCustomLayout.Shapes(2).TextFrame.Ruler.Levels.Item(2).FirstMargin

            ' Counted on the fixed shape index 2 of slide 3. PreTest checks the count again on the
            ' shape found by tag, through oShapeStateJALRALOR2.ShapeIndex.
            pioUserParameters.NumberParagraph = oPresentation.Slides.Item(3).Shapes.Item(2).TextFrame.TextRange.Paragraphs.Count

            '---------------------------------Enregistrement de la présentation----------------------------------
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' A non-Ok state from FinalTasks goes back directly, skipping MyBase.InitComplete. The
            ' presentation has already been saved just before this call.
            Dim ReadyState As ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If (ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.finTrace(Me.GetType.ToString, "InitComplete")
                Return ReadyState
            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.finTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim ex2 As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5209_InitComplete_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Tools.TraceHelp.finTrace(Me.GetType.ToString, "InitComplete")
            Throw ex2
        Finally
            oPresentation = Nothing
        End Try
        Tools.TraceHelp.finTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' PreTest function of the AssignedUnit.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tools.TraceHelp.debutTrace(Me.GetType.ToString, "PreTest")
        Dim oPresentation As Presentation = Nothing
        ' Each check returns its first non-Ok state and the rest are skipped, so order
        ' matters. GetPresentation fills oPresentation for all later checks, and TagShapeOk
        ' fills oShapeStateJALRALOR2 before its ShapeIndex is used.
        Try
            'Customised behaviour part:

            Dim ReadyState As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If (ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.finTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            '1---------------Méthode Activate : On donne le focus à PowerPoint----------------------------
            My.Component.ApplicationManager.Activate(False)

            'récupérer l'objet Presentation ----->> Verifier si la presentation n'est pas active 
            ReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' GetPresentation fills oPresentation by reference. When it returns non-Ok, the later
            ' checks never run with a Nothing presentation.
            If (ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.finTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If
            '2-----------------tag 00 active : IsPresentationActive---------------------------------------
            ReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If (ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.finTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If
            'l'onglet « Home » (Accueil) a été sélectionné par l'utilisateur (tag 00 = active).

            '3---------------------Tag00 : IsOk du défi réalisé-------------------------------------------
            'Test that the challenge is done correctly (tag01 = ok on the presentation object). 
            ReadyState = My.Component.PreTest.TagOk(Resources, oPresentation)
            If (ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.finTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            '4----------------------Verification de la diapo----------------------------------------------
            ReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 5)
            If (ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.finTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            '5-----------------avoir le shape JALRALOR avec TAG-----------------------------------------------
            ReadyState = My.Component.PreTest.TagShapeOk(Resources, oPresentation, 3, "JALRALOR2", oShapeStateJALRALOR2, False)
            ' Slide index 3 is used here, in IsNumberparagraphOK and in IsSlideMasterOK. It is the
            ' same slide InitComplete tagged, whose layout it stored and whose paragraphs Test
            ' grades.
            If (ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.finTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            '6 ------------------------------COntrole du numberparagraph----------------------------------------------
            ReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, oPresentation, 3, oShapeStateJALRALOR2.ShapeIndex, pioUserParameters.NumberParagraph)
            ' The recorded paragraph count from InitComplete is compared on the tagged shape. Test
            ' reads paragraphs 1 to 9 of that same shape.
            If (ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.finTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            '7-----------------------------Controle de la diapositive maître----------------------
            ReadyState = My.Component.PreTest.IsSlideMasterOK(Resources, oPresentation, iShapeCount, 3, 5, oCustomLayout, iShapeLayout)
            ' Receives the iShapeCount, iShapeLayout and oCustomLayout baselines captured in
            ' InitComplete, so it fails if those fields were never set.
            If (ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.finTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            '1--------------------------------Vérifier si le shape de la diapo a été modifié-----------------------
            ReadyState = Me.IsIndentLevelModified(Resources, oPresentation, oCustomLayout)
            ' The last guard is this class's own check. Its non-Ok result is a
            ' ShowDialogAndStartAgain state that carries the warning message built there.
            If (ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.finTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If


        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.finTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim ex2 As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5209_PreTest_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Tools.TraceHelp.finTrace(Me.GetType.ToString, "PreTest")
            Throw ex2
        Finally
            oPresentation = Nothing
        End Try
        Tools.TraceHelp.finTrace(Me.GetType.ToString, "PreTest")
        ' Reached only after every guard returned Ok; the base PreTest result is returned.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test function of the AssignedUnit.
    ''' </summary>
    ''' <param name="result">Result of the assigned unit</param>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Tools.TraceHelp.debutTrace(Me.GetType.ToString, "Test")
        ' result is replaced before anything else, so the caller never sees a score from an
        ' earlier run. The ActivePresentation lookup on the next line sits outside the Try, so an
        ' exception there propagates unwrapped.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Dim oPresentation As Presentation = My.Component.ApplicationManager.Application.ActivePresentation
        'récupérer l'objet Presentation
        Dim TextFrame2 As TextFrame2 = Nothing
        'Declaration des variables
        Dim fTabBody1 As Single
        Dim fTabFirst1 As Single
        Dim fTabTitle2 As Single
        Dim fTabFirst2 As Single

        Try
            ' The region's IsMetric flag chooses between the _Cm and _Pouce resource keys, and
            ' convertDecimalSeparator turns each string into a number. Keys ending in 1 give the
            ' lower bounds (fTabTitle2 for the left indent, fTabFirst2 for the first-line indent).
            ' Keys ending in 2 give the upper bounds (fTabBody1 and fTabFirst1).
            If (RegionInfo.CurrentRegion.IsMetric = True) Then
                fTabTitle2 = oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_LeftIndent_Cm1"))
                fTabFirst2 = oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_FirstIndent_Cm1"))
                fTabBody1 = oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_LeftIndent_Cm2"))
                fTabFirst1 = oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_FirstIndent_Cm2"))
            Else
                fTabTitle2 = oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_LeftIndent_Pouce1"))
                fTabFirst2 = oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_FirstIndent_Pouce1"))
                fTabBody1 = oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_LeftIndent_Pouce2"))
                fTabFirst1 = oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_FirstIndent_Pouce2"))
            End If

            'Verify the indentlevel of paragraphs [5;7]
            For Cpt As Integer = 5 To 7
                ' A wrong answer still ends Test with an Ok state; only the score (0) and the
                ' message change. The checks run in the order D, A, B, C, and the first failing
                ' paragraph decides which message is shown.
                If (oPresentation.Slides.Item(3).Shapes.Item(oShapeStateJALRALOR2.ShapeIndex).TextFrame.TextRange.Paragraphs(Cpt).IndentLevel <> 2) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_D")
                    Tools.TraceHelp.finTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' LeftIndent and FirstLineIndent are read through TextFrame2's ParagraphFormat, on the
            ' same tagged shape that was just checked for indent levels.
            TextFrame2 = oPresentation.Slides.Item(3).Shapes.Item(oShapeStateJALRALOR2.ShapeIndex).TextFrame2

            'Verify the left indent of paragraphs [5;7]
            For Cpt As Integer = 5 To 7
                ' The left indent is rounded to 3 decimals and must lie in the inclusive range
                ' from fTabTitle2 to fTabBody1. With bounds of 1 and 2, an indent of 2.0004 rounds
                ' to 2 and passes, while 2.01 fails with Html_Response_A.
                If (Math.Round(TextFrame2.TextRange.Paragraphs(Cpt).ParagraphFormat.LeftIndent, 3) < fTabTitle2) Or (Math.Round(TextFrame2.TextRange.Paragraphs(Cpt).ParagraphFormat.LeftIndent, 3) > (fTabBody1)) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    Tools.TraceHelp.finTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            'Verify the left indent of paragraph [1;4] and [8;9]
            For Cpt As Integer = 1 To 9
                ' This is the inverse of the previous loop. Paragraphs 1 to 4 and 8 to 9 fail with
                ' Html_Response_B if their rounded left indent falls inside that same inclusive
                ' range, so they must stay outside it. The loop covers 1 to 9 and skips 5 to 7.
                If (Cpt < 5 Or Cpt > 7) Then
                    If (Math.Round(TextFrame2.TextRange.Paragraphs(Cpt).ParagraphFormat.LeftIndent, 3) >= fTabTitle2) And (Math.Round(TextFrame2.TextRange.Paragraphs(Cpt).ParagraphFormat.LeftIndent, 3) <= (fTabBody1)) Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_B")
                        Tools.TraceHelp.finTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                End If
            Next

            'Verify the first indent of paragraphs [5;7]
            For Cpt As Integer = 5 To 7
                ' The first-line indent is rounded to 5 decimals, not 3, and must lie in the
                ' inclusive range from fTabFirst2 to fTabFirst1. With bounds of -1 and 0, a value
                ' of -0.999999 rounds to -1 and passes, while -1.1 fails with Html_Response_C.
                If (Math.Round(TextFrame2.TextRange.Paragraphs(Cpt).ParagraphFormat.FirstLineIndent, 5) < fTabFirst2) Or (Math.Round(TextFrame2.TextRange.Paragraphs(Cpt).ParagraphFormat.FirstLineIndent, 5) > (fTabFirst1)) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    Tools.TraceHelp.finTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' Score 100 is set only after all four loops pass for every paragraph they cover.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.finTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim ex2 As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5209_Test_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Tools.TraceHelp.finTrace(Me.GetType.ToString, "Test")
            Throw ex2
        Finally
            ' The Finally block also runs on the early returns inside the loops, so both
            ' references are released on every path.
            oPresentation = Nothing
            TextFrame2 = Nothing
        End Try
        Tools.TraceHelp.finTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' TestComplete function of the AssignedUnit.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.debutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' Only the None state triggers the sweep of the personal and template folders before
            ' returning. The cleanup state wins if it is not Ok; otherwise the original None state
            ' is returned. Any other non-Ok state returns with no cleanup.
            Dim ReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If (ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                If (ReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None) Then
                    'close all files in jalralor folders
                    Dim CloseState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If (CloseState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        Tools.TraceHelp.finTrace(Me.GetType.ToString, "TestComplete")
                        Return CloseState
                    End If
                End If
                Tools.TraceHelp.finTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If
            '4-----------Réinitialiser parametres Presentation dans AU----------------------------------
            My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)

            'fermer le fichier 
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' close other presentations
            ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Presentation settings are restored and the working file is closed before other
            ' presentations are closed. A failure here returns before RestoreParamApplication, so
            ' the application settings captured in PreInit stay unrestored.
            If (ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.finTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            '7--------------Réinitialisation de l'environnement Powerpoint---------------------------
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'close all files in jalralor folders
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' The folder sweep runs only after the application settings have been restored, and
            ' FinalTasks runs only if the sweep succeeds.
            If (ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.finTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If
            ReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If (ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.finTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.finTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim ex2 As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5209_TestComplete_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Tools.TraceHelp.finTrace(Me.GetType.ToString, "TestComplete")
            Throw ex2
        Finally
            ' This cleanup runs on every exit, including the early returns. Afterwards
            ' oCustomLayout, oTag, oCommon and oShapeStateJALRALOR2 are Nothing for any later call
            ' on this instance.
            oCommon = Nothing
            oCustomLayout = Nothing
            oTag = Nothing
            oShapeStateJALRALOR2 = Nothing
        End Try
        Tools.TraceHelp.finTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region " Component Privates layer "

    ''' <summary>
    ''' Both checks below always run and their outcomes are combined in bProcessOK. Either failure
    ''' leads to the same single warning, not two separate results.
    ''' </summary>
    Private Function IsIndentLevelModified(ByVal resources As Base.V1.ResourceManager, ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal oCustomLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout) As AssignedUnit.ReadyState
        Dim oMessage As New Base.V1.Forms.MessageBoxContent
        Dim bProcessOK As Boolean = True

        Tools.TraceHelp.debutTrace(Me.GetType.ToString, "IsIndentLevelModified")

        ' Paragraph 2 of the layout's second shape and paragraph 2 of the master's body text style
        ' must both still be at indent level 2.
        Try
            'verification des IndentLevel 
            If (oCustomLayout.Shapes.Item(2).TextFrame.TextRange.Paragraphs(2).IndentLevel <> 2) Or (CType(oPresentation.SlideMaster, Microsoft.Office.Interop.PowerPoint.Master).TextStyles.Item(Microsoft.Office.Interop.PowerPoint.PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(2).IndentLevel <> 2) Then
                'si indentlevel ne sont pas bon, erreur et changer processOK en false
                Tools.TraceHelp.finTrace(Me.GetType.ToString, "IsIndentLevelModified", "False")
                'changer processOK en false
                bProcessOK = False
            End If

            'verification de firstmargin et leftmargin dans layout
            If (oCustomLayout.Shapes.Item(2).TextFrame.Ruler.Levels.Item(2).FirstMargin <> fTabLayoutFirst) Or (oCustomLayout.Shapes.Item(2).TextFrame.Ruler.Levels.Item(2).LeftMargin <> fTabLayoutLeft) Then
                'si firstmargin est different de la saisie alors erreur et changer processOK en false
                Tools.TraceHelp.finTrace(Me.GetType.ToString, "IsIndentLevelModified", "False")
                ' Any difference counts as a failure, with no rounding. For example, a first
                ' margin recorded as 18 in InitComplete and now 18.5 sets bProcessOK to False.
                bProcessOK = False
            End If

            ' On failure the caller gets ShowDialogAndStartAgain with a General_Message_N warning,
            ' which stops PreTest before Test runs.
            If (bProcessOK = False) Then
                'processOK est false donc erreur
                With oMessage
                    .Message = resources.GetStringValue("General_Message_N")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = Windows.Forms.MessageBoxButtons.OK
                    .Icon = Windows.Forms.MessageBoxIcon.Exclamation
                End With
                Tools.TraceHelp.finTrace(Me.GetType.ToString, "IsIndentLevelModified", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessage)
            End If

            'IsIndentLevelModified se bien passe
            Tools.TraceHelp.finTrace(Me.GetType.ToString, "IsIndentLevelModified", "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.finTrace(Me.GetType.ToString, "IsIndentLevelModified")
            Throw
        Catch ex As Exception
            Dim ex2 As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fonction IsIndentLevelModified", ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5209_IsIndentLevelModified_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Throw ex2
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Each value is stored in ErrorNumber when a non-WindowsApplicationException is wrapped, with
    ''' a separate value for each lifecycle method and for IsIndentLevelModified.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x5209_PreInit_Error = 2214322
        AU2x5209_Init_Error = 2214323
        AU2x5209_InitComplete_Error = 2214324
        AU2x5209_PreTest_Error = 2214325
        AU2x5209_Test_Error = 2214326
        AU2x5209_TestComplete_Error = 2214327
        AU2x5209_IsIndentLevelModified_Error = 2214353
    End Enum

End Class
