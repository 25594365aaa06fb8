' Runs one graded PowerPoint exercise through the lifecycle inherited from AssignedUnitModel.
' PreInit checks the environment and captures user settings. Init copies a source presentation
' into the personal folder and opens it maximized. InitComplete prepares the view, tags every
' slide's shapes and saves. PreTest validates the working presentation, Test scores it, and
' TestComplete restores settings and closes files. The pioUserParameters field carries settings
' captured in PreInit to Init and TestComplete, so PreInit must run first. Each lifecycle method
' rethrows WindowsApplicationException unchanged and wraps any other exception with its own code
' from enuExceptionNumber.
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
#Region " Imports "


Imports System
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports pioCTopPpt = Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Common.Diagnostics
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools


#End Region


''' <summary>
''' On success each override returns the base class implementation's state, except Test, which
''' builds an Ok state itself; early exits return the non-Ok state of whichever check failed.
''' </summary>
Friend Class AU2x5213
    Inherits AssignedUnitModel


#Region " Constants "


    'Exception Numbers:
    ''' <summary>
    ''' Exceptions management
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Members without an explicit value count up from the previous one. Init_Error is
        ''' &amp;H21CA12, InitComplete &amp;H21CA13, PreTest &amp;H21CA14, Test &amp;H21CA15 and
        ''' TestComplete &amp;H21CA16. CheckLayout and ReInitView are set explicitly to &amp;H21CA1E
        ''' and &amp;H21CA20.
        ''' </summary>
        AU2x5213_PreInit_Error = &H21CA11
        AU2x5213_Init_Error
        AU2x5213_InitComplete_Error
        AU2x5213_PreTest_Error
        AU2x5213_Test_Error
        AU2x5213_TestComplete_Error
        AU2x5213_CheckLayout_Error = &H21CA1E
        AU2x5213_ReInitView_Error = &H21CA20
    End Enum


#End Region


#Region " Properties "

    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property


    ''' <summary>
    ''' Get or Set Paths Property
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Protected Property Paths() As pioCTopPpt.Paths
        Get
            ' The base field is stored untyped, so the getter casts it to the component Paths
            ' type; CType throws InvalidCastException if another type was assigned through the
            ' base class.
            Return CType(pioPaths, pioCTopPpt.Paths)
        End Get
        Set(ByVal value As pioCTopPpt.Paths)
            pioPaths = value
        End Set
    End Property

#End Region


#Region " User Parameters "


    ''' <summary>
    ''' Set by PreInit and then passed to Init's SaveParamPresentation and FinalTasks and to both
    ''' restore calls in TestComplete; it stays Nothing if PreInit fails before it is assigned.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters


#End Region


#Region " PreInit "

    ''' <summary>
    ''' perform initialization before the application is launched
    ''' CommonInit PreInit function
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Dim oReadyState As ReadyState
        Dim oReadyStatePreInit As ReadyState

        Try

            'Call CommonInit of PreInit.vb
            oReadyStatePreInit = My.Component.PreInit.initAU(Me.Resources)
            ' Each check runs only if the previous one returned Ok, and the first non-Ok state is
            ' returned to the caller so the lifecycle stops there. The order is common init,
            ' application installed, then dialog box closed.
            If oReadyStatePreInit.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return oReadyStatePreInit
            End If

            'Check if Application installed
            oReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' Only states other than Ok stop here; an exception from any helper falls to the catch
            ' blocks below instead.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            'Call IsDialogBoxClosed
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)

            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            'Tasks commune to PreInit, Init and InitComplete
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths)

            'Save Param application
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Exceptions already of the plugin type pass through untouched so their original error
            ' number is kept; only foreign exceptions are wrapped.
            Throw

        Catch ex As Exception

            Dim oEx As New WindowsApplicationException _
                                            ("Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                                                & Me.GetType.ToString, ex)
            ' The wrapper carries this phase's error number, and the original exception stays as
            ' its inner exception for the trace log.
            oEx.ErrorNumber = enuExceptionNumber.AU2x5213_PreInit_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every check passed and the settings were saved.
        Return MyBase.PreInit

    End Function

#End Region


#Region " Init "


    ''' <summary>
    ''' perform initialization when the application has been launched
    ''' CommonInit Init function
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        Dim oFolderInfos As FolderInfos
        Dim oFileInfos As FileInfos
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            'Create and fill folder class
            oFolderInfos = New FolderInfos
            ' The source folder comes from Paths and the destination from the user's personal
            ' path; FileCopy copies each FileInfos entry from the first to the second.
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)


            'Creates and fills file item
            oFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), _
                                       Me.Resources.GetStringValue("File_DestinationName_1"))

            'Adds fileinfos to folder class
            oFolderInfos.FileInfosList.Add(oFileInfos)

            'Copy File
            FileSystem.FileCopy(oFolderInfos, False)

            'Affiche l'application
            My.Component.ApplicationManager.Application.Activate()

            'Opens the right presentation
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open _
            (System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, _
            Me.Resources.GetStringValue("File_DestinationName_1"))), , , True)

            'Sets window to full screen
            If Not oPresentation Is Nothing Then
                ' Maximising uses ActiveWindow, which assumes the presentation just opened is the
                ' active one.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            'Save user parameters
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'Call CommonTasks sub
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, pioUserParameters)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            Dim oEx As WindowsApplicationException = New WindowsApplicationException( _
                                "Une erreur est survenue durant la phase d'initialisation de la classe : " _
                                                & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5213_Init_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx

        Finally

            ' References are cleared on every exit, including the error paths.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oPresentation = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init

    End Function


#End Region


#Region " InitComplete "


    ''' <summary>
    ''' InitComplete function: we setup content and instructions to send to third party software, in order to initialize it
    ''' </summary>
    ''' <returns>Readystate</returns>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Dim oReadyState As ReadyState
        Dim oPresentation As Presentation
        Dim iCompteur As Integer

        Try

            'Tasks commontasks
            oPresentation = My.Component.ApplicationManager.Application.ActivePresentation
            My.Component.InitComplete.CommonTasks(oPresentation)

            'Open Normal view
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 2, True)

            'Hide Slider
            Call My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("OutlineThumbnailsShowHide")

            'Configure shapes
            For iCompteur = 1 To My.Component.ApplicationManager.Application.ActivePresentation.Slides.Count
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, iCompteur, False)
            Next

            'Save presentation
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Call CommonTasks sub
            oReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)

            ' A non-Ok state from FinalTasks is returned as is instead of the base result.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            Dim oEx As WindowsApplicationException = New WindowsApplicationException( _
                                "Une erreur est survenue durant la phase d'initialisation de la classe : " _
                                                & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5213_InitComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx


        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function


#End Region


#Region " PreTest "


    ''' <summary>
    ''' PreTest function
    ''' </summary>
    ''' <returns>Readystate</returns>
    Public Overrides Function PreTest() As ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oReadyState As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'Call CommonTasks of PreTest.vb
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Checks run in a fixed order: common tasks, locating the working file, active
            ' presentation, tags, slide count. The first non-Ok state ends PreTest.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Activate application window
            My.Component.ApplicationManager.Activate()

            'Get valid presentation and Activate
            oReadyState = My.Component.PreTest.GetPresentation(Me.Resources, oPresentation, _
                                               System.IO.Path.GetFullPath(System.IO.Path.Combine _
                                            (Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))

            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Verif Presentation actives
            oReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, oPresentation)

            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Verifie la présence du Tag
            oReadyState = My.Component.PreTest.TagOk(Me.Resources, oPresentation)

            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Verifie si le nombre de slides est 5
            oReadyState = My.Component.PreTest.SlidesOk(Me.Resources, oPresentation, 5)

            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim oEx As WindowsApplicationException = New WindowsApplicationException( _
                                "Une erreur est survenue durant la phase de pré-test de la classe : " _
                                               & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5213_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx

        Finally

            ' Only the local reference is cleared; the presentation itself stays open for Test.
            oPresentation = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest

    End Function


#End Region


#Region " Test "


    ''' <summary>
    ''' Called by after end of the application is signaled
    ''' </summary>
    ''' <param name="result">The score of the test</param>
    ''' <returns>Readystate</returns>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState

        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oPaneView As Microsoft.Office.Interop.PowerPoint.Pane = Nothing
        Dim oTag As New Tag
        Dim oDocWind As Microsoft.Office.Interop.PowerPoint.DocumentWindow = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The result object is created before anything else, so every early return below hands
        ' back a filled score and message.
        result = New Interfaces.AssignedUnit.Result

        'Recovery of the active presentation
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            Dim sTitle1 As String
            Dim sTitle2 As String
            Dim sTitle3 As String
            Dim sTitle4 As String
            Dim sTitle5 As String
            Dim iCpt As Integer
            Dim iCpt2 As Integer
            'Recovers the active window
            Try
                ' If no document window is open, ActiveWindow raises a COM error. That counts as a
                ' failed attempt (score 0, response A), not as an error, so the state returned is
                ' still Ok.
                oDocWind = My.Component.ApplicationManager.Application.ActiveWindow
            Catch ex As System.Runtime.InteropServices.COMException
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End Try

            'Looks in the current window the outline view
            For iCpt2 = 1 To oDocWind.Panes.Count
                ' Only the first pane showing the outline view is kept; if none exists, oPaneView
                ' stays Nothing.
                If oDocWind.Panes.Item(iCpt2).ViewType = PpViewType.ppViewOutline Then
                    oPaneView = My.Component.ApplicationManager.Application.ActiveWindow.Panes.Item(iCpt2)
                    Exit For
                End If
            Next

            'Verification if the view is divided
            If oPaneView Is Nothing Or oDocWind.SplitHorizontal = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Check of the tag by shapes and the number of shapes
            For iCpt = 1 To 5
                ' Per slide the order is shape count, then tags, then text, all giving response C.
                ' The count test comes first so indexing shapes 1 and 2 cannot fail.
                If oPresentation.Slides.Item(iCpt).Shapes.Count < 2 Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
                ' Shape 1 must carry the JALRALOR1 tag and shape 2 the JALRALOR2 tag. If either is
                ' missing at that position, the attempt fails with response C.
                If Not oTag.CheckTag(oPresentation.Slides.Item(iCpt).Shapes.Item(1), "JALRALOR1") Or _
                   Not oTag.CheckTag(oPresentation.Slides.Item(iCpt).Shapes.Item(2), "JALRALOR2") Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
                'Checks if the tagged shapes contain text
                If oPresentation.Slides(iCpt).Shapes(1).TextFrame.HasText = MsoTriState.msoFalse Or _
                oPresentation.Slides(iCpt).Shapes(2).TextFrame.HasText = MsoTriState.msoFalse Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' The title of each slide is the text of its first shape, the one tagged JALRALOR1.
            sTitle1 = oPresentation.Slides(1).Shapes(1).TextFrame.TextRange.Text
            sTitle2 = oPresentation.Slides(2).Shapes(1).TextFrame.TextRange.Text
            sTitle3 = oPresentation.Slides(3).Shapes(1).TextFrame.TextRange.Text
            sTitle4 = oPresentation.Slides(4).Shapes(1).TextFrame.TextRange.Text
            sTitle5 = oPresentation.Slides(5).Shapes(1).TextFrame.TextRange.Text


            'Check the outline view
            If Not CheckLayout(oPaneView, sTitle1, sTitle2, sTitle3, sTitle4, sTitle5) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            ' Full marks are given only when every earlier check passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception

            Dim oEx As WindowsApplicationException = New WindowsApplicationException( _
                                "Une erreur est survenue durant la phase du test de la classe : " _
                                                & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5213_Test_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oEx

        Finally

            ' Clearing the references in Finally happens on both the early returns and the
            ' exception paths.
            oPresentation = Nothing
            oTag = Nothing
            oPaneView = Nothing
            oDocWind = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function


#End Region


#Region " TestComplete "


    ''' <summary>
    ''' Called after assessments are done. Its role may be to close opened applications
    ''' </summary>
    ''' <returns>a ReadyState</returns>
    Public Overrides Function TestComplete() As ReadyState

        Dim oReadyState As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'Call CommonTasks sub
            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            ' Any state other than Ok skips all remaining cleanup. A state of None still triggers
            ' cleanup of the personal and template folders before returning.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then

                    'To delete the temporary file used by an other application: we kill the file of .log
                    If Not My.Component.TestComplete.CloseAllFilesInJalralorFolders _
                    (Me.Paths.FullPersonalPath(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources).ReadyState _
                        = ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return My.Component.TestComplete.CloseAllFilesInJalralorFolders _
                        (Me.Paths.FullPersonalPath(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    End If

                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState

            End If

            'Restore User Parameters
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'Close working file according to test success
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Closes the other documents
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Restore User Parameters
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'To delete the temporary file used by an other application: we kill the file of .log
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.FullPersonalPath(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)

            ' Folder cleanup must succeed before FinalTasks runs; otherwise its state is returned.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Call FinalTasks sub
            oReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)

            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim oEx As WindowsApplicationException = New WindowsApplicationException( _
                                "Une erreur est survenue durant la phase du testcomplete de la classe : " _
                                                & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5213_TestComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete

    End Function


#End Region


#Region " Private Functions "


    ''' <summary>
    ''' Check the Layout of the slides
    ''' </summary>
    ''' <param name="oPaneView">Enter the Outline Pane</param>
    ''' <param name="sTitle1">Title of the slide 1</param>
    ''' <param name="sTitle2">Title of the slide 2</param>
    ''' <param name="sTitle3">Title of the slide 3</param>
    ''' <param name="sTitle4">Title of the slide 4</param>
    ''' <param name="sTitle5">Title of the slide 5</param>
    ''' <returns>A boolean, True is the outline view is good, False if bad</returns>
    Private Function CheckLayout _
    (ByVal oPaneView As Microsoft.Office.Interop.PowerPoint.Pane, _
    ByVal sTitle1 As String, ByVal sTitle2 As String, ByVal sTitle3 As String, _
    ByVal sTitle4 As String, ByVal sTitle5 As String) As Boolean
        Dim iSlideNumber As Integer
        Dim oOldViewType As PpViewType
        Dim oTxtRange As Microsoft.Office.Interop.PowerPoint.TextRange = Nothing
        Dim oSelRange2 As Microsoft.Office.Interop.PowerPoint.SlideRange = Nothing
        Dim bViewChange As Boolean = False
        Dim oSelRange As Microsoft.Office.Interop.PowerPoint.SlideRange = Nothing
        Dim sText As String = ""
        Dim oApp As Microsoft.Office.Interop.PowerPoint.Application
        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckLayout")

        Try

            'Gets oApp as a reference to the powerpointApplication 
            oApp = My.Component.ApplicationManager.Application

            'Checks if the view is the outline view
            If oApp.ActiveWindow.ActivePane.ViewType <> PpViewType.ppViewOutline Then
                oOldViewType = oApp.ActiveWindow.ActivePane.ViewType
                'Changes the boolean bViewChange to indicate it needs to go back in the end to the original view
                bViewChange = True
                'Slide view change
                oPaneView.Activate()
            End If

            'Sets the selected slide in oSelRange variable
            If oApp.ActiveWindow.Selection.SlideRange.Count = 1 Then
                'Get selection
                iSlideNumber = oApp.ActiveWindow.Selection.SlideRange.SlideNumber
            End If

            ' The current slide selection is saved before SelectAll replaces it, so ReInitView can
            ' select the same slides again.
            oSelRange = oApp.ActiveWindow.Selection.SlideRange

            'Select all
            oApp.CommandBars.ExecuteMso("SelectAll")
            'Sets the selected text into the variable oTxtRange
            oTxtRange = oApp.ActiveWindow.Selection.TextRange
            'Sets the selection slides into the variable oselrange2
            oSelRange2 = oApp.ActiveWindow.Selection.SlideRange

            'Checks if the text is not in the title zone
            If oTxtRange.Count <> 1 And oTxtRange.Count <> 5 Then
                ReInitView(oSelRange, bViewChange, oOldViewType)
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "False")
                Return False
            End If

            If oTxtRange.Count = 1 Then
                ' Builds the titles joined and ended by carriage returns and compares them
                ' case-insensitively. Titles A, B, C, D, E give "A\rB\rC\rD\rE\r", so
                ' "a\rb\rc\rd\re\r" matches. Any extra paragraph or missing final return makes it
                ' fail.
                sText = sTitle1 & Chr(13) & sTitle2 & Chr(13) & sTitle3 & Chr(13) & sTitle4 & Chr(13) & sTitle5 & Chr(13)
                If sText.ToLower <> oTxtRange.Text.ToLower Then
                    ReInitView(oSelRange, bViewChange, oOldViewType)
                    TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "False")
                    Return False
                End If
            End If

            'Reinit the view
            ReInitView(oSelRange, bViewChange, oOldViewType)

            TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "True")
            Return True

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw

        Catch ex As Exception

            Dim oEx As WindowsApplicationException = New WindowsApplicationException( _
                                "Une erreur est survenue durant la fonction CheckLayout", ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5213_CheckLayout_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw oEx

        Finally

            oApp = Nothing
            oTxtRange = Nothing
            oSelRange2 = Nothing
            oSelRange = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Used to reinitialize the view to a state anterior to the user's action
    ''' </summary>
    ''' <param name="oSelectRange">Slides selected before the action</param>
    ''' <param name="bChangeView">Old view mode</param>
    ''' <remarks></remarks>
    Private Sub ReInitView(ByVal oSelectRange As Microsoft.Office.Interop.PowerPoint.SlideRange, ByVal bChangeView As Boolean, ByVal iIndexPane As Microsoft.Office.Interop.PowerPoint.PpViewType)
        Dim iCpt As Integer
        Try
            TraceHelp.DebutTrace(Me.GetType.ToString, "ReInitView")

            'Reinit view
            oSelectRange.Select()

            'Resets to original view
            If bChangeView = True Then
                ' Runs only when CheckLayout switched panes. It activates each pane whose view
                ' type equals the saved one, so iIndexPane holds a view type rather than a pane
                ' index.
                For iCpt = 1 To My.Component.ApplicationManager.Application.ActiveWindow.Panes.Count
                    'Sets to old view
                    If My.Component.ApplicationManager.Application.ActiveWindow.Panes.Item(iCpt).ViewType = iIndexPane Then
                        My.Component.ApplicationManager.Application.ActiveWindow.Panes.Item(iCpt).Activate()
                    End If
                Next
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "ReInitView")
            Throw

        Catch ex As Exception

            Dim oEx As WindowsApplicationException = New WindowsApplicationException( _
                                "Une erreur est survenue durant la fonction ReInitView", ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x5213_ReInitView_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "ReInitView")
            Throw oEx

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "ReInitView")

    End Sub


#End Region


End Class
