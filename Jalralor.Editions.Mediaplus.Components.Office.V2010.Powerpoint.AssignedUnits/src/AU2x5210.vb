' Runs a graded PowerPoint exercise through the plugin lifecycle, one phase per override. PreInit
' checks that the application is ready and saves the application settings. Init copies the
' exercise file into the personal folder and opens it. InitComplete records a baseline: slide
' master and layout tag counts, the indentation of paragraph 3 in slide 2's second shape, and that
' shape's paragraph count. PreTest confirms the presentation is still usable, and Test then scores
' the learner's tab stop on that paragraph. TestComplete restores settings and closes files;
' fields set in early phases are read in later ones, so the phases must run in order.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports PPT = Microsoft.Office.Interop.PowerPoint
Imports wf = System.Windows.Forms
Imports System.Globalization
''' <summary>
''' Each phase returns a ReadyState, and any non-Ok state from a helper ends the phase at once and
''' is handed back unchanged. When a phase finishes normally, the base class implementation supplies
''' the return value. Exceptions that are already WindowsApplicationException are rethrown as they
''' are, so their error number survives. Any other exception is wrapped with the phase's own number
''' from enuExceptionNumber, then logged and rethrown.
''' </summary>
Friend Class AU2x5210
    Inherits AssignedUnitModel

#Region "Variables"
    ''' <summary>
    ''' Created by SaveParamApplication in PreInit and extended by SaveParamPresentation in Init and
    ''' by NumberParagraph in InitComplete. TestComplete reads it back to restore both presentation
    ''' and application settings, so it stays Nothing if PreInit never reached its last step.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Baseline from TagDesignSM in InitComplete; CheckLayout passes it to CheckDesignSM to detect
    ''' slide master changes since then.
    ''' </summary>
    Private iShapeCount As Integer
    ''' <summary>
    ''' Baseline from TagSlideMasterLayout on the layout used by slide 2; CheckLayout compares the
    ''' current layout against it.
    ''' </summary>
    Private iShapelayout As Integer
    ''' <summary>
    ''' Left indent of paragraph 3 in slide 2's second shape as it was at InitComplete. Test
    ''' requires an exact Single equality with it, so any change to the indentation fails.
    ''' </summary>
    Private fTabLeft As Single
    ''' <summary>
    ''' First-line indent of the same paragraph, captured and compared the same way as fTabLeft.
    ''' </summary>
    Private fTabFirst As Single
    ''' <summary>
    ''' Filled by TagShapeOk in PreTest; Test reads its ShapeIndex to find the graded shape, so Test
    ''' relies on PreTest having run first.
    ''' </summary>
    Private oShapeStateJALRALOR2 As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.Tag.ShapeState
    ''' <summary>
    ''' Created only once, at construction, and set to Nothing at the end of TestComplete, so a
    ''' later InitComplete on the same instance has no helper to call.
    ''' </summary>
    Private oTag As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.Tag
    Private oCommon As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.Common
    ''' <summary>
    ''' Set in InitComplete to the master layout matching slide 2's layout name. CheckLayout
    ''' refreshes it through its ByRef parameter, and Test reads shape 2 of it.
    ''' </summary>
    Private oCustomLayout As PPT.CustomLayout = Nothing
#End Region

#Region "Enums"
    ''' <summary>
    ''' Error numbers attached to wrapped exceptions, one per phase plus one for CheckLayout, so a
    ''' log entry shows where the failure happened.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x5210_PreInit_Error = 2214354
        AU2x5210_Init_Error = 2214355
        AU2x5210_InitComplete_Error = 2214356
        AU2x5210_PreTest_Error = 2214357
        AU2x5210_Test_Error = 2214358
        AU2x5210_TestComplete_Error = 2214359
        AU2x5210_CheckLayout_Error = 2214375
    End Enum
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with the PowerPoint component's Paths type and stores it in the
    ''' inherited pioPaths field. Code that holds a base-typed reference reaches the base member
    ''' instead.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property
#End Region

#Region "Methods"

    ''' <summary>
    ''' The three readiness checks run in order and the first non-Ok result is returned. Shared
    ''' tasks and the parameter snapshot happen only after all three pass.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim oReadyState As Base.AssignedUnit.ReadyState
        Try

            oReadyState = My.Component.PreInit.initAU(Me.Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

            oReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            'common task
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths)

            'Save user parameters
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch Ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Rethrown as is so the error number set deeper down is kept.
            Throw
        Catch Ex As Exception
            ' Any other exception is wrapped with this phase's number and logged before it is
            ' thrown again.
            Dim WaeEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, Ex)
            WaeEx.ErrorNumber = enuExceptionNumber.AU2x5210_PreInit_Error
            Trace.TraceError("Error : " & WaeEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw WaeEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check was Ok, so the base class decides the final state.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise file into the personal folder, opens that copy in PowerPoint and saves
    ''' presentation settings. The presentation stays open for the later phases.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Dim oFilesOptions As Base.Component.FolderInfos = Nothing
        Dim oFileOptions As Base.Component.FileInfos = Nothing
        Dim oPresentation As PPT.Presentation = Nothing

        Try
            TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

            'Copy Files
            oFilesOptions = New Base.Component.FolderInfos
            ' One copy job: the resource names give the source and destination file names, and
            ' FullPersonalPath is the destination folder.
            oFilesOptions.SourceFolder = Paths.SourceFilePath
            oFilesOptions.DestinationFolder = Paths.FullPersonalPath(Resources)

            oFileOptions = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFilesOptions.FileInfosList.Add(oFileOptions)
            Base.Component.FileSystem.FileCopy(oFilesOptions, False)

            'Open Working Presentation
            My.Component.ApplicationManager.Application.Activate()
            ' Presentations.Open takes the file name, ReadOnly, Untitled and WithWindow, so the
            ' copy opens editable, keeps its file name and gets a window. PreTest builds the same
            ' path from the same resources, so both places must change together.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(oFilesOptions.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, True)
            ' The window is maximized only when Open returned a presentation.
            If oPresentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PPT.PpWindowState.ppWindowMaximized
            End If

            'save user parameters
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'Common tasks
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)


        Catch Ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch Ex As Exception
            Dim WaeEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Ex)
            WaeEx.ErrorNumber = enuExceptionNumber.AU2x5210_Init_Error
            Trace.TraceError("Error : " & WaeEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw WaeEx
        Finally
            ' Only the local references are cleared; the presentation is not closed.
            oFilesOptions = Nothing
            oFileOptions = Nothing
            oPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Prepares the opened presentation and records the baseline that PreTest and Test compare
    ''' against.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Dim oPresentation As PPT.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Assumes the presentation opened in Init is the active one; every index below refers
            ' to it.
            oPresentation = My.Component.ApplicationManager.Application.ActivePresentation
            ' Tache CommonTasks 
            My.Component.InitComplete.CommonTasks(oPresentation)
            ' Tache ActiveSlide
            Call My.Component.InitComplete.ActiveSlide(PPT.PpViewType.ppViewNormal, 2, True)
            ' Tache TagShapes
            My.Component.InitComplete.TagShapes(oPresentation, 2, False)

            'Tache compte le nombre de shapes sur le SlideMaster
            iShapeCount = oTag.TagDesignSM(oPresentation, 0)

            ' Tache InitCompleteLayout
            oCustomLayout = oCommon.GetMasterCustomLayout(oPresentation.Slides(2).CustomLayout.Name, oPresentation, 1)
            ' The tag count on the layout used by slide 2 becomes the baseline that CheckLayout
            ' compares against with CheckPresentationSlideMasterLayout.
            iShapelayout = oTag.TagSlideMasterLayout(oCustomLayout)

            'récupère les paramétres d'indentation du paragraphe 3
            fTabLeft = oPresentation.Slides(2).Shapes(2).TextFrame2.TextRange.Paragraphs(3).ParagraphFormat.LeftIndent
            fTabFirst = oPresentation.Slides(2).Shapes(2).TextFrame2.TextRange.Paragraphs(3).ParagraphFormat.FirstLineIndent

            ' Make visible the ruler
            If Not My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("ViewRulerPowerPoint") Then
                ' ExecuteMso toggles the ruler, so it runs only when GetPressedMso says the ruler
                ' is hidden; otherwise it would hide it.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("ViewRulerPowerPoint")
            End If

            ' Get number paragraph
            pioUserParameters.NumberParagraph = oPresentation.Slides(2).Shapes(2).TextFrame.TextRange.Paragraphs(-1).Count

            'save presentation
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Common Tasks        
            Dim oReadyState As Base.AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            ' A non-Ok result from FinalTasks ends the phase with that state instead of the base
            ' result.
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oReadyState
            End If

        Catch Ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch Ex As Exception
            Dim WaeEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Ex)
            WaeEx.ErrorNumber = enuExceptionNumber.AU2x5210_InitComplete_Error
            Trace.TraceError("Error : " & WaeEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw WaeEx
        Finally
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Checks, in order, that the application, presentation, tags, slides, tagged shape, paragraph
    ''' count and layout are still as Test needs them. Each check assumes the ones before it passed,
    ''' and the first failure is returned.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim oPresentation As PPT.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim oReadyState As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Activate the application
            My.Component.ApplicationManager.Activate(False)

            ' Get presentation manager
            oReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, IO.Path.GetFullPath(IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' test that presentation is still active
            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Check Tag on Slide Master
            oReadyState = My.Component.PreTest.TagOk(Resources, oPresentation)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Check slides exist 
            oReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 5)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Check Object with tag JALRALOR2 on Slide 2 exists 
            oReadyState = My.Component.PreTest.TagShapeOk(Resources, oPresentation, 2, "JALRALOR2", oShapeStateJALRALOR2, False)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Teste que le nb de paragraphe a changé 
            oReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, oPresentation, 2, oShapeStateJALRALOR2.ShapeIndex, pioUserParameters.NumberParagraph)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' The oCustomLayout field is passed ByRef, so the layout that CheckLayout looks up
            ' again becomes the one Test inspects.
            oReadyState = CheckLayout(Resources, oPresentation, oCustomLayout, oTag, oCommon)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch Ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch Ex As Exception
            Dim WaeEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, Ex)
            WaeEx.ErrorNumber = enuExceptionNumber.AU2x5210_PreTest_Error
            Trace.TraceError("Error : " & WaeEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw WaeEx
        Finally
            oPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Each failed check sets Score to 0 and a message from resources, then still returns Ok. Ok
    ''' here means grading ran, and the score carries the outcome. Checks run in a fixed order and
    ''' the first failure decides the message; only when all pass is the score 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Dim fLeftPosition As Single
        Dim fRightPosition As Single
        Dim oPresentation As PPT.Presentation = Nothing
        Dim oStateJALRALOR1 As New Tag.ShapeState
        Dim iLine As Integer
        Dim oTextFrame As PPT.TextFrame2 = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A new Result replaces whatever the caller passed in before any check runs.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            ' on détermine la taille de la règle en vue de détecter le tabstop
            If (RegionInfo.CurrentRegion.IsMetric) Then
                fLeftPosition = CType(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_TabstopPosition_Cm1")), Single)
                fRightPosition = CType(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_TabstopPosition_Cm2")), Single)
            Else
                fLeftPosition = CType(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_TabstopPosition_Pouce1")), Single)
                fRightPosition = CType(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_TabstopPosition_Pouce2")), Single)
            End If

            'on vérifie qu'il n'y pas de tabstop dans les dispositives du masterslide
            If (oCustomLayout.Shapes.Item(2).TextFrame2.TextRange.Paragraphs(2).ParagraphFormat.TabStops.Count > 0) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'on détermine l'indice de paragraphes pour récupérer les paramétres d'indentation du paragraphe attendu
            oTextFrame = oPresentation.Slides(2).Shapes(oShapeStateJALRALOR2.ShapeIndex).TextFrame2

            ' verifie le niveau d'indentation et le retrait du paragraphe 3
            If ((oTextFrame.TextRange.Paragraphs(3).ParagraphFormat.IndentLevel <> 2) _
                Or (oTextFrame.TextRange.Paragraphs(3).ParagraphFormat.LeftIndent <> fTabLeft) _
                Or (oTextFrame.TextRange.Paragraphs(3).ParagraphFormat.FirstLineIndent <> fTabFirst)) Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")

                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' on vérifie que le tabstops est positionné
            If (oTextFrame.TextRange.Paragraphs(3).ParagraphFormat.TabStops.Count = 0) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' on vérifie qu'il n'y a qu'un seul tabstops positionnés dans le paragraphe 3 sur la slide 2 
            If (oTextFrame.TextRange.Paragraphs(3).ParagraphFormat.TabStops.Count > 1) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' on vérifie qu'aucun tabstops n'a été ajouté dans les autres paragraphes
            For iLine = 1 To oTextFrame.TextRange.Paragraphs.Count
                If iLine <> 3 Then
                    If (oTextFrame.TextRange.Paragraphs(iLine).ParagraphFormat.TabStops.Count <> 0) Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_G")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                End If
            Next

            ' on vérifie qu'il n'y a aucune marque dans la règle supérieur pour la dispositive 2
            oStateJALRALOR1 = oTag.CheckPresentationShape(oPresentation, 2, "JALRALOR1", False)
            If oStateJALRALOR1.ShapeFound Then
                If oPresentation.Slides(2).Shapes(oStateJALRALOR1.ShapeIndex).TextFrame.Ruler.TabStops.Count <> 0 Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_G")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' on vérifie que le Tabstops soit de gauche

            If (oTextFrame.TextRange.Paragraphs(3).ParagraphFormat.TabStops.Item(1).Type <> Microsoft.Office.Core.MsoTabStopType.msoTabStopLeft) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' on vérifie la position du tabstops 
            If ((oTextFrame.TextRange.Paragraphs(3).ParagraphFormat.TabStops.Item(1).Position < fLeftPosition) _
            Or (oTextFrame.TextRange.Paragraphs(3).ParagraphFormat.TabStops.Item(1).Position > fRightPosition)) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' on teste le tabstops 
            If ((oTextFrame.TextRange.Paragraphs(3).Lines.Count <> 3) _
            OrElse (oTextFrame.TextRange.Paragraphs(3).Lines(3).Text.Substring(0, 1) <> ControlChars.Tab)) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_H")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' on teste la 3e ligne 
            If (oTextFrame.TextRange.Paragraphs(3).Lines(3).Text = (ControlChars.Tab & ControlChars.Cr)) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_I")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_I")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when every check above passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch Ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch Ex As Exception
            Dim WaeEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, Ex)
            WaeEx.ErrorNumber = enuExceptionNumber.AU2x5210_Test_Error
            Trace.TraceError("Error : " & WaeEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw WaeEx
        Finally
            ' Clears the local references; the presentation itself stays open for TestComplete.
            oPresentation = Nothing
            oTextFrame = Nothing
            oStateJALRALOR1 = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores settings and closes files, stopping at the first non-Ok step.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim oReadyState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks returns None, the files in the personal and template folders
                ' are closed before that state is returned. That cleanup's own non-Ok result takes
                ' priority over it.
                If oReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oReadyState2 As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oReadyState2.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyState2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Presentation settings are restored before the working file closes, and application
            ' settings after the other files close. This is the reverse of the order in which
            ' PreInit and Init saved them.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            oReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch Ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch Ex As Exception
            Dim WaeEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, Ex)
            WaeEx.ErrorNumber = enuExceptionNumber.AU2x5210_TestComplete_Error
            Trace.TraceError("Error : " & WaeEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WaeEx
        Finally
            ' Runs on every exit, including early returns, so the shared helpers and layout are
            ' gone after this phase.
            oShapeStateJALRALOR2 = Nothing
            oCommon = Nothing
            oTag = Nothing
            oCustomLayout = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

    ''' <summary>
    ''' Unlike the other phases, all three layout checks run before deciding, and any failure
    ''' returns ShowDialogAndStartAgain with a warning message box. The parameters hide the fields
    ''' of the same names, but PreTest passes the oCustomLayout field ByRef, so assigning it here
    ''' updates the field.
    ''' </summary>
    Private Function CheckLayout(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oPresentation As PPT.Presentation, ByRef oCustomLayout As PPT.CustomLayout, _
                                 ByVal oTag As Tools.Tag, ByVal oCommon As Tools.Common) As Base.AssignedUnit.ReadyState
        Dim oMessageBoxContent As New Base.V1.Forms.MessageBoxContent
        Dim blnOk As Boolean = True
        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckLayout")

        Try

            ' Check Layout on Slide Master
            If (Not oTag.CheckDesignSM(oPresentation, iShapeCount, 0).SlideMasterOk) Then
                blnOk = False
            End If

            ' Check Layout 2 on slide master
            oCustomLayout = oCommon.GetMasterCustomLayout(oPresentation.Slides.Item(2).CustomLayout.Name, oPresentation, 1)

            ' Check tag on layout 2
            If (Not oTag.CheckPresentationSlideMasterLayout(oCustomLayout, iShapelayout)) Then
                blnOk = False
            End If


            ' Test reads paragraph 2 of the layout's second shape, so fewer than two paragraphs
            ' there, or in the master body text style, counts as a broken layout. Or evaluates
            ' both sides.
            If (oCustomLayout.Shapes.Item(2).TextFrame.TextRange.Paragraphs.Count < 2) Or _
            (oPresentation.SlideMaster.TextStyles.Item(PPT.PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs.Count < 2) Then
                blnOk = False
            End If

            If Not blnOk Then

                ' The message box tells the learner the layout was changed; the caller shows it
                ' and starts the exercise again.
                With oMessageBoxContent
                    .Message = resources.GetStringValue("General_Message_N")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = wf.MessageBoxButtons.OK
                    .Icon = wf.MessageBoxIcon.Warning
                End With
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "ShowDialogAndStartAgain")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
            Else
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "Ok")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

        Catch Ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw
        Catch Ex As Exception
            Dim WaeEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fonction CheckLayout", Ex)
            WaeEx.ErrorNumber = enuExceptionNumber.AU2x5210_CheckLayout_Error
            Trace.TraceError("Error : " & WaeEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw WaeEx
        End Try

    End Function


#End Region

End Class
