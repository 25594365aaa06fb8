' Drives one graded PowerPoint exercise through the plugin's six lifecycle phases. PreInit checks
' readiness and saves the user's application settings, Init copies a source presentation into a
' working folder and opens it, InitComplete tags its slides, shapes and layouts and saves it,
' PreTest reopens and validates the working file, Test grades the graph results found on slide 4,
' and TestComplete restores settings and closes and clears the working files. The phases share
' pioUserParameters, which PreInit fills and Init and TestComplete pass on, so PreInit must run
' before them. Each phase rethrows WindowsApplicationException unchanged and wraps any other
' exception with this class's own error number.
Imports System.IO
Imports Microsoft.Office.Core
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

''' <summary>
''' Each phase that succeeds ends by deferring to the AssignedUnitModel implementation of the same
''' phase, except Test, which builds its own Ok state instead.
''' </summary>
Friend Class AU2x5401
    Inherits AssignedUnitModel

        '2.1.1

#Region "Enums"

    ''' <summary>
    ''' Error numbers set on wrapped exceptions, one per phase, so a logged failure shows which
    ''' phase of this unit raised it; the values run consecutively from PreInit to TestComplete.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5401_PreInit_Error = 2214260
        AU2x5401_Init_Error = 2214261
        AU2x5401_InitComplete_Error = 2214262
        AU2x5401_PreTest_Error = 2214263
        AU2x5401_Test_Error = 2214264
        AU2x5401_TestComplete_Error = 2214265
    End Enum

#End Region


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Set in InitComplete to the value TagDesignSM returns for the opened presentation.
    ''' </summary>
    Private iShapeCount As Integer = 0

'4.3
Private pioUserParameters As Tools.UserParameters 'values subject to change


#Region "Property Path"

    ''' <summary>
    ''' Wraps pioPaths; indexing it with Resources gives the working folder the exercise file is
    ''' copied into and reopened from, while SourceFilePath and FullTemplatePath name the other
    ''' folders the phases use.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Paths = pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Runs three readiness checks in order (unit initialisation, the application being installed,
    ''' no dialog box left open) and returns the first non-Ok state as it is; only when all pass
    ''' does it run common tasks and save the application settings into pioUserParameters.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim currentST As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            currentST = My.Component.PreInit.initAU(Resources)
            ' Each early return emits the exit trace itself, because the trace at the end of the
            ' method is never reached from here.
            If currentST.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return currentST
            End If

            'test application name
            currentST = My.Component.PreInit.isApplicationInstalled(Resources)
            If currentST.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return currentST
            End If

            'test dialog box
            currentST = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If currentST.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return currentST
            End If

            'clear trash
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)
            '4.3
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch WappEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original exception and its error number instead of wrapping
            ' it a second time.
            Throw

        Catch Ex As Exception
            ' Any other failure is wrapped with the PreInit error number, logged through Trace,
            ' and then thrown.
            Dim oWappEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, Ex)
            oWappEx.ErrorNumber = enuExceptionNumber.AU2x5401_PreInit_Error
            Trace.TraceError("Error : " & oWappEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oWappEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every check returned Ok, so the base PreInit result becomes the phase
        ' result.
        Return MyBase.PreInit()
    End Function


    ''' <summary>
    ''' Copies the file named by File_SourceName_1 into the working folder as
    ''' File_DestinationName_1, opens that copy and maximises the window, then records presentation
    ''' settings and runs the final tasks with the saved user parameters.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim fis As FolderInfos
        Dim fi As FileInfos
        Dim powerpointPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            '2.1.3 copy the standard files in the directory
            fis = New FolderInfos
            fis.SourceFolder = Paths.SourceFilePath
            fis.DestinationFolder = Paths(Resources)

            fi = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fis.FileInfosList.Add(fi)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(fis, False)

            '2.1.4 Open the copied file
            My.Component.ApplicationManager.Application.Activate()

            ' The path is rebuilt from the same destination folder and name used for the copy, so
            ' the copy is what gets opened; in Presentations.Open order the flags mean ReadOnly
            ' false, Untitled false and WithWindow true.
            powerpointPresentation = My.Component.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(fis.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' The application's active window is maximised only when Open returned a presentation.
            If Not powerpointPresentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            '4.6
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            '4.4
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch WappEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch Ex As Exception
            Dim oWappEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Ex)
            oWappEx.ErrorNumber = enuExceptionNumber.AU2x5401_Init_Error
            Trace.TraceError("Error : " & oWappEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oWappEx
        Finally
            ' Clearing the locals in Finally releases these references on every exit path,
            ' including the exception paths.
            fis = Nothing
            fi = Nothing
            powerpointPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function


    ''' <summary>
    ''' Works on the active presentation that Init just opened: it runs common tasks, shows slide 4
    ''' in normal view, tags shapes and the slide master design, tags the custom layouts used by
    ''' slides 1 and 4, and saves through the FileSave command so PreTest later reopens the tagged
    ''' copy.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oTag As New Tag
        Dim oCommon As New Tools.Common
        Dim PowerpointPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim currentST As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            PowerpointPresentation = My.Component.ApplicationManager.Application.ActivePresentation

            My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 4, True)

            My.Component.InitComplete.TagShapes(PowerpointPresentation, 4, False)
            iShapeCount = oTag.TagDesignSM(PowerpointPresentation, 0)

            'Tag SlideMasterLayout
            oTag.TagSlideMasterLayout(oCommon.GetMasterCustomLayout(PowerpointPresentation.Slides(1).CustomLayout.Name, PowerpointPresentation, 1))
            ' Slides are addressed by index, so the presentation needs at least four slides;
            ' otherwise the lookup throws and surfaces as an InitComplete error.
            oTag.TagSlideMasterLayout(oCommon.GetMasterCustomLayout(PowerpointPresentation.Slides(4).CustomLayout.Name, PowerpointPresentation, 1))

            'save the clone
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' A non-Ok state from FinalTasks is returned directly, so the base InitComplete is
            ' skipped.
            currentST = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If currentST.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return currentST
            End If

        Catch WappEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch Ex As Exception
            Dim oWappEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Ex)
            oWappEx.ErrorNumber = enuExceptionNumber.AU2x5401_InitComplete_Error
            Trace.TraceError("Error : " & oWappEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oWappEx
        Finally
            PowerpointPresentation = Nothing
            oTag = Nothing
            oCommon = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Validates the working file in sequence: common tasks, activating the application, getting
    ''' the presentation at the working path, checking that it is active, its tag, its slides with
    ''' the value 5, and new shapes in the mask; the first non-Ok state is returned and later checks
    ''' do not run.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim currentPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim currentST As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            'resolved test 99
            currentST = My.Component.PreTest.CommonTasks(Resources)
            If currentST.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentST
            End If

            'activate application
            My.Component.ApplicationManager.Activate(False)

            'open file
            currentST = My.Component.PreTest.GetPresentation(Resources, currentPres, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' currentPres is passed to GetPresentation and then to every later check, so all
            ' checks look at the same presentation.
            If currentST.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentST
            End If

            'resolved test 247
            currentST = My.Component.PreTest.IsPresentationActive(Resources, currentPres)
            If currentST.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentST
            End If

            'test tag
            currentST = My.Component.PreTest.TagOk(Resources, currentPres)
            If currentST.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentST
            End If

            'test slide
            currentST = My.Component.PreTest.SlidesOk(Resources, currentPres, 5)
            If currentST.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentST
            End If

            'test shape tag
            currentST = My.Component.PreTest.NewShapeInMask(Resources, 1, currentPres, 4, 0, 0)
            If currentST.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentST
            End If

        Catch WappEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch Ex As Exception
            Dim oWappEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, Ex)
            oWappEx.ErrorNumber = enuExceptionNumber.AU2x5401_PreTest_Error
            Trace.TraceError("Error : " & oWappEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oWappEx
        Finally
            ' Releases the presentation reference whether the checks passed, returned early or
            ' threw.
            currentPres = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades slide 4 from the GraphResult list that GetGraphCount returns. An empty list or one
    ''' with more than one entry scores 0, each with its own message, and a single entry passes only
    ''' when its IsTag flag is false. For example, one entry with IsTag True leaves elemFind False
    ''' and scores 0 with Html_Response_A, the same message as an empty list; one entry with IsTag
    ''' False scores 100 with HtmlWellDone.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oCommon As New Tools.Common
        Dim listRes As List(Of Tools.Common.GraphResult) = Nothing
        Dim elemFind As Boolean = False


        Dim powerpointPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' result is replaced before any grading, so the caller never sees a score left from an
        ' earlier run.
        result = New Result
        ' The active presentation is read outside the Try, so a failure here is not wrapped with
        ' the Test error number.
        powerpointPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            ' test 234
            listRes = oCommon.GetGraphCount(powerpointPresentation, 4)
            If listRes.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                ' Every graded outcome returns Ok; pass or fail travels only in
                ' result.Score (0 or 100) and result.Message.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf listRes.Count > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' The list has exactly one entry in this branch, so the loop checks a single IsTag
                ' value.
                For Each graphResItem In listRes
                    If Not graphResItem.IsTag Then
                        elemFind = True
                        Exit For
                    End If
                Next

                If elemFind = False Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' Reached only through the single untagged entry path, because every other branch has
            ' already returned.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch WappEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch Ex As Exception
            Dim oWappEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, Ex)
            oWappEx.ErrorNumber = enuExceptionNumber.AU2x5401_Test_Error
            Trace.TraceError("Error : " & oWappEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oWappEx
        Finally
            powerpointPresentation = Nothing
            oCommon = Nothing
            listRes = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Returns a new Ok state rather than the base Test result.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Tears down in a fixed order: common tasks, restoring presentation settings, closing the
    ''' working file, closing other files, restoring application settings, closing every file in the
    ''' working folders except the template, then FinalTasks. Settings come back from
    ''' pioUserParameters, and the first non-Ok state among the checked steps ends teardown.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim currentST As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            currentST = My.Component.TestComplete.CommonTasks(Resources)

            If currentST.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A Ok state forces the Jalralor folders closed first; if that fails,
                ' its state is returned instead of the original one.
                If currentST.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    'force close file
                    Dim closeST As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If closeST.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeST
                    End If
                End If
                ' A non-Ok state from CommonTasks ends teardown here, so no setting is restored
                ' and no file is closed.
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentST
            End If

            '4.8
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)


            'close working file
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'close other files
            currentST = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Stopping here leaves the application settings unrestored, since
            ' RestoreParamApplication comes after this check.
            If currentST.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentST
            End If

            '4.8
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'close other files except template file
            currentST = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If currentST.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentST
            End If

            'remove directory
            currentST = My.Component.TestComplete.FinalTasks(Resources, Paths)
            ' A non-Ok state from FinalTasks is returned in place of the base TestComplete result.
            If currentST.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentST
            End If


        Catch WappEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch Ex As Exception
            Dim oWappEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, Ex)
            oWappEx.ErrorNumber = enuExceptionNumber.AU2x5401_TestComplete_Error
            Trace.TraceError("Error : " & oWappEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oWappEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when every checked teardown step returned Ok.
        Return MyBase.TestComplete()

    End Function

End Class
