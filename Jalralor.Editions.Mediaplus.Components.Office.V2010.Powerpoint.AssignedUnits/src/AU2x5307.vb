Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Common.Exceptions

Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Office.Interop

''' <summary>
''' Runs one graded exercise on a copied presentation through the assigned-unit lifecycle: PreInit,
''' Init, InitComplete, PreTest, Test and TestComplete, each overriding the base and handing shared
''' steps to My.Component helpers. PreInit and Init fill pioUserParameters with settings, and Init
''' copies the exercise file into the personal folder and opens it. InitComplete tags the triangle
''' on slide 1, keeps its first adjustment in fAdjustment and saves. PreTest checks the learner's
''' file and refreshes oReturn, whose ShapeIndex Test uses to grade type, size, position, rotation
''' and reshaping against resource values and fAdjustment, before TestComplete restores settings and
''' closes files. Each phase returns the first non-Ok state it meets, rethrows
''' WindowsApplicationException unchanged and wraps any other exception with its own
''' enuExceptionNumber member.
''' </summary>
Friend Class AU2x5307
    Inherits AssignedUnitModel

#Region " Enumération "
    ''' <summary>
    ''' The members after the first number up from it: Init_Error is 2214178, and so on up to
    ''' TestComplete_Error at 2214182. IsFormDeleted307_Error has its own fixed value.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase's generic Catch block sets its matching member as the wrapped exception's
        ''' ErrorNumber, so the number in a logged error tells which phase or check failed.
        ''' </summary>
        AU2x5307_PreInit_Error = 2214177
        AU2x5307_Init_Error
        AU2x5307_InitComplete_Error
        AU2x5307_PreTest_Error
        AU2x5307_Test_Error
        AU2x5307_TestComplete_Error
        AU2x5307_IsFormDeleted307_Error = 2214849
    End Enum
#End Region

#Region " Properities "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Folder provider read by the phases: PreInit passes it to commonTasks, Init copies from
    ''' SourceFilePath into FullPersonalPath, PreTest rebuilds the learner's file path from
    ''' FullPersonalPath, and TestComplete closes files under FullPersonalPath and FullTemplatePath.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property
    ''' <summary>
    ''' Assigned by PreInit from SaveParamApplication, then passed to SaveParamPresentation in Init,
    ''' so one object carries both sets of settings; TestComplete hands it to both restore calls. If
    ''' PreInit returns before its last step, PreInit does not assign it.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Baseline read once in InitComplete from the tagged triangle and compared in Test with exact
    ''' Double equality. Example: if InitComplete reads 0.5 and the learner never drags the handle,
    ''' Test finds 0.5 = 0.5 and gives feedback E.
    ''' </summary>
    Private fAdjustment As Double
    ''' <summary>
    ''' Tagged-shape lookup result, set in InitComplete and replaced in PreTest. ShapeIndex is used
    ''' as the index into slide 1's Shapes, and LessShape tells IsFormDeleted307 that the tagged
    ''' shape is gone. TestComplete sets it to Nothing.
    ''' </summary>
    Private oReturn As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.Tag.ShapeState
    ''' <summary>
    ''' Created with the instance and used for both CheckPresentationShape calls; TestComplete sets
    ''' it to Nothing in its Finally block.
    ''' </summary>
    Private oTag As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.Tag
#End Region

#Region "PreInit "
    ''' <summary>
    ''' Three gating checks run in order, unit initialization, application installed, no dialog box
    ''' open, and the first non-Ok state goes back to the caller; after they pass, the shared
    ''' preparation runs and application settings are saved before the base PreInit result is
    ''' returned.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim oReadyState As AssignedUnit.ReadyState
        Const PROC_NAME As String = "PreInit"
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, PROC_NAME)

        Try
            oReadyState = My.Component.PreInit.initAU(Me.Resources)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            oReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
                Return oReadyState
            End If

            oReadyState = My.Component.PreInit.isDialogBoxClosed(Resources)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
                Return oReadyState
            End If

            ' Reached only after all three checks returned Ok; it receives the application process
            ' name and the folder provider.
            My.Component.PreInit.commonTasks(Resources.ApplicationProcessName, Me.Resources, Paths)
            ' Saves the user's application settings. TestComplete restores them through
            ' pioUserParameters.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch ex As WindowsApplicationException
            ' Exceptions already wrapped by lower layers keep their own ErrorNumber; this block
            ' adds only the end trace before rethrowing.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name in its message and the original
            ' as inner exception, logged through Trace.TraceError, and thrown; the later phases
            ' follow the same pattern with their own numbers.
            Dim threwEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            threwEx.ErrorNumber = enuExceptionNumber.AU2x5307_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & threwEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
            Throw threwEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
        ' Returned only when every check in the Try was Ok.
        Return MyBase.PreInit()
    End Function
#End Region

#Region " Init"
    ''' <summary>
    ''' Copies the exercise file from the source folder into the personal folder, opens the copy,
    ''' maximizes its window when it opened, and saves presentation settings before the shared final
    ''' tasks.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Const PROC_NAME As String = "Init"
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, PROC_NAME)

        Dim oFolderInfos As FolderInfos
        Dim oFileInfos As FileInfos
        Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try
            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            ' The destination is resolved through Resources, so the copy lands in the per-user
            ' folder that PreTest later combines with the same destination name.
            oFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

            ' One FileInfos pairs the source name with the destination name from resources;
            ' File_DestinationName_1 is reused to open the copy here and to find it in PreTest, so
            ' the three uses must stay in step.
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            ' The copy has to finish before Open below, which opens the destination copy rather
            ' than the source file.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)

            My.Component.applicationManager.Application.Activate()

            ' Path.Combine joins folder and name, and GetFullPath makes the result absolute: a
            ' relative folder Work with name Ex.pptx becomes Work\Ex.pptx under the current
            ' directory.
            oPres = My.Component.applicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            ' The window is maximized only when Open returned a presentation.
            If Not oPres Is Nothing Then
                My.Component.applicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Saves the presentation settings into the same pioUserParameters. TestComplete
            ' restores them before the working file is closed.
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            ' FinalTasks receives pioUserParameters after both the application and the
            ' presentation settings have been saved into it.
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
            Throw
        Catch ex As Exception
            Dim threwEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            threwEx.ErrorNumber = enuExceptionNumber.AU2x5307_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & threwEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
            Throw threwEx
        Finally
            ' Only the local references are cleared. The opened presentation stays open for
            ' the learner.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oPres = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Prepares the opened file for the learner: shared setup, normal view on slide 1, tagging,
    ''' baseline capture and save, then final shared tasks whose non-Ok state is returned in place
    ''' of the base result.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Const PROC_NAME As String = "InitComplete"
        Dim oReadyState As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, PROC_NAME)
        Try
            ' Works on ActivePresentation, so the file opened by Init has to be the active
            ' presentation when this runs.
            My.Component.initComplete.CommonTasks(My.Component.applicationManager.Application.ActivePresentation)
            ' Normal view on slide 1, the slide that tagging, the baseline read and every later
            ' check use.
            My.Component.initComplete.activeSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            ' Tagging must come before CheckPresentationShape, which finds the triangle by the
            ' Var_TagTriangle tag.
            My.Component.initComplete.TagShapes(My.Component.applicationManager.Application.ActivePresentation, 1, False)

            ' Slide 1 and the Var_TagTriangle resource name identify the shape; PreTest repeats
            ' the lookup with the same pair on the learner's file.
            oReturn = oTag.CheckPresentationShape(My.Component.applicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagTriangle"), False)
            ' Records the triangle's first adjustment value as it was before the learner
            ' worked on it. Test compares against this value, so it must be read here, before
            ' the learner can edit the file.
            fAdjustment = My.Component.applicationManager.Application.ActivePresentation.Slides(1).Shapes(oReturn.ShapeIndex).Adjustments(1)

            ' Saves only after tagging and reading the adjustment, so the learner starts from
            ' the saved, tagged file.
            My.Component.applicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' Runs after the save; a non-Ok state is passed back to the caller.
            oReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
                Return oReadyState
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
            Throw
        Catch ex As Exception
            Dim threwEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            threwEx.ErrorNumber = enuExceptionNumber.AU2x5307_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & threwEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
            Throw threwEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Checks that the learner's work can be graded: shared checks, the working presentation is
    ''' found and active, its tags are intact, its slides pass SlidesOk, the triangle is still
    ''' present and not grouped. The first non-Ok state stops the phase and is returned, so Test
    ''' runs only on a file that passed all of them.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Const PROC_NAME As String = "PreTest"
        Dim oReadyState As AssignedUnit.ReadyState
        Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, PROC_NAME)
        Try
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
                Return oReadyState
            End If

            ' Brings the application forward before the working presentation is looked up by its
            ' full path.
            My.Component.applicationManager.Activate(False)
            ' Each PreTest check returns the first state that is not Ok. The later
            ' checks use oPres, so GetPresentation must succeed first.
            oReadyState = My.Component.PreTest.GetPresentation(Me.Resources, oPres, Path.GetFullPath(Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.isPresentationActive(Me.Resources, oPres)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.tagOk(Me.Resources, oPres)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.SlidesOk(Me.Resources, oPres, 4)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
                Return oReadyState
            End If

            ' Looks the triangle up again by tag, this time on the learner's file. This
            ' replaces the ShapeState from InitComplete. Test reads oReturn.ShapeIndex, so
            ' PreTest must run before Test.
            oReturn = oTag.CheckPresentationShape(My.Component.applicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagTriangle"), True)
            ' Passes the fresh oReturn and the expected name from Var_NameShape; a missing tagged
            ' shape, or an isosceles triangle at its index under another name, stops PreTest with
            ' the warning before Test indexes the shape.
            oReadyState = IsFormDeleted307(Resources, oPres, 1, oReturn, Resources.GetStringValue("Var_NameShape"))
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
                Return oReadyState
            End If

            ' The group check runs only after IsFormDeleted307 has confirmed that the tagged
            ' shape is still present.
            oReadyState = My.Component.PreTest.IsFormGrouped(Resources, oPres, 1, oReturn)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
                Return oReadyState
            End If


        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
            Throw
        Catch ex As Exception
            Dim threwEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            threwEx.ErrorNumber = enuExceptionNumber.AU2x5307_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & threwEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
            Throw threwEx
        Finally
            ' Only the local reference is released; oReturn keeps the index that Test needs.
            oPres = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Checks run in a fixed order and stop at the first failure, so the order decides which
    ''' feedback the learner sees: type (D), size (A), position (B), rotation (C), then
    ''' reshaping (E). Only a shape passing all five scores 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Const PROC_NAME As String = "Test"
        ' Expected width, height, left and top come from resource strings, so the graded values
        ' can change without touching the comparisons below.
        Dim fHeight As Double
        Dim fLeft As Double
        Dim fTop As Double
        Dim fWidth As Double
        Dim oCommon As New Tools.Common
        Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim i As Integer = 0
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, PROC_NAME)
        ' The result is replaced before the Try, so the caller's result is reset even if the
        ' test then throws.
        result = New AssignedUnit.Result
        ' ActivePresentation is read outside the Try, so a failure here is not wrapped with the
        ' Test error number.
        oPres = My.Component.applicationManager.Application.ActivePresentation

        Try
            fHeight = Convert.ToDouble(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_HeightTriangle")))
            fWidth = Convert.ToDouble(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_WidthTriangle")))
            fLeft = Convert.ToDouble(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_LeftTriangle")))
            fTop = Convert.ToDouble(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_TopTriangle")))
            ' The index comes from PreTest's lookup and is applied to slide 1 of the active
            ' presentation, so the learner's file must still be active when Test runs.
            i = oReturn.ShapeIndex

            ' The type test comes first, and OrElse means AutoShapeType is read only when the
            ' shape is an autoshape. Anything other than an isosceles triangle gets feedback D
            ' and score 0, whatever its size or position.
            If Not oPres.Slides(1).Shapes(i).Type = Microsoft.Office.Core.MsoShapeType.msoAutoShape OrElse Not oPres.Slides(1).Shapes(i).AutoShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeIsoscelesTriangle Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME, "Html_Response_D")
                ' A failed criterion is a graded result, not an error: the returned state is Ok,
                ' and score and message carry the outcome.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf Not Math.Round(oPres.Slides(1).Shapes(i).Width, 3) = fWidth Or
                Not Math.Round(oPres.Slides(1).Shapes(i).Height, 3) = fHeight Then
                ' Width and height are rounded to 3 decimals and compared exactly with the parsed
                ' values, and Or evaluates both sides. Example: a width of 200.0004 rounds to 200
                ' and passes against 200, while 200.0006 rounds to 200.001 and fails with A.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME, "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf Not Math.Round(oPres.Slides(1).Shapes(i).Top, 3) = fTop Or
                Not Math.Round(oPres.Slides(1).Shapes(i).Left, 3) = fLeft Then
                ' Top and left use the same 3-decimal rounding but are checked only after size
                ' passed, so a shape both resized and moved gets A, not B.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME, "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf oPres.Slides(1).Shapes(i).Rotation <> 0 Then
                ' Rotation is compared without rounding, so any nonzero angle, 90 or 0.5 alike,
                ' gives C.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME, "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf oPres.Slides(1).Shapes(i).Adjustments.Item(1) = fAdjustment Then
                ' Equal to the InitComplete baseline means the handle was not moved, so E is
                ' returned; a change in either direction passes this check.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME, "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Reached only when all five checks pass; the Ok state is returned after the Try.
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
            Throw
        Catch ex As Exception
            Dim threwEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            threwEx.ErrorNumber = enuExceptionNumber.AU2x5307_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & threwEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
            Throw threwEx
        Finally
            ' Finally also runs on the early feedback returns, so these references are cleared on
            ' every path out of Test.
            oPres = Nothing
            oCommon = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME, "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Cleans up after grading: shared checks, presentation settings restored, working file and
    ''' other files closed, application settings restored, files in the working folders closed, then
    ''' final tasks; each checked step's non-Ok state is returned at once.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Const PROC_NAME As String = "TestComplete"
        Dim oReadyState As AssignedUnit.ReadyState
        Dim oRet As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, PROC_NAME)
        Try
            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Files in the working folders are closed only when CommonTasks reports
                ' None. Any other non-go-on state returns without closing them.
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Both the personal and the template folder are passed, so open files from
                    ' either are closed.
                    oRet = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    ' A failed close takes precedence over the None state from CommonTasks.
                    If Not oRet.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
                        Return oRet
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
                ' Otherwise the CommonTasks state itself goes back to the caller.
                Return oReadyState
            End If
            ' Presentation settings are restored before CloseWorkingFile, while the working
            ' presentation is still open.
            My.Component.testComplete.RestoreParamPresentation(pioUserParameters)

            ' No state is checked for CloseWorkingFile, so only an exception from it stops
            ' TestComplete here.
            My.Component.testComplete.CloseWorkingFile(Resources, 1)
            oReadyState = My.Component.testComplete.CloseOtherFiles(Resources)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
                Return oReadyState
            End If

            ' Application settings are restored only after the working file and other files
            ' have been closed.
            My.Component.testComplete.RestoreParamApplication(pioUserParameters)
            ' The folder-wide close comes after application settings are restored and is the last
            ' closing step before FinalTasks.
            oReadyState = My.Component.testComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
                Return oReadyState
            End If
            oReadyState = My.Component.testComplete.FinalTasks(Resources, Paths)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
                Return oReadyState
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
            Throw
        Catch ex As Exception
            Dim threwEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            threwEx.ErrorNumber = enuExceptionNumber.AU2x5307_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & threwEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
            Throw threwEx
        Finally
            ' Runs on every exit, error paths included, so the shape lookup and the Tag object are
            ' not kept past this phase.
            oReturn = Nothing
            oTag = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
        Return MyBase.TestComplete()
    End Function
#End Region

#Region " IsFormDeleted307 "
    ''' <summary>
    ''' Returns ShowDialogAndWaitForManualAction with the warning box when the tagged shape is missing (LessShape).
    ''' It does the same when the shape at the tagged index is an isosceles triangle whose name
    ''' differs from sNameForm, ignoring case. In every other case it returns Ok.
    ''' </summary>
    Private Function IsFormDeleted307(ByVal resources As V1.ResourceManager, ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal iSlide As Integer, ByVal oReturn As Tag.ShapeState, ByVal sNameForm As String) As AssignedUnit.ReadyState
        Const PROC_NAME As String = "IsFormDeleted307"
        ' A new content object per call; it is attached to the returned state in both dialog cases
        ' and dropped when Ok is returned.
        Dim oMsgBoxContent As New V1.Forms.MessageBoxContent

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, PROC_NAME)
        Try
            ' The warning content is built before the checks but is returned only on the
            ' ShowDialogAndWaitForManualAction paths.
            With oMsgBoxContent
                .Message = resources.GetStringValue("General_Message_D")
                .Title = resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Exclamation
            End With
            ' LessShape is tested first, so the indexed lookup in the next branch is not reached
            ' when the tagged shape is missing.
            If oReturn.LessShape Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME, "ShowDialogAndStartAgain")
            ElseIf Not oPresentation.Slides(iSlide).Shapes(oReturn.ShapeIndex).Name.ToLower = sNameForm.ToLower And oPresentation.Slides(iSlide).Shapes(oReturn.ShapeIndex).AutoShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeIsoscelesTriangle Then
                ' Reached when the shape at the index is an isosceles triangle whose lowercased
                ' name differs from the lowercased sNameForm, e.g. Shape 3 against Triangle;
                ' TRIANGLE against triangle would match and fall through to Ok. And evaluates both
                ' operands, so Name and AutoShapeType are both read.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME, "ShowDialogAndStartAgain")
            Else
                ' A shape of another type at the index, or a triangle with the expected name,
                ' returns Ok here; for another type, Test's type check then gives feedback D.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME, "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Both dialog branches fall through to this return, which carries the warning content
            ' built above.
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMsgBoxContent)
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
            Throw
        Catch ex As Exception
            ' The wrapped exception carries the separately fixed IsFormDeleted307 number, distinct
            ' from the PreTest number even though PreTest is the caller.
            Dim threwEx As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction IsFormDeleted", ex)
            threwEx.ErrorNumber = enuExceptionNumber.AU2x5307_IsFormDeleted307_Error
            System.Diagnostics.Trace.TraceError("Error : " & threwEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, PROC_NAME)
            Throw threwEx
        End Try
    End Function
#End Region

End Class
