' Grades one PowerPoint exercise through the AssignedUnitModel life cycle, whose phases run as
' overrides in order. PreInit checks the environment and snapshots the user's PowerPoint settings,
' Init copies the exercise file to the personal folder and opens it, and InitComplete tags the
' slide master designs and saves the file. PreTest checks that the file still has the expected
' slides, designs and tags, Test inspects the first custom layout of the second design for the
' placeholder the candidate added, and TestComplete restores settings and closes files. State
' passed between phases lives in two fields: the saved user parameters and the shape count
' recorded while tagging. Each phase wraps unexpected exceptions in a WindowsApplicationException
' with its own error number and passes existing ones through unchanged.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Assembly
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.My.Component
Imports Jalralor.Editions.Common.Exceptions
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint

Friend Class AU2x5506
    Inherits AssignedUnitModel

#Region "**************  Declarations  ************"
    ''' <summary>
    ''' Error numbers stamped on the WindowsApplicationException each phase throws when it wraps an
    ''' unexpected exception, one per phase plus one for the PlaceHolder helper, so a logged number
    ''' tells where the failure happened.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5506_PreInit_Error = 2214561
        AU2x5506_Init_Error = 2214562
        AU2x5506_InitComplete_Error = 2214563
        AU2x5506_PreTest_Error = 2214564
        AU2x5506_Test_Error = 2214565
        AU2x5506_TestComplete_Error = 2214566
        AU2x5506_PlaceHolder_Error = 2214567
    End Enum

    ''' <summary>
    ''' Snapshot of the user's PowerPoint settings taken at the end of PreInit; Init passes it to
    ''' SaveParamPresentation and TestComplete restores from it, so it must survive from PreInit
    ''' through TestComplete on the same instance.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Value returned by TagDesignSM during InitComplete; PreTest passes it to TagShapesDesignsOk,
    ''' so PreTest depends on InitComplete having run on this instance, otherwise it compares
    ''' against 0.
    ''' </summary>
    Private iShapecount As Integer
#End Region

#Region "******************** Proprietes *****************"
    ''' <summary>
    ''' Returns the empty Guid rather than a value specific to this unit.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the pioPaths field; the getter's CType throws InvalidCastException if pioPaths
    ''' holds an object that is not a Component.Paths.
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

#Region "******************* AssignedUnit.AssignedUnitModel Members ******************************"


    ''' <summary>
    ''' Runs the readiness checks in order and stops at the first one that is not Ok, returning its
    ''' ReadyState so the caller sees which condition failed; only when all pass does it run the
    ''' common setup, save the application settings and defer to the base result.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState
            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' Runs only after PowerPoint is known to be installed and no dialog box is open.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)
            ' Must happen before Init and TestComplete, which both read this snapshot.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch e As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException _
            ("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU2x5506_PreInit_Error
            Trace.TraceError("Error : " & myException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the source exercise file into the candidate's personal folder under its destination
    ''' name, opens that copy in PowerPoint and maximizes its window, then records the presentation
    ''' settings before the final setup tasks.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oFolderInfos As FolderInfos
        Dim oFileInfos As FileInfos
        Dim oPptApp As Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' Creation de l'objet FileInfos
            oFolderInfos = New FolderInfos()
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)
            ' The copy lands under File_DestinationName_1, the same name the Open call below and
            ' PreTest use to rebuild the working file's path.
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)

            ApplicationManager.Application.Activate()
            ' Opens the copy by its absolute path with ReadOnly and Untitled false and WithWindow
            ' true, so the candidate edits the file itself in a visible window; PreTest builds the
            ' same path from FullPersonalPath and File_DestinationName_1, so both must change
            ' together.
            oPptApp = ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' ActiveWindow is only touched when Open returned a presentation.
            If Not oPptApp Is Nothing Then
                ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            My.Component.Init.SaveParamPresentation(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)
        Catch e As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException _
            ("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU2x5506_Init_Error
            Trace.TraceError("Error : " & myException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myException
        Finally
            ' Releases the local COM and helper references on every exit path, including when an
            ' exception propagates.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oPptApp = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Prepares the opened file for grading: switches PowerPoint to slide master view, tags the
    ''' designs and the layout that Test later scans, then saves so the tags are stored in the
    ''' working file before the later phases read it.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim oReadyState As AssignedUnit.ReadyState
        Dim oTags As New Tools.Tag

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' The inner Try holds the catch logic while the outer Finally releases oTags, so the
            ' release also runs after an early return or a rethrow.
            Try
                Call My.Component.InitComplete.CommonTasks(ApplicationManager.Application.ActivePresentation)
                ApplicationManager.Application.CommandBars.ExecuteMso("ViewSlideMasterView")
                ' The returned count is kept in iShapecount for PreTest's TagShapesDesignsOk
                ' comparison.
                iShapecount = oTags.TagDesignSM(ApplicationManager.Application.ActivePresentation, 0)
                ' PowerPoint collections are one-based, so this is the first custom layout of the
                ' second design, the same layout Test scans in PlaceHolder; a presentation with
                ' fewer than two designs fails here and is wrapped as an InitComplete error.
                Call oTags.TagSlideMasterLayout(ApplicationManager.Application.ActivePresentation.Designs(2).SlideMaster.CustomLayouts(1))
                Call oTags.TagDesignLayoutSM(ApplicationManager.Application.ActivePresentation, 0)
                ' Saving after tagging stores the tags in the working file on disk.
                Call ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
                oReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
                If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                    Return oReadyState
                End If
            Catch e As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Throw
            Catch ex As Exception
                Dim myException As New WindowsApplicationException _
                ("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                myException.ErrorNumber = enuExceptionNumber.AU2x5506_InitComplete_Error
                Trace.TraceError("Error : " & myException.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Throw myException
            End Try
        Finally
            oTags = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Checks in order that the common preconditions hold, that the working file can be obtained
    ''' and is the active presentation, and that its tags, slide count of 5, design count of 2,
    ''' tagged shape count and layout tags match what the earlier phases produced; the first failing
    ''' check's ReadyState is returned and the later checks are skipped.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oPresentation As Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim rReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rReadyState
            End If
            ApplicationManager.Activate(False)

            ' GetPresentation fills oPresentation by reference from the same path Init opened;
            ' every later check works on that object.
            rReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rReadyState
            End If

            rReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rReadyState
            End If

            rReadyState = My.Component.PreTest.TagOk(Resources, oPresentation)
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rReadyState
            End If

            rReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 5)
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rReadyState
            End If

            rReadyState = My.Component.PreTest.NumberDesignsOk(Resources, oPresentation, 2)
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rReadyState
            End If

            ' iShapecount is only meaningful if InitComplete ran on this same instance.
            rReadyState = My.Component.PreTest.TagShapesDesignsOk(Resources, oPresentation, iShapecount)
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rReadyState
            End If

            rReadyState = My.Component.PreTest.TagDesignsLayoutSMOk(Resources, oPresentation, 0)
            If rReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rReadyState
            End If

        Catch e As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException _
            ("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU2x5506_PreTest_Error
            Trace.TraceError("Error : " & myException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myException
        Finally
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grades the candidate's change to the first custom layout of the second design. A wrong
    ''' answer is reported as score 0 with a specific message and an Ok ReadyState, not as an error.
    ''' The checks run in a fixed order and the first failing one decides the message; a picture
    ''' gives Html_Response_C whenever the count check passes, even though it also sets the object
    ''' flag that the Html_Response_D check reads.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim oPresentation As Presentation = Nothing
        Dim iCount As Integer = 0
        Dim bObjectOutside As Boolean = False
        Dim bPictureOutside As Boolean = False
        Dim oPlaceHolderTest As Microsoft.Office.Interop.PowerPoint.Shape = Nothing
        Dim iEno_Error As Integer = 0

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' Result is created before any check, so every return path, the early ones included, hands
        ' the caller a populated object.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        oPresentation = ApplicationManager.Application.ActivePresentation

        Try
            ' PlaceHolder returns how many shapes CheckTag rejected and reports the rest through
            ' the ByRef count, flags and last new placeholder; the locals start at 0, False and
            ' Nothing as it requires.
            iEno_Error = PlaceHolder(oPresentation.Designs(2).SlideMaster.CustomLayouts(1), bObjectOutside, iCount, bPictureOutside, oPlaceHolderTest)

            ' Any count other than 16, for example 15 or 17, ends grading with Html_Response_A
            ' before the flags are looked at.
            If iEno_Error <> 16 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Checked before the object test: a picture also sets bObjectOutside, so without this
            ' order it would be reported as Html_Response_D.
            If bPictureOutside Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only with a count of 16 and no new picture; zero new placeholders gives
            ' Html_Response_B.
            If iCount = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Exactly one new placeholder and no other new shape may remain, so two placeholders,
            ' or one placeholder plus another new shape, give Html_Response_D.
            If iCount > 1 Or bObjectOutside Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' With iCount exactly 1, oPlaceHolderTest holds the single new placeholder.
            Try
                ' Case-insensitive prefix test: the first N characters of the shape name, where N
                ' is the length of Var_PlaceHolderName, must equal that resource once both are
                ' lowercased; a name shorter than N makes Substring throw
                ' ArgumentOutOfRangeException.
                If oPlaceHolderTest.Name.Substring(0, (Resources.GetStringValue("Var_PlaceHolderName").Length)).ToLower <> Resources.GetStringValue("Var_PlaceHolderName").ToLower Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_E")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            Catch ex As System.ArgumentOutOfRangeException
                ' A name too short to hold the prefix is graded like a wrong name instead of being
                ' raised as an error.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End Try

            ' Ne rentre pas dans une condition d'erreur donc OK

            ' Test OK
            result.Score = 100
            ' Reached only when every check above passed.
            result.Message = Resources.HtmlWellDone
        Catch e As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException _
            ("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU2x5506_Test_Error
            Trace.TraceError("Error : " & myException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw myException
        Finally
            oPresentation = Nothing
            oPlaceHolderTest = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Scans each shape on the layout, from index 1 to Shapes.Count. Shapes for which CheckTag
    ''' returns False are counted into the return value; the others count as added: each added
    ''' placeholder increments iCountNewPlaceHolder and overwrites oPlaceHolder, so it ends as the
    ''' last one found, any other added shape sets bNewObject, and a picture also sets bNewPicture.
    ''' The ByRef values are only set or increased, never reset, so callers must pass in 0 and
    ''' False. An empty layout returns 0 and leaves them untouched.
    ''' </summary>
    Private Function PlaceHolder(ByVal oMasterCustomLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout, _
                                 ByRef bNewObject As Boolean, _
                                 ByRef iCountNewPlaceHolder As Integer, _
                                 ByRef bNewPicture As Boolean, _
                                 Optional ByRef oPlaceHolder As Microsoft.Office.Interop.PowerPoint.Shape = Nothing) As Integer

        Dim oTags As New Tools.Tag
        Dim iCountTags As Integer = 0

        TraceHelp.DebutTrace(Me.GetType.ToString, "PlaceHolder")
        Try

            For i As Integer = 1 To oMasterCustomLayout.Shapes.Count
                If oTags.CheckTag(oMasterCustomLayout.Shapes(i), "") Then
                    If oMasterCustomLayout.Shapes(i).Type = MsoShapeType.msoPlaceholder Then
                        iCountNewPlaceHolder += 1
                        oPlaceHolder = oMasterCustomLayout.Shapes(i)
                    Else
                        bNewObject = True
                        If oMasterCustomLayout.Shapes(i).Type = MsoShapeType.msoPicture Then
                            bNewPicture = True
                        End If
                    End If
                Else
                    ' Worked case: 17 shapes, 16 rejected by CheckTag plus one added placeholder,
                    ' return 16 with a count of 1, both flags False and oPlaceHolder on that
                    ' placeholder, which passes Test's count and object checks.
                    iCountTags += 1
                End If
            Next
            ' Tags
            TraceHelp.FinTrace(Me.GetType.ToString, "PlaceHolder", "iCountTag")
            Return iCountTags

        Catch e As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PlaceHolder")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException _
            ("Une erreur est survenue durant la vérification de la fonction PlaceHolder du point : " & Me.GetType.ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU2x5506_PlaceHolder_Error
            Trace.TraceError("Error : " & myException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PlaceHolder")
            Throw myException
        Finally
            oTags = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Cleans up after grading. If CommonTasks is not Ok the rest is skipped and its state
    ''' returned, except that a None state first closes the files in the personal and template
    ''' folders, and a failure there is returned instead. Otherwise it restores the presentation
    ''' settings, closes working file 1 and the candidate's other files, restores the application
    ''' settings saved in PreInit, closes what remains in those folders and runs the final tasks,
    ''' stopping at the first step that is not Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' On a None state the folders are still cleared before a state is returned.
                    Dim oCloseReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseReadyState
                    End If
                End If
                ' Renvoie le statut de l'étape CommonTasks
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' On ferme tous les fichiers ouverts par le candidat à l'exception des fichiers du fichier de travail s'ils y sont
            Call My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            Call My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' A state other than Ok here returns before the application settings saved in PreInit
            ' are restored.
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' On restaure la configuration initiale des paramètres de l'application PowerPoint
            Call My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' On ferme tous les fichiers restants dans les répertoires jalralor
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Finalisation du testCmplete
            oReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch e As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException _
            ("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU2x5506_TestComplete_Error
            Trace.TraceError("Error : " & myException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every cleanup step returned Ok.
        Return MyBase.TestComplete

    End Function

#End Region


End Class
