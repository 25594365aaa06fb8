' Runs one PowerPoint exercise through the host's phases, from setup to grading to cleanup.
' PreInit saves the user's application settings. Init copies the exercise file into the working
' folder and opens it. InitComplete tags and saves that file. PreTest checks that the file is the
' expected one and captures the states of its two tagged shapes. Test grades the animation
' sequence on slide 1. TestComplete restores the saved settings and closes files. The phases share
' the saved parameters and the two shape states held in fields, so they must run in that order.
' Any exception that is not a WindowsApplicationException is wrapped with a phase-specific error
' number.
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
#Region "Directives"

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports MD = Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.Tag
Imports PPT = Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core
Imports Jalralor.Editions.Common.Exceptions

#End Region

#Region "Class"

''' <summary>
''' Overrides the lifecycle hooks of AssignedUnitModel. The fields set in one hook are read by later
''' hooks, so each hook relies on the earlier ones having completed.
''' </summary>
Friend Class AU2x5517
    Inherits AssignedUnitModel

#Region "Fields"

    ''' <summary>
    ''' Holds the settings snapshot returned by SaveParamApplication in PreInit. Init adds the
    ''' presentation settings to it, and TestComplete restores from it. If PreInit returns early
    ''' before the save, it is never assigned.
    ''' </summary>
    Private pioUserParameters As UserParameters

#End Region

#Region "Constructor"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Method"

    Public Overrides ReadOnly Property [Guid] As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Gives a typed view of the base class's pioPaths field. DirectCast throws
    ''' InvalidCastException if that field holds an object of another type. Paths(Resources), used
    ''' below, yields the working folder.
    ''' </summary>
    Protected Property Paths As Paths
        Get
            Return DirectCast(pioPaths, Paths)
        End Get
        Set(value As Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Runs three gate checks in sequence, and the first one that is not Ok is handed back to the
    ''' caller unchanged. Only when all three pass does it run the common setup and save the
    ''' application settings.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim oReadyState As ReadyState

            oReadyState = My.Component.PreInit.initAU(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            ' Checks that the application is installed, before anything tries to drive it.
            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' Checks for an open dialog box, since one would stop the later automation calls on
            ' the application.
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' Receives the process name, the resources and the paths as its shared setup inputs.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            ' The settings must be captured here, before Init opens files and changes anything, so
            ' that TestComplete can put the user's originals back.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Rethrows with Throw alone, which keeps the original stack and error number instead
            ' of wrapping an already wrapped error.
            Throw

        Catch ex As Exception
            Dim objWAE As WindowsApplicationException

            ' Any other failure is wrapped with the class name and this phase's number, then
            ' logged through Trace.TraceError before it is thrown.
            objWAE = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            objWAE.ErrorNumber = enuExceptionNumber.AU2x5517_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", objWAE.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw objWAE
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' When every step succeeds, the result comes from the base implementation.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Copies the source exercise file into the working folder under its destination name, opens
    ''' the copy in PowerPoint and records the presentation settings. PreTest later looks for the
    ''' file at this same combined path.
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        Dim objFolderInfos As FolderInfos
        Dim objFileInfos As FileInfos
        Dim objPresentation As PPT.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            objFolderInfos = New FolderInfos
            objFolderInfos.SourceFolder = Paths.SourceFilePath
            ' The working folder comes from the default member of Paths. PreTest and TestComplete
            ' use the same expression, so they address the same folder.
            objFolderInfos.DestinationFolder = Paths(Resources)

            ' A single file pair is queued: the source name and the destination name are both read
            ' from resources.
            objFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            objFolderInfos.FileInfosList.Add(objFileInfos)

            Base.Component.FileSystem.FileCopy(objFolderInfos, False)

            ' Brings PowerPoint to the front before opening, so the new window becomes the active
            ' one.
            My.Component.ApplicationManager.Application.Activate()

            ' PowerPoint's Open takes FileName, ReadOnly, Untitled and WithWindow. This opens the
            ' copy read-write, keeps its file name as its title and shows it in a window.
            ' GetFullPath makes the combined path absolute.
            objPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(objFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            If objPresentation IsNot Nothing Then
                ' This assumes that ActiveWindow is the window just opened for the copy.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PPT.PpWindowState.ppWindowMaximized
            End If

            ' Runs after the file is open, so the presentation settings are saved into the same
            ' snapshot object that PreInit created.
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim objWAE As WindowsApplicationException

            objWAE = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            objWAE.ErrorNumber = enuExceptionNumber.AU2x5517_Init_Error
            Trace.TraceError(String.Concat("Error : ", objWAE.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw objWAE

        Finally
            objFolderInfos = Nothing
            objFileInfos = Nothing
            ' Only the local reference is dropped and the presentation stays open. InitComplete
            ' relies on it being the ActivePresentation.
            objPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Works on whatever presentation is active, which is expected to be the copy Init opened. It
    ''' shows slide 1 in Normal view, tags the shapes on slide 1 and saves, so the tags are stored
    ''' in the file that PreTest checks.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        Dim oReadyState As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            Dim oPresentation As PPT.Presentation

            oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

            My.Component.InitComplete.CommonTasks(oPresentation)

            My.Component.InitComplete.ActiveSlide(PPT.PpViewType.ppViewNormal, 1, True)

            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

            ' Runs PowerPoint's built-in Save command, as if the user had clicked it, so that the
            ' tags just written are persisted to disk.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            oReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)

            ' A non-Ok result from FinalTasks is returned unchanged instead of the base result.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oReadyState
            End If


        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim objWAE As WindowsApplicationException

            objWAE = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            objWAE.ErrorNumber = enuExceptionNumber.AU2x5517_InitComplete_Error
            Trace.TraceError("Error : " & objWAE.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw objWAE
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' The states of the title and subtitle shapes, filled by reference in PreTest. Test reads
    ''' their ShapeIndex, and the Finally block in TestComplete clears them.
    ''' </summary>
    Private oShapeStateJALRALOR1 As MD.ShapeState
    Private oShapeStateJALRALOR2 As MD.ShapeState

    ''' <summary>
    ''' Runs a chain of checks against the working file. The first result that is not Ok is returned
    ''' at once. The checks confirm that the presentation is open and active, its tags are present,
    ''' its slides are as expected, and both tagged shapes exist on slide 1. They end with the
    ''' animation visibility check.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        Dim oPresentation As PPT.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim oReadyState As ReadyState

            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            My.Component.ApplicationManager.Activate(False)

            ' oPresentation starts as Nothing and is filled by GetPresentation. It is found by the
            ' same full path that Init used to open the copy.
            oReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.TagOk(Resources, oPresentation)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' The number 8 is passed to SlidesOk as it stands.
            oReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 8)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' The state for JALRALOR1 (title) and JALRALOR2 (subtitle) is kept in fields for
            ' Test and RecupTimeAnimObject.
            oReadyState = My.Component.PreTest.TagShapeOk(Resources, oPresentation, 1, "JALRALOR1", oShapeStateJALRALOR1, True)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.TagShapeOk(Resources, oPresentation, 1, "JALRALOR2", oShapeStateJALRALOR2, True)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Runs last, after both shape states have been captured.
            oReadyState = My.Component.PreTest.AnimationVisibleOk(Resources, oPresentation)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim objWAE As WindowsApplicationException

            objWAE = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex)
            objWAE.ErrorNumber = enuExceptionNumber.AU2x5517_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", objWAE.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw objWAE

        Finally
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Grades slide 1 and always replaces result with a new object. Each failed check sets score 0,
    ''' records one of messages A to D and returns Ok. The first failed check decides which message
    ''' is shown. Only exceptions signal a failure of the phase itself.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState

        Dim oPresentation As PPT.Presentation = Nothing
        Dim iShapeIndexJALRALOR1 As Integer = 0
        Dim iShapeIndexJALRALOR2 As Integer = 0
        Dim iIndexBrusque As Integer = 0
        Dim iIndexWave As Integer = 0
        Dim iDelayTitle As Single = 0
        Dim iDelayBrusque As Single = 0
        Dim iDelayWave As Single = 0

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        result = New Result
        ' This line sits outside the Try block, so an exception here is not wrapped with
        ' AU2x5517_Test_Error.
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation


        Try

            ' These indexes come from the shape states captured in PreTest.
            iShapeIndexJALRALOR1 = oShapeStateJALRALOR1.ShapeIndex
            iShapeIndexJALRALOR2 = oShapeStateJALRALOR2.ShapeIndex

            ' The main sequence must hold exactly three effects. With two or four effects, the
            ' result is message A.
            If oPresentation.Slides.Item(1).TimeLine.MainSequence.Count <> 3 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' On success, CheckAnimObject sets the positions of the Fly and Wave effects through
            ' its ByRef arguments.
            If CheckAnimObject(oPresentation, iShapeIndexJALRALOR1, iShapeIndexJALRALOR2, iIndexBrusque, iIndexWave) = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Requires the first effect to belong to the title, with text compared in lower case
            ' and trimmed, Fly at position 2 and Wave at position 3. For example, a sequence of
            ' title, Wave, Fly gives iIndexWave = 2 and fails with message C. VB's Or evaluates
            ' all three operands, so the title shape is always read.
            If oPresentation.Slides.Item(1).TimeLine.MainSequence.Item(1).DisplayName.ToLower.Trim <> oPresentation.Slides.Item(1).Shapes.Item(iShapeIndexJALRALOR1).TextFrame2.TextRange.Text.ToLower.Trim Or iIndexBrusque <> 2 Or iIndexWave <> 3 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Fills the three delays. Any delay with no matching effect keeps its initial value of
            ' 0.
            RecupTimeAnimObject(oPresentation, iDelayTitle, iDelayBrusque, iDelayWave)

            ' Expects the title delay to be 0, the Fly delay 0.5 and the Wave delay 1. These
            ' values are exact in Single, so the equality comparison works as intended.
            If iDelayTitle <> 0 Or iDelayBrusque <> 0.5 Or iDelayWave <> 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when all four checks pass.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim objWAE As WindowsApplicationException


            objWAE = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            objWAE.ErrorNumber = enuExceptionNumber.AU2x5517_Test_Error
            Trace.TraceError("Error : " & objWAE.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw objWAE

        Finally
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Returns the environment to the user. It restores the presentation settings, closes the
    ''' working file and any other files, restores the application settings, closes everything in
    ''' the working and template folders, and runs the final tasks. The first result that is not Ok
    ''' is returned at once.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim oReadyState As ReadyState

            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still triggers a forced close of the folder files.
                ' If that close fails, its result is returned. Otherwise the original None state
                ' is returned.
                If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim oReadyState1 As ReadyState

                    oReadyState1 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oReadyState1.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyState1
                    End If

                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' The order reverses the saving: the presentation settings captured in Init are
            ' restored first, while the working file is still open, and the application settings
            ' captured in PreInit are restored after the files are closed.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            oReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim objWAE As WindowsApplicationException

            objWAE = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
            objWAE.ErrorNumber = enuExceptionNumber.AU2x5517_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", objWAE.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objWAE

        Finally
            ' Runs on success, on early return and on exception, so a later PreTest always starts
            ' with fresh shape states.
            oShapeStateJALRALOR1 = Nothing
            oShapeStateJALRALOR2 = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Returns False as soon as any rule fails. The title's AnimationSettings must use Split
    ''' Vertical In, animate by all levels and by paragraph, not reverse the text, play no sound and
    ''' apply no after effect. Every effect in the main sequence whose display name matches the
    ''' subtitle text must be Fly or Wave, and both of those must appear. If either effect appears
    ''' twice, the later position is kept. If the title text equals the subtitle text, the title's
    ''' own effect also matches and falls into Case Else.
    ''' </summary>
    Private Function CheckAnimObject(ByVal oPresentation As PPT.Presentation, ByVal iNumTitle As Integer, ByVal iNumSubtitle As Integer, ByRef iIndexBrusque As Integer, ByRef iIndexWave As Integer) As Boolean

        Dim bBrusque As Boolean = False
        Dim bWave As Boolean = False

        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckAnimObject")

        Try
            Dim oAnimSettings As PPT.AnimationSettings
            oAnimSettings = oPresentation.Slides.Item(1).Shapes.Item(iNumTitle).AnimationSettings

            ' Each Or operand is evaluated, so the SoundEffect property is read even when an
            ' earlier setting already fails.
            If oAnimSettings.EntryEffect <> PPT.PpEntryEffect.ppEffectSplitVerticalIn Or oAnimSettings.TextLevelEffect <> PPT.PpTextLevelEffect.ppAnimateByAllLevels Or oAnimSettings.AnimateTextInReverse <> MsoTriState.msoFalse Or oAnimSettings.TextUnitEffect <> PPT.PpTextUnitEffect.ppAnimateByParagraph Or oAnimSettings.SoundEffect.Type <> PPT.PpSoundEffectType.ppSoundNone Or oAnimSettings.AfterEffect <> PPT.PpAfterEffect.ppAfterEffectNothing Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckAnimObject", "False")
                Return False
            End If

            oAnimSettings = Nothing

            Dim lnCptAnimation As Integer
            For lnCptAnimation = 1 To oPresentation.Slides.Item(1).TimeLine.MainSequence.Count
                ' Effects are matched to the subtitle by comparing text, not by shape identity.
                ' Both sides are lowered and trimmed. For example, items 2 (Fly) and 3 (Wave) give
                ' iIndexBrusque = 2 and iIndexWave = 3.
                If oPresentation.Slides.Item(1).TimeLine.MainSequence.Item(lnCptAnimation).DisplayName.ToLower.Trim = oPresentation.Slides.Item(1).Shapes.Item(iNumSubtitle).TextFrame2.TextRange.Text.ToLower.Trim Then
                    Select Case oPresentation.Slides.Item(1).TimeLine.MainSequence.Item(lnCptAnimation).EffectType

                        Case PPT.MsoAnimEffect.msoAnimEffectFly
                            iIndexBrusque = lnCptAnimation
                            bBrusque = True

                        Case PPT.MsoAnimEffect.msoAnimEffectWave
                            iIndexWave = lnCptAnimation
                            bWave = True

                        Case Else
                            TraceHelp.FinTrace(Me.GetType.ToString, "CheckAnimObject", "False")
                            Return False
                    End Select
                End If
            Next

            ' Both effects must be present. A subtitle with only Fly fails here even when the
            ' sequence has three effects.
            If bBrusque = False Or bWave = False Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckAnimObject", "False")
                Return False
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "CheckAnimObject", "True")
            Return True

        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckAnimObject")
            Throw

        Catch ex As Exception
            Dim objWAE As WindowsApplicationException

            objWAE = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CheckAnimObject du point : " & Me.GetType.ToString, ex)
            objWAE.ErrorNumber = enuExceptionNumber.AU2x5517_CheckAnimObject_Error
            Trace.TraceError("Error : " & objWAE.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckAnimObject")
            Throw objWAE

        End Try

    End Function

    ''' <summary>
    ''' Reads the trigger delay of each effect in the main sequence of slide 1. Each effect is
    ''' matched by the Identite tag on its shape rather than by its text. Effects on untagged
    ''' shapes, and subtitle effects other than Fly or Wave, are skipped. When several effects
    ''' match, the last one overwrites the earlier values. For example, delays of 0, 0.5 and 1 pass
    ''' the check in Test.
    ''' </summary>
    Private Sub RecupTimeAnimObject(ByVal oPresentation As PPT.Presentation, ByRef iDelayTitle As Single, ByRef iDelayBrusque As Single, ByRef iDelayWave As Single)

        TraceHelp.DebutTrace(Me.GetType.ToString, "RecupTimeAnimObject")

        Try
            Dim lnCptAnimation As Integer
            For lnCptAnimation = 1 To oPresentation.Slides.Item(1).TimeLine.MainSequence.Count
                ' The tag values are the same identifiers that PreTest checked with TagShapeOk, so
                ' this lookup assumes that tagging took place.
                Select Case oPresentation.Slides.Item(1).TimeLine.MainSequence.Item(lnCptAnimation).Shape.Tags.Item("Identite")

                    Case "JALRALOR1"
                        iDelayTitle = oPresentation.Slides.Item(1).TimeLine.MainSequence.Item(lnCptAnimation).Timing.TriggerDelayTime

                    Case "JALRALOR2"
                        Select Case oPresentation.Slides.Item(1).TimeLine.MainSequence.Item(lnCptAnimation).EffectType
                            Case PPT.MsoAnimEffect.msoAnimEffectFly
                                iDelayBrusque = oPresentation.Slides.Item(1).TimeLine.MainSequence.Item(lnCptAnimation).Timing.TriggerDelayTime

                            Case PPT.MsoAnimEffect.msoAnimEffectWave
                                iDelayWave = oPresentation.Slides.Item(1).TimeLine.MainSequence.Item(lnCptAnimation).Timing.TriggerDelayTime
                        End Select
                End Select
            Next

        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "RecupTimeAnimObject")
            Throw

        Catch ex As Exception
            Dim objWAE As WindowsApplicationException

            objWAE = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction RecupTimeAnimObject du point : " & Me.GetType.ToString, ex)
            objWAE.ErrorNumber = enuExceptionNumber.AU2x5517_RecupTimeAnimObject_Error
            Trace.TraceError("Error : " & objWAE.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "RecupTimeAnimObject")
            Throw objWAE

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "RecupTimeAnimObject")

    End Sub

#End Region

#Region "Exception Numbers"

    ''' <summary>
    ''' Gives each phase and helper its own error number, so a logged WindowsApplicationException
    ''' shows where it was wrapped.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5517_PreInit_Error = 2214684
        AU2x5517_Init_Error = 2214685
        AU2x5517_InitComplete_Error = 2214686
        AU2x5517_PreTest_Error = 2214687
        AU2x5517_Test_Error = 2214688
        AU2x5517_TestComplete_Error = 2214689
        AU2x5517_CheckAnimObject_Error = 2214690
        AU2x5517_RecupTimeAnimObject_Error = 2214691
    End Enum

#End Region

End Class

#End Region
