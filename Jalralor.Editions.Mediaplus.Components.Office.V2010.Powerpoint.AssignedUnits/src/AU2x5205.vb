' Runs one PowerPoint exercise through the lifecycle phases inherited from AssignedUnitModel:
' PreInit, Init, InitComplete, PreTest, Test and TestComplete. Init copies the exercise file into
' the working folder and opens it. InitComplete tags slide 3, records its shape, layout and
' paragraph counts, and saves the file. PreTest rechecks the reopened presentation against those
' recorded values and locates the tagged text shape. Test then grades paragraph alignment on that
' shape, and TestComplete restores the user's settings and closes files; the fields carry state
' between these phases, so the methods must run in this order on one instance.
#Region "Imports"

Imports System.IO
Imports Microsoft.Office.Core
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports E2N = Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.Common
Imports MICO = Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports MC = Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.My.Component
Imports Ppt = Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Interop.PowerPoint
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.Tag

#End Region

Friend Class AU2x5205
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by PreInit from the application's current settings and handed to Init, InitComplete,
    ''' PreTest and TestComplete, so it must be set before any of them runs; InitComplete also
    ''' stores the recorded paragraph count on it.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.UserParameters

    ''' <summary>
    ''' Value returned by TagDesignSM in InitComplete, later handed unchanged to IsSlideMasterOK in
    ''' PreTest as the reference for the master check.
    ''' </summary>
    Private iShapeCount As Integer = 0
    ''' <summary>
    ''' Value returned by TagSlideMasterLayout in InitComplete for slide 3's layout, handed back to
    ''' IsSlideMasterOK in PreTest.
    ''' </summary>
    Private iShapeLayout As Integer = 0
    ''' <summary>
    ''' Passed to IsSlideMasterOK and then read by CheckLayout within PreTest; inside this class it
    ''' is otherwise only cleared, in TestComplete's Finally block.
    ''' </summary>
    Private oCustomlayout As CustomLayout = Nothing
    ''' <summary>
    ''' Shape state for the JALRALOR2 tag on slide 3, used by PreTest and Test for its ShapeIndex
    ''' and cleared in TestComplete, so PreTest has to run again before any later Test.
    ''' </summary>
    Private oShapeStateJALRALOR2_3 As ShapeState

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New _
               System.Guid()

        End Get

    End Property

    ''' <summary>
    ''' Exposes the base-class pioPaths as the component's Paths type; DirectCast throws an
    ''' InvalidCastException if pioPaths holds some other type, and the indexed form
    ''' Paths(Resources) is used throughout as the working destination folder.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths
        Get
            Return DirectCast(Me.pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths)
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs the readiness gates in order and returns the first state that is not Ok, so later
    ''' checks never run once one fails. A WindowsApplicationException is rethrown as is, while any
    ''' other exception is wrapped with this phase's error number and logged through
    ''' Trace.TraceError; every other phase method follows the same pattern.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        MICO.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim rdState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' If initAU is not Ok, its state is returned at once and none of the later checks or
            ' settings captures take place.
            rdState = MC.PreInit.initAU(Me.Resources)
            If rdState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                rdState = MC.PreInit.isApplicationInstalled(Me.Resources)
                If Not rdState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    MICO.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                    Return rdState
                End If
                ' Runs only after the installation check has passed, so a missing application is
                ' reported ahead of an open dialog box.
                rdState = MC.PreInit.IsDialogBoxClosed(Me.Resources)
                If Not rdState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    MICO.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                    Return rdState
                End If
                ' Runs only after all three gates return Ok.
                MC.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths)

                ' Captures the application settings here so that TestComplete can hand them back
                ' through RestoreParamApplication; if this line is not reached, the field stays
                ' Nothing and later phases that read it end up in the wrapping catch.
                Me.pioUserParameters = MC.PreInit.SaveParamApplication(Me.Resources)
            Else
                Return rdState
            End If

        Catch itfex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            MICO.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception

            Dim exCur As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                                        & Me.GetType.ToString, ex)
            exCur.ErrorNumber = enuExceptionNumber.AU2x5205_PreInit_Error
            Trace.TraceError("Error : " & exCur.ToString)

            MICO.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exCur

        End Try
        MICO.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every gate returned Ok, so the base class's own PreInit result becomes
        ' the final state.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the source exercise file into the destination folder, opens the copy in PowerPoint,
    ''' and records presentation settings before the common final tasks run.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        MICO.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oPresentation As Presentation = Nothing

        ' Ajout modif
        Dim oFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos

        Try

            ' A single FileInfos pair is built from the File_SourceName_1 and
            ' File_DestinationName_1 resources, with the source and destination folders taken from
            ' Paths.
            oFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            oFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), _
                  Me.Resources.GetStringValue("File_DestinationName_1"))


            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' Specific code ==================================================
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)
            'End Specific Code ================================================

            MC.ApplicationManager.Application.Activate()

            ' Opens the copied file, not the source, with ReadOnly and Untitled set to false and
            ' WithWindow set to true, so edits go to the working copy in a visible window; the
            ' same combined path is rebuilt in PreTest.
            oPresentation = MC.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), _
            MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            ' The window is maximized only when Open returned a presentation; ActiveWindow is the
            ' window Open just created.
            If Not oPresentation Is Nothing Then
                MC.ApplicationManager.Application.ActiveWindow.WindowState = Ppt.PpWindowState.ppWindowMaximized
            End If

            ' SaveParamPresentation gets pioUserParameters, the object TestComplete later hands to
            ' RestoreParamPresentation.
            MC.Init.SaveParamPresentation(Me.pioUserParameters)
            MC.Init.FinalTasks(Me.Resources, Me.Paths, Me.pioUserParameters)

            ' END Ajout modif

        Catch itfex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            MICO.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception

            Dim exCur As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                        & Me.GetType.ToString, ex)
            exCur.ErrorNumber = enuExceptionNumber.AU2x5205_Init_Error
            Trace.TraceError("Error : " & exCur.ToString)

            MICO.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exCur
        Finally
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oPresentation = Nothing
        End Try
        MICO.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Prepares slide 3 for grading and records reference values that PreTest compares against
    ''' after the user has worked on the file.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim moPresentation As Presentation = Nothing
        Dim moTag As New MICO.Tag
        Dim moCommun As New MICO.Common

        MICO.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        ' Ajout modif

        Dim rdState As Client.Plugin.Base.AssignedUnit.ReadyState

        Try

            ' Works on ActivePresentation, which is expected to be the copy that Init opened.
            moPresentation = MC.ApplicationManager.Application.ActivePresentation

            MC.InitComplete.CommonTasks(moPresentation)

            ' Slide index 3 here matches the index used by TagShapes, PreTest and Test; changing
            ' it in one place means changing it in all of them.
            MC.InitComplete.ActiveSlide(Ppt.PpViewType.ppViewNormal, 3, True)
            MC.InitComplete.TagShapes(moPresentation, 3, False)

            ' The count returned for the master design is kept in iShapeCount for IsSlideMasterOK.
            Me.iShapeCount = moTag.TagDesignSM(moPresentation, 0)

            ' Resolves slide 3's layout name to the matching layout of the first master through
            ' GetMasterCustomLayout, and stores the tag result in iShapeLayout.
            Me.iShapeLayout = moTag.TagSlideMasterLayout(moCommun.GetMasterCustomLayout(moPresentation.Slides(3).CustomLayout.Name, moPresentation, 1))

            ' Records how many paragraphs the second shape on slide 3 holds at the start. PreTest
            ' hands this number to IsNumberparagraphOK for the tagged shape, and Test needs
            ' paragraphs 1 to 9 to exist.
            Me.pioUserParameters.NumberParagraph = moPresentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs().Count

            ' Saves through the FileSave ribbon command so that the tags written above are stored
            ' in the working file before the user edits it.
            MC.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' A non-Ok state from FinalTasks is returned as is; only an Ok state falls through to
            ' the base InitComplete.
            rdState = MC.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If rdState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' OK
            Else
                MICO.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return rdState

            End If
            ' END Ajout modif

        Catch itfex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            MICO.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception

            Dim exCur As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
            & Me.GetType.ToString, ex)
            exCur.ErrorNumber = enuExceptionNumber.AU2x5205_InitComplete_Error
            Trace.TraceError("Error : " & exCur.ToString)

            MICO.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exCur
        Finally
            moPresentation = Nothing
            moTag = Nothing
            moCommun = Nothing
        End Try
        MICO.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Validates the presentation the user left open before grading, stopping at the first gate
    ''' that is not Ok and returning that gate's state, for example a state telling the caller to
    ''' show a dialog and start again.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        MICO.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim oPresentation As Presentation = Nothing

        Try
            Dim ereadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' Commun à toutes les unités assignées
            ereadyState = MC.PreTest.CommonTasks(Me.Resources)
            If ereadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' OK
            Else
                MICO.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ereadyState
            End If

            '------------------------------------------------------------------------------------------------------------------------
            ' Activation de PowerPoint
            MC.ApplicationManager.Activate(False)
            '------------------------------------------------------------------------------------------------------------------------

            ereadyState = MC.PreTest.GetPresentation(Me.Resources, oPresentation, _
                Path.GetFullPath(Path.Combine( _
                Me.Paths(Me.Resources), _
                Me.Resources.GetStringValue("File_DestinationName_1"))))
            If ereadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' OK
            Else
                MICO.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ereadyState
            End If

            ' Each gate below runs only if every gate above it returned Ok, so a later check can
            ' rely on the presentation found by GetPresentation.
            ereadyState = MC.PreTest.IsPresentationActive(Me.Resources, oPresentation)
            If ereadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' OK
            Else
                MICO.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ereadyState
            End If

            ' Confirms the tags written in InitComplete are still present before any tag-based
            ' lookup below.
            ereadyState = MC.PreTest.TagOk(Me.Resources, oPresentation)
            If ereadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' OK
            Else
                MICO.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ereadyState
            End If

            ' Checks the slides before looking up the tagged shape on slide 3.
            ereadyState = MC.PreTest.SlidesOk(Me.Resources, oPresentation, 5)
            If ereadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' OK
            Else
                MICO.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ereadyState
            End If
            ' Création de la référence aux shapes
            ereadyState = MC.PreTest.TagShapeOk(Me.Resources, oPresentation, 3, "JALRALOR2", Me.oShapeStateJALRALOR2_3, False)

            ' Test depends on oShapeStateJALRALOR2_3, so a non-Ok result here has to stop PreTest
            ' before grading can happen.
            If ereadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' OK
            Else
                MICO.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ereadyState
            End If

            ' The shape is found through the ShapeIndex that TagShapeOk stored for the JALRALOR2
            ' tag on slide 3, not at a fixed position. Test reads the same field, so TagShapeOk
            ' must have returned Ready before either runs.
            ereadyState = MC.PreTest.IsNumberparagraphOK(Me.Resources, oPresentation, 3, Me.oShapeStateJALRALOR2_3.ShapeIndex, Me.pioUserParameters.NumberParagraph)

            If ereadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' OK
            Else
                MICO.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ereadyState
            End If

            ' Checks the master against the iShapeCount and iShapeLayout values recorded in
            ' InitComplete, using slide 3, the value 5 and the oCustomlayout field.
            ereadyState = MC.PreTest.IsSlideMasterOK(Me.Resources, oPresentation, iShapeCount, 3, 5, oCustomlayout, iShapeLayout)


            If ereadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' OK
            Else
                MICO.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ereadyState
            End If

            ' CheckLayout runs last and reads oCustomlayout after IsSlideMasterOK has received it.
            ereadyState = CheckLayout(Me.Resources, oPresentation, oCustomlayout)
            If ereadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' OK
            Else
                MICO.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ereadyState
            End If

        Catch itfex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            MICO.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception

            Dim exCur As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException( _
               "Une erreur est survenue durant la phase de pré-test de la classe : " & _
                Me.GetType.ToString, ex)
            exCur.ErrorNumber = enuExceptionNumber.AU2x5205_PreTest_Error
            Trace.TraceError("Error : " & exCur.ToString)

            MICO.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exCur
        Finally
            oPresentation = Nothing
        End Try
        MICO.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades slide 3's tagged shape: paragraphs 8 and 9 must be right-aligned and paragraphs 1 to
    ''' 7 left-aligned. A wrong answer still returns ReadyState Ok, with a score of 0 and a resource
    ''' message chosen by the first check that fails.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        MICO.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Dim ixparagraph As Integer
        Dim oPresentation As Ppt.Presentation = Nothing
        Dim oTextFrame As Ppt.TextFrame = Nothing

        ' The result object is created before anything else, so even an exception leaves the
        ' caller a fresh Result in its ByRef argument.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        '------------------------------------------------------------------------------------------------------------------------
        ' Activation de PowerPoint
        oPresentation = MC.ApplicationManager.Application.ActivePresentation
        '------------------------------------------------------------------------------------------------------------------------
        Try

            'Vérification des paragraphes 8 et 9. Uniquement le cadre est à changer.
            oTextFrame = oPresentation.Slides(3).Shapes(Me.oShapeStateJALRALOR2_3.ShapeIndex).TextFrame
            ' Paragraph 8 is checked first, so a file wrong on both 8 and 9 gets Html_Response_A,
            ' not Html_Response_B.
            If Not (oTextFrame.TextRange.Paragraphs(8).ParagraphFormat.Alignment = Ppt.PpParagraphAlignment.ppAlignRight) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                MICO.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf Not (oTextFrame.TextRange.Paragraphs(9).ParagraphFormat.Alignment = Ppt.PpParagraphAlignment.ppAlignRight) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                MICO.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Stops at the first paragraph that is not left-aligned. When all seven pass, the
                ' For loop leaves ixparagraph at 8; if paragraph 4 is centred, the loop exits with
                ' ixparagraph at 4.
                For ixparagraph = 1 To 7
                    If oTextFrame.TextRange.Paragraphs(ixparagraph).ParagraphFormat.Alignment = Ppt.PpParagraphAlignment.ppAlignLeft Then
                    Else
                        Exit For
                    End If
                Next
                ' Below 8 means the loop exited early, so one of paragraphs 1 to 7 is not
                ' left-aligned; with the example above, 4 < 8 gives Html_Response_C.
                If ixparagraph < 8 Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    MICO.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If
            ' Reached only when all nine paragraph checks pass.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch itfex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            MICO.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception

            Dim exCur As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " _
                      & Me.GetType.ToString, ex)
            exCur.ErrorNumber = enuExceptionNumber.AU2x5205_Test_Error
            Trace.TraceError("Error : " & exCur.ToString)

            MICO.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exCur
        Finally
            oPresentation = Nothing
            oTextFrame = Nothing
        End Try

        'exo bon
        MICO.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Undoes the exercise environment in a fixed order: it restores presentation settings, closes
    ''' the working file and the other files, restores application settings, closes everything left
    ''' in the working and template folders, and then runs the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        MICO.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        ' Modif

        Dim rdState As Client.Plugin.Base.AssignedUnit.ReadyState

        Try

            ' Any non-Ok result from CommonTasks ends the phase here, and the Finally block still
            ' clears the shape and layout fields.
            rdState = MC.TestComplete.CommonTasks(Resources)
            If rdState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' OK
            Else
                ' For a None state only, the folders are emptied of open files first; if that
                ' fails, its own state is returned in place of None.
                If rdState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim rdState2 As Client.Plugin.Base.AssignedUnit.ReadyState

                    ' Takes the working folder and the full template path, the same arguments as
                    ' the general cleanup further down.
                    rdState2 = MC.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If rdState2.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        ' Ok
                    Else
                        MICO.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return rdState2
                    End If

                End If
                ' On an early exit, CommonTasks' own state is returned, including after a
                ' successful folder cleanup.
                Return rdState
            End If


            ' Presentation settings are restored before CloseWorkingFile, because they were saved
            ' in Init while the working presentation was open.
            MC.TestComplete.RestoreParamPresentation(Me.pioUserParameters)
            MC.TestComplete.CloseWorkingFile(Resources, 1)

            rdState = MC.TestComplete.CloseOtherFiles(Resources)

            If rdState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' OK
            Else
                MICO.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rdState
            End If

            ' Application settings are restored only after the other files have closed
            ' successfully, putting back the values captured in PreInit.
            MC.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            ' Runs again on the normal path, after the settings restore, so nothing in the working
            ' or template folders stays open.
            rdState = MC.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If rdState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' OK
            Else
                MICO.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rdState
            End If

            ' FinalTasks runs only after every close step above returned Ok.
            rdState = MC.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If rdState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' OK
            Else
                MICO.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rdState
            End If

        Catch itfex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            MICO.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception

            Dim exCur As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException( _
             "Une erreur est survenue durant la phase du testcomplete de la classe : " + _
              Me.GetType.ToString, ex)
            exCur.ErrorNumber = enuExceptionNumber.AU2x5205_TestComplete_Error
            Trace.TraceError("Error : " & exCur.ToString)

            MICO.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exCur
        Finally
            ' Cleared on every exit path, including exceptions, so a later Test cannot use a shape
            ' index from an earlier run.
            oShapeStateJALRALOR2_3 = Nothing
            oCustomlayout = Nothing
        End Try


        ' FIN Modif
        MICO.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#Region " Fonctions privées "
    ''' <summary>
    ''' Checks that paragraphs 1 and 2 are left-aligned both in the second shape of the given layout
    ''' and in the master's body text style. Any mismatch yields ShowDialogAndStartAgain with a
    ''' warning message box.
    ''' </summary>
    Private Function CheckLayout(ByVal oResources As E2N.ResourceManager, ByVal oPresentation As Ppt.Presentation, ByVal oCustomLayout As CustomLayout) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim rdState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim messageBoxContent As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

        MICO.TraceHelp.DebutTrace(Me.GetType.ToString, "CheckLayout")

        Try

            ' The message box content is built before the check, and it travels with both the
            ' warning state and the Ok state.
            With messageBoxContent
                .Message = oResources.GetStringValue("General_Message_N")
                .Title = oResources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
            End With

            ' Uses Or rather than OrElse, so all four alignment properties are read even after one
            ' has already failed. An exception from any of these reads is wrapped with the
            ' CheckLayout error number.
            If Not (oCustomLayout.Shapes(2).TextFrame.TextRange.Paragraphs(1).ParagraphFormat.Alignment = Ppt.PpParagraphAlignment.ppAlignLeft) Or _
                   Not (oPresentation.SlideMaster.TextStyles(Ppt.PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(1).ParagraphFormat.Alignment = Ppt.PpParagraphAlignment.ppAlignLeft) Or _
                   Not (oCustomLayout.Shapes(2).TextFrame.TextRange.Paragraphs(2).ParagraphFormat.Alignment = Ppt.PpParagraphAlignment.ppAlignLeft) Or _
                   Not (oPresentation.SlideMaster.TextStyles(Ppt.PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(2).ParagraphFormat.Alignment = Ppt.PpParagraphAlignment.ppAlignLeft) Then
                MICO.TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "ShowDialogAndStartAgain")
                ' The caller shows this warning and starts the exercise over, not grading it.
                rdState = New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
                Return rdState
            End If


            MICO.TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "OK")
            ' An Ok state also carries the prepared message box content.
            rdState = New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok, messageBoxContent)
            Return rdState

        Catch itfex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            MICO.TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw
        Catch ex As Exception

            Dim exCur As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException( _
              "Une erreur est survenue durant la fonction CheckLayout", ex)
            exCur.ErrorNumber = enuExceptionNumber.AU2x5205_CheckLayout_Error
            Trace.TraceError("Error : " & exCur.ToString)

            MICO.TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw exCur
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Gives each phase and CheckLayout its own error number for the wrapped
    ''' WindowsApplicationException, so a logged failure shows which step threw it.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x5205_PreInit_Error = 2214127
        AU2x5205_Init_Error = 2214130
        AU2x5205_InitComplete_Error = 2214132
        AU2x5205_PreTest_Error = 2214133
        AU2x5205_Test_Error = 2214134
        AU2x5205_TestComplete_Error = 2214135
        AU2x5205_CheckLayout_Error = 2214136
    End Enum

End Class
