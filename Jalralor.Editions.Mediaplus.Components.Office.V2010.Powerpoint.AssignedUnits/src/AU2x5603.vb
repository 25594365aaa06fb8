' Drives one PowerPoint exercise through its lifecycle, with each phase overriding a hook of
' AssignedUnitModel. PreInit checks the environment and captures application settings into
' pioUserParameters. Init copies the exercise file into the personal folder and opens it.
' InitComplete shows slide 1 in normal view and saves. PreTest confirms PowerPoint is still
' running, Test scores the user by looking for two windows, and TestComplete closes windows and
' files and restores the captured settings. pioUserParameters is filled in PreInit and read in
' Init and TestComplete, so the phases must run in that order.
Option Strict On
Option Explicit On

Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Common.Framework.Log

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.ApplicationManagerV1
Imports microsoft.Office.Core
Imports Office = Microsoft.Office.Core
Imports System.Windows.Forms

Friend Class AU2x5603
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers for wrapped exceptions, one per lifecycle method plus IsPowerPointOpened, so a
    ''' logged error number identifies the phase that failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5603_PreInit_Error = 2214478
        AU2x5603_Init_Error = 2214479
        AU2x5603_InitComplete_Error = 2214480
        AU2x5603_PreTest_Error = 2214481
        AU2x5603_Test_Error = 2214482
        AU2x5603_TestComplete_Error = 2214483
        AU2x5603_IsPowerPointOpened_Error = 2214484
    End Enum

#Region "Guid"
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid()
        End Get
    End Property
#End Region


    ''' <summary>
    ''' Holds what SaveParamApplication returned in PreInit and is later passed to
    ''' SaveParamPresentation and to both Restore calls in TestComplete; it stays Nothing if PreInit
    ''' did not reach its last step.
    ''' </summary>
    Private pioUserParameters As AssignedUnits.Tools.UserParameters

    ''' <summary>
    ''' Typed view over the inherited pioPaths field; DirectCast throws InvalidCastException if
    ''' pioPaths holds another type, and callers' catch blocks then wrap it as a phase error.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property


#Region "PreInit"

    ''' <summary>
    ''' The three checks run in a fixed order, and the first non-Ok ReadyState is returned at once,
    ''' so later checks and the setup steps are skipped.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim L_rdyReturn As ReadyState

            L_rdyReturn = My.Component.PreInit.initAU(Resources)
            If L_rdyReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return L_rdyReturn
            End If

            L_rdyReturn = My.Component.PreInit.isApplicationInstalled(Resources)
            If L_rdyReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return L_rdyReturn
            End If

            L_rdyReturn = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If L_rdyReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return L_rdyReturn
            End If

            ' Runs only after every check passed; the settings captured on the next line are what
            ' TestComplete later hands to RestoreParamApplication.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            ' This exception type already carries its own error number, so it is rethrown
            ' unchanged after closing the trace.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the phase number from enuExceptionNumber, keeping
            ' the original as inner exception, then logged and thrown; the other phases repeat
            ' this pattern.
            Dim Onewae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            Onewae.ErrorNumber = CInt(enuExceptionNumber.AU2x5603_PreInit_Error)
            Trace.TraceError("Error : " & Onewae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw Onewae
        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when all checks passed and setup ran; the base class supplies the final
        ' state.
        Return MyBase.PreInit

    End Function

#End Region


#Region "Init"

    Public Overrides Function Init() As ReadyState

        Dim L_FileInfos As FileInfos
        Dim L_ficRessource As FolderInfos
        Dim L_prsPresentation As Microsoft.Office.Interop.Powerpoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            L_ficRessource = New FolderInfos

            ' The copy job holds one file: the File_SourceName_1 resource from the source folder,
            ' copied under the File_DestinationName_1 name into the user's personal folder.
            L_ficRessource.SourceFolder = Paths.SourceFilePath
            L_ficRessource.DestinationFolder = Paths.FullPersonalPath(Resources)
            L_FileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            L_ficRessource.FileInfosList.Add(L_FileInfos)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(L_ficRessource, False)

            My.Component.ApplicationManager.Application.Activate()
            ' The path is rebuilt from the destination folder and the same File_DestinationName_1
            ' key, so it names the copy just made, not the source file.
            L_prsPresentation = My.Component.ApplicationManager.Application.Presentations.Open _
               (System.IO.Path.GetFullPath(System.IO.Path.Combine(L_ficRessource.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))


            ' Maximising is skipped when Open returns Nothing; otherwise it acts on ActiveWindow,
            ' which is expected to be the presentation just opened.
            If Not L_prsPresentation Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Powerpoint.PpWindowState.ppWindowMaximized

            ' Presentation settings are recorded only after the file is open, into the object
            ' captured in PreInit.
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim Onewae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            Onewae.ErrorNumber = CInt(enuExceptionNumber.AU2x5603_Init_Error)
            Trace.TraceError("Error : " & Onewae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw Onewae
        Finally
            ' Runs on every exit path, including exceptions; only the local references are
            ' cleared, and the presentation stays open in PowerPoint.
            L_ficRessource = Nothing
            L_FileInfos = Nothing
            L_prsPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

#End Region


#Region "InitComplete"

    Public Overrides Function InitComplete() As ReadyState


        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Works on whichever presentation is active, which is expected to be the one Init
            ' opened.
            Dim L_prsPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation

            My.Component.InitComplete.CommonTasks(L_prsPresentation)
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.Powerpoint.PpViewType.ppViewNormal, 1, True)
            ' ExecuteMso runs the built-in FileSave command as a ribbon click would, so the file
            ' on disk matches the view just set.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            Dim L_rdyReturn As ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' FinalTasks can stop the phase with a non-Ok state, which then replaces the base
            ' InitComplete result.
            If L_rdyReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return L_rdyReturn
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim Onewae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            Onewae.ErrorNumber = CInt(enuExceptionNumber.AU2x5603_InitComplete_Error)
            Trace.TraceError("Error : " & Onewae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw Onewae
        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

#End Region


#Region "PreTest"

    Public Overrides Function PreTest() As ReadyState

        Dim L_prsPresentation As Microsoft.Office.Interop.Powerpoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' The only gate before testing; a non-Ok result, which is ShowDialogAndStartAgain with
            ' a warning message, goes back to the caller instead of the base PreTest result.
            Dim L_rdyReturn As ReadyState = IsPowerPointOpened()
            If L_rdyReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return L_rdyReturn
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim Onewae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            Onewae.ErrorNumber = CInt(enuExceptionNumber.AU2x5603_PreTest_Error)
            Trace.TraceError("Error : " & Onewae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw Onewae
        Finally
            L_prsPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function

#End Region


#Region "Test"
    'A1
    Public Overrides Function Test(ByRef result As Result) As ReadyState

        ' Scoring is all-or-nothing: the first window lookup that fails sets score 0 with its own
        ' response, and only when both windows are found is the score 100.
        Dim objCDROMForm As New Tools.DialogBox

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' Assigned before the Try, so the caller's ByRef variable holds a fresh Result even if a
        ' lookup throws.
        result = New Result

        Try


            ' Both lookups use the same Var_ClassName and differ only by caption; check A runs
            ' first, so if both windows are missing the user gets Html_Response_A, not B.
            If Not objCDROMForm.IsWindowOpened(Resources.GetStringValue("Var_ClassName"), Resources.GetStringValue("Var_Caption_CDROM")) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If


            'B
            If Not objCDROMForm.IsWindowOpened(Resources.GetStringValue("Var_ClassName"), Resources.GetStringValue("Var_Caption_Options_CDROM")) Then
                ' A score of 0 still returns Ok: a wrong answer is a normal outcome reported
                ' through result, not through ReadyState.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim Onewae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            Onewae.ErrorNumber = CInt(enuExceptionNumber.AU2x5603_Test_Error)
            Trace.TraceError("Error : " & Onewae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw Onewae
        Finally

            objCDROMForm = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

#End Region


#Region "TestComplete"
    'A2
    Public Overrides Function TestComplete() As ReadyState

        Dim L_rdyReturn As ReadyState
        Dim L_rdyCloseReturn As ReadyState
        ' Teardown runs in a fixed order: close PowerPoint windows, common tasks, restore
        ' presentation settings, close working file and other files, restore application settings,
        ' close the folder files, then FinalTasks; any non-Ok state stops the sequence and is
        ' returned.
        Dim objCDROMForm As New Tools.DialogBox

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' Refresh drops the cached process data, so MainWindowHandle reflects the current main
            ' window before the windows are closed.
            My.Component.ApplicationManager.getProcess.Refresh()
            objCDROMForm.CloseAllPowerPointWindows(My.Component.ApplicationManager.getProcess.MainWindowHandle)

            L_rdyReturn = My.Component.TestComplete.CommonTasks(Resources)
            If L_rdyReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None result still gets the personal and template folder files closed before
                ' returning, and a failure there is returned instead of None; any other non-Ok
                ' state returns with no such cleanup.
                If L_rdyReturn.ReadyState = ReadyState.EnuReadyState.None Then
                    L_rdyCloseReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If L_rdyCloseReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return L_rdyCloseReturn
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return L_rdyReturn
            End If

            ' Presentation settings are restored before the working file closes, and application
            ' settings only after the other files close, the reverse of the order PreInit and Init
            ' captured them.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            L_rdyReturn = My.Component.TestComplete.CloseOtherFiles(Resources)
            If L_rdyReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return L_rdyReturn
            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Closes whatever is still open from the personal and template folders; this is the
            ' same call used on the None path above.
            L_rdyReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
            If L_rdyReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return L_rdyReturn
            End If

            L_rdyReturn = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If L_rdyReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return L_rdyReturn
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim Onewae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            Onewae.ErrorNumber = CInt(enuExceptionNumber.AU2x5603_TestComplete_Error)
            Trace.TraceError("Error : " & Onewae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw Onewae
        Finally

            objCDROMForm = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

#End Region

#Region "Méthodes personnalisées"

    'Fonction vérifiant si powerpoint est ouvert
    Private Function IsPowerPointOpened() As ReadyState

        ' Each failing check returns ShowDialogAndStartAgain with the same warning message, built
        ' up front from General_Message_AM and MessageBox_Title_Warning.
        Dim objCDROMForm As New Tools.DialogBox

        TraceHelp.DebutTrace(Me.GetType.ToString, "IsPowerPointOpened")

        Try

            Dim objMessage As New MessageBoxContent

            With objMessage
                .Message = Resources.GetStringValue("General_Message_AM")
                .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Exclamation
            End With

            ' Order matters: getProcess is read only after the application object is known to
            ' exist, and its window handle only after the process is known to be alive.
            If My.Component.ApplicationManager.Application Is Nothing Then
                Trace.TraceInformation("Retour : is Nothing")
                TraceHelp.FinTrace(Me.GetType.ToString, "IsPowerPointOpened", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, objMessage)
            End If

            If My.Component.ApplicationManager.getProcess.HasExited Then
                Trace.TraceInformation("Retour : HasExited")
                TraceHelp.FinTrace(Me.GetType.ToString, "IsPowerPointOpened", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, objMessage)
            End If

            ' A process can still be running with a hidden main window; that case is treated like
            ' a closed PowerPoint too.
            If Not objCDROMForm.IsVisibleWindow(My.Component.ApplicationManager.getProcess.MainWindowHandle) Then
                Trace.TraceInformation("Retour : NotVisible")
                TraceHelp.FinTrace(Me.GetType.ToString, "IsPowerPointOpened", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, objMessage)
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "IsPowerPointOpened", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)


        Catch ex As Exception
            ' Unlike the lifecycle methods, this catch also rewraps WindowsApplicationException
            ' with the IsPowerPointOpened number; PreTest then rethrows that exception unchanged.
            Dim Onewae As New WindowsApplicationException("Une erreur est survenue lors de la fonction IsPowerPointOpened", ex)
            Onewae.ErrorNumber = CInt(enuExceptionNumber.AU2x5603_IsPowerPointOpened_Error)
            Trace.TraceError("Error : " & Onewae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsPowerPointOpened")
            Throw Onewae
        Finally

            objCDROMForm = Nothing

        End Try

    End Function



#End Region

End Class
