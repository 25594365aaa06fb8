' Drives one PowerPoint exercise through six numbered steps: PreInit checks the environment and
' saves user settings, Init copies the exercise file into the personal folder and opens it,
' InitComplete tags shapes and records baselines, PreTest checks that the user has not broken the
' document's structure, Test grades the formatting of one word on slides 3 to 5, and TestComplete
' restores settings and closes files. Fields carry state between the steps: saved user parameters
' go from PreInit to TestComplete, paragraph counts and master shape counts recorded in
' InitComplete are compared in PreTest, and shape states, word positions and the custom layout
' handed to PreTest helpers are read again in Test and CheckMask. Each step returns the first
' non-Ok ready state it meets, rethrows WindowsApplicationException unchanged and wraps any other
' exception with its own number from enuExceptionNumber.
Imports TraceHelp = Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.TraceHelp
Imports Common = Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.Common
Imports Tag = Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.Tag
Imports Jalralor.Editions.Common.Exceptions
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms

''' <summary>
''' Each step override does its own work first and, when nothing failed, returns the base
''' implementation's result, so the base class has the last word on the ready state.
''' </summary>
Friend Class AU2x5211
    Inherits AssignedUnitModel

    ''' <summary>
    ''' User settings captured in PreInit; Init passes them to SaveParamPresentation and FinalTasks,
    ''' and TestComplete restores from them, so PreInit has to run before the other steps.
    ''' </summary>
    Private pioUserParameters As AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Shape states for the tagged shape on slides 3, 4 and 5. The only code here that hands them
    ''' out is the TagShapeOk calls in PreTest; the paragraph checks and Test read their ShapeIndex,
    ''' which throws on Nothing if PreTest has not run.
    ''' </summary>
    Private oShapeStateJALRALOR2_3 As Tag.ShapeState
    Private oShapeStateJALRALOR2_4 As Tag.ShapeState
    Private oShapeStateJALRALOR2_5 As Tag.ShapeState
    ''' <summary>
    ''' Positions of the checked word on slides 3, 4 and 5. They are only passed to IsWordOK in
    ''' PreTest before Test and CompareTextFormat use them as the word index inside paragraph 3.
    ''' </summary>
    Private iWordPos1 As Integer
    Private iWordPos2 As Integer
    Private iWordPos3 As Integer
    ''' <summary>
    ''' Paragraph counts of shape 2 on slides 3, 4 and 5, taken in InitComplete after setup and
    ''' compared against the current counts in PreTest.
    ''' </summary>
    Private iNumberParagraph3 As Integer
    Private iNumberParagraph4 As Integer
    Private iNumberParagraph5 As Integer
    ''' <summary>
    ''' Baselines for the slide master check: the shape count from TagDesignSM and the value from
    ''' TagSlideMasterLayout, both set in InitComplete and handed to IsSlideMasterOK in PreTest.
    ''' </summary>
    Private iShapeCount As Integer = 0
    Private iShapeLayout As Integer = 0
    ''' <summary>
    ''' Helpers created once per instance. TestComplete sets them to Nothing in its Finally, so
    ''' InitComplete cannot run again on the same instance without failing on oTag or oCommon.
    ''' </summary>
    Private oCommon As New Tools.Common
    Private oTag As New Tag
    ''' <summary>
    ''' Starts as Nothing and is handed to IsSlideMasterOK, then to CheckMask, which reads its
    ''' Shapes; if it is still Nothing there, CheckMask fails with the wrapped CheckMask error.
    ''' </summary>
    Private oCustomLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout = Nothing

    ''' <summary>
    ''' Numbers put on the wrapped exception by each method's general Catch, one per method, so a
    ''' logged error shows which stage failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5211_PreInit_Error = 2214380
        AU2x5211_Init_Error = 2214381
        AU2x5211_InitComplete_Error = 2214382
        AU2x5211_PreTest_Error = 2214383
        AU2x5211_Test_Error = 2214384
        AU2x5211_TestComplete_Error = 2214385
        AU2x5211_CompareTextFormat_Error = 2214401
        AU2x5211_CheckMask_Error = 2214853
    End Enum

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    'Paths to source and destination folder
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' pioPaths is not declared in this class. Because the property uses Shadows, code
            ' holding a base-typed reference reaches the base member, not this one.
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "Step 1 - PreInitialisation"

    '----------------------------------------------------------------------
    '   PreInit                                  Step 1 - Check the environment 
    '                                                     and save parameters
    '----------------------------------------------------------------------
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Each check returns a ready state and the method stops at the first one that isn't Ok, so
        ' a later check can assume the earlier conditions hold; only when all pass does the base
        ' PreInit decide the final state.
        Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")


        Try

            ' Runs first so the exercise resources are in place before the installation and dialog
            ' checks use them.
            oReadyState = My.Component.PreInit.initAU(MyBase.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            ' Is the application installed ?
            oReadyState = My.Component.PreInit.isApplicationInstalled(MyBase.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oReadyState
            End If

            ' Isn't there any dialog box opened ?
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(MyBase.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oReadyState
            End If

            'close all powerpoint, Office updates, and Mediaplus files in Jalralor folders that could be left open, 
            'because of an uncomplete previous exercise (or abort of MediaPlus.exe)
            My.Component.PreInit.CommonTasks(MyBase.Resources.ApplicationProcessName, MyBase.Resources, Paths)

            'Register user preferences and set display preferences
            pioUserParameters = My.Component.PreInit.SaveParamApplication(MyBase.Resources)

        Catch oEx As WindowsApplicationException

            ' A WindowsApplicationException already carries an error number, so it is rethrown
            ' with a bare Throw, which keeps the original stack trace. This Catch has to stay
            ' above the general one, or it would never be reached.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw

        Catch ex As Exception

            ' Any other exception is wrapped so callers always get a WindowsApplicationException
            ' with this step's number and the original kept as InnerException.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5211_PreInit_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw oEx

        End Try


        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when every check above returned Ok and no exception occurred.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Step 2 - Initialisation"

    ''' <summary>
    ''' Copies the exercise file from the source folder into the user's personal folder, opens the
    ''' copy in PowerPoint and stores the presentation settings; PreInit must have filled
    ''' pioUserParameters first.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim sFilePathSource As String

        Dim oFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try
            oFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()

            'Create source and destination from base class (Component.Method)
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            ' PreTest rebuilds the same path from Paths and File_DestinationName_1 to find the
            ' open presentation, so this folder and file name must match what PreTest uses.
            oFolderInfos.DestinationFolder = Paths.FullPersonalPath(MyBase.Resources)

            'Create a source and destination file
            oFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(MyBase.Resources.GetStringValue("File_SourceName_1"), _
                                                MyBase.Resources.GetStringValue("File_DestinationName_1"))

            'Add a source and destination file to  the FileInfosList list
            oFolderInfos.FileInfosList.Add(oFileInfos)

            'Copy file (the last boolean specifies whether the destination file is overwritten)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)

            ' Activate Powerpoint
            My.Component.ApplicationManager.Application.Activate()
            ' Open the file in Powerpoint application 
            sFilePathSource = System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, MyBase.Resources.GetStringValue("File_DestinationName_1")))
            ' GetFullPath turns the combined folder and file name into an absolute path. The three
            ' flags open the copy writable, under its own name and in a visible window.
            oPres = My.Component.ApplicationManager.Application.Presentations.Open(sFilePathSource, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            ' Maximize the powerpoint main window
            If Not oPres Is Nothing Then
                ' Only when the open returned a presentation; a failed open is left for later
                ' steps to report.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'save current user preferences
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'common actions
            My.Component.Init.FinalTasks(MyBase.Resources, Paths, pioUserParameters)

        Catch oEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw


        Catch ex As Exception

            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5211_Init_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw oEx

        Finally

            ' Drops the local references to COM objects on every exit path so they can be
            ' collected.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oPres = Nothing

        End Try


        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        ' Reached only when no exception occurred.
        Return MyBase.Init()
    End Function

#End Region

#Region "Step 3 - Post-initialisation"

    '----------------------------------------------------------------------
    '   InitComplete                              Step 3 - Set up
    '----------------------------------------------------------------------
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Prepares the opened presentation for grading and records the baselines PreTest and Test
        ' compare against: tags on slides 3 to 5, the slide master and layout counts, kerning on
        ' the target word and paragraph counts, then saves the file.
        Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oTextFrame2 As Microsoft.Office.Interop.PowerPoint.TextFrame2 = Nothing
        Dim iStartPosWord1 As Integer

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try

            ' Works on whichever presentation is active, which Init has just opened and maximized.
            oPres = My.Component.ApplicationManager.Application.ActivePresentation
            My.Component.InitComplete.CommonTasks(oPres)

            'optionnal method this method set input focus on window
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 3, True)

            ' Tags slides 3, 4 and 5, the three slides whose tagged shapes PreTest locates and
            ' Test grades.
            My.Component.InitComplete.TagShapes(oPres, 3, False)
            My.Component.InitComplete.TagShapes(oPres, 4, False)
            My.Component.InitComplete.TagShapes(oPres, 5, False)
            'Retrieve number of shape on the slide master of slide
            iShapeCount = oTag.TagDesignSM(oPres, 0)
            ' Finds, in master 1, the layout with the same name as slide 3's layout and records a
            ' baseline value from it for IsSlideMasterOK.
            iShapeLayout = oTag.TagSlideMasterLayout(oCommon.GetMasterCustomLayout(oPres.Slides.Item(3).CustomLayout.Name, oPres, 1))


            ' Setup reads shape 2 by position; the later steps use the ShapeIndex reported for the
            ' tagged shape instead.
            oTextFrame2 = My.Component.ApplicationManager.Application.ActivePresentation.Slides.Item(3).Shapes.Item(2).TextFrame2

            ' The position is searched over the whole text range of the shape, so it counts words
            ' from the start of the text, not from the start of a paragraph.
            iStartPosWord1 = oCommon.GetTextPosition(oTextFrame2.TextRange, MyBase.Resources.GetStringValue("Var_WordCopy1"), 1)

            ' Test later requires kerning 11 on the graded word; e.g. if the word ends up with
            ' kerning 0 after the user's edits, Test returns response A.
            oTextFrame2.TextRange.Words(iStartPosWord1).Font.Kerning = 11

            'get the number of paragraph
            iNumberParagraph3 = oPres.Slides.Item(3).Shapes(2).TextFrame.TextRange.Paragraphs.Count
            ' Slides 4 and 5 are counted the same way, from shape 2's text through the TextFrame
            ' API.
            iNumberParagraph4 = oPres.Slides.Item(4).Shapes(2).TextFrame.TextRange.Paragraphs.Count
            iNumberParagraph5 = oPres.Slides.Item(5).Shapes(2).TextFrame.TextRange.Paragraphs.Count

            ' Runs PowerPoint's Save command so the tags and the kerning change are stored in the
            ' file before the user starts.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' Its state is returned as is when not Ok; otherwise the base InitComplete decides.
            oReadyState = My.Component.InitComplete.FinalTasks(MyBase.Resources, Paths)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return oReadyState
            End If

        Catch oEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw


        Catch ex As Exception

            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5211_InitComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw oEx

        Finally

            ' Drops the COM references on every exit path, including when an exception is
            ' rethrown.
            oPres = Nothing
            oTextFrame2 = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete

    End Function

#End Region

#Region "Step 4 - PreTest"

    '----------------------------------------------------------------------
    '   PreTest                          Step 4 - Check document has changed
    '----------------------------------------------------------------------
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Stops at the first failing check, in an order where each relies on the previous ones:
        ' the presentation exists, is active and tagged, has five slides, then the tagged shapes,
        ' paragraph counts, words and masters are checked before grading.
        Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState


        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try

            ' Runs before the application is activated, so a non-Ok state here leaves the focus
            ' unchanged.
            oReadyState = My.Component.PreTest.CommonTasks(MyBase.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            'Giveing input focus to the application
            My.Component.ApplicationManager.Activate(False)

            ' Check presentation is open
            oReadyState = My.Component.PreTest.GetPresentation(MyBase.Resources, oPres, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullPersonalPath(MyBase.Resources), MyBase.Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Check if presentation is active
            oReadyState = My.Component.PreTest.IsPresentationActive(MyBase.Resources, oPres)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If
            ' Check that current presentation contains JALRALOR Tag
            oReadyState = My.Component.PreTest.TagOk(MyBase.Resources, oPres)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Check if presentation contains x slides
            oReadyState = My.Component.PreTest.SlidesOk(MyBase.Resources, oPres, 5)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Check shape 2 exists on slide 3 and is the shape from tag JALRALOR2
            oReadyState = My.Component.PreTest.TagShapeOk(MyBase.Resources, oPres, 3, "JALRALOR2", oShapeStateJALRALOR2_3, False)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Check shape 2 exists on slide 4 and is the shape from tag JALRALOR2
            oReadyState = My.Component.PreTest.TagShapeOk(MyBase.Resources, oPres, 4, "JALRALOR2", oShapeStateJALRALOR2_4, False)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Check shape 2 exists on slide 5 and is the shape from tag JALRALOR2
            oReadyState = My.Component.PreTest.TagShapeOk(MyBase.Resources, oPres, 5, "JALRALOR2", oShapeStateJALRALOR2_5, False)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Check that the number of paragraph hasn't changed on slide 3
            oReadyState = My.Component.PreTest.IsNumberparagraphOK(MyBase.Resources, oPres, 3, oShapeStateJALRALOR2_3.ShapeIndex, iNumberParagraph3)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Check that the number of paragraph hasn't changed on slide 4
            oReadyState = My.Component.PreTest.IsNumberparagraphOK(MyBase.Resources, oPres, 4, oShapeStateJALRALOR2_4.ShapeIndex, iNumberParagraph4)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Check that the number of paragraph hasn't changed on slide 5
            oReadyState = My.Component.PreTest.IsNumberparagraphOK(MyBase.Resources, oPres, 5, oShapeStateJALRALOR2_5.ShapeIndex, iNumberParagraph5)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' check word not deleted on slide 3
            oReadyState = My.Component.PreTest.IsWordOK(MyBase.Resources, oPres, 3, 2, 3, MyBase.Resources.GetStringValue("Var_WordCopy1"), iWordPos1)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' check word not deleted on slide 4
            oReadyState = My.Component.PreTest.IsWordOK(MyBase.Resources, oPres, 4, 2, 3, MyBase.Resources.GetStringValue("Var_WordCopy1"), iWordPos2)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' check word not deleted on slide 5
            oReadyState = My.Component.PreTest.IsWordOK(MyBase.Resources, oPres, 5, 2, 3, MyBase.Resources.GetStringValue("Var_WordCopy2"), iWordPos3)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            'Check the presence of shape of the slide master on the current slide
            oReadyState = My.Component.PreTest.IsSlideMasterOK(MyBase.Resources, oPres, iShapeCount, 3, 5, oCustomLayout, iShapeLayout)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            'Check the font size was not changed on the layout or the slide master
            oReadyState = CheckMask(MyBase.Resources, oPres, oCustomLayout)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

        Catch oEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw


        Catch ex As Exception

            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5211_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw oEx

        Finally

            ' Drops the presentation reference; the shape states and word positions stay in the
            ' fields for Test.
            oPres = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest

    End Function

#End Region

#Region "Step 5 - Test"

    '----------------------------------------------------------------------
    '   Test                                         
    '----------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Grades the word in paragraph 3 of the tagged shape on slides 3, 4 and 5. Slide 3 must
        ' carry the new font and size with no bold, italic, shadow or underline and kerning 11;
        ' slides 4 and 5 must then match slide 3. The first failure sets score 0 with response A,
        ' B or C; all passing gives 100.
        Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oTextFrame21 As Microsoft.Office.Interop.PowerPoint.TextFrame2 = Nothing
        Dim oTextFrame22 As Microsoft.Office.Interop.PowerPoint.TextFrame2 = Nothing
        Dim oTextFrame23 As Microsoft.Office.Interop.PowerPoint.TextFrame2 = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        ' A new Result replaces whatever the caller passed in, so the caller never sees a stale
        ' score.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        ' Read outside the Try, so an exception here reaches the caller without being wrapped and
        ' without the closing trace.
        oPres = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            'retrieve format of text of word 1
            oTextFrame21 = oPres.Slides.Item(3).Shapes(oShapeStateJALRALOR2_3.ShapeIndex).TextFrame2
            ' VB's Or evaluates every operand, so all seven properties are read even after one
            ' fails. CSng parses the resource with the current culture, so a size written with a
            ' decimal point reads differently where the comma is the separator.
            If oTextFrame21.TextRange.Paragraphs(3).Words(iWordPos1).Font.Name <> MyBase.Resources.GetStringValue("Var_NewFont") Or _
                    oTextFrame21.TextRange.Paragraphs(3).Words(iWordPos1).Font.Size <> CSng(MyBase.Resources.GetStringValue("Var_NewSize")) Or _
                    oTextFrame21.TextRange.Paragraphs(3).Words(iWordPos1).Font.Bold <> Microsoft.Office.Core.MsoTriState.msoFalse Or _
                    oTextFrame21.TextRange.Paragraphs(3).Words(iWordPos1).Font.Italic <> Microsoft.Office.Core.MsoTriState.msoFalse Or _
                    oTextFrame21.TextRange.Paragraphs(3).Words(iWordPos1).Font.Shadow.Visible <> Microsoft.Office.Core.MsoTriState.msoFalse Or _
                    oTextFrame21.TextRange.Paragraphs(3).Words(iWordPos1).Font.UnderlineStyle <> Microsoft.Office.Core.MsoTextUnderlineType.msoNoUnderline Or _
                    oTextFrame21.TextRange.Paragraphs(3).Words(iWordPos1).Font.Kerning <> 11 Then
                ' A wrong answer is a grading outcome, not an error, so the ready state stays Ok
                ' and only the score and message carry the result.
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Slide 4 is only compared when slide 3 already passed, so response B means slide 3 is
            ' right but slide 4 differs from it.
            oTextFrame22 = oPres.Slides.Item(4).Shapes(oShapeStateJALRALOR2_4.ShapeIndex).TextFrame2
            'check that format is applied after the new value
            If CompareTextFormat(oTextFrame21, oTextFrame22, 3, 3, iWordPos1, iWordPos2) = False Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Same comparison for slide 5, against slide 3's word; it also checks fill colour,
            ' which the slide 3 check does not fix.
            oTextFrame23 = oPres.Slides.Item(5).Shapes(oShapeStateJALRALOR2_5.ShapeIndex).TextFrame2
            'check that format is applied after the new value
            If CompareTextFormat(oTextFrame21, oTextFrame23, 3, 3, iWordPos1, iWordPos3) = False Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when slide 3 matches the expected format and slides 4 and 5 both match
            ' slide 3.
            result.Score = 100
            result.Message = MyBase.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw


        Catch ex As Exception

            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5211_Test_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw oEx

        Finally

            oPres = Nothing
            oTextFrame21 = Nothing
            oTextFrame22 = Nothing
            oTextFrame23 = Nothing

        End Try

        ' Reached after a full score; the three failure paths return earlier with their own trace.
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "Step 6 - Post Test"

    '----------------------------------------------------------------------
    '   TestComplete                         Step 6 - Close document if OK
    '----------------------------------------------------------------------
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Cleans up after grading: on a non-Ok state from CommonTasks it returns early, otherwise
        ' it restores settings, closes files and runs the final tasks, returning the first state
        ' that isn't Ok.
        Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            oReadyState = My.Component.TestComplete.CommonTasks(MyBase.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Files in the Jalralor folders are closed only when CommonTasks reports an
                ' error. Any other non-OK state is returned as it came.
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim ReadyStateCloseFiles As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(MyBase.Resources), Paths.FullTemplatePath(MyBase.Resources), MyBase.Resources)
                    ' A failure while closing the files takes precedence over the original state.
                    If ReadyStateCloseFiles.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return ReadyStateCloseFiles
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

            'Common Actions
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(MyBase.Resources, 1)
            oReadyState = My.Component.TestComplete.CloseOtherFiles(MyBase.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If
            ' Application settings are restored only after the working file and other files are
            ' closed, the reverse of saving, where PreInit saved application settings before Init
            ' saved presentation settings.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
            ' Closes any file still open in the personal and template folders, the same cleanup
            ' the error path above runs.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(MyBase.Resources), Paths.FullTemplatePath(MyBase.Resources), MyBase.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If
            ' Its state is returned as is when not Ok; otherwise the base TestComplete decides.
            oReadyState = My.Component.TestComplete.FinalTasks(MyBase.Resources, Paths)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

        Catch oEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw


        Catch ex As Exception

            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5211_TestComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw oEx
        Finally
            ' Cleared on every exit path, including exceptions, so these fields are not reused by
            ' a later run on this instance.
            oShapeStateJALRALOR2_3 = Nothing
            oShapeStateJALRALOR2_4 = Nothing
            oShapeStateJALRALOR2_5 = Nothing
            oCommon = Nothing
            oTag = Nothing
            oCustomLayout = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        Return MyBase.TestComplete
    End Function
#End Region

    ''' <summary>
    ''' Returns True only when the word at iWordPos1 in paragraph iParagraph1 of the first frame and
    ''' the word at iWordPos2 in paragraph iParagraph2 of the second share font name, size, bold,
    ''' italic, shadow visibility, underline style, fill colour and kerning. Indices are 1-based as
    ''' in Office collections, and an index past the end raises an exception that is wrapped with
    ''' the CompareTextFormat number.
    ''' </summary>
    Private Function CompareTextFormat(ByVal oTextFrame1 As Microsoft.Office.Interop.PowerPoint.TextFrame2, ByVal oTextFrame2 As Microsoft.Office.Interop.PowerPoint.TextFrame2, ByVal iParagraph1 As Integer, ByVal iParagraph2 As Integer, ByVal iWordPos1 As Integer, ByVal iWordPos2 As Integer) As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString(), "CompareTextFormat")

        Try
            ' Or evaluates all eight comparisons; any single difference gives False. Example: both
            ' words in Arial 20 but one with kerning 11 and the other 0 returns False.
            If oTextFrame1.TextRange.Paragraphs(iParagraph1).Words(iWordPos1).Font.Name <> oTextFrame2.TextRange.Paragraphs(iParagraph2).Words(iWordPos2).Font.Name Or _
                    oTextFrame1.TextRange.Paragraphs(iParagraph1).Words(iWordPos1).Font.Size <> oTextFrame2.TextRange.Paragraphs(iParagraph2).Words(iWordPos2).Font.Size Or _
                     oTextFrame1.TextRange.Paragraphs(iParagraph1).Words(iWordPos1).Font.Bold <> oTextFrame2.TextRange.Paragraphs(iParagraph2).Words(iWordPos2).Font.Bold Or _
                     oTextFrame1.TextRange.Paragraphs(iParagraph1).Words(iWordPos1).Font.Italic <> oTextFrame2.TextRange.Paragraphs(iParagraph2).Words(iWordPos2).Font.Italic Or _
                     oTextFrame1.TextRange.Paragraphs(iParagraph1).Words(iWordPos1).Font.Shadow.Visible <> oTextFrame2.TextRange.Paragraphs(iParagraph2).Words(iWordPos2).Font.Shadow.Visible Or _
                     oTextFrame1.TextRange.Paragraphs(iParagraph1).Words(iWordPos1).Font.UnderlineStyle <> oTextFrame2.TextRange.Paragraphs(iParagraph2).Words(iWordPos2).Font.UnderlineStyle Or _
                     oTextFrame1.TextRange.Paragraphs(iParagraph1).Words(iWordPos1).Font.Fill.ForeColor.RGB <> oTextFrame2.TextRange.Paragraphs(iParagraph2).Words(iWordPos2).Font.Fill.ForeColor.RGB Or _
                     oTextFrame1.TextRange.Paragraphs(iParagraph1).Words(iWordPos1).Font.Kerning <> oTextFrame2.TextRange.Paragraphs(iParagraph2).Words(iWordPos2).Font.Kerning Then
                ' False means the formats differ; the caller turns it into a score of 0, not an
                ' error.
                TraceHelp.FinTrace(Me.GetType.ToString(), "CompareTextFormat", "False")
                Return False
            End If

            TraceHelp.FinTrace(Me.GetType.ToString(), "CompareTextFormat", "True")
            Return True

        Catch oEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "CompareTextFormat")
            Throw


        Catch ex As Exception

            ' Wrapped so the caller's own WindowsApplicationException catch rethrows it unchanged
            ' with this method's number.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la fonction CompareTextFormat", ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5211_CompareTextFormat_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "CompareTextFormat")
            Throw oEx

        End Try

    End Function

#Region "Check masque layout"

    '----------------------------------------------------------------------
    '      check if the new font size was applied on the layout or the slide master
    '----------------------------------------------------------------------
    Private Function CheckMask(ByVal oResources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal oCustomLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Detects a target size set on the layout or slide master rather than on the slides
        ' themselves, and returns a warning state that shows a message box and waits for the user
        ' instead of grading.
        Dim oMessageBoxContent As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

        TraceHelp.DebutTrace(Me.GetType.ToString(), "CheckMask")

        Try
            ' The message is prepared before the check, so both the warning and the Ok result
            ' carry the same content.
            With oMessageBoxContent
                .Message = oResources.GetStringValue("General_Message_N")
                .Title = oResources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Exclamation
            End With

            ' Check font size existence
            If oCustomLayout.Shapes.Item(2).TextFrame2.TextRange.Paragraphs(2).Font.Size = CSng(MyBase.Resources.GetStringValue("Var_NewSize")) Or _
                    oPresentation.SlideMaster.TextStyles(Microsoft.Office.Interop.PowerPoint.PpTextStyleType.ppBodyStyle).Levels(2).Font.Size = CSng(MyBase.Resources.GetStringValue("Var_NewSize")) Then

                ' Reached when paragraph 2 of the layout's shape 2 or level 2 of the master's body
                ' style already has the target size. Example: with Var_NewSize at 20, CSng gives
                ' 20.0, and a level-2 body style of 20 pt lands here.
                TraceHelp.FinTrace(Me.GetType.ToString(), "CheckMask", "ShowDialogAndStartAgain")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMessageBoxContent)

            End If

            ' Ok also carries the message content; PreTest only checks the state and continues.
            TraceHelp.FinTrace(Me.GetType.ToString(), "CheckMask", "OK")
            Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok, oMessageBoxContent)

        Catch oEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "CheckMask")
            Throw

        Catch ex As Exception

            ' Wrapped with the CheckMask number so PreTest's own catch rethrows it unchanged.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckLayout", ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5211_CheckMask_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "CheckMask")
            Throw oEx

        End Try

    End Function

#End Region

End Class
