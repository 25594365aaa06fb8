' Runs one PowerPoint exercise unit through the host's lifecycle: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. Each phase returns a ReadyState, and any state other than Ok
' stops that phase early and is handed back as it is. Init copies the exercise file into the
' working folder and opens it in PowerPoint. InitComplete tags the shapes on slide 1, writes a
' tint of 0.01 on the rectangle-tagged shape and saves; PreTest then validates the presentation
' and both tagged shapes, and Test scores by whether the square-tagged shape carries that same
' tint. The saved user parameters, the tag helper and the two shape results are fields shared
' across these calls, so the phases depend on running in that order.
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions

Friend Class AU2x5314
    Inherits AssignedUnitModel

#Region "'Enumerations'"
    ''' <summary>
    ''' Error numbers, one per lifecycle phase. A phase sets its number on the
    ''' WindowsApplicationException it builds when it wraps an unexpected exception.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5314_PreInit_Error = 2214228
        AU2x5314_Init_Error = 2214229
        AU2x5314_InitComplete_Error = 2214230
        AU2x5314_PreTest_Error = 2214231
        AU2x5314_Test_Error = 2214232
        AU2x5314_TestComplete_Error = 2214233
    End Enum
#End Region

    ''' <summary>
    ''' Filled by PreInit from SaveParamApplication. The same object is then passed to Init's
    ''' presentation and final tasks and to TestComplete's two restore calls.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Helper that finds a tagged shape on a slide. TestComplete sets it to Nothing, so
    ''' InitComplete, PreTest and Test cannot use it again on this instance after that.
    ''' </summary>
    Private oTag As New Tools.Tag
    ''' <summary>
    ''' State of the square-tagged shape on slide 1. PreTest sets it and Test sets it again before
    ''' reading its ShapeIndex.
    ''' </summary>
    Private oReturn1 As Tools.Tag.ShapeState
    ''' <summary>
    ''' State of the rectangle-tagged shape on slide 1. InitComplete sets it to find the shape it
    ''' tints, and PreTest sets it again for the delete and group checks.
    ''' </summary>
    Private oReturn2 As Tools.Tag.ShapeState

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Dim oGuid As System.Guid
            Return oGuid
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the base field pioPaths. DirectCast throws InvalidCastException if pioPaths
    ''' holds any other type. Indexing it with Resources, as in Paths(Resources), gives the working
    ''' destination folder used by Init, PreTest and TestComplete.
    ''' </summary>
    Protected Property Paths As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths
        Get
            Return DirectCast(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths)
        End Get
        Set(value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "'Overrides Function'"
    ''' <summary>
    ''' This function is raised on the launch of the AU
    ''' </summary>
    ''' 
    ''' <returns>
    ''' ReadyState struct
    ''' </returns>
    ''' 
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        
        Try
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' The unit setup runs first. A non-Ok state is returned unchanged before the
            ' installation and dialog checks run.
            oReadyState = My.Component.PreInit.initAU(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            ' Stops when the target application is not installed, so none of the later setup runs.
            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

                Return oReadyState
            End If

            ' Stops when a dialog box is still open in the application, before any shared setup
            ' touches it.
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

                Return oReadyState
            End If

            ' Common setup for the application process named in Resources. It runs only after all
            ' three checks above returned Ok.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Me.Paths)

            ' Keeps the application settings captured now so TestComplete can hand them back to
            ' RestoreParamApplication.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch oException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            ' Exceptions that are already WindowsApplicationException pass through unchanged, so
            ' their existing ErrorNumber is not replaced.
            Throw
        Catch oException As Exception
            ' Any other exception is wrapped with the class name and given the PreInit error
            ' number, then logged through Trace.TraceError before it is thrown.
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), oException)
            oWindowsApplicationException.ErrorNumber = CInt(EnuExceptionNumber.AU2x5314_PreInit_Error)

            Trace.TraceError("Error : " & oWindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            Throw oWindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every check returned Ok; the final ReadyState comes from the base
        ' class.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' This function is raised before launching the AU
    ''' </summary>
    ''' 
    ''' <returns>
    ''' ReadyState struct
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim oFolderInfosList As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oFilesInfosList As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oPres1 As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try
            ' Copy job from the component's source folder into the per-unit destination folder
            ' given by Paths(Resources).
            oFolderInfosList = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            oFolderInfosList.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfosList.DestinationFolder = Me.Paths(Resources)

            ' A single source/destination file-name pair read from the resource keys
            ' File_SourceName_1 and File_DestinationName_1. The destination name is reused below
            ' to open the copy and in PreTest to find it again.
            oFilesInfosList = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfosList.FileInfosList.Add(oFilesInfosList)

            ' The copy must finish before the Open call below, which opens the copied file in the
            ' destination folder rather than the source.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfosList, False)

            DirectCast(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint.Application).Activate()
            ' Presentations.Open arguments: ReadOnly = msoFalse, Untitled = msoFalse, WithWindow =
            ' msoTrue. The copy opens editable, under its own file name and in a visible window,
            ' so the later FileSave writes back to that same file.
            oPres1 = DirectCast(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint.Application).Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(oFolderInfosList.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            If oPres1 IsNot Nothing Then
                ' Maximizes PowerPoint's active window, and only when Open returned a
                ' presentation.
                DirectCast(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint.Application).ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Receives the parameters object saved in PreInit, after the working presentation is
            ' open.
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Me.Paths, pioUserParameters)

        Catch oException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw
        Catch oException As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), oException)
            oWindowsApplicationException.ErrorNumber = CInt(EnuExceptionNumber.AU2x5314_Init_Error)

            Trace.TraceError("Error : " & oWindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw oWindowsApplicationException
        Finally
            ' Runs on success and on exceptions, dropping the local references to the copy job and
            ' the opened presentation.
            oFolderInfosList = Nothing
            oFilesInfosList = Nothing
            oPres1 = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Cette fonction est appelée à la fin la phase d'initialisation
    ''' </summary>
    ''' 
    ''' <returns>
    ''' ReadyState struct
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Try

            ' Metting up
            Dim oPres1 As Microsoft.Office.Interop.PowerPoint.Presentation = DirectCast(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint.Application).ActivePresentation
            ' Works on whatever presentation is active at this point, which is expected to be the
            ' copy opened by Init.
            My.Component.InitComplete.CommonTasks(oPres1)
            ' Shows slide 1 in normal view; TagShapes and the shape lookup below both target slide
            ' 1.
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)
            ' Tagging must happen before CheckPresentationShape, which finds the rectangle by the
            ' Var_TagRectangle tag value.
            My.Component.InitComplete.TagShapes(DirectCast(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint.Application).ActivePresentation, 1, False)
            oReturn2 = oTag.CheckPresentationShape(DirectCast(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint.Application).ActivePresentation, 1, Resources.GetStringValue("Var_TagRectangle"), False)
            ' Writes a tint of 0.01 on the rectangle's fill colour. Test compares the square's
            ' tint, rounded to two places, against this same 0.01.
            DirectCast(DirectCast(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint.Application).ActivePresentation, Microsoft.Office.Interop.PowerPoint.Presentation).Slides(1).Shapes(oReturn2.ShapeIndex).Fill.ForeColor.TintAndShade = 0.01
            ' Saves through the FileSave ribbon command so the copy on disk keeps the tint and
            ' tags.
            DirectCast(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint.Application).CommandBars.ExecuteMso("FileSave")

            ' Setting down
            oReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)

            ' Only the FinalTasks state is checked in this phase; the earlier calls report
            ' problems only by throwing.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return oReadyState
            End If

        Catch oException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            Throw
        Catch oException As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), oException)
            oWindowsApplicationException.ErrorNumber = CInt(EnuExceptionNumber.AU2x5314_InitComplete_Error)

            Trace.TraceError("Error : " & oWindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            Throw oWindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Cette fonction est appelée juste avant l'évaluation de l'utilisateur
    ''' </summary>
    ''' <returns>
    ''' ReadyState struct
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        ' Placeholder shape type; it is set to msoShapeRectangle before use and reset again in the
        ' Finally block.
        Dim oShapeType As Microsoft.Office.Core.MsoAutoShapeType = CType(0, Microsoft.Office.Core.MsoAutoShapeType)

        Try
            oReadyState = My.Component.PreTest.CommonTasks(Resources)

            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' Brings the application forward before the presentation is looked up.
            My.Component.ApplicationManager.Activate(False)
            ' oPres starts as Nothing and is passed together with the full path of the copied
            ' file. Every check below uses whatever oPres holds after this call.
            oReadyState = My.Component.PreTest.GetPresentation(Resources, oPres, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPres)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' TagOk, SlidesOk (with 4), then the delete and group checks for each shape run in
            ' that order, and the first non-Ok state is returned.
            oReadyState = My.Component.PreTest.TagOk(Resources, oPres)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.SlidesOk(Resources, oPres, 4)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' The square is looked up on the active presentation and the rectangle on oPres. Both
            ' use slide 1 and pass True, where InitComplete passed False.
            oReturn1 = oTag.CheckPresentationShape(DirectCast(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint.Application).ActivePresentation, 1, Resources.GetStringValue("Var_TagSquare"), True)
            oReturn2 = oTag.CheckPresentationShape(oPres, 1, Resources.GetStringValue("Var_TagRectangle"), True)

            ' The same rectangle auto-shape type is used for both IsFormDeleted calls, the
            ' square's as well as the rectangle's.
            oShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeRectangle

            ' Square first, then rectangle. Each IsFormDeleted call gets the ShapeState found
            ' above for its shape.
            oReadyState = My.Component.PreTest.IsFormDeleted(Resources, oPres, 1, oReturn1, oShapeType)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsFormDeleted(Resources, oPres, 1, oReturn2, oShapeType)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' Run only after both shapes passed the delete check, with the same ShapeStates as
            ' above.
            oReadyState = My.Component.PreTest.IsFormGrouped(Resources, oPres, 1, oReturn1)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsFormGrouped(Resources, oPres, 1, oReturn2)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If
           
        Catch oException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            Throw
        Catch oException As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), oException)
            oWindowsApplicationException.ErrorNumber = CInt(EnuExceptionNumber.AU2x5314_PreTest_Error)

            Trace.TraceError("Error : " & oWindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            Throw oWindowsApplicationException
        Finally
            oPres = Nothing
            ' Runs even on early returns and exceptions, so no presentation reference is kept in
            ' this method.
            oShapeType = CType(0, Microsoft.Office.Core.MsoAutoShapeType)
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        ' Reached only when every check returned Ok; the final state comes from the base class.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Cette fonction calcule le score de l'UA
    ''' </summary>
    ''' 
    ''' <param name="result">
    ''' This parameter contains a reference to the score object. This one will store the reference to the object containing the point of the UA evaluation
    ''' </param>
    ''' 
    ''' <returns>
    ''' ReadyState struct
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Dim oPres2 As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        ' A new Result replaces whatever the caller passed in, before any check runs.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        ' This runs before the Try, so an exception here is not wrapped with the Test error
        ' number.
        oPres2 = DirectCast(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint.Application).ActivePresentation
       
        Try
            ' Re-locates the square on slide 1 instead of relying on the value PreTest stored in
            ' oReturn1.
            oReturn1 = oTag.CheckPresentationShape(DirectCast(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint.Application).ActivePresentation, 1, Resources.GetStringValue("Var_TagSquare"), True)
            ' The tint is widened to Double and rounded to two places with Math.Round's default
            ' mode. For example, 0.006 and 0.014 both round to 0.01 and pass, while 0.004 rounds
            ' to 0 and scores 0.
            If Math.Round(CDbl(DirectCast(oPres2, Microsoft.Office.Interop.PowerPoint.Presentation).Slides(1).Shapes(oReturn1.ShapeIndex).Fill.ForeColor.TintAndShade), 2) <> 0.01 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                ' A failed check is still reported as Ok; the outcome is carried by Score and
                ' Message, not by the ReadyState.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks, with the shared success message, when the tint matches.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch oException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

            Throw
        Catch oException As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), oException)
            oWindowsApplicationException.ErrorNumber = CInt(EnuExceptionNumber.AU2x5314_Test_Error)

            Trace.TraceError("Error : " & oWindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

            Throw oWindowsApplicationException
        Finally
            oPres2 = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' Returns Ok directly and does not call the base Test.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    '''  Cette fonction est appelé à la fin la phase d'évaluation
    ''' </summary>
    ''' 
    ''' <returns>
    ''' ReadyState struct 
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        Try
            ' The CommonTasks state decides whether the clean-up below runs at all.
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)

            ' When CommonTasks is not Ready, the files in the course folders are closed only for
            ' None. If that close also fails, its state replaces the original one. Otherwise
            ' the original state is returned.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oCloseState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
                    If oCloseState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return oCloseState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            ' Presentation settings are restored from the PreInit parameters object before the
            ' working file is closed.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Closes the working file; 1 is passed as its index, and no state is checked here.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' A non-Ok state here stops TestComplete before the application settings are restored.
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            ' Application settings are restored only after the other files are closed.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
           
            ' The same folder clean-up used on the None path, run here after a normal close. It
            ' takes the destination folder and the full template path.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            ' The FinalTasks state is returned only when it is not Ok; otherwise the base
            ' TestComplete decides the result.
            oReadyState = My.Component.TestComplete.FinalTasks(Resources, Me.Paths)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

        Catch oException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw
        Catch oException As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), oException)
            oWindowsApplicationException.ErrorNumber = CInt(EnuExceptionNumber.AU2x5314_TestComplete_Error)

            Trace.TraceError("Error : " & oWindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw oWindowsApplicationException
        Finally
            ' Runs on every exit path, including early returns. The tag helper and both shape
            ' results are released, so this instance cannot run the shape-based phases again.
            oTag = Nothing
            oReturn1 = Nothing
            oReturn2 = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
