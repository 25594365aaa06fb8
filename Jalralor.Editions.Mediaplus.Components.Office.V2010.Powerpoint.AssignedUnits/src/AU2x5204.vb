' Scores a user's edits to a PowerPoint presentation through the AssignedUnitModel phases PreInit,
' Init, InitComplete, PreTest, Test and TestComplete, which must run in that order because later
' phases read fields that earlier ones fill. PreInit saves the application settings, Init copies
' the exercise file into the working folder and opens it, and InitComplete tags slide 3 and
' records baselines in fields. PreTest checks the edited presentation against those baselines and
' fills the tagged shape state, the word position and the custom layout that Test and CheckLayout
' read. Test scores font sizes on the tagged shape, and TestComplete restores the settings and
' closes the files. Every phase rethrows known WindowsApplicationException errors unchanged and
' wraps any other exception with its own error number.
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core
Imports Jalralor.Editions.Mediaplus.Client

Friend Class AU2x5204
    Inherits AssignedUnitModel

#Region "Exception numerotation"

    ' Numéro d'identification des erreurs
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Members after PreInit_Error take consecutive values, so Init_Error is 2214110 and so on
        ''' up to TestComplete_Error at 2214114; CheckLayout_Error is set explicitly to 2214116, so
        ''' no member has the value 2214115.
        ''' </summary>
        AU2x5204_PreInit_Error = 2214109
        AU2x5204_Init_Error
        AU2x5204_InitComplete_Error
        AU2x5204_PreTest_Error
        AU2x5204_Test_Error
        AU2x5204_TestComplete_Error
        AU2x5204_CheckLayout_Error = 2214116
    End Enum

#End Region

#Region "Constructor"

    Public Sub New()
        'constructor obligatoire

    End Sub
#End Region

#Region "Properti"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Views pioPaths as Component.Paths, and the setter writes back to pioPaths, so both names
    ''' share one value. The class also calls it as Paths(Resources), through the default member of
    ''' Component.Paths, to get the working folder that Init copies into and that PreTest and
    ''' TestComplete build paths from.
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

#Region "Declaration var"
    ''' <summary>
    ''' Set by PreInit from SaveParamApplication, given presentation settings in Init and the
    ''' paragraph baseline in InitComplete, read by PreTest, and passed back in TestComplete to
    ''' restore both groups of settings; it stays Nothing if PreInit returns before the save step.
    ''' </summary>
    Dim pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the result of TagDesignSM from InitComplete and is passed to IsSlideMasterOK in
    ''' PreTest; it stays 0 until InitComplete has run.
    ''' </summary>
    Dim iShapeCount As Integer = 0
    ''' <summary>
    ''' Holds the result of TagSlideMasterLayout for the master layout that has the same name as
    ''' slide 3's layout; InitComplete computes it and IsSlideMasterOK in PreTest receives it.
    ''' </summary>
    Dim iShapeLayout As Integer = 0
    ''' <summary>
    ''' Passed to IsSlideMasterOK and then to CheckLayout, which reads Shapes(2) from it, so it must
    ''' hold a layout once IsSlideMasterOK returns Ok; TestComplete sets it back to Nothing.
    ''' </summary>
    Dim oCustomlayout As CustomLayout = Nothing
    ''' <summary>
    ''' TestComplete clears this state in its Finally block, so Test only works after a PreTest
    ''' whose TagShapeOk step passed.
    ''' </summary>
    Dim oShapeStateJALRALOR2_3 As Tools.Tag.ShapeState
    ''' <summary>
    ''' Passed to IsWordOK in PreTest; Test then uses it as a word index inside the third paragraph
    ''' of the tagged shape, so both must refer to the same text.
    ''' </summary>
    Dim iWordPos1 As Integer
#End Region

#Region "New Template Development"

    ''' <summary>
    ''' Runs the initAU, installation and dialog-box checks in that order and returns the first
    ''' state that is not Ok. Only when all three pass does it run the common pre-init tasks, store
    ''' the application settings in pioUserParameters for TestComplete to restore, and return the
    ''' base PreInit state.
    ''' </summary>
    Public Overloads Overrides Function PreInit() As Plugin.Base.AssignedUnit.ReadyState
        Dim oReadyState As Plugin.Base.AssignedUnit.ReadyState

        ' Trace *******************************************************
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try

            ' Init share variable
            oReadyState = My.Component.PreInit.initAU(Resources)
            If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

            ' Check Application is installed
            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace *******************************************************
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oReadyState
            End If

            ' Check if the dialog box is close
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace *******************************************************
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oReadyState
            End If

            ' Init pre initialization tasks
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            ' Save Application Parameters
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)


            ' Catch if Windows Unit known exception
        Catch objWinAppException As Common.Exceptions.WindowsApplicationException
            ' Trace *******************************************************
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' Rethrow to avoid double trace (in the catch all)
            Throw
        ptr_objFallBack:
            ' Catch if fall back error
        Catch objException As Exception

            ' Raise an error with the unexpected error encountered.
            Dim objAPPException As New Common.Exceptions.WindowsApplicationException(String.Format("Une erreur est survenue durant la phase de pré - initialisation de la classe : {0}", _
                                                                                                       Me.GetType.ToString()), _
                                                                                   objException)
            ' Any exception that is not a WindowsApplicationException is wrapped with
            ' PreInit_Error (2214109) and the class name, logged to Trace, the trace is ended, and
            ' the wrapper is thrown; known exceptions skip this and keep their own number.
            objAPPException.ErrorNumber = enuExceptionNumber.AU2x5204_PreInit_Error
            System.Diagnostics.Trace.TraceError(String.Format("Error : {0}", objAPPException.ToString))

            ' Trace *******************************************************
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw objAPPException


        End Try
        ' Trace *******************************************************
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' Reached only when all checks returned Ok and nothing was thrown; the base state is
        ' returned unchanged.
        Return MyBase.PreInit()

    End Function


    ''' <summary>
    ''' Copies the exercise file from Paths.SourceFilePath to the folder given by Paths(Resources),
    ''' with File_SourceName_1 as the source name and File_DestinationName_1 as the target name,
    ''' then opens the copy, maximises it and saves the presentation settings. PreTest later finds
    ''' the same copy by joining that folder and destination name again.
    ''' </summary>
    Public Overloads Overrides Function Init() As Plugin.Base.AssignedUnit.ReadyState

        ' Trace *******************************************************
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")


        Dim oFolderInfos As Plugin.Base.Component.FolderInfos = Nothing
        Dim oFileInfos As Plugin.Base.Component.FileInfos = Nothing

        Dim odocument As Presentation = Nothing

        Try

            ' Init FolderInfos (add file to copy to source folder)
            oFolderInfos = New Plugin.Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            ' The destination folder is also where the Open call below reads the copy from, so the
            ' two must stay the same.
            oFolderInfos.DestinationFolder = Paths(Resources)
            '$$-499-$$add the file to copy
            oFileInfos = New Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' Only one source and destination pair is added to the list that FileCopy receives.
            oFolderInfos.FileInfosList.Add(oFileInfos)
            '$$-499-$$
            ' Copy all files in the Dest folder
            Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)

            ' The Open call that follows passes ReadOnly and Untitled as msoFalse and WithWindow
            ' as msoTrue, so the copy opens editable, under its own file name and in a window,
            ' which the maximise step needs.
            My.Component.ApplicationManager.Application.Activate()


            ' Open Presentation file
            odocument = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            ' Raise the window
            If Not odocument Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            ' Save Document Parameters
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ' Init final
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

            ' Catch if Windows Unit known exception
        Catch objWinAppException As Common.Exceptions.WindowsApplicationException
            ' Trace *******************************************************
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            ' Rethrow to avoid double trace (in the catch all)
            Throw
        ptr_objFallBack:
            ' Catch if fall back error
        Catch objException As Exception

            ' Raise an error with the unexpected error encountered.
            Dim objAPPException As New Common.Exceptions.WindowsApplicationException(String.Format("Une erreur est survenue durant la phase d'initialisation de la classe : {0}", _
                                                                                                        Me.GetType.ToString()), _
                                                                                    objException)
            ' Unexpected errors in this phase carry Init_Error, 2214110.
            objAPPException.ErrorNumber = enuExceptionNumber.AU2x5204_Init_Error
            System.Diagnostics.Trace.TraceError(String.Format("Error : {0}", objAPPException.ToString))

            ' Trace *******************************************************
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw objAPPException

        Finally

            ' Release Object
            oFolderInfos = Nothing
            oFileInfos = Nothing
            ' Clearing the local reference does not close the presentation; it stays open, and
            ' InitComplete reaches it as ActivePresentation.
            odocument = Nothing

        End Try

        ' Trace *******************************************************
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()

    End Function


    ''' <summary>
    ''' Works on the presentation opened in Init. It tags slide 3 and the design, records the
    ''' baselines that PreTest compares against, and saves the file before the final tasks run.
    ''' Slide 3 must exist and have at least two shapes; otherwise the COM index call throws and the
    ''' error is wrapped as InitComplete_Error (2214111).
    ''' </summary>
    Public Overloads Overrides Function InitComplete() As Plugin.Base.AssignedUnit.ReadyState

        Dim oReadyState As Plugin.Base.AssignedUnit.ReadyState

        Dim oPresentation As Presentation = Nothing
        Dim pioTag As New Tools.Tag
        Dim pioTools As New Tools.Common

        ' Trace *******************************************************
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            oPresentation = My.Component.ApplicationManager.Application.ActivePresentation
            ' Init pre initlization tasks
            My.Component.InitComplete.CommonTasks(oPresentation)

            ' tag shape if need

            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 3, True)
            ' TagShapes receives slide 3, the slide made current in normal view on the line above
            ' and the same slide on which PreTest looks for the JALRALOR2 tag.
            My.Component.InitComplete.TagShapes(oPresentation, 3, False)
            iShapeCount = pioTag.TagDesignSM(oPresentation, 0)
            ' GetMasterCustomLayout finds the master layout named like slide 3's layout, and
            ' TagSlideMasterLayout tags it; the number it returns becomes the layout baseline.
            iShapeLayout = pioTag.TagSlideMasterLayout(pioTools.GetMasterCustomLayout(oPresentation.Slides(3).CustomLayout.Name, oPresentation, 1))
            ' Counts the paragraphs of shape 2 on slide 3 before the user edits anything; PreTest
            ' compares this count with the paragraphs of the tagged shape on the same slide.
            pioUserParameters.NumberParagraph = oPresentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs.Count
            ' Saves through the ribbon's FileSave command after tagging, so the tags are written
            ' to the working copy before the user starts.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")


            ' Update Last Access Date in Cadrage File
            oReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' A non-Ok state from FinalTasks is returned in place of the base result, and
            ' MyBase.InitComplete is not called.
            If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace *******************************************************
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return oReadyState
            End If


            ' Catch if Windows Unit known exception
        Catch objWinAppException As Common.Exceptions.WindowsApplicationException
            ' Trace *******************************************************
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            ' Rethrow to avoid double trace (in the catch all)
            Throw
        ptr_objFallBack:
            ' Catch if fall back error
        Catch objException As Exception

            ' Raise an error with the unexpected error encountered.
            Dim objAPPException As New Common.Exceptions.WindowsApplicationException(String.Format("Une erreur est survenue durant la phase d'initialisation de la classe : {0}", _
                                                                                                    Me.GetType.ToString()), _
                                                                                    objException)
            objAPPException.ErrorNumber = enuExceptionNumber.AU2x5204_InitComplete_Error
            System.Diagnostics.Trace.TraceError(String.Format("Error : {0}", objAPPException.ToString))

            ' Trace *******************************************************
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw objAPPException
        Finally

            ' Release object
            oPresentation = Nothing
            pioTag = Nothing
            pioTools = Nothing

        End Try

        ' Trace *******************************************************
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()


    End Function

    ''' <summary>
    ''' Checks the user's presentation as a chain in which each step returns a ReadyState and the
    ''' first one that is not Ok is returned at once, so each check runs only on a presentation that
    ''' passed the earlier ones. Along the way it fills oShapeStateJALRALOR2_3, iWordPos1 and
    ''' oCustomlayout, which Test and CheckLayout read later.
    ''' </summary>
    Public Overloads Overrides Function PreTest() As Plugin.Base.AssignedUnit.ReadyState

        ' Starts as Nothing and is set by GetPresentation; the later checks, including the
        ' SlideMaster read in the theme check, depend on it.
        Dim olocPrst As Presentation = Nothing

        ' Trace *******************************************************
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Dim oReadyState As Plugin.Base.AssignedUnit.ReadyState

        Try
            ' Check initialisations of the variables
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace *******************************************************
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Activate the main window for screenshot
            My.Component.ApplicationManager.Activate(False)

            ' Get Reference on Working Presentation (File Already Opened On Test
            '$$-499-$$
            oReadyState = My.Component.PreTest.GetPresentation(Resources, olocPrst, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            '$$-499-$$
            If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace *******************************************************
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Check if the creation Presentation are activated 
            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, olocPrst)
            If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace *******************************************************
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            'is creation work ?
            oReadyState = My.Component.PreTest.TagOk(Resources, olocPrst)
            If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace *******************************************************
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Check the slides
            oReadyState = My.Component.PreTest.SlidesOk(Resources, olocPrst, 5)
            If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace *******************************************************
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Unlike the other checks, this one receives the slide master's theme instead of the
            ' presentation.
            oReadyState = My.Component.PreTest.isUrbainTheme(Resources, olocPrst.SlideMaster.Theme)
            If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace *******************************************************
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Tag check
            oReadyState = My.Component.PreTest.TagShapeOk(Resources, olocPrst, 3, "JALRALOR2", oShapeStateJALRALOR2_3, False)
            ' From here on oShapeStateJALRALOR2_3 has to hold the tagged shape, since its
            ' ShapeIndex is read by the next call and by Test.
            If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace *******************************************************
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' paragraph count
            oReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, olocPrst, 3, oShapeStateJALRALOR2_3.ShapeIndex, pioUserParameters.NumberParagraph)
            If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace *******************************************************
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If


            ' check the word called 
            oReadyState = My.Component.PreTest.IsWordOK(Resources, olocPrst, 3, 2, 3, Resources.GetStringValue("Var_WordToFind"), iWordPos1)
            ' IsWordOK looks up Var_WordToFind and supplies iWordPos1, which Test turns into a
            ' word range in paragraph 3 of the tagged shape.
            If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace *******************************************************
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Found Custom Layout and import
            oReadyState = My.Component.PreTest.IsSlideMasterOK(Resources, olocPrst, iShapeCount, 3, 5, oCustomlayout, iShapeLayout)
            ' IsSlideMasterOK receives both InitComplete baselines and supplies oCustomlayout to
            ' CheckLayout below, so these two checks cannot swap places.
            If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace *******************************************************
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' verify the layout
            oReadyState = CheckLayout(Resources, olocPrst, oCustomlayout)
            ' CheckLayout can return ShowDialogAndStartAgain with a warning message attached, and
            ' that state is handed to the caller as is.
            If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace *******************************************************
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Catch if Windows Unit known exception
        Catch objWinAppException As Common.Exceptions.WindowsApplicationException
            ' Trace *******************************************************
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            ' Rethrow to avoid double trace (in the catch all)
            Throw
        ptr_objFallBack:
            ' Catch if fall back error
        Catch objException As Exception

            ' Raise an error with the unexpected error encountered.
            Dim objAPPException As New Common.Exceptions.WindowsApplicationException(String.Format("Une erreur est survenue durant la phase de pré-test de la classe : {0}", _
                                                                                                   Me.GetType.ToString()), _
                                                                                   objException)
            ' Unexpected errors in this phase carry PreTest_Error, 2214112.
            objAPPException.ErrorNumber = enuExceptionNumber.AU2x5204_PreTest_Error
            System.Diagnostics.Trace.TraceError(String.Format("Error : {0}", objAPPException.ToString))

            ' Trace *******************************************************
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw objAPPException

        Finally

            ' Release object
            olocPrst = Nothing

        End Try

        ' Trace *******************************************************
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        ' Every check passed, so the base PreTest state is returned.
        Return MyBase.PreTest()

    End Function


    ''' <summary>
    ''' Scores the tagged shape on slide 3 by font size, trying the outcomes in the order C, B, A:
    ''' all paragraphs the same size, uneven sizes inside the searched word, then the word still at
    ''' Var_StartSize. The first outcome that matches sets Score to 0 and its message; if none
    ''' matches, Score is 100 with HtmlWellDone. The ReadyState is Ok in every scored case, so a
    ''' wrong answer is reported only through result, and the only other way out is an exception.
    ''' </summary>
    Public Overloads Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As Plugin.Base.AssignedUnit.ReadyState

        Dim oPresentation As Presentation = Nothing
        Dim oTextFrame As TextFrame = Nothing
        ' Starts as True, so a shape with a single paragraph, where the loop below never runs,
        ' counts as uniform and gets Html_Response_C.
        Dim bSize As Boolean = True
        Dim otextrange As TextRange = Nothing

        ' Trace *******************************************************
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        ' Init Score
        result = New Plugin.Interfaces.AssignedUnit.Result

        ' This read happens before the Try, so a failure here is not wrapped with Test_Error and
        ' does not end the trace.
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            Dim i, x As Integer

            ' The shape index comes from TagShapeOk in PreTest; if TestComplete has already
            ' cleared that state, reading ShapeIndex throws and the error is wrapped as Test_Error
            ' (2214113).
            oTextFrame = oPresentation.Slides(3).Shapes(oShapeStateJALRALOR2_3.ShapeIndex).TextFrame

            ' Paragraphs(-1, -1) is the whole text, so Count is its number of paragraphs; each
            ' paragraph is compared with the next, and the loop stops at the first pair that
            ' differs. With sizes 28, 26, 26, the first pair already differs and bSize becomes
            ' False.
            For i = 1 To oTextFrame.TextRange.Paragraphs(-1, -1).Count - 1
                If oTextFrame.TextRange.Paragraphs(i, -1).Font.Size <> oTextFrame.TextRange.Paragraphs(i + 1, -1).Font.Size() Then
                    bSize = False
                    Exit For
                End If
            Next

            ' a. All paragraphs of the tagged shape have the same font size
            If bSize = True Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")

                ' Trace *******************************************************
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Reached only when at least two paragraphs differ in size; the word index is the one
            ' IsWordOK supplied in PreTest.
            otextrange = oTextFrame.TextRange.Paragraphs(3, -1).Words(iWordPos1, -1)
            ' b. The characters of the searched word in the third paragraph don't all have the same font size
            For x = 2 To 4
                ' Compares characters 2, 3 and 4 of the word with the first one, and a single
                ' mismatch returns Html_Response_B; characters after the fourth are not checked.
                If otextrange.Characters(x, 1).Font.Size <> otextrange.Characters(1, 1).Font.Size Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")

                    ' Trace *******************************************************
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                    Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next
            ' c. The searched word still has the font size "Var_StartSize"
            If otextrange.Font.Size = CInt(Resources.GetStringValue("Var_StartSize")) Then
                ' Reached when the whole word's size equals Var_StartSize converted with CInt, and
                ' a resource text that is not a number makes CInt throw, which ends as Test_Error.
                ' For example, with Var_StartSize set to 20, a word still at 20 gets answer A,
                ' while a word at 28 goes to the full score.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                ' Trace *******************************************************
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")

                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Else
                ' Only a changed word that keeps one size across its first four characters, in a
                ' shape whose paragraphs are not all the same size, gets the full score.
                result.Score = 100
                result.Message = Resources.HtmlWellDone

            End If
            ' Catch if Windows Unit known exception
        Catch objWinAppException As Common.Exceptions.WindowsApplicationException
            ' Trace *******************************************************
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            ' Rethrow to avoid double trace (in the catch all)
            Throw
        ptr_objFallBack:
            ' Catch if fall back error
        Catch objException As Exception

            ' Raise an error with the unexpected error encountered.
            Dim objAPPException As New Common.Exceptions.WindowsApplicationException(String.Format("Une erreur est survenue durant la phase du test de la classe : {0}", _
                                                                                                    Me.GetType.ToString()), _
                                                                                    objException)
            ' Unexpected errors in this phase carry Test_Error, 2214113.
            objAPPException.ErrorNumber = enuExceptionNumber.AU2x5204_Test_Error
            System.Diagnostics.Trace.TraceError(String.Format("Error : {0}", objAPPException.ToString))

            ' Trace *******************************************************
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw objAPPException
        Finally

            ' Release Object
            oPresentation = Nothing
            oTextFrame = Nothing
            otextrange = Nothing

        End Try


        ' Trace *******************************************************
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        ' The full-score branch does not return inside the Try, so it ends here with Ok.
        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Cleans up in a fixed order. Presentation settings are restored while the working file is
    ''' still open. Then the working file and the other files are closed and the application
    ''' settings are restored. After that the remaining files in the Jalralor folders are closed
    ''' and the final tasks run. The first state that is not Ok stops the sequence.
    ''' </summary>
    Public Overloads Overrides Function TestComplete() As Plugin.Base.AssignedUnit.ReadyState


        Dim oReadyState As Plugin.Base.AssignedUnit.ReadyState

        ' Trace *******************************************************
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")


        Try

            ' Check the initialisations of the variables
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' When CommonTasks returns None, all files in the Jalralor folders are closed before
            ' returning, and if that closing fails, its state replaces the original one; any other
            ' non-Ok state is returned without this cleanup.
            If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Close All Files in Jalralor Folders on Error Trap
                If oReadyState.ReadyState = Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    ' Close All Files in Jalralor Folders
                    Dim oReadyStateJALRALORCloseFiles As Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oReadyStateJALRALORCloseFiles.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        ' Trace *******************************************************
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return oReadyStateJALRALORCloseFiles
                    End If
                End If

                ' Even when the folder cleanup above succeeded, the original CommonTasks state is
                ' returned, so the caller still sees the failure.
                Return oReadyState

            End If
            ' Restore Document Parameters
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Close Working Files
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Close Other Files
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace *******************************************************
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

            ' Restore Application Parameters
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Close All Files in Jalralor Folders
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace *******************************************************
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

            ' Last tasks
            oReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace *******************************************************
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

            ' Catch if Windows Unit known exception
        Catch objWinAppException As Common.Exceptions.WindowsApplicationException
            ' Trace *******************************************************
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            ' Rethrow to avoid double trace (in the catch all)
            Throw
        ptr_objFallBack:
            ' Catch if fall back error
        Catch objException As Exception

            ' Raise an error with the unexpected error encountered.
            Dim objAPPException As New Common.Exceptions.WindowsApplicationException(String.Format("Une erreur est survenue durant la phase du testcomplete de la classe : {0}", _
                                                                                                    Me.GetType.ToString()), _
                                                                                    objException)
            ' Unexpected errors in this phase carry TestComplete_Error, 2214114.
            objAPPException.ErrorNumber = enuExceptionNumber.AU2x5204_TestComplete_Error
            System.Diagnostics.Trace.TraceError(String.Format("Error : {0}", objAPPException.ToString))

            ' Trace *******************************************************
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw objAPPException
        Finally

            ' Release Object
            oShapeStateJALRALOR2_3 = Nothing
            ' Both fields are cleared even when the sequence stopped early or threw, so a later
            ' PreTest must fill them again before Test or CheckLayout can use them.
            oCustomlayout = Nothing

        End Try

        ' Trace *******************************************************
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete

    End Function

    ''' <summary>
    ''' Checks that shape 2 of the layout from IsSlideMasterOK and the slide master's body text
    ''' style both have size 28 in their first paragraph and 26 in their second. On any mismatch it
    ''' returns ShowDialogAndStartAgain with the warning box content; when all four sizes match it
    ''' returns Ok with the same content attached.
    ''' </summary>
    Private Function CheckLayout(ByVal oResources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager, _
                                    ByVal oPresentation As Presentation, _
                                    ByVal oLayout As CustomLayout) As Plugin.Base.AssignedUnit.ReadyState

        Dim oContentValues As New Plugin.Base.V1.Forms.MessageBoxContent

        ' Trace *******************************************************
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "CheckLayout")

        Try
            ' The content is filled before the check so that both return paths can carry it.
            With oContentValues
                .Message = oResources.GetStringValue("General_Message_N")
                .Title = oResources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = Windows.Forms.MessageBoxButtons.OK
                .Icon = Windows.Forms.MessageBoxIcon.Exclamation
            End With

            ' Or evaluates all four operands, so every size is read even when the first one
            ' already differs, and a missing shape or paragraph makes the COM call throw, which is
            ' wrapped as CheckLayout_Error (2214116). For example, a layout at 28 and 26 with a
            ' master body style at 28 and 24 fails the second comparison and shows the dialog.
            If oLayout.Shapes(2).TextFrame.TextRange.Paragraphs(2).Font.Size <> 26 Or _
                oPresentation.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(2).Font.Size <> 26 Or _
                oLayout.Shapes(2).TextFrame.TextRange.Paragraphs(1).Font.Size <> 28 Or _
                oPresentation.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(1).Font.Size <> 28 Then

                ' Trace *******************************************************
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "CheckLayout", "ShowDialogAndStartAgain")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oContentValues)

            End If

            ' Trace *******************************************************
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "CheckLayout", "OK")
            Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok, oContentValues)
            ' Catch if Windows Unit known exception
        Catch objWinAppException As Common.Exceptions.WindowsApplicationException
            ' Trace *******************************************************
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "CheckLayout")
            ' Rethrow to avoid double trace (in the catch all)
            Throw
        ptr_objFallBack:
            ' Catch if fall back error
        Catch objException As Exception

            ' Raise an error with the unexpected error encountered.
            Dim objAPPException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fonction CheckLayout", _
                                                                                    objException)
            ' Unlike the phase errors, the message here does not include the class name.
            objAPPException.ErrorNumber = enuExceptionNumber.AU2x5204_CheckLayout_Error
            System.Diagnostics.Trace.TraceError(String.Format("Error : {0}", objAPPException.ToString))

            ' Trace *******************************************************
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "CheckLayout")
            Throw objAPPException

        End Try
    End Function
#End Region
End Class
