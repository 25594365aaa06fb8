#Region " Imports "

Imports Microsoft
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Client
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base

#End Region

#Region " Class AU2x5416 "

''' <summary>
''' Grades a hyperlink from the tagged placeholder on slide 1 to slide 5 of a copied working
''' presentation. pioUserParameters is filled in PreInit and Init and read back in TestComplete,
''' so those phases share this instance's state.
''' </summary>
Friend Class AU2x5416
    Inherits AssignedUnitModel

#Region " Enumerations "

    ''' <summary>
    ''' One error number per phase, running from &amp;H21CA17 to &amp;H21CA1C. Each is set only
    ''' on exceptions wrapped in that phase, never on a rethrown WindowsApplicationException.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x5416_PreInit_Error = &H21CA17
        AU2x5416_Init_Error = &H21CA18
        AU2x5416_InitComplete_Error = &H21CA19
        AU2x5416_PreTest_Error = &H21CA1A
        AU2x5416_Test_Error = &H21CA1B
        AU2x5416_TestComplete_Error = &H21CA1C
    End Enum

#End Region

#Region " Private Members "

    'Variable to store the application parameters (to restore them at the end of the unit)
    Private pioUserParameters As Tools.UserParameters
    'Object used to store the shape state
    Private oReturn As Tools.Tag.ShapeState

#End Region

#Region " Public Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#End Region

#Region " Protected Properties "

    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "PreInit"
    ''' <summary>
    ''' Prepare the environment for the assigned unit and check all things that could cause an error
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        'Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        'Initalization 
        Dim State As Base.AssignedUnit.ReadyState
        ' Checks run before anything is set up. The first non-Ok state returns before
        ' CommonTasks runs and before the application parameters are saved into
        ' pioUserParameters.
        Try
            Dim oReadyState As Base.AssignedUnit.ReadyState
            oReadyState = My.Component.PreInit.initAU(Me.Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            'Test if Powerpoint is istalled 
            State = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If State.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return State
            End If

            'Test if there is no dialog box has not been closed 
            State = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If State.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return State
            End If

            'Common tasks
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths)

            'Save parameters of the application
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch exception As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException is rethrown unchanged, so the ErrorNumber it
            ' already carries is kept. Any other exception is wrapped below with this phase's
            ' number. Init, InitComplete, PreTest, Test and TestComplete follow the same
            ' pattern.
            Throw

        Catch exception As Exception
            Dim newException As New Common.Exceptions.WindowsApplicationException( _
                         "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exception)
            newException.ErrorNumber = enuExceptionNumber.AU2x5416_PreInit_Error
            Trace.TraceError("Error : " & newException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        'State OK
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Credates all the necessary objects for the assigned units and its launches the handling of the transactions.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        'Variables
        Dim fileinfo As Base.Component.FileInfos
        Dim infos As Base.Component.FolderInfos
        Dim Presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        'Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            infos = New Base.Component.FolderInfos
            infos.SourceFolder = Me.Paths.SourceFilePath
            ' PreTest rebuilds the working file path from Paths(Resources) and
            ' File_DestinationName_1. This folder and that name must stay in step with it, or
            ' GetPresentation will not find the file.
            infos.DestinationFolder = Me.Paths(Me.Resources)

            'Duplication of the file. (with the assigned name) 
            fileinfo = New Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            infos.FileInfosList.Add(fileinfo)
            ' The learner works on this copy, never on the source file.
            Base.Component.FileSystem.FileCopy(infos, False)

            'Launch Powerpoint and open the presentation
            My.Component.ApplicationManager.Application.Activate()
            ' The file is opened not read-only, not untitled and with a window. The window is
            ' what ActiveWindow maximizes next. GetFullPath turns a relative destination
            ' folder into an absolute path.
            Presentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(infos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            'Method is called to maximize the window  
            If Not Presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Save parameters of the presentation
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'Common Tasks
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, pioUserParameters)

        Catch exception As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch exception As Exception
            Dim newException As New Common.Exceptions.WindowsApplicationException( _
                         "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exception)
            newException.ErrorNumber = enuExceptionNumber.AU2x5416_Init_Error
            Trace.TraceError("Error : " & newException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newException

        Finally
            infos = Nothing
            fileinfo = Nothing
            Presentation = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        'State OK
        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Perform all necessary tasks to end the transactions and prepare the environment for learner access.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        'Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'Common tasks
            My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

            'Activate the first slide
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            'Tag the shapes in the slide 1 and the slide 5
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)
            ' Slides 1 and 5 are tagged before the save, so the tags are stored in the working
            ' file. PreTest and Test find the slide 1 shape by its tag name.
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 5, False)

            'Save the file 
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Final tasks
            Dim finalState As Base.AssignedUnit.ReadyState
            finalState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If finalState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return finalState
            End If

        Catch exception As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch exception As Exception
            Dim newException As New Common.Exceptions.WindowsApplicationException( _
                         "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exception)
            newException.ErrorNumber = enuExceptionNumber.AU2x5416_InitComplete_Error
            Trace.TraceError("Error : " & newException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        'State OK
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Prepare the test phase on the client
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim myPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        'Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            'Test if there is no dialogbox opened on the client side
            Dim State As Base.AssignedUnit.ReadyState
            ' Checks run in order, and the first non-Ok state is returned. The later checks
            ' depend on myPresentation being set by GetPresentation.
            State = My.Component.PreTest.CommonTasks(Me.Resources)
            If State.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return State
            End If

            'Activate Powerpoint
            My.Component.ApplicationManager.Activate(False)

            'Test if the presentation on the client side is the right one
            State = My.Component.PreTest.GetPresentation(Me.Resources, myPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' myPresentation goes in as Nothing and is used by every check below. The path is
            ' built the same way as the destination in Init.
            If State.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return State
            End If

            'Test if the presentation is active
            State = My.Component.PreTest.IsPresentationActive(Me.Resources, myPresentation)
            If State.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return State
            End If

            'Check whether the presentation has any tag
            State = My.Component.PreTest.TagOk(Me.Resources, myPresentation)
            If State.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return State
            End If

            'Check whether the number of slide is correct
            State = My.Component.PreTest.SlidesOk(Me.Resources, myPresentation, 5)
            ' Five slides are passed because Test reads Slides(5) directly.
            If State.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return State
            End If

            'Check whether the shape in slide 1 is tagged and has the right name
            State = My.Component.PreTest.TagShapeOk(Me.Resources, myPresentation, 1, Me.Resources.GetStringValue("Var_TagNameSlide1"), oReturn, False)
            ' The tag name Var_TagNameSlide1 is the same one Test uses, so a shape that passes
            ' here is the one that gets graded.
            If State.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return State
            End If
        Catch exception As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch exception As Exception
            Dim newException As New Common.Exceptions.WindowsApplicationException( _
                                         "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exception)
            newException.ErrorNumber = enuExceptionNumber.AU2x5416_PreTest_Error
            Trace.TraceError("Error : " & newException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newException
        Finally
            myPresentation = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        'State ok
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Handle tests on the client-side and return if successful if the learner performs the activity.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        ' DECLARATION DES VARIABLES
        Dim myPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim tagObj As New Tools.Tag()
        Dim myShapeProperties As New Tools.Tag.ShapeState
        Dim myShape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing
        ' Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Initialize a result object
        result = New Interfaces.AssignedUnit.Result

        ' Check if the presentation is still active before all
        myPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        ' ActivePresentation is read just before this Try, so a failure there is neither
        ' wrapped as AU2x5416_Test_Error nor closed with FinTrace. Every check below that
        ' fails sets Score to 0, sets its own response message and returns ReadyState Ok. The
        ' first failing check decides the message, and Score is only ever 0 or 100. A wrong
        ' answer is reported through result; the ready state only tells whether the unit
        ' itself ran.
        Try
            ' FIRST CHECK : THE ONE ON THE HYPERLINK DEPENDING OF THE APPLICATION MECHANISM
            ' Check whether the shape in slide 1 is tagged and has the right name
            myShapeProperties = tagObj.CheckPresentationShape( _
                        myPresentation, 1, Me.Resources.GetStringValue("Var_TagNameSlide1"), True)
            ' ShapeIndex comes from the tag lookup above, not from a fixed position on the
            ' slide.
            myShape = myPresentation.Slides(1).Shapes(myShapeProperties.ShapeIndex)

            ' The tagged shape must still be a placeholder. If it is another shape type, the
            ' attempt fails before any hyperlink is read.
            If Not myShape.Type = Microsoft.Office.Core.MsoShapeType.msoPlaceholder Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' SECOND CHECK : THE ONE ON THE HYPERLINK DEPENDING OF THE TEXT DISPLAYED
            If myShape.TextFrame.TextRange.Text <> Me.Resources.GetStringValue("Var_TextLinkSlide1") Then
                ' The whole text of the placeholder must equal Var_TextLinkSlide1. Extra text
                ' around the link fails with the same message as a wrong shape type.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' THIRD CHECK : EXISTENCE OF THE HYPERLINK
            If myPresentation.Slides(1).Hyperlinks.Count = 0 Then
                ' This runs after the shape text check. A placeholder with the right text but
                ' no link therefore gets Html_Response_D rather than B.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' FOURTH CHECK : TYPE AND TEXT DISPLAYED OF THE HYPERLINK
            If myPresentation.Slides(1).Hyperlinks(1).Type <> Microsoft.Office.Core.MsoHyperlinkType.msoHyperlinkRange _
            OrElse myPresentation.Slides(1).Hyperlinks(1).TextToDisplay.ToLower() <> Me.Resources.GetStringValue("Var_TextLinkSlide1").ToLower Then
                ' Only the first hyperlink of slide 1 is graded, and any others are ignored.
                ' Both sides are lowered before comparing, so a difference in case alone does
                ' not fail this check.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'FOURTH BIS CHECK : THE HYPERLINK MUST HAVE A SUBADDRESS
            If myPresentation.Slides(1).Hyperlinks(1).SubAddress Is Nothing Then
                ' Only Nothing is caught here. An empty SubAddress passes this check and is
                ' rejected by the part count below, with the same message.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' FIFTH CHECK : The link has a subaddress which correspond to the slide 5 of the current presentation
            Dim linkParts() As String = myPresentation.Slides(1).Hyperlinks(1).SubAddress.Split(","c)

            ' SubAddress is split on commas, and the parts are compared below as slide ID,
            ' slide number and slide title. An empty SubAddress gives one part, and a title
            ' containing a comma gives more than three. Both end here with Html_Response_C.
            If linkParts.Length <> 3 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The slide index must exist / The slide ID must have the good value / The slide number must have the good value / 
            If Not ((linkParts(0) = "-1" And linkParts(1) = "-1" And linkParts(2) = "LAST") _
            Or (linkParts(0) = myPresentation.Slides(5).SlideID.ToString() _
            Or linkParts(1) = "5" _
            Or linkParts(2) = Me.Resources.GetStringValue("Var_TextSlide5"))) Then
                ' Reached when no accepted target matches. Two forms are accepted. One is the
                ' exact triple "-1", "-1", "LAST". The other is any single match: the first
                ' part equals the SlideID of slide 5, or the second part is "5", or the third
                ' part equals Var_TextSlide5. One match is enough, so a link whose second part
                ' is "5" passes even if the ID and title differ. And/Or do not short-circuit
                ' in Visual Basic, so Slides(5) is always read. With fewer than five slides
                ' this throws and surfaces as AU2x5416_Test_Error instead of a score.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' IF IT IS OK
            result.Score = 100
            ' Reached only when every check above passed.
            result.Message = Me.Resources.HtmlWellDone

        Catch exception As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch exception As Exception
            Dim newException As New Common.Exceptions.WindowsApplicationException( _
                 "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exception)
            newException.ErrorNumber = enuExceptionNumber.AU2x5416_Test_Error
            Trace.TraceError("Error : " & newException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newException

        Finally
            ' CLOSE VARIABLES
            myPresentation = Nothing
            tagObj = Nothing
            myShapeProperties = Nothing
            myShape = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Runs cleaning on the client side.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        'Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Common tasks
            Dim cmpState As Base.AssignedUnit.ReadyState
            cmpState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If cmpState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only a None triggers closing all files in the folders, and other
                ' non-Ok states are returned without it. If that closing also fails, its state
                ' is returned instead of the fatal one.
                If cmpState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Close all files in the workspace or downloads folders of Mediaplus
                    Dim cmpState2 As Base.AssignedUnit.ReadyState
                    cmpState2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If cmpState2.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return cmpState2
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return cmpState
            End If

            'Restore All parameters for the presentation
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'Close the presentation
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Close other files 
            cmpState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' The presentation parameters are restored before the working file closes. The
            ' application parameters are restored only after the other files are closed, so an
            ' early return here leaves them unrestored.
            If cmpState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return cmpState
            End If

            'Restore All parameters for the application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Close all files in the workspace or downloads folders of Mediaplus
            cmpState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            ' On the normal path this is the only time the folders are swept, and it runs
            ' after both restores.
            If cmpState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return cmpState
            End If

            'Final tasks
            cmpState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If cmpState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return cmpState
            End If
        Catch exception As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch exception As Exception
            Dim newException As New Common.Exceptions.WindowsApplicationException( _
             "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exception)
            newException.ErrorNumber = enuExceptionNumber.AU2x5416_TestComplete_Error
            Trace.TraceError("Error : " & newException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newException
        Finally
            ' oReturn is cleared whether TestComplete finishes, returns early or throws.
            oReturn = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        'State OK
        Return MyBase.TestComplete()
    End Function
#End Region

End Class

#End Region
