' Runs one PowerPoint exercise through the plug-in's assigned-unit lifecycle. PreInit checks the
' host and saves application settings. Init copies the working presentation into the learner's
' personal folder and opens it, and InitComplete goes to slide 3, tags shapes and records a
' baseline. PreTest runs a chain of checks on that file and returns the first non-Ok ReadyState,
' Test scores the learner's edit of the text on slide 3, and TestComplete restores settings and
' closes files. The fields carry state between phases: values captured in PreInit and InitComplete
' are read later in PreTest, Test and TestComplete, so the phases depend on that order.
Imports System.Xml
Imports System.Windows.Forms
Imports Microsoft.Office.Core

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component 'FOR SOME INIT & INITCOMPLETE TASK


''' <summary>AU2x5203</summary>
Class AU2x5203
    Inherits AssignedUnitModel

#Region " Enumerations "
    ''' <summary>
    ''' Error numbers set on the WindowsApplicationException that each method builds when it wraps
    ''' an unexpected exception, so a logged failure shows the phase it came from.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x5203_PreInit_Error = 2214117
        AU2x5203_Init_Error = 2214118
        AU2x5203_InitComplete_Error = 2214119
        AU2x5203_PreTest_Error = 2214120
        AU2x5203_Test_Error = 2214121
        AU2x5203_TestComplete_Error = 2214122
        AU2x5203_IsTextRewrite_Error = 2214123
        AU2x5203_CheckLayout_Error = 2214848
    End Enum
#End Region

#Region " Declaration "
    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit and passed on to Init, InitComplete (which stores
    ''' NumberParagraph in it), PreTest and TestComplete, where the saved application and
    ''' presentation settings are restored.
    ''' </summary>
    Dim pioUserParameters As UserParameters 'STOCK INITIALIAL APPLICATION & PRESENTATION PARAMETERS
    'FOR PreTest
    Dim iShapeCount As Integer = 0
    ''' <summary>
    ''' iShapeCount (from TagDesignSM) and iShapeLayout (from TagSlideMasterLayout) are recorded in
    ''' InitComplete and handed to IsSlideMasterOK in PreTest as the baseline for slide master
    ''' changes.
    ''' </summary>
    Dim iShapeLayout As Integer = 0
    ''' <summary>
    ''' Handed to IsSlideMasterOK and then to CheckLayout in the same PreTest pass; CheckLayout
    ''' reads the text of its second shape.
    ''' </summary>
    Dim oCustomlayout As Microsoft.Office.Interop.PowerPoint.CustomLayout = Nothing
    ''' <summary>
    ''' Passed to TagShapeOk for the JALRALOR2 tag on slide 3; its ShapeIndex picks the shape whose
    ''' paragraphs are counted in PreTest and read in Test, and TestComplete clears it.
    ''' </summary>
    Dim oShapeStateJALRALOR2_3 As Tag.ShapeState 'FOR ANALYSE JALRALOR2 TAG ON SLIDE3
    'FOR OTHER PretTest
    Dim iWordPos1 As Integer 'POSITION OF WORD EXPECTED IN SLIDE3 : PARAGRAPH5
    ''' <summary>
    ''' Text of the layout's second shape starting at its second paragraph, captured in
    ''' InitComplete; CheckLayout compares the current layout text with it and asks the learner to
    ''' start again when they differ.
    ''' </summary>
    Dim sInitText As String
#End Region

#Region " Properties "
    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

    'DEFINE VARIABLE FROM BASEASSIGNEDUNIT
    Protected Property Paths() As Component.Paths
        Get
            ' Exposes the base class's pioPaths as Component.Paths; the source and personal
            ' folders used by Init, PreTest, IsTextRewrite and TestComplete are all derived from
            ' it.
            Return pioPaths 'TYPE CONVERSION
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value 'TYPE CONVERSION
        End Set
    End Property
#End Region

#Region " Méthodes "

    ''' <summary>Initialize Object (Values assignation for private use in properties) before showing interactivity to learner</summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' Steps run in order and stop at the first non-Ok ReadyState, which is handed back to the
        ' caller; only when all of them pass are files cleaned, the screen positioned and the
        ' settings saved.
        Try

            'DO GENERAL TASKS
            Dim Check As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            If Not Check.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return Check
            End If

            'APPLICATION INSTALLED?
            Check = My.Component.PreInit.isApplicationInstalled(Resources)
            If Not Check.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return Check
            End If

            'WAIT FOR MESSAGEBOX CLOSING ON APPLICATION STARTING 
            Check = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not Check.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return Check
            End If

            'CLOSE NOT EXPECTED FILES, DELETE EXPECTED FILES IN TARGET FOLDER AND SET SCREEN POSITION
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            'STOCK INITIAL PARAMETERS
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Exceptions already of the plug-in's own type pass through untouched, so their
            ' original ErrorNumber survives.
            Throw
        Catch ex As Exception
            ' Anything else is wrapped with the original as inner exception and tagged
            ' AU2x5203_PreInit_Error before being logged and rethrown.
            Dim NewException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            NewException.ErrorNumber = enuExceptionNumber.AU2x5203_PreInit_Error
            Trace.TraceError("Error : " & NewException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw NewException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok; the base class supplies the final ReadyState.
        Return MyBase.PreInit()
    End Function

    ''' <summary>Substitute-files, launch the corresponding application, open files and set initial state for learner</summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim fifFilesInfos As FileInfos
        Dim fodFoldersInfos As FolderInfos
        Dim app As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try
            'COPY WORKING FILE
            fodFoldersInfos = New FolderInfos
            fodFoldersInfos.SourceFolder = Paths.SourceFilePath
            fodFoldersInfos.DestinationFolder = Paths.FullPersonalPath(Resources)
            ' The copy list holds one pair, from the File_SourceName_1 name in the source folder
            ' to the File_DestinationName_1 name in the personal folder; PreTest rebuilds that
            ' same destination path to find the open file.
            fifFilesInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fodFoldersInfos.FileInfosList.Add(fifFilesInfos)
            FileSystem.FileCopy(fodFoldersInfos, False)

            'LAUNCH APPLICATION 
            My.Component.ApplicationManager.Application.Activate()
            ' Opens the copy just made with ReadOnly and Untitled set to msoFalse and WithWindow
            ' set to msoTrue, so the learner edits that file in a visible window.
            app = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(fodFoldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            'RESIZE IF PRESENTATION OUCH
            If Not app Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'STOCK PRESENTATION PARAMETERS, SET PRESENTATION PARAMETERS, PRESENTATION PROTECTION MANAGEMENT ()
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'MINIMIZE PLUG-IN'S APPLICATION WINDOW AND RELEASE KEYBOARD AND MOUSE EVENTS
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim NewException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            NewException.ErrorNumber = enuExceptionNumber.AU2x5203_Init_Error
            Trace.TraceError("Error : " & NewException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw NewException
        Finally
            ' Only local references are dropped; the presentation stays open for InitComplete,
            ' which picks it up again through ActivePresentation.
            fodFoldersInfos = Nothing
            fifFilesInfos = Nothing
            app = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Records the baseline that PreTest and CheckLayout compare against, all taken from slide 3 of
    ''' the presentation opened in Init, then saves the file so the tags written here are kept with
    ''' it.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Dim Tag As New Tag
        Dim oCommon As New Tools.Common
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim Check As AssignedUnit.ReadyState

        ' Order matters here: the view moves to slide 3 and its shapes are tagged before counts
        ' and texts are read, and the save comes last. The layout of slide 3 is looked up twice by
        ' name through GetMasterCustomLayout, once to tag it and record its position and once to
        ' copy its second shape's text into sInitText. NumberParagraph gets the paragraph count of
        ' slide 3's second shape, read through Paragraphs(-1, -1), the whole text range.
        Try
            'GET APPLICATION'S OPENED HANDLE ACTIVE PRESENTATION
            oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

            'INITIALIZATION FOR CONTROL HANDLING
            My.Component.InitComplete.CommonTasks(oPresentation)

            'GO TO CONCERNED SLIDE
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 3, True)

            'TAG SHAPES TO HAVE CORRECTLY IDENTIFIER
            My.Component.InitComplete.TagShapes(oPresentation, 3, False)

            'GET SHAPE COUNT 
            iShapeCount = Tag.TagDesignSM(oPresentation, 0)

            'TAG LAYOUT AND RETRIEVE POSITION IN FILE SYSTEM
            iShapeLayout = Tag.TagSlideMasterLayout(oCommon.GetMasterCustomLayout(oPresentation.Slides.Item(3).CustomLayout.Name, oPresentation, 1))

            'STOCK InitText in case learner change the slidemaster setup
            sInitText = oCommon.GetMasterCustomLayout(oPresentation.Slides.Item(3).CustomLayout.Name, oPresentation, 1).Shapes(2).TextFrame.TextRange.Paragraphs(2, -1).Text


            'STOCK THE NUMBER OF PARAGRAPH IN THE SHAPE OF SLIDE CONTENT ASKED
            pioUserParameters.NumberParagraph = oPresentation.Slides.Item(3).Shapes(2).TextFrame.TextRange.Paragraphs(-1, -1).Count

            'SAVE PRESENTATION 
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'MINIMIZE PLUG-IN'S APPLICATION WINDOW AND ACTIVATE CLIENT'S INTERFACE
            Check = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' A non-Ok result from FinalTasks is returned without reaching the base InitComplete.
            If Not Check.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return Check
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim NewException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            NewException.ErrorNumber = enuExceptionNumber.AU2x5203_InitComplete_Error
            Trace.TraceError("Error : " & NewException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw NewException
        Finally
            ' Tag and Tools.Common are per-call helpers; only the fields filled above outlive this
            ' method.
            oPresentation = Nothing
            Tag = Nothing
            oCommon = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function


    ''' <summary>
    ''' Checks the learner's file again before Test in a fixed chain and hands back the first non-Ok
    ''' ReadyState. Later steps use what earlier ones produce: IsNumberparagraphOK reads the shape
    ''' index from TagShapeOk, and CheckLayout gets oCustomlayout after IsSlideMasterOK.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim Check As AssignedUnit.ReadyState

        Try

            'COMMONS TASKS
            Check = My.Component.PreTest.CommonTasks(Resources)
            If Not Check.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Check
            End If

            'ACTIVATE PLUG-IN APPLICATION BY SOCKET TO GET HANDLE ON FILE
            My.Component.ApplicationManager.Activate(False)

            'GET PRESENTATION'S OPENED HANDLE
            Check = My.Component.PreTest.GetPresentation(Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' GetPresentation receives oPresentation and the same personal-folder path that Init
            ' opened; the checks below use oPresentation only after this returns Ok.
            If Not Check.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Check
            End If

            'CHECK IF BUILT-IN FILE IS ACTIVE AND IN GOOD WINDOW STATE
            Check = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If Not Check.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Check
            End If

            'CHECK IF FILE NAME IS OK 
            Check = My.Component.PreTest.TagOk(Resources, oPresentation)
            If Not Check.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Check
            End If

            'IS THE NUMBER OF SLIDES RIGHT ?
            Check = My.Component.PreTest.SlidesOk(Resources, oPresentation, 5)
            If Not Check.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Check
            End If

            'IS JALRALOR2&3 TAG OK ON CONCERNED SLIDE ?
            Check = My.Component.PreTest.TagShapeOk(Resources, oPresentation, 3, "JALRALOR2", oShapeStateJALRALOR2_3, False)
            ' Looks for the JALRALOR2 tag on slide 3 and passes oShapeStateJALRALOR2_3, whose
            ' ShapeIndex the next step and Test both read.
            If Not Check.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Check
            End If

            'CHECK IF THE NUMBER OF BULLET GREATER OR EQUAL THAT JALRALOR2
            Check = My.Component.PreTest.IsNumberparagraphOK(Resources, oPresentation, 3, oShapeStateJALRALOR2_3.ShapeIndex, pioUserParameters.NumberParagraph)
            ' Compares the tagged shape on slide 3 against the paragraph count stored during
            ' InitComplete.
            If Not Check.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Check
            End If

            'CHECK LAST BULLET COMPARE TO WORD REPLACEMENT
            Check = My.Component.PreTest.IsWordOK(Resources, oPresentation, 3, 2, 5, Resources.GetStringValue("Var_WordReplacement"), iWordPos1)
            ' IsWordOK gets slide 3, shape 2, paragraph 5, the Var_WordReplacement resource and
            ' iWordPos1; Test reads paragraph 5 of the tagged shape starting at word iWordPos1, so
            ' both look at the same words.
            If Not Check.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Check
            End If

            'CHECK SLIDE MASTER MODIFICATION
            Check = My.Component.PreTest.IsSlideMasterOK(Resources, oPresentation, iShapeCount, 3, 5, oCustomlayout, iShapeLayout)
            ' IsSlideMasterOK receives the iShapeCount and iShapeLayout baselines from
            ' InitComplete together with oCustomlayout.
            If Not Check.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Check
            End If

            'CHECK LAYOUT MODIFICATION 
            Check = CheckLayout(Resources, oPresentation, oCustomlayout)
            ' CheckLayout runs last, so a changed layout text is reported only once every other
            ' check has passed.
            If Not Check.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Check
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim NewException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            NewException.ErrorNumber = enuExceptionNumber.AU2x5203_PreTest_Error
            Trace.TraceError("Error : " & NewException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw NewException
        Finally
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scores the learner's answer into result and returns Ok on every path that does not throw;
    ''' the outcome lies in result.Score and result.Message, not in the ReadyState.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A fresh Result replaces whatever the caller passed in ByRef.
        result = New AssignedUnit.Result
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        ' Reads ActivePresentation directly, after PreTest's IsPresentationActive has checked the
        ' working file in the same run.
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Dim InitialParagraph As Microsoft.Office.Interop.PowerPoint.TextRange = Nothing

        Try
            'CHECK IF THE WORD BEEN TAKEN IN INITIAL TEXT
            InitialParagraph = oPresentation.Slides(3).Shapes(oShapeStateJALRALOR2_3.ShapeIndex).TextFrame.TextRange.Paragraphs(5, -1).Words(iWordPos1, -1)
            ' Trimmed text equal to the upper-cased resource gives Response A, and any text that
            ' differs from the resource as stored gives Response B. Under VB's default binary
            ' comparison, only text equal to the stored value but not to its upper case goes on:
            ' with a stored value such as Abc, ABC gives A, Xyz gives B and Abc reaches
            ' IsTextRewrite.
            If InitialParagraph.Text.Trim = Resources.GetStringValue("Var_WordReplacement").ToUpper Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf InitialParagraph.Text.Trim <> Resources.GetStringValue("Var_WordReplacement") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'CHECK IF THE NEW TEXT HAS BEEN WRITING
            If IsTextRewrite(oPresentation) = True Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'ALL TESTS OK
            result.Score = 100 'OK
            ' Reached only after all three checks above fall through.
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim NewException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            NewException.ErrorNumber = enuExceptionNumber.AU2x5203_Test_Error
            Trace.TraceError("Error : " & NewException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw NewException
        Finally
            oPresentation = Nothing
            InitialParagraph = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>
    ''' Cleanup runs in a fixed order. Presentation settings are restored before the working file is
    ''' closed, other files are closed before application settings are restored, and FinalTasks
    ''' comes last to hand control back to the client.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim Check As AssignedUnit.ReadyState

        Try

            'CLOSE USELESS FILE
            Check = My.Component.TestComplete.CommonTasks(Resources)
            ' Any non-Ok CommonTasks result ends the method. When the result is None, files left
            ' in the personal and template folders are closed first, and a failure there is
            ' returned instead of the CommonTasks result.
            If Not Check.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If Check.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim CheckJalralorFiles As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If Not CheckJalralorFiles.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return CheckJalralorFiles
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Check
            End If

            'RESTORE INITIAL PRESENTATION PARAMETERS
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'CLOSE WORKING FILE
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'CLOSE OTHER FILES
            Check = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Not Check.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Check
            End If

            'RESTORE INITIAL APPLICATION PARAMETERS
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'CHECK AND CLOSE FOR EXPECTED FILE IN BOTH FOLDERS
            Check = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
            If Not Check.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Check
            End If

            'SET STATES FOR AU ENDING
            'REFOCUS CLIENT'S WINDOW, CLEAR SESSON'S VARIABLE, RELEASE SCREEN, RELEASE KEYBOARD AND MOUSE ENVENTS, CHANGE "INTERFACE ENABLE" TO "IFACE_NORMAL"
            Check = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If Not Check.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Check
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim NewException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            NewException.ErrorNumber = enuExceptionNumber.AU2x5203_TestComplete_Error
            Trace.TraceError("Error : " & NewException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw NewException
        Finally
            ' Cleared on every exit, including early returns and exceptions, so the TagShapeOk
            ' state does not carry over into a later run.
            oShapeStateJALRALOR2_3 = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function


    ''' <summary>
    ''' Returns True unless the second shape on slide 3 holds a run whose text is Wood and whose
    ''' node read right after the a:r start tag carries a dirty attribute; only the first such Wood
    ''' run decides. Test treats True as Response C.
    ''' </summary>
    Private Function IsTextRewrite(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation) As Boolean
        'SAVE PRESENTATION COPY AS XML FILE AND OPEN IT
        Dim doc As XmlDocument = New XmlDocument()
        Dim nsmgr As XmlNamespaceManager = Nothing
        Dim nav As XPath.XPathNavigator = Nothing
        Dim ndi As XPath.XPathNodeIterator = Nothing
        Dim ndiSp As XPath.XPathNodeIterator = Nothing
        ' Fixed file name in the personal folder; SaveCopyAs writes the current in-memory state,
        ' unsaved edits included, without changing the path of the open presentation.
        Dim sFileName As String = Paths.FullPersonalPath(Resources) & "\" + "PowerPoint.xml" 'Fichier XML à créer
        Dim dirtyAttributeExist As Boolean = False 'Indique si le texte est modifié

        TraceHelp.DebutTrace(Me.GetType.ToString, "IsTextRewrite")
        Dim reussite As Boolean
        Try
            ' ppSaveAsXMLPresentation writes one flat XML package in which each part of the
            ' presentation is a pkg:part element, which the XPath below finds by its pkg:name.
            oPresentation.SaveCopyAs(sFileName, Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType.ppSaveAsXMLPresentation, MsoTriState.msoTriStateMixed)

            'LOAD DATA INTO NAVIGATABLE XML CONTAINER 
            doc.XmlResolver = Nothing
            ' With XmlResolver cleared, Load does not fetch external resources referenced by the
            ' file.
            doc.Load(sFileName)
            'CONFIGURE XML NAMESPACE MANAGER AND NAVIGATES THROUGHT SHAPES
            nsmgr = New XmlNamespaceManager(doc.NameTable)
            ' Binds pkg to whatever namespace the root element uses, so the query needs no
            ' hard-coded package namespace URI.
            nsmgr.AddNamespace("pkg", doc.DocumentElement.NamespaceURI)
            'NAVIGATE THROUGH NODE EXPLORER
            nav = doc.CreateNavigator()
            'Chargement du nom de l'espace dans lequels les attributs sont stockés
            ndi = nav.Select("/pkg:package/pkg:part[@pkg:name='/ppt/slides/slide3.xml']/pkg:xmlData", nsmgr)
            ' When no slide3 part matches, reussite keeps its default False and the method returns
            ' True.
            If ndi.MoveNext Then
                'Charge les noeuds fils
                ndi.Current.MoveToChild(XPath.XPathNodeType.Element)
                ' MoveToChild moves ndi.Current from xmlData to the slide's root element, and the
                ' p and a prefixes are taken from the namespaces in scope there; the next Select
                ' is relative to that root.
                nsmgr.AddNamespace("p", ndi.Current.GetNamespace("p"))
                nsmgr.AddNamespace("a", ndi.Current.GetNamespace("a"))
                ' sp[2] is the second shape element in the slide's shape tree, in document order.
                ndiSp = ndi.Current.Select("p:cSld/p:spTree/p:sp[2]/p:txBody", nsmgr)
                ' When no txBody matches, reussite also stays False.
                If ndiSp.MoveNext Then
                    Dim xmlreader As XmlReader = ndiSp.Current.ReadSubtree
                    'Indique si on a détecté un attribut "dirty", utiliser pour savoir si le texte à été modifié
                    Do While xmlreader.Read
                        ' Matching relies on the a: prefix as written in the file. After a:r, one
                        ' Read lands on the next node, whose dirty attribute is recorded; the
                        ' reader then moves to the a:t sibling and reads its text.
                        If xmlreader.Name = "a:r" Then
                            xmlreader.Read()
                            dirtyAttributeExist = Not xmlreader.GetAttribute("dirty") Is Nothing
                            xmlreader.ReadToNextSibling("a:t")
                            ' Example: a Wood run with dirty present sets reussite True and the
                            ' method returns False; with dirty absent it returns True.
                            If xmlreader.ReadElementContentAsString = "Wood" Then
                                reussite = dirtyAttributeExist
                                Exit Do
                            End If
                        End If
                    Loop
                End If
            End If
            TraceHelp.FinTrace(Me.GetType.ToString, "IsTextRewrite")
            Return Not reussite
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsTextRewrite")
            Throw
        Catch ex As Exception
            ' Any non-plug-in failure while saving or reading the XML is wrapped and tagged
            ' AU2x5203_IsTextRewrite_Error.
            Dim NewException As New WindowsApplicationException("Une erreur est survenue durant la phase d'analyse du fichier XML", ex)
            NewException.ErrorNumber = enuExceptionNumber.AU2x5203_IsTextRewrite_Error
            Trace.TraceError("Error : " & NewException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "IsTextRewrite")
            Throw NewException
        Finally
            doc = Nothing
            nsmgr = Nothing
            nav = Nothing
            ndi = Nothing
            ndiSp = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Compares the text of the layout's second shape, from paragraph 2 on, with the sInitText
    ''' captured in InitComplete. A difference returns ShowDialogAndStartAgain with a warning
    ''' message box; otherwise it returns Ok, which carries the same box content.
    ''' </summary>
    Private Function CheckLayout(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal oCustomLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim MBC As New Client.Plugin.Base.V1.Forms.MessageBoxContent

        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckLayout")
        Try

            'MESSAGEBOX SETTINGS 
            With MBC
                ' In VB the parameter resources hides the Resources property inside this method;
                ' PreTest passes that property, so the strings come from the same resource
                ' manager.
                .Message = resources.GetStringValue("General_Message_N")
                .Title = resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Warning
            End With

            'CHECK SLIDEMASTER TEXT 
            If oCustomLayout.Shapes.Item(2).TextFrame.TextRange.Paragraphs(2, -1).Text <> sInitText Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MBC)
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "OK")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok, MBC)

        Catch Ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw
        Catch Ex As Exception
            ' Wrapped with AU2x5203_CheckLayout_Error, so a failure here is told apart from the
            ' PreTest wrapper that would otherwise catch it.
            Dim NewEx As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckLayout", Ex)
            NewEx.ErrorNumber = AU2x5203.enuExceptionNumber.AU2x5203_CheckLayout_Error
            Trace.TraceError("Error : " & NewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw NewEx
        End Try
    End Function

#End Region


End Class
