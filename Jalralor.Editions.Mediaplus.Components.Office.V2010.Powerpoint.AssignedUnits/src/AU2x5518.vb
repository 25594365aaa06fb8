' Grades one PowerPoint exercise through six lifecycle phases: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. PreInit saves application settings into pioUserParameters, Init
' copies the source file into the working folder and opens it, and InitComplete tags slide 2,
' records a paragraph count and saves the file. PreTest reopens the working copy, checks that it
' can still be graded and stores the ShapeState of the two tagged shapes. Test uses the JALRALOR2
' state to inspect slide 2's animation and writes a score and message into result, returning Ok
' whenever it finishes. TestComplete restores the saved settings, closes the Office files and
' clears both shape states, so PreTest must run again before the next Test.
Imports System.Runtime.InteropServices
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports ppt = Microsoft.Office.Interop.PowerPoint
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.Tag

''' <summary>
''' Each phase override ends with the base implementation's result only when all of its own steps
''' pass. An early exit returns the helper's ReadyState without calling the base.
''' </summary>
Friend Class AU2x5518
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Filled in PreInit by SaveParamApplication and passed to SaveParamPresentation in Init.
    ''' InitComplete stores the slide 2 paragraph count in NumberParagraph for PreTest's paragraph
    ''' check. TestComplete restores presentation and application settings from it.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Both are handed to TagShapeOk in PreTest and set to Nothing in TestComplete's Finally block,
    ''' whether or not TestComplete succeeds.
    ''' </summary>
    Private oShapeStateJALRALOR1 As ShapeState
    Private oShapeStateJALRALOR2 As ShapeState

#Region " Properties "

    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the base field pioPaths, cast to Component.Paths. That cast makes the
    ''' indexed form Paths(Resources), the folder files are copied into, and FullTemplatePath
    ''' reachable here.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#End Region


    ''' <summary>
    ''' These numbers are set only when a phase wraps an unexpected exception. A
    ''' WindowsApplicationException is rethrown as is, keeping the number given where it was raised.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5518_PreInit_Error = 2214692
        AU2x5518_Init_Error = 2214693
        AU2x5518_InitComplete_Error = 2214694
        AU2x5518_PreTest_Error = 2214695
        AU2x5518_Test_Error = 2214696
        AU2x5518_TestComplete_Error = 2214697
    End Enum

#Region " Pre-Init "

    ''' <summary>
    ''' Runs three readiness checks in order and returns the first non-Ok result: unit
    ''' initialisation, application installed and dialog box closed. Common tasks and saving the
    ''' application settings happen only after all three pass.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Dim oReady As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            '**********************************
            '* Initialisation de l'application
            '**********************************

            oReady = My.Component.PreInit.initAU(Resources)
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReady
            End If

            '**********************************
            '* Vérification de l'installation des applications
            '**********************************

            oReady = My.Component.PreInit.isApplicationInstalled(Resources)
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReady
            End If

            '**********************************
            '* Vérification que la boîte de dialogue est fermée
            '**********************************

            oReady = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReady
            End If

            '**********************************
            '* Self initialisation
            '**********************************

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            '**********************************
            '* Self initialisation : variables spécifiques à l'activité 
            '**********************************

            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' The original exception stays as the inner exception. The wrapper carries this
            ' phase's error number and is logged before being thrown, so the trace shows which
            ' phase failed.
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            With AppEx
                .ErrorNumber = enuExceptionNumber.AU2x5518_PreInit_Error
            End With
            Trace.TraceError("Error : " & AppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw AppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()
    End Function
#End Region

#Region " Init "

    ''' <summary>
    ''' Copies the file named by File_SourceName_1 into the working folder as
    ''' File_DestinationName_1, then opens that copy in PowerPoint and applies the
    ''' presentation-specific settings before FinalTasks.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim oFolders As FolderInfos
        Dim oFiles As FileInfos
        Dim oPresentation As ppt.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            '**********************************
            '* Préparation du scénario : copie des fichiers du dossier 'Template' vers le dossier 'Travail'
            '**********************************

            ' FileInfos
            oFolders = New FolderInfos
            oFolders.SourceFolder = Paths.SourceFilePath
            oFolders.DestinationFolder = Paths(Resources)

            ' Only one source/destination pair is listed, so the copy step handles a single
            ' presentation.
            oFiles = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            oFolders.FileInfosList.Add(oFiles)


            FileSystem.FileCopy(oFolders, False)

            '**********************************
            '* paramétrages Application/Document
            '**********************************

            ' Ouverture de la présentation
            My.Component.ApplicationManager.Application.Activate()
            ' Presentations.Open is called with ReadOnly False, Untitled False and WithWindow
            ' True. The copy therefore opens editable, under its own name, in a window that is
            ' then maximized if the open returned a presentation.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolders.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), False, False, True)
            If Not oPresentation Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ppt.PpWindowState.ppWindowMaximized

            '**********************************
            '* paramétrages Application/Document spécifiques
            '**********************************
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            '**********************************
            '* Engine Init
            '**********************************

            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            With AppEx
                .ErrorNumber = enuExceptionNumber.AU2x5518_Init_Error
            End With
            Trace.TraceError("Error : " & AppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw AppEx

        Finally
            ' Clears the local references on both success and failure. Nothing here closes the
            ' presentation, which the later phases reach through ActivePresentation.
            oFolders = Nothing
            oFiles = Nothing
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function


#End Region

#Region " Init Complete "

    ''' <summary>
    ''' Works on the active presentation, which is expected to be the copy Init opened.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim oReady As AssignedUnit.ReadyState
        Dim oPresentation As ppt.Presentation


        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            oPresentation = My.Component.ApplicationManager.Application.ActivePresentation
            My.Component.InitComplete.CommonTasks(oPresentation)

            My.Component.InitComplete.ActiveSlide(ppt.PpViewType.ppViewNormal, 2, True)

            ' Position des Shapes
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 2, False)

            ' Records how many paragraphs the second shape on slide 2 holds right after tagging.
            ' PreTest's IsNumberparagraphOK is given this value, so a four-bullet text box stores
            ' 4 and a later change in that count can be caught.
            pioUserParameters.NumberParagraph = My.Component.ApplicationManager.Application.ActivePresentation.Slides(2).Shapes(2).TextFrame.TextRange.Paragraphs().Count

            ' Runs the FileSave command so the tags and current state are written to the working
            ' copy on disk.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            oReady = My.Component.InitComplete.FinalTasks(Resources, Paths)

            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oReady
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            With AppEx
                .ErrorNumber = enuExceptionNumber.AU2x5518_InitComplete_Error
            End With
            Trace.TraceError("Error : " & AppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw AppEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

#End Region

#Region " Pre Test "

    ''' <summary>
    ''' Brings PowerPoint forward, gets the working copy by path and runs each check in order,
    ''' returning the first non-Ok result. The checks are: presentation active, tags intact,
    ''' SlidesOk with 8, both tagged shapes on slide 2, paragraph count, then animation visibility.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim oReady As AssignedUnit.ReadyState
        Dim oPresentation As ppt.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            '**********************************
            '* Self pre-test
            '**********************************
            oReady = My.Component.PreTest.CommonTasks(Resources)

            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            '**********************************
            '* Ouverture du document concerné
            '**********************************
            My.Component.ApplicationManager.Activate(False)

            ' The path is rebuilt exactly as in Init, from Paths(Resources) and
            ' File_DestinationName_1, so both phases point at the same copy.
            oReady = My.Component.PreTest.GetPresentation(Resources, oPresentation,
                                              System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources),
                                                                                                 Resources.GetStringValue(
                                                                                                     "File_DestinationName_1"))))

            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            oReady = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)

            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            '**********************************
            '* Vérification du positionnement des éléments du fichier Office
            '**********************************
            oReady = My.Component.PreTest.TagOk(Resources, oPresentation)

            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            oReady = My.Component.PreTest.SlidesOk(Resources, oPresentation, 8)

            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            ' Both tagged shapes are looked up on slide 2. Their states are kept in fields
            ' because Test and the paragraph check use the JALRALOR2 index.
            oReady = My.Component.PreTest.TagShapeOk(Resources, oPresentation, 2, "JALRALOR1", oShapeStateJALRALOR1, False)
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            oReady = My.Component.PreTest.TagShapeOk(Resources, oPresentation, 2, "JALRALOR2", oShapeStateJALRALOR2, False)
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            ' Must follow the JALRALOR2 tag check, because it uses the shape index taken from
            ' oShapeStateJALRALOR2.
            oReady = My.Component.PreTest.IsNumberparagraphOK(Resources, oPresentation, 2, oShapeStateJALRALOR2.ShapeIndex, pioUserParameters.NumberParagraph)
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            oReady = My.Component.PreTest.AnimationVisibleOk(Resources, oPresentation)

            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            With AppEx
                .ErrorNumber = enuExceptionNumber.AU2x5518_PreTest_Error
            End With
            Trace.TraceError("Error : " & AppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw AppEx
        Finally
            ' Only the local reference is dropped; the presentation stays open for Test.
            oPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region " Test "

    ''' <summary>
    ''' Grades slide 2 of the active presentation. It scans the main animation sequence once, then
    ''' applies the checks in a fixed order: B for effect counts, A or C for text build level, D for
    ''' advance time, E for a Hide after-effect. The first failing check sets score 0 with its
    ''' message and returns Ok; if none fail, the score is 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim oPresentation As ppt.Presentation = Nothing
        Dim MessageIncorrect As Boolean = False

        ' SlidesParagraph counts main-sequence effects whose shape has the Identite tag JALRALOR1,
        ' and Paragraph counts those tagged JALRALOR2.
        Dim SlidesParagraph As Int32 = 0
        Dim Paragraph As Int32 = 0
        Dim IndentLevel As Int32 = 0
        Dim IndentLevelTemp As Int32 = 0

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        result = New AssignedUnit.Result
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            For cpt As Int32 = 1 To oPresentation.Slides(2).TimeLine.MainSequence.Count
                ' Test reads oShapeStateJALRALOR2.ShapeIndex further down, so this method
                ' relies on PreTest having run first in the same attempt.
                If oPresentation.Slides(2).TimeLine.MainSequence(cpt).Shape.Tags.Item("Identite") = "JALRALOR1" Then
                    SlidesParagraph += 1
                End If
                If oPresentation.Slides(2).TimeLine.MainSequence(cpt).Shape.Tags.Item("Identite") = "JALRALOR2" Then
                    Paragraph += 1
                End If
                ' Any effect in the sequence with the Hide after-effect sets the flag, whichever
                ' shape it targets. The flag is only reported later, as response E.
                If oPresentation.Slides(2).TimeLine.MainSequence(cpt).EffectInformation.AfterEffect = ppt.MsoAnimAfterEffect.msoAnimAfterEffectHide Then
                    MessageIncorrect = True
                End If
            Next

            ' Exactly one main-sequence effect must target the JALRALOR1 shape and exactly
            ' four the JALRALOR2 shape. Counts of 1 and 3, or 2 and 4, both give response B.
            ' This check runs before the level checks, so a wrong effect count hides any level
            ' problem.
            If SlidesParagraph <> 1 Or Paragraph <> 4 Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' IndentLevel ends as the deepest indent among the JALRALOR2 shape's paragraphs. For
            ' example, levels 1, 2, 3, 2 give 3. Paragraph 1 seeds the maximum, so the loop's pass
            ' over it changes nothing.
            IndentLevel = oPresentation.Slides(2).Shapes(oShapeStateJALRALOR2.ShapeIndex).TextFrame.TextRange.Paragraphs(1).IndentLevel

            For cpt As Int32 = 1 To oPresentation.Slides(2).Shapes(oShapeStateJALRALOR2.ShapeIndex).TextFrame.TextRange.Paragraphs().Count
                IndentLevelTemp = oPresentation.Slides(2).Shapes(oShapeStateJALRALOR2.ShapeIndex).TextFrame.TextRange.Paragraphs(cpt).IndentLevel
                If IndentLevelTemp > IndentLevel Then IndentLevel = IndentLevelTemp
            Next

            ' The build level must equal that depth. A lower level, such as ppAnimateByFirstLevel
            ' (1) against depth 2, gives response A. ppAnimateByAllLevels is sent to A explicitly,
            ' because its enum value is larger than any level number and would otherwise land in
            ' the greater-than branch for C.
            If oPresentation.Slides(2).Shapes(oShapeStateJALRALOR2.ShapeIndex).AnimationSettings.TextLevelEffect < IndentLevel Or _
                oPresentation.Slides(2).Shapes(oShapeStateJALRALOR2.ShapeIndex).AnimationSettings.TextLevelEffect = ppt.PpTextLevelEffect.ppAnimateByAllLevels Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when TextLevelEffect is at least IndentLevel and not the all-levels
            ' value. For example, third level (3) against depth 2 gives response C, while equal
            ' values go on to the timing check.
            If oPresentation.Slides(2).Shapes(oShapeStateJALRALOR2.ShapeIndex).AnimationSettings.TextLevelEffect > IndentLevel Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Any nonzero automatic advance delay on the JALRALOR2 shape fails with response
            ' D.
            If oPresentation.Slides(2).Shapes(oShapeStateJALRALOR2.ShapeIndex).AnimationSettings.AdvanceTime <> 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Checked last, so a Hide after-effect gives response E only when the effect counts,
            ' build level and advance time are all right.
            If MessageIncorrect Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Every failing branch above sets 0, so 100 is reached only when all five checks pass.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            With AppEx
                .ErrorNumber = enuExceptionNumber.AU2x5518_Test_Error
            End With
            Trace.TraceError("Error : " & AppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw AppEx

        Finally
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region " Test Complete "

    ''' <summary>
    ''' Runs cleanup in order: common tasks, restore presentation settings, close working file 1,
    ''' close other files, restore application settings, close every file still open from the
    ''' working or template folder, then final tasks. Each ReadyState-returning step ends the phase
    ''' on a non-Ok result.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim oReady As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            '**********************************
            '* Paramétrages Application/Document Spécifique
            '**********************************
            oReady = My.Component.TestComplete.CommonTasks(Resources)

            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None from CommonTasks still closes the Office files in the working and
                ' template folders. The phase then returns None, or the close step's own result
                ' when that is not Ok. Any other non-Ok state is returned without closing
                ' anything.
                If oReady.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'on continue quand même meme si l'id existe pas
                    'la premiere fois l'id n'existe pas
                    oReady = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReady
                    End If
                End If


                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReady
            End If

            ' Pairs with SaveParamPresentation in Init. RestoreParamApplication further down pairs
            ' with SaveParamApplication in PreInit.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            '**********************************
            '* Paramétrages Application/Document
            '**********************************
            oReady = My.Component.TestComplete.CloseOtherFiles(Resources)

            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReady
            End If


            '**********************************
            '* Engine testComplete
            '**********************************
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'on controle si la présentation s'est bien fermée
            'on verifie qu'aucun fichier Office provenant d'jalralor ne reste ouvert
            oReady = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReady
            End If

            oReady = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReady
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            With AppEx
                .ErrorNumber = enuExceptionNumber.AU2x5518_TestComplete_Error
            End With
            Trace.TraceError("Error : " & AppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw AppEx
        Finally

            ' A Finally block runs after the early returns and the throws too. The shape indexes
            ' from this attempt are therefore always dropped, and a later Test has to wait for
            ' PreTest to refill them.
            oShapeStateJALRALOR1 = Nothing
            oShapeStateJALRALOR2 = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
