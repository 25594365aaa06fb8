' Drives one PowerPoint exercise through the plugin's phase hooks PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, each overriding an AssignedUnitModel hook and reaching the base
' call only when its own steps succeed. Init copies the exercise file into the work folder and
' opens it. InitComplete tags slide 1 and saves the file. PreTest refuses to grade until the six
' tagged squares on slide 1 are still rectangles. Test scores 100 only when slide 1 holds exactly
' one qualifying group of six items carrying all six square tags. Settings captured in PreInit
' live in pioUserParameters until TestComplete restores them, and every phase traces entry and
' exit and wraps foreign exceptions with its own number from enuExceptionNumber.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports System.Windows.Forms


Friend Class AU2x5318
    Inherits AssignedUnitModel

#Region "Constructeur"

    Public Sub New()
        MyBase.New()
    End Sub


#End Region

#Region "Attributes"

    ''' <summary>
    ''' Settings returned by SaveParamApplication in PreInit. The field stays Nothing until PreInit
    ''' reaches that step, and Init and TestComplete pass it on, so both depend on PreInit having
    ''' completed first.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Tag helper shared by PreTest and CountGroup. TestComplete sets it to Nothing in its Finally
    ''' block, so any later PreTest or Test call on the same instance would find no helper.
    ''' </summary>
    Private oTag As New Tools.Tag

#End Region

#Region "Enumerations"

    ''' <summary>
    ''' Error numbers stamped on the WindowsApplicationException that a method builds when it wraps
    ''' an unexpected exception. Each value is used by exactly one method, so a logged number points
    ''' back to where the failure happened.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Réservé de 2214272 à 2214400
        ''' </summary>
        ''' <remarks></remarks>

        AU2x5318_PreInit_Error = 2214272
        AU2x5318_Init_Error = 2214273
        AU2x5318_InitComplete_Error = 2214274
        AU2x5318_PreTest_Error = 2214275
        AU2x5318_Test_Error = 2214276
        AU2x5318_TestComplete_Error = 2214277

        AU2x5318_CountGroup_Error = 2214285
        AU2x5318_CubesinGroup_Error = 2214286

        ' Customize on 2017
        AU2x5318_isFormDeleted318_Error = 2214916
    End Enum

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property


    'Paths doit être dimensionée par chaque AU avec le fichier de configuration lié à la branche actuelle
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Init"

    ''' <summary>
    ''' PreInit must be used as pre initialisation step. (UserParameters, controls, ...) 
    ''' This way of doing is used in order 
    ''' to let a possibility to the developer to execute its own Initialisation script within Init Sub. 
    ''' </summary>
    ''' <remarks>If the return of PreInit is NOT READY, CheckingManager won't go further in the continuing of the AU process.<br/></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Runs the readiness checks in a fixed order and stops at the first one that is not Ok,
        ' returning that state. The base PreInit is reached only after every check passes and the
        ' settings are saved.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim oReadyState As AssignedUnit.ReadyState
            oReadyState = My.Component.PreInit.initAU(Resources)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Return oReadyState

            ' Check if dialogbox are opened
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Return oReadyState

            ' Settings are captured only after the installation and dialog checks pass, so an
            ' early return leaves pioUserParameters as Nothing.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim exwin As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exwin.ErrorNumber = enuExceptionNumber.AU2x5318_PreInit_Error
            Trace.TraceError("Error : " & exwin.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exwin
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base hook runs last, and its state becomes the method's result.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        ' Copies the exercise file into the work folder, opens the copy in PowerPoint and records
        ' presentation settings. The destination folder and file name used here are the same ones
        ' PreTest rebuilds to find the file again.
        Dim oFileInfos As FileInfos
        Dim FolderInfos As FolderInfos
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            FolderInfos = New FolderInfos
            FolderInfos.SourceFolder = Paths.SourceFilePath
            ' Paths(Resources) gives the work folder; TestComplete later closes the files under
            ' this same folder.
            FolderInfos.DestinationFolder = Paths(Resources)

            'copy any necessary files into the Jalralor work directory
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            FolderInfos.FileInfosList.Add(oFileInfos)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfos, False)

            'Open the file to be reviewed
            My.Component.ApplicationManager.Application.Activate()
            ' The full path of the copy, not the source, is opened, so the user works on the
            ' copied file.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(FolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' Maximizing is skipped when Open gives back no presentation, and ActiveWindow is then
            ' not touched.
            If oPresentation IsNot Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized

            ' Both calls reuse pioUserParameters from PreInit, so Init must follow a successful
            ' PreInit.
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exwin As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exwin.ErrorNumber = enuExceptionNumber.AU2x5318_Init_Error
            Trace.TraceError("Error : " & exwin.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exwin
        Finally
            ' Only the local references are dropped; the opened presentation stays open in
            ' PowerPoint, and InitComplete reads it back as ActivePresentation.
            FolderInfos = Nothing
            oFileInfos = Nothing
            oPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Works on whichever presentation is active, which after Init is the copy that was
            ' opened and maximized.
            Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation
            My.Component.InitComplete.CommonTasks(oPresentation)

            ' Shows slide 1 in normal view and runs the tagging helper on slide 1 of the active
            ' presentation. Slide 1 is the slide that the later shape checks in PreTest and Test
            ' read.
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

            'Save the file to be reviewed
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' The active presentation has just been saved through PowerPoint's FileSave command,
            ' after the tagging step, so the copy on disk includes whatever that step changed. A
            ' non-Ok state from FinalTasks returns before the base InitComplete.
            Dim initCompleteState As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If Not initCompleteState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete") : Return initCompleteState

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exwin As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exwin.ErrorNumber = enuExceptionNumber.AU2x5318_InitComplete_Error
            Trace.TraceError("Error : " & exwin.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exwin
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' Runs before grading and returns ShowDialogAndStartAgain, or another non-Ok state, when the
    ''' exercise can't be graded yet. The checks run in a fixed order, and the first failure wins.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim ListOftag As New List(Of Tag.ShapeState)
        Dim oReadyState As AssignedUnit.ReadyState
        Dim current As Tag.ShapeState
        Dim oAutoShapeType As MsoAutoShapeType = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oReadyState
            My.Component.ApplicationManager.Activate(False)

            ' Rebuilds the full path of the working copy from the same folder and file name Init
            ' used. That path goes to GetPresentation together with oPresentation, which the
            ' following checks then receive.
            oReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oReadyState

            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oReadyState

            oReadyState = My.Component.PreTest.TagOk(Resources, oPresentation)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oReadyState

            oReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 4)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oReadyState

            ' Looks up the squares on slide 1 by their resource tags Var_TagSquare1 to
            ' Var_TagSquare6. Each lookup adds one ShapeState, so the list always holds six
            ' entries in tag order. These lookups read ActivePresentation rather than
            ' oPresentation.
            For iTemp As Integer = 1 To 6
                ListOftag.Add(oTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagSquare" & iTemp), True))
            Next iTemp
            ' Every tagged square must still be a rectangle autoshape, and this type is passed to
            ' IsFormDeleted318 for each state.
            oAutoShapeType = MsoAutoShapeType.msoShapeRectangle

            ' Stops at the first square whose state is not Ok, so one warning is shown per
            ' attempt. For example, if square 3 fails, squares 4 to 6 are not checked.
            For Each current In ListOftag
                oReadyState = IsFormDeleted318(Resources, oPresentation, 1, current, oAutoShapeType)
                If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oReadyState
            Next current

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exwin As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exwin.ErrorNumber = enuExceptionNumber.AU2x5318_PreTest_Error
            Trace.TraceError("Error : " & exwin.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exwin
        Finally
            oPresentation = Nothing
            current = Nothing
            ListOftag = Nothing
            oAutoShapeType = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades slide 1 into result and returns Ok whenever it finishes without an exception, so the
    ''' grade lives in result.Score and result.Message rather than in the returned state. The checks
    ''' run in order: exactly one qualifying group, all six square tags in the group, exactly six
    ''' items, and six shapes after ungrouping.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim iCount As Integer = 0
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oGroup As Microsoft.Office.Interop.PowerPoint.Shape = Nothing
        Dim oShapeRange As Microsoft.Office.Interop.PowerPoint.ShapeRange = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' result is replaced with a fresh Result before anything else. Exceptions from this line
        ' and from the ActivePresentation lookup sit outside the Try, so they are not wrapped with
        ' Test_Error.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            ' CountGroup also fills oGroup with the last qualifying group it saw, and with iCount
            ' = 1 that is the only one. For example, two tagged groups on slide 1 give iCount = 2,
            ' which yields Html_Response_B with score 0.
            iCount = CountGroup(oPresentation, oGroup)
            If iCount = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf iCount > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A group that misses any of the six square tags is answered like no group at all,
            ' with Html_Response_A.
            If CubesinGroup(oGroup) = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The six tags can be present while extra items sit in the group. For example, the six
            ' squares plus a seventh shape give GroupItems.Count = 7 and Html_Response_C.
            If Not oGroup.GroupItems.Count = 6 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Ungroup splits the group into a ShapeRange of its members on the slide. When
                ' that range holds six shapes, Regroup rebuilds the group so the slide keeps its
                ' grouping. When the count differs, the shapes stay ungrouped and Html_Response_B
                ' is given.
                oShapeRange = oGroup.Ungroup
                If Not oShapeRange.Count = 6 Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    oShapeRange.Regroup()
                End If
            End If

            ' Reached only when every check above has passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exwin As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exwin.ErrorNumber = enuExceptionNumber.AU2x5318_Test_Error
            Trace.TraceError("Error : " & exwin.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exwin
        Finally
            oPresentation = Nothing
            oGroup = Nothing
            oShapeRange = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores the user's settings and closes files after grading. Each step that returns a state
    ''' stops the sequence on its first non-Ok result, and the base TestComplete is called only
    ''' after FinalTasks is Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim oReadyState As AssignedUnit.ReadyState

        Try
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still closes all files in the work and template
                ' folders. If that closing fails, its own state is returned; otherwise the
                ' original None state is returned. Any other non-Ok state returns at once without
                ' closing anything.
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oReadyStep As AssignedUnit.ReadyState
                    oReadyStep = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If Not oReadyStep.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return oReadyStep
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return oReadyState
            End If

            ' Presentation settings are restored before the working file is closed, and
            ' application settings only after the other files are closed. Both restores take the
            ' pioUserParameters captured in PreInit.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return oReadyState

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return oReadyState

            oReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return oReadyState

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exwin As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exwin.ErrorNumber = enuExceptionNumber.AU2x5318_TestComplete_Error
            Trace.TraceError("Error : " & exwin.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exwin
        Finally
            ' Runs on success, on early return and on exception alike, so the Tag helper is
            ' dropped whenever the Try has been entered.
            oTag = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Specific sub for the AU"

    ''' <summary>
    ''' Counts the shapes on slide 1 that both pass oTag.CheckTag and are groups, and passes the
    ''' last such shape back through oGroup. PowerPoint shape indexes run from 1 to Count. An empty
    ''' slide gives 0 and leaves oGroup as it was passed in.
    ''' </summary>
    Private Function CountGroup(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, Optional ByRef oGroup As Microsoft.Office.Interop.PowerPoint.Shape = Nothing) As Integer
        Dim iCount As Integer = 0
        TraceHelp.DebutTrace(Me.GetType.ToString, "CountGroup")
        Try
            For iTemp As Integer = 1 To oPresentation.Slides(1).Shapes.Count
                If oTag.CheckTag(oPresentation.Slides(1).Shapes(iTemp), "") And oPresentation.Slides(1).Shapes(iTemp).Type = MsoShapeType.msoGroup Then
                    iCount += 1
                    oGroup = oPresentation.Slides(1).Shapes(iTemp)
                End If
            Next iTemp
            TraceHelp.FinTrace(Me.GetType.ToString, "CountGroup", "iCount")
            Return iCount

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CountGroup")
            Throw
        Catch ex As Exception
            Dim exwin As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CountGroup du point : " & Me.GetType.ToString, ex)
            exwin.ErrorNumber = enuExceptionNumber.AU2x5318_CountGroup_Error
            Trace.TraceError("Error : " & exwin.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CountGroup")
            Throw exwin
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the group's items, between them, carry all six Var_TagSquare values
    ''' in their Identite tag. Only tags starting with JALRALOR are collected, and extra or repeated
    ''' tags don't matter here, because Test checks the item count separately. For example, items
    ''' tagged with squares 1 to 5 plus a second square 5 give False, because square 6 is missing.
    ''' </summary>
    Private Function CubesinGroup(ByVal oGroup As Microsoft.Office.Interop.PowerPoint.Shape) As Boolean
        Dim ListOfTag As New MyListOfString
        Dim ListOfTagFound As New MyListOfString
        TraceHelp.DebutTrace(Me.GetType.ToString, "CubesinGroup")
        Try
            For iTemp As Integer = 1 To 6
                ListOfTag.Add(Resources.GetStringValue("Var_TagSquare" & iTemp))
            Next iTemp
            For iTemp As Integer = 1 To oGroup.GroupItems.Count
                Try
                    ' A missing tag comes back as an empty string, and Substring(0, 8) on a string
                    ' shorter than eight characters throws ArgumentOutOfRangeException. The catch
                    ' below turns that into "skip this item".
                    If oGroup.GroupItems(iTemp).Tags("Identite").Substring(0, 8) = "JALRALOR" Then
                        ListOfTagFound.Add(oGroup.GroupItems(iTemp).Tags("Identite"))
                    End If
                Catch ex As ArgumentOutOfRangeException
                    'propriété identite inexistante
                End Try
            Next iTemp

            ' With no qualifying tag at all, the method returns False without walking the expected
            ' list.
            If ListOfTagFound.Count = 0 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CubesinGroup", "False")
                Return False
            End If

            For Each s As String In ListOfTag
                If ListOfTagFound.Contains(s) = False Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "CubesinGroup", "False")
                    Return False
                End If
            Next

            TraceHelp.FinTrace(Me.GetType.ToString, "CubesinGroup", "True")
            Return True
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CubesinGroup")
            Throw
        Catch ex As Exception
            Dim exwin As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CubesinGroup du point : " & Me.GetType.ToString, ex)
            exwin.ErrorNumber = enuExceptionNumber.AU2x5318_CubesinGroup_Error
            Trace.TraceError("Error : " & exwin.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CubesinGroup")
            Throw exwin
        Finally
            ListOfTag = Nothing
            ListOfTagFound = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Turns one ShapeState into a ready state. It returns ShowDialogAndStartAgain with the
    ''' General_Message_D warning when LessShape is set or a checked shape has the wrong autoshape
    ''' type, and Ok otherwise.
    ''' </summary>
    Private Function IsFormDeleted318(ByVal oResources As V1.ResourceManager, _
                                      ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, _
                                      ByVal iSlide As Integer, _
                                      ByVal oReturn As Tools.Tag.ShapeState, _
                                      Optional ByVal oTypeForm As MsoAutoShapeType = Nothing) As AssignedUnit.ReadyState
        ' The warning box content is built up front and shared by every failing return.
        Dim oErrorBoxdetail As New MessageBoxContent()
        Dim oShape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsFormDeleted318")

        Try
            With oErrorBoxdetail
                .Message = oResources.GetStringValue("General_Message_D")
                .Title = oResources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Exclamation
            End With

            ' LessShape is checked before any type check. Nothing converts to the enum's default
            ' value, so leaving oTypeForm out skips the type checks and returns Ok. PreTest always
            ' passes msoShapeRectangle.
            If oReturn.LessShape Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsFormDeleted318", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oErrorBoxdetail)
            ElseIf Not oTypeForm = Nothing Then
                ' When the shape at ShapeIndex is a group, each member tagged as one of the six
                ' squares that is also an autoshape must match oTypeForm. Members with other tags,
                ' or of another shape type, pass unchecked. For example, a square swapped for an
                ' oval inside the group returns ShowDialogAndStartAgain.
                If oPresentation.Slides(iSlide).Shapes(oReturn.ShapeIndex).Type = MsoShapeType.msoGroup Then
                    oShape = oPresentation.Slides(iSlide).Shapes(oReturn.ShapeIndex)
                    For iTemp As Integer = 1 To oShape.GroupItems.Count
                        Try
                            If oShape.GroupItems(iTemp).Tags("Identite") = Resources.GetStringValue("Var_TagSquare1") _
                            Or oShape.GroupItems(iTemp).Tags("Identite") = Resources.GetStringValue("Var_TagSquare2") _
                            Or oShape.GroupItems(iTemp).Tags("Identite") = Resources.GetStringValue("Var_TagSquare3") _
                            Or oShape.GroupItems(iTemp).Tags("Identite") = Resources.GetStringValue("Var_TagSquare4") _
                            Or oShape.GroupItems(iTemp).Tags("Identite") = Resources.GetStringValue("Var_TagSquare5") _
                            Or oShape.GroupItems(iTemp).Tags("Identite") = Resources.GetStringValue("Var_TagSquare6") Then
                                If oShape.GroupItems(iTemp).Type = MsoShapeType.msoAutoShape Then
                                    If Not oShape.GroupItems(iTemp).AutoShapeType = oTypeForm Then
                                        TraceHelp.FinTrace(Me.GetType.ToString, "IsFormDeleted318", "ShowDialogAndStartAgain")
                                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oErrorBoxdetail)
                                    End If
                                End If
                            End If
                        Catch ex As ArgumentOutOfRangeException
                            'Cette shape ne contient pas la propriété Identite
                        End Try
                    Next iTemp
                ElseIf Not oPresentation.Slides(iSlide).Shapes(oReturn.ShapeIndex).AutoShapeType = oTypeForm Then
                    ' A shape that is not a group must itself have oTypeForm as its autoshape
                    ' type.
                    TraceHelp.FinTrace(Me.GetType.ToString, "IsFormDeleted318", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oErrorBoxdetail)
                End If
            End If

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsFormDeleted318")
            Throw
        Catch ex As Exception
            Dim exwin As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction IsFormDeleted", ex)
            exwin.ErrorNumber = enuExceptionNumber.AU2x5318_isFormDeleted318_Error
            Trace.TraceError("Error : " & exwin.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsFormDeleted318")
            Throw exwin
        Finally
            oShape = Nothing
        End Try
        ' Reached when LessShape is clear and every checked shape matched, or when no type was
        ' given.
        TraceHelp.FinTrace(Me.GetType.ToString, "IsFormDeleted318", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


#End Region

End Class
