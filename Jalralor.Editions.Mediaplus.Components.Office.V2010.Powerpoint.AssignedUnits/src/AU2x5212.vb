' Grades a PowerPoint exercise: it copies a practice presentation into a working folder, records
' the text of four paragraphs in the second shape of slide 2, and later checks that those
' paragraphs end at indent levels 1, 2, 2, 2 in outline view without being reordered or retyped.
' The host calls the overridden phases in order: PreInit saves application settings into
' pioUserParameters, Init copies and opens the file, InitComplete snapshots the paragraphs and
' marks one word, PreTest validates the presentation and finds the JALRALOR2 shape, Test scores,
' and TestComplete restores settings and closes files. State moves between phases only through the
' member fields, so Test depends on InitComplete and PreTest having run on the same instance. Each
' phase rethrows WindowsApplicationException unchanged and wraps any other exception in one
' carrying that phase's number.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.My

''' <summary>
''' One instance carries the whole lifecycle; the fields below are written by earlier phases and
''' read by later ones, so the phases must not be reordered or run on separate instances.
''' </summary>
Friend Class AU2x5212
    Inherits AssignedUnitModel

#Region "enumération des numéros d'erreurs pour l'exception handling"
    ''' <summary>
    ''' Error numbers set on the WindowsApplicationException built when a phase hits an unexpected
    ''' exception; each phase uses only its own value, so a logged number identifies the phase.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5212_PreInit_Error = 2214402
        AU2x5212_Init_Error = 2214403
        AU2x5212_InitComplete_Error = 2214404
        AU2x5212_PreTest_Error = 2214405
        AU2x5212_Test_Error = 2214406
        AU2x5212_TestComplete_Error = 2214407
        ''' <summary>
        ''' CheckParagraphs has its own number, so a failure while reading paragraph text during
        ''' Test is reported under this value rather than under the Test number.
        ''' </summary>
        AU2x5212_CheckParagraphs_Error = 2214416
    End Enum
#End Region

#Region "déclaration des variables membres"
    ''' <summary>
    ''' Returned by SaveParamApplication in PreInit, then passed to the Init, PreTest and
    ''' TestComplete helpers; InitComplete also stores the original paragraph count of the target
    ''' shape in it.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' sParagraph1 to sParagraph4 hold the lowercase text of the first four paragraphs of the
    ''' target shape as it was when InitComplete ran; CheckParagraphs compares the current text
    ''' against them.
    ''' </summary>
    Private sParagraph1 As String
    Private sParagraph2 As String
    Private sParagraph3 As String
    Private sParagraph4 As String
    ''' <summary>
    ''' Captured in InitComplete from shape 2 of slide 2 and read again in Test for the kerning
    ''' check; TestComplete clears it.
    ''' </summary>
    Private oTextFrame As Microsoft.Office.Interop.PowerPoint.TextFrame2 = Nothing
    ''' <summary>
    ''' 1-based word index within oTextFrame of the word whose kerning InitComplete sets to 11.
    ''' </summary>
    Private iWordPosition As Integer = 0
    Private oShapeStateJALRALOR1 As Tools.Tag.ShapeState
    ''' <summary>
    ''' Filled by TagShapeOk in PreTest; its ShapeIndex is how Test and CheckParagraphs locate the
    ''' graded shape, even if it is no longer second on the slide.
    ''' </summary>
    Private oShapeStateJALRALOR2 As Tools.Tag.ShapeState
#End Region

#Region " Implémentation de la propriété Guid "
    Public Overloads Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' L'Assigned Unit ne fournit pas de GUID
            Return Nothing
        End Get
    End Property
#End Region

#Region " Implémentation d'une surcharge de la propriété Paths du Component "
    ''' <summary>
    ''' Exposes the base pioPaths field under its Component.Paths type; CType throws
    ''' InvalidCastException if the base field holds a Paths object of another type.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region

#Region " Implémentation de la fonction PreInit "
    ''' <summary>
    ''' Runs three readiness checks in order, stopping at the first non-OK state, then does the
    ''' common setup and saves the application settings that TestComplete later restores.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            'Cette méthode est appelée lors du chargement de l'assigned unit (False) 

            Dim oInitState As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Me.Resources)
            ' A non-OK state is handed back to the host as is; nothing has been saved yet, so
            ' there is nothing to undo.
            If oInitState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return oInitState
            End If

            ' Vérification que l'application demandée est installée
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' Vérification que les boites de dialogues sont fermées
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' Runs only after all three checks pass, so application settings are saved only when
            ' the unit is going to load.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Resources, Me.Paths)

            ' Opérations de sauvegardes spécifiques de l'assigned unit
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5212_PreInit_Error
            Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base implementation's state is the final result when every check passes.
        Return MyBase.PreInit()
    End Function

#End Region

#Region " Implémentation de la fonction Init "
    ''' <summary>
    ''' Copies the source presentation into the working folder, opens the copy in PowerPoint and
    ''' saves presentation settings; the object references are cleared in Finally on every exit
    ''' path.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oFolderInfos As Base.Component.FolderInfos
        Dim oFileInfos As Base.Component.FileInfos
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' Cette méthode de test est appelée lors du chargement de l'assigned unit (False) 
            oFolderInfos = New Base.Component.FolderInfos

            ' The copy reads from the source file path and writes to the folder given by
            ' Paths(Resources); PreTest and TestComplete rebuild the same folder from
            ' Paths(Resources), so these must stay consistent.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)
            ' The destination name from the File_DestinationName_1 resource is used again below to
            ' open the copy and in PreTest to find it, so both must name the same file.
            oFileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' The copy must finish before the Open call below, which reads the copied file.
            Base.Component.FileSystem.FileCopy(oFolderInfos, False)
            ApplicationManager.Application.Activate()
            ' Opens the copy with ReadOnly and Untitled off and WithWindow on, so the learner
            ' edits and saves the working file itself in a visible window.
            oPresentation = ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            ' The window is maximized only when Open returned a presentation; ActiveWindow is
            ' assumed to be that presentation's window.
            If Not oPresentation Is Nothing Then
                ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If
            ' SaveParamPresentation runs after the presentation is open, so it acts on that
            ' presentation; the return value of FinalTasks is not checked.
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, pioUserParameters)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5212_Init_Error
            Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw oException
        Finally
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region " Implémentation de la fonction InitComplete "
    ''' <summary>
    ''' Prepares the opened presentation for grading: tags slide 2, records the paragraph texts and
    ''' count, marks one word with a kerning value and saves the file, so Test can later tell what
    ''' the learner changed.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim oCommon As New Tools.Common
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'Cette méthode est appelée après l'initialisation de toutes les assigned units chargées. (True)
            oPresentation = ApplicationManager.Application.ActivePresentation
            My.Component.InitComplete.CommonTasks(oPresentation)

            ' Normal view is set here; Test later requires an outline pane, which the learner has
            ' to open.
            ApplicationManager.Application.ActiveWindow.ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal

            ' TagShapes tags the shapes on slide 2, which PreTest later looks up by the JALRALOR2
            ' tag.
            My.Component.InitComplete.TagShapes(oPresentation, 2, False)

            ' Clears any selection left by the tagging step before the shape text is read and
            ' edited.
            ApplicationManager.Application.ActiveWindow.Selection.Unselect()

            ' Texts are lowercased, so CheckParagraphs ignores changes in letter case when
            ' comparing.
            sParagraph1 = oPresentation.Slides(2).Shapes(2).TextFrame.TextRange.Paragraphs(1).Text.ToLower
            sParagraph2 = oPresentation.Slides(2).Shapes(2).TextFrame.TextRange.Paragraphs(2).Text.ToLower
            sParagraph3 = oPresentation.Slides(2).Shapes(2).TextFrame.TextRange.Paragraphs(3).Text.ToLower
            sParagraph4 = oPresentation.Slides(2).Shapes(2).TextFrame.TextRange.Paragraphs(4).Text.ToLower
            ' The third paragraph loses its last character before storage; CheckParagraphs later
            ' strips Chr(13) from all four stored strings and compares paragraph 3 against what
            ' remains.
            sParagraph3 = sParagraph3.Substring(0, sParagraph3.Length - 1)
            oTextFrame = oPresentation.Slides(2).Shapes(2).TextFrame2
            ' iWordPosition and oTextFrame are kept for Test, which uses them instead of
            ' oShapeStateJALRALOR2. They point at the shape that is second on slide 2 at this
            ' moment.
            iWordPosition = oCommon.GetTextPosition(oTextFrame.TextRange, sParagraph4, 1)
            ' Kerning 11 acts as an invisible marker on one word of the fourth paragraph: if the
            ' learner deletes and retypes that text, the new word will normally not carry 11, and
            ' Test answers with Html_Response_E.
            oTextFrame.TextRange.Words(iWordPosition).Font.Kerning = 11.0F
            ' PreTest's IsNumberparagraphOK compares the current count against this value, so the
            ' learner must not add or remove paragraphs.
            pioUserParameters.NumberParagraph = oPresentation.Slides(2).Shapes(2).TextFrame.TextRange.Paragraphs.Count

            ' Saves through the ribbon command so the kerning mark and tags are in the working
            ' file before the learner starts.
            ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' Only FinalTasks' state can stop this phase early; the earlier helper calls return
            ' nothing that is checked here.
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5212_InitComplete_Error
            Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oException
        Finally
            oPresentation = Nothing
            oCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region " Implémentation de la fonction PreTest "
    ''' <summary>
    ''' Runs before each Test and checks, in order, that the working presentation is open and
    ''' active, tagged, has the expected slides, and that the JALRALOR2 shape still has the recorded
    ''' paragraph count and word group; the first non-OK state is returned.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Activate(False) is called after CommonTasks succeeds and before the presentation is
            ' looked up.
            ApplicationManager.Activate(False)
            ' GetPresentation receives the same full path that Init opened and sets oPresentation
            ' for the checks that follow.
            oReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            oReadyState = My.Component.PreTest.TagOk(Resources, oPresentation)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' SlidesOk is given 5 as the expected slide count for this presentation.
            oReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 5)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' False is passed here as it was to TagShapes in InitComplete for slide 2.
            oReadyState = My.Component.PreTest.TagShapeOk(Resources, oPresentation, 2, "JALRALOR2", oShapeStateJALRALOR2, False)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Relies on TagShapeOk, just above, having filled oShapeStateJALRALOR2.
            oReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, oPresentation, 2, oShapeStateJALRALOR2.ShapeIndex, pioUserParameters.NumberParagraph)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Var_NumberWordInGroup is converted with CInt; a non-numeric resource value throws
            ' and is reported under the PreTest error number.
            oReadyState = My.Component.PreTest.MoreWordsOK(Resources, oPresentation, 2, oShapeStateJALRALOR2.ShapeIndex, Resources.GetStringValue("Var_GroupWord"), CInt(Resources.GetStringValue("Var_NumberWordInGroup")))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5212_PreTest_Error
            Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oException
        Finally
            oPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region " Implémentation de la fonction Test "
    ''' <summary>
    ''' Grades the learner's work by returning on the first failed condition with score 0 and a
    ''' specific Html_Response message, or 100 with the well-done message; every graded outcome
    ''' returns an OK ready state, and only unexpected errors throw.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim bActivePane As Boolean = False
        Dim oModification As ParagraphModification
        Dim oDocumentWindow As Microsoft.Office.Interop.PowerPoint.DocumentWindow = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' result is replaced before any check, so the caller never sees a value left from an
        ' earlier run.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            'Cette méthode appelée lors de la vérification du travail de l'apprenant
            If ApplicationManager.Application.Caption.StartsWith(Resources.GetBaseStringValue("Var_CaptionModeLecture")) = True Then

                ' A caption starting with the reading-mode text means the presentation cannot be
                ' edited in outline view, so it gets the same answer as a missing outline pane.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            Else
                Try
                    ' ActiveWindow throws a COMException when PowerPoint has no document window
                    ' open; that case is graded as Html_Response_A instead of being reported as an
                    ' error.
                    oDocumentWindow = ApplicationManager.Application.ActiveWindow
                Catch comEx As System.Runtime.InteropServices.COMException
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
                End Try

                ' Panes is a 1-based COM collection; one pane in outline view is enough, since the
                ' exercise must be done there.
                For iIndex As Integer = 1 To oDocumentWindow.Panes.Count
                    If oDocumentWindow.Panes.Item(iIndex).ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewOutline Then
                        bActivePane = True
                        Exit For
                    End If
                Next

                If bActivePane = False Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
                Else
                    oPresentation = ApplicationManager.Application.ActivePresentation

                    ' The shape is located through the index found by TagShapeOk in PreTest, not
                    ' by its original position.
                    oModification = CheckParagraphs(oPresentation, oShapeStateJALRALOR2.ShapeIndex)
                    ' Reordering without retyping gets Html_Response_D; for example, swapping
                    ' paragraphs 2 and 3 yields ModifOrderCount 2 and ModifTextCount 0.
                    If oModification.ModifOrderCount > 0 And oModification.ModifTextCount = 0 Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_D")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
                    End If

                    ' Paragraph 4 is checked on its own before the other three, so a wrong level
                    ' here gets Html_Response_B whatever paragraphs 1 to 3 look like.
                    If oPresentation.Slides(2).Shapes(oShapeStateJALRALOR2.ShapeIndex).TextFrame.TextRange.Paragraphs(4).IndentLevel <> 2 Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_B")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
                    End If

                    ' VB's And evaluates all three IndentLevel reads; the required layout is
                    ' paragraph 1 at level 1 and paragraphs 2 and 3 at level 2, otherwise
                    ' Html_Response_C.
                    If oPresentation.Slides(2).Shapes(oShapeStateJALRALOR2.ShapeIndex).TextFrame.TextRange.Paragraphs(1).IndentLevel = 1 _
                    And oPresentation.Slides(2).Shapes(oShapeStateJALRALOR2.ShapeIndex).TextFrame.TextRange.Paragraphs(2).IndentLevel = 2 _
                    And oPresentation.Slides(2).Shapes(oShapeStateJALRALOR2.ShapeIndex).TextFrame.TextRange.Paragraphs(3).IndentLevel = 2 Then

                        ' Correct levels still fail with Html_Response_E if any paragraph's text
                        ' changed or the marked word lost its kerning of 11, which catches the
                        ' layout being retyped rather than demoted.
                        If oModification.ModifTextCount > 0 Or (oTextFrame.TextRange.Words(iWordPosition).Font.Kerning <> 11.0F) Then
                            result.Score = 0
                            result.Message = Resources.GetStringValue("Html_Response_E")
                            TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
                        End If

                    Else
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_C")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
                    End If

                    ' Reached only with levels 1, 2, 2, 2, unchanged text and the kerning mark
                    ' intact; a reorder that also changed text passes the D check and is then
                    ' caught by the E check.
                    result.Score = 100
                    result.Message = Resources.HtmlWellDone

                End If
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5212_Test_Error
            Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw oException
        Finally
            oPresentation = Nothing
            oModification = Nothing
            oDocumentWindow = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
    End Function
#End Region

#Region " Implémentation de la fonction TestComplete "
    ''' <summary>
    ''' Restores settings and closes the working and other files in a fixed order, returning the
    ''' first non-OK state; Finally clears the fields Test relies on, on every exit including
    ''' exceptions.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim oReadyState As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Cette méthode est appelée lors du contrôle qualité. (False)
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' Any non-OK state from CommonTasks skips every restore step below and is returned to
            ' the caller.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                ' A Retry state gets one attempt to close the files in the Jalralor folders. If
                ' that attempt succeeds, Retry is still returned to the caller.
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' tentative de fermer le fichier qui est ouvert par le passage du clientTest
                    ' à la place du Player normal => pas de génération de log de test
                    ' concerne tous les assigned units qui ouvrent un fichier Jalralor.
                    Dim oCloseState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    ' Only a None state leads to the close attempt; when that attempt is OK, the
                    ' original state from CommonTasks is returned, not the close result.
                    If oCloseState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseState
                    End If

                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
            ' Opérations de restauration spécifiques de l'assigned unit
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            ' Presentation settings are restored before CloseWorkingFile, while the working
            ' presentation, file 1, is still open.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Ferme les autres fichiers contrôlés dans le TestComplete d'une assigned unit
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A failure here returns before RestoreParamApplication, so application settings stay
            ' as the exercise left them.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
            ' Application settings are restored only after the working and other files are closed.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' The same folder pair is used by the retry branch above; here it is reached only on
            ' the normal path.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Its state is returned only if non-OK; otherwise the base TestComplete's result is
            ' the final one.
            oReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5212_TestComplete_Error
            Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw oException
        Finally
            ' Test reads oTextFrame and oShapeStateJALRALOR2, so after this it needs a new
            ' InitComplete and PreTest.
            oTextFrame = Nothing
            ' oShapeStateJALRALOR1 is cleared along with the JALRALOR2 state.
            oShapeStateJALRALOR1 = Nothing
            oShapeStateJALRALOR2 = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Fonctions internes"
    ''' <summary>
    ''' Holds the two tallies from CheckParagraphs; New gives both counts 0.
    ''' </summary>
    Private Structure ParagraphModification
        ''' <summary>
        ''' ModifOrderCount counts positions whose original text now appears at another of the four
        ''' positions; ModifTextCount counts positions whose original text appears at none of them.
        ''' </summary>
        Dim ModifOrderCount As Integer
        Dim ModifTextCount As Integer
    End Structure

    ''' <summary>
    ''' Compares the current first four paragraphs of the graded shape, position by position, with
    ''' the texts captured in InitComplete; for each changed position it looks for that position's
    ''' original text at another position to decide between a move and an edit. Paragraphs past the
    ''' fourth are not compared.
    ''' </summary>
    Private Function CheckParagraphs(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal iShapeIndexJALRALOR2 As Integer) As ParagraphModification
        Dim sParagraph1Modif As String
        Dim sParagraph2Modif As String
        Dim sParagraph3Modif As String
        Dim sParagraph4Modif As String
        Dim oModification As New ParagraphModification

        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckParagraphs")
        Try

            ' Carriage returns are removed and text lowercased on both sides, so only the visible
            ' wording matters and a case change is not counted.
            sParagraph1Modif = oPresentation.Slides(2).Shapes(iShapeIndexJALRALOR2).TextFrame.TextRange.Paragraphs(1).Text.Replace(Chr(13), "").ToLower
            sParagraph2Modif = oPresentation.Slides(2).Shapes(iShapeIndexJALRALOR2).TextFrame.TextRange.Paragraphs(2).Text.Replace(Chr(13), "").ToLower
            sParagraph3Modif = oPresentation.Slides(2).Shapes(iShapeIndexJALRALOR2).TextFrame.TextRange.Paragraphs(3).Text.Replace(Chr(13), "").ToLower
            sParagraph4Modif = oPresentation.Slides(2).Shapes(iShapeIndexJALRALOR2).TextFrame.TextRange.Paragraphs(4).Text.Replace(Chr(13), "").ToLower

            ' Stripping Chr(13) rewrites the stored fields themselves; repeating it on a later
            ' Test call changes nothing further.
            sParagraph1 = sParagraph1.Replace(Chr(13), "")
            sParagraph2 = sParagraph2.Replace(Chr(13), "")
            sParagraph3 = sParagraph3.Replace(Chr(13), "")
            sParagraph4 = sParagraph4.Replace(Chr(13), "")

            ' With originals a, b, c, d and current b, a, c, d: position 1 holds b, not a, and a
            ' is found at position 2, so order becomes 1; position 2 adds 1 more the same way,
            ' giving order 2 and text 0.
            If sParagraph1Modif <> sParagraph1 Then
                If sParagraph2Modif = sParagraph1 Or sParagraph3Modif = sParagraph1 Or sParagraph4Modif = sParagraph1 Then
                    oModification.ModifOrderCount = oModification.ModifOrderCount + 1
                Else
                    oModification.ModifTextCount = oModification.ModifTextCount + 1
                End If
            End If

            If sParagraph2Modif <> sParagraph2 Then
                If sParagraph1Modif = sParagraph2 Or sParagraph3Modif = sParagraph2 Or sParagraph4Modif = sParagraph2 Then
                    oModification.ModifOrderCount = oModification.ModifOrderCount + 1
                Else
                    oModification.ModifTextCount = oModification.ModifTextCount + 1
                End If
            End If

            If sParagraph3Modif <> sParagraph3 Then
                If sParagraph1Modif = sParagraph3 Or sParagraph2Modif = sParagraph3 Or sParagraph4Modif = sParagraph3 Then
                    oModification.ModifOrderCount = oModification.ModifOrderCount + 1
                Else
                    oModification.ModifTextCount = oModification.ModifTextCount + 1
                End If
            End If

            ' With originals a, b, c, d and current a, b, c, x: only position 4 differs and d is
            ' found nowhere else, giving order 0 and text 1. A position can count as a move even
            ' when the paragraph was also edited elsewhere.
            If sParagraph4Modif <> sParagraph4 Then
                If sParagraph1Modif = sParagraph4 Or sParagraph2Modif = sParagraph4 Or sParagraph3Modif = sParagraph4 Then
                    oModification.ModifOrderCount = oModification.ModifOrderCount + 1
                Else
                    oModification.ModifTextCount = oModification.ModifTextCount + 1
                End If
            End If

            ' Returns the structure by value; Test reads only the two counts.
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckParagraphs", "oModification")
            Return oModification

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckParagraphs")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckParagraphs", ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5212_CheckParagraphs_Error
            Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckParagraphs")
            Throw oException
        End Try

    End Function
#End Region

End Class
