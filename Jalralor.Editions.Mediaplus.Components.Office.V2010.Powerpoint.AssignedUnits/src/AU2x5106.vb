' Grades one PowerPoint exercise through the phases the base class drives, in order: PreInit,
' Init, InitComplete, PreTest, Test and TestComplete. PreInit checks the environment and saves the
' user's application settings in pioUserParameters. Init and TestComplete read those saved
' settings, so PreInit must have run first. Init copies the exercise file into the personal folder
' and opens it, InitComplete prepares and saves it, PreTest checks the working copy is the right
' open presentation, and Test scores its slides. Non-Ok helper states are returned as they are,
' and unexpected exceptions are wrapped with the phase's error number.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.My.Resources
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint


Friend Class AU2x5106
    Inherits AssignedUnitModel

#Region " Enum "

    ''' <summary>
    ''' Only the first member has an explicit value, and each later one adds 1, so Init_Error is
    ''' 2213985 and TestComplete_Error is 2213989; reordering members changes the numbers the phases
    ''' report.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x5106_PreInit_Error = 2213984
        AU2x5106_Init_Error
        AU2x5106_InitComplete_Error
        AU2x5106_PreTest_Error
        AU2x5106_Test_Error
        AU2x5106_TestComplete_Error
    End Enum

#End Region

#Region " Attributes "

    ''' <summary>
    ''' Filled by PreInit from SaveParamApplication and stays Nothing until that step runs. Init
    ''' passes it to SaveParamPresentation and FinalTasks, and TestComplete reads it back to restore
    ''' the presentation and application settings.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region " Properties "

    ''' <summary>
    ''' Constant identity of this unit; a new Guid is parsed from the same literal on every read, so
    ''' the value never varies between calls.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid("f02dc5a6-8b1c-493b-8b04-21da568b1252")
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member by name rather than overriding it, so only code that sees this
    ''' class's type gets the PowerPoint Paths type (with FullPersonalPath and FullTemplatePath);
    ''' both accessors go straight to pioPaths.
    ''' </summary>
    Protected Shadows Property Paths() As Powerpoint.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Méthodes Par événement "

    ''' <summary>
    ''' Runs the checks in a fixed order and stops at the first non-Ok state: common unit setup,
    ''' PowerPoint installed, no open dialog box. Only when all three pass does it run the
    ''' PowerPoint setup and capture the user's settings.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Dim state As Base.AssignedUnit.ReadyState

        Try

            ' Initialisation des infos communes à toutes les AU
            state = My.Component.PreInit.initAU(Resources)
            If (state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then _
                Return state

            ' Test si Powerpoint est installé
            state = My.Component.PreInit.isApplicationInstalled(Resources)
            If (state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            ' Test si une boîte de dialogue est ouverte
            state = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If (state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            ' Initialisation des infos spécifiques à Powerpoint
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            ' Sauvegarde des paramètres de l'application
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception

            ' The original exception is kept as the inner exception, and the error number 2213984
            ' identifies the PreInit phase.
            Dim exept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exept.ErrorNumber = enuExceptionNumber.AU2x5106_PreInit_Error
            Trace.TraceError("Error : " & exept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exept

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every check returned Ok and no exception was thrown.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Builds a folder descriptor holding a single source/destination file pair, copies that file
    ''' into the personal folder, then opens the copy. Setting the window state and saving
    ''' presentation settings both need that opened presentation.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim fileInfo As FileInfos
        Dim folderInfo As FolderInfos
        Dim oPres As Presentation = Nothing

        Try

            ' Création, initialisation et ajout de la structure au folderInfo
            folderInfo = New FolderInfos
            ' The copy goes from the source path to the personal path, and PreTest and
            ' TestComplete look the file up under that same personal path.
            folderInfo.SourceFolder = Paths.SourceFilePath
            folderInfo.DestinationFolder = Paths.FullPersonalPath(Resources)

            ' Création, initialisation et ajout de la structure au fileInfo
            fileInfo = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfo.FileInfosList.Add(fileInfo)

            FileSystem.FileCopy(folderInfo, False)

            ApplicationManager.Application.Activate()

            ' The three flags are Presentations.Open's ReadOnly, Untitled and WithWindow, so the
            ' copy opens editable, under its own file name, in a visible window. The path is built
            ' the same way as in PreTest, so both phases must use the same File_DestinationName_1
            ' resource.
            oPres = ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(folderInfo.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            ' ActiveWindow is touched only when Open returned a presentation.
            If Not oPres Is Nothing Then
                ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            ' Runs after the presentation is open, so its settings are captured before FinalTasks.
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            My.Component.Init.FinalTasks(resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            Dim exept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exept.ErrorNumber = enuExceptionNumber.AU2x5106_Init_Error
            Trace.TraceError("Error : " & exept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exept

        Finally

            ' The Finally clears the local references on success and on failure alike.
            folderInfo = Nothing
            fileInfo = Nothing
            oPres = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Works on whichever presentation is active, so it relies on Init having opened and activated
    ''' the working copy. It switches to normal view on slide 2, saves, then lets FinalTasks decide
    ''' the returned state.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            My.Component.InitComplete.CommonTasks(ApplicationManager.Application.ActivePresentation)

            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 2, True)

            ' Saves through the ribbon's FileSave command on the active presentation.
            ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            Dim state As Base.AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(resources, Paths)
            If (state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            Dim exept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exept.ErrorNumber = enuExceptionNumber.AU2x5106_InitComplete_Error
            Trace.TraceError("Error : " & exept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exept

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Verifies, in order and stopping at the first non-Ok state, the common preconditions, that
    ''' the working copy under the personal path is found, that it is the active presentation, and
    ''' that its tag is correct.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim oPres As Presentation = Nothing

        Try

            Dim state As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(resources)
            If (state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' The application is activated before the presentation lookup, so the later checks see
            ' its current active window.
            ApplicationManager.Activate(False)

            ' The full path rebuilt here is the one Init opened; the presentation this call finds
            ' is what the IsPresentationActive and TagOk checks then receive.
            state = My.Component.PreTest.GetPresentation(resources, oPres, Path.GetFullPath(Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If (state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsPresentationActive(resources, oPres)
            If (state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.TagOk(resources, oPres)
            If (state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim exept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exept.ErrorNumber = enuExceptionNumber.AU2x5106_PreTest_Error
            Trace.TraceError("Error : " & exept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exept

        Finally
            oPres = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Result is always replaced with a new object first. A failed check sets score 0 and a message
    ''' but still returns Ok, because Ok means the phase ran and the score carries the grade. The
    ''' checks are slide count, then tags on slides 1 to 3, then the Identite tag on slide 4.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        Dim oPres As Presentation = Nothing

        Dim oTag As New Tag

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        result = New Interfaces.AssignedUnit.Result()

        oPres = ApplicationManager.Application.ActivePresentation

        Try

            ' Exactly four slides are required. For example, with 5 slides the message is
            ' Html_Response_A with "#1" replaced by "5".
            If Not oPres.Slides.Count = 4 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A").Replace("#1", oPres.Slides.Count.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Slides.Item is 1-based. The tags must read JALRALOR1 to JALRALOR3 on slides 1 to 3.
            ' Because And does not short-circuit, all three CheckTag calls run even when the first
            ' one fails.
            If Not (oTag.CheckTag(oPres.Slides.Item(1), "JALRALOR1") And oTag.CheckTag(oPres.Slides.Item(2), "JALRALOR2") And oTag.CheckTag(oPres.Slides.Item(3), "JALRALOR3")) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A value shorter than eight characters makes Substring throw
            ' ArgumentOutOfRangeException. The empty Catch treats that as passing this check, and
            ' grading goes on to score 100.
            Try
                ' Slide 4 must not carry an Identite tag that starts with JALRALOR; if it does,
                ' the answer is graded with Html_Response_B.
                If oPres.Slides.Item(4).Tags.Item("Identite").Substring(0, 8) = "JALRALOR" Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Catch ex As System.ArgumentOutOfRangeException
            End Try

            ' Reached only when no earlier check returned.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exept As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exept.ErrorNumber = enuExceptionNumber.AU2x5106_Test_Error
            Trace.TraceError("Error : " & exept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exept
        Finally
            ' Cleared in Finally so that every exit path, including the early returns, drops the
            ' references.
            oPres = Nothing
            oTag = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Cleanup order matters. The presentation settings are restored while the working file is
    ''' still open, then that file (index 1) is closed, then other files. The application settings
    ''' are restored next, everything left in the personal and template folders is closed, and
    ''' FinalTasks runs last.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim state As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' Any state other than Ok ends the cleanup here. Only None first closes the files in
            ' the working and template folders, and it returns that close state instead if the
            ' close fails.
            If (state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                If state.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim subState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If (subState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return subState
                    End If

                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state

            End If

            ' Needs the settings PreInit saved; the working file must still be open for
            ' presentation-level settings to apply.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Any non-Ok result here stops cleanup before the application settings are restored.
            state = My.Component.TestComplete.CloseOtherFiles(Resources)
            If (state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' This second sweep over the personal and template folders catches files the two
            ' earlier closes did not.
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
            If (state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            state = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If (state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exept As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exept.ErrorNumber = enuExceptionNumber.AU2x5106_TestComplete_Error
            Trace.TraceError("Error : " & exept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exept
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when every cleanup step returned Ok.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
