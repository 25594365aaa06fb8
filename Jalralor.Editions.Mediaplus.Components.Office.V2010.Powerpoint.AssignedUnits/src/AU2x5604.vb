' Runs one PowerPoint exercise through the staged lifecycle inherited from AssignedUnitModel.
' PreInit checks that the unit can start and captures the user's application settings. Init copies
' a presentation into the personal folder and opens it, InitComplete prepares and saves it, Test
' scores whether a dialog with the expected title is open, and TestComplete closes everything and
' restores the captured settings. The pioUserParameters field carries those settings between
' stages, so PreInit has to complete before Init and TestComplete use it. Each stage stops at the
' first non-Ok ReadyState and returns it; unexpected exceptions are wrapped with a stage-specific
' number from enuExceptionNumber.
Imports System.Windows.Forms
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

''' <summary>
''' Overrides the lifecycle hooks of AssignedUnitModel. Each hook returns the base implementation's
''' result only when every step of its own succeeded.
''' </summary>
Friend Class  AU2x5604
Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by SaveParamApplication at the end of PreInit. Init passes it to
    ''' SaveParamPresentation and FinalTasks, and TestComplete passes it to the two Restore calls.
    ''' It stays unset if PreInit returns early or throws.
    ''' </summary>
    Private pioUserParameters As AssignedUnits.Tools.UserParameters

#Region " Interfaces "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        
        End Get
    End Property

	''' <summary>
	''' Wraps pioPaths. It supplies the source folder and the personal and template folders that
	''' Init, InitComplete and TestComplete build their file operations on.
	''' </summary>
	Protected Property Paths() As Component.Paths
		Get
			Return Me.pioPaths
		End Get
		Set(ByVal value As Component.Paths)
			pioPaths = value
		End Set
	End Property

	''' <summary>
	''' Runs four steps in a fixed order: initAU, isApplicationInstalled, IsDialogBoxClosed, then
	''' CommonTasks and settings capture. The first three can return a non-Ok state to the caller,
	''' and the settings are captured only once all three have passed.
	''' </summary>
	Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim LoadState As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            ' Each check returns its state as soon as it is not Ok, so the later steps,
            ' including saving the user settings, are skipped.
            If LoadState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return LoadState

            ' Checked after initAU, because the later steps assume the resources it prepares are
            ' ready.
            LoadState = My.Component.PreInit.isApplicationInstalled(Resources)
            If LoadState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return LoadState
            End If

            LoadState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If LoadState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return LoadState
            End If

            ' Reached only when all three checks returned Ok. It is given the process name from
            ' Resources together with the Paths folders.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            ' Captured last, so the user's settings are saved only once the unit is known to be
            ' able to start. TestComplete restores this snapshot.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the PreInit number. The original exception is
            ' kept as the inner exception and the whole chain is logged before the throw.
            Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase de pr" & ChrW(233) & " - initialisation de la classe : " & Me.GetType.ToString, ex)
            excep.ErrorNumber = AU2x5604.enuExceptionNumber.AU2x5604_PreInit_Error
            Trace.TraceError("Error : " & excep.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw excep
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise file from the source folder into the user's personal folder, then opens
    ''' that copy in PowerPoint. The file name comes from resource key File_DestinationName_1, which
    ''' is used both as the copy target and as the file that gets opened.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim pioFolderInfos As FolderInfos = Nothing
        Dim pioFileInfos As FileInfos = Nothing

        Dim pioPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            pioFolderInfos = New FolderInfos
            pioFolderInfos.SourceFolder = Paths.SourceFilePath
            pioFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

            ' Declares one source/destination name pair; it is the only entry in FileInfosList, so
            ' exactly one file is copied.
            pioFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            pioFolderInfos.FileInfosList.Add(pioFileInfos)

            ' The copy must finish before Open on the next lines, which reads the file from
            ' DestinationFolder.
            FileSystem.FileCopy(pioFolderInfos, False)

            ' Activates the application first so that ActiveWindow refers to the window of the
            ' presentation about to be opened.
            My.Component.ApplicationManager.Application.Activate()
            ' GetFullPath turns the combined folder and file name into an absolute path. The two
            ' msoFalse arguments open the file read-write and under its own name rather than as an
            ' untitled copy.
            pioPresentation = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(pioFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse)

            ' Maximizing is skipped when Open returned Nothing. It acts on whatever window is
            ' active, relying on the Activate and Open calls just above.
            If pioPresentation IsNot Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized

            ' The presentation settings are recorded into the same snapshot that PreInit filled,
            ' which TestComplete later restores through RestoreParamPresentation.
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            excep.ErrorNumber = AU2x5604.enuExceptionNumber.AU2x5604_Init_Error
            Trace.TraceError("Error : " & excep.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw excep
        Finally
            ' Drops the local references on every exit path, including when an exception is
            ' thrown.
            pioFolderInfos = Nothing
            pioFileInfos = Nothing
            pioPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Works on whichever presentation is active, which is expected to be the one Init opened. It
    ''' shows slide 1 in normal view, then saves the file before FinalTasks runs.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".InitComplete")
        Trace.Indent()
        Try
            Dim pioActivePresentation As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation

            My.Component.InitComplete.CommonTasks(pioActivePresentation)

            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)
            ' Triggers PowerPoint's built-in FileSave command, so the prepared state is written to
            ' the copied file in the personal folder.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            Dim ReadyState As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' A non-Ok state from FinalTasks is returned as is and MyBase.InitComplete is
            ' skipped.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            excep.ErrorNumber = AU2x5604.enuExceptionNumber.AU2x5604_InitComplete_Error
            Trace.TraceError("Error : " & excep.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw excep
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Only confirms that PowerPoint is still usable before the test. A ShowDialogAndStartAgain
    ''' state from IsPowerPointOpened is passed straight back to the caller.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim pioPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim LoadState As AssignedUnit.ReadyState = IsPowerPointOpened()
            If LoadState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return LoadState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase de pr" & ChrW(233) & "-test de la classe : " & Me.GetType.ToString, ex)
            excep.ErrorNumber = AU2x5604.enuExceptionNumber.AU2x5604_PreTest_Error
            Trace.TraceError("Error : " & excep.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw excep
        Finally
            pioPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Result is replaced with a new object before the Try block, so the caller's variable is reset
    ''' even when the check throws.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
        Dim pioDialogBox As New DialogBox
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New Result

        Try
            ' "#32770" is the Win32 class name of standard dialog boxes, so this matches any
            ' dialog carrying the expected title. A missing window scores 0 and a found one scores
            ' 100. Both outcomes return Ok, so a wrong answer never stops the flow.
            If pioDialogBox.IsWindowOpened("#32770", Resources.GetStringValue("Var_WindowTitle")) = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                ' Success text comes from HtmlWellDone, while the failure text comes from the
                ' Html_Response_A resource.
                result.Message = Resources.HtmlWellDone()
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            excep.ErrorNumber = AU2x5604.enuExceptionNumber.AU2x5604_Test_Error
            Trace.TraceError("Error : " & excep.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw excep
        End Try

        ' Only the success path reaches this point; the failure branch has already returned.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Tears the exercise down in a fixed order. Its steps close open dialog windows, run the
    ''' common checks, restore the presentation settings, close the working file and any other
    ''' files, restore the application settings, empty the working folders and run FinalTasks. Any
    ''' non-Ok state stops the sequence at that point.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim LoadState As AssignedUnit.ReadyState
        Dim CloseState As AssignedUnit.ReadyState
        Dim pioDialogBox As New DialogBox
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' Refresh discards the cached process information, so MainWindowHandle is read again
            ' rather than taken from an earlier snapshot.
            My.Component.ApplicationManager.getProcess.Refresh()
            pioDialogBox.CloseAllPowerPointWindows(My.Component.ApplicationManager.getProcess.MainWindowHandle)

            LoadState = My.Component.TestComplete.CommonTasks(Resources)
            If LoadState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' None still needs the working folders emptied before
                ' returning. A failure while closing them is returned instead of LoadState.
                If LoadState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    CloseState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If CloseState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return CloseState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return LoadState
            End If

            ' Runs before CloseWorkingFile, while the working presentation is still open.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Index 1 matches the single file that Init copied and opened under the _1 resource
            ' keys. Its result is not checked.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            LoadState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If LoadState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return LoadState
            End If

            ' Restored only after every other file has been closed. The application settings
            ' captured in PreInit are therefore reapplied last, just before the folders are
            ' emptied.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Empties the same personal folder that Init copied into, as well as the template
            ' folder.
            LoadState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
            If LoadState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return LoadState
            End If

            LoadState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If LoadState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return LoadState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            excep.ErrorNumber = AU2x5604.enuExceptionNumber.AU2x5604_TestComplete_Error
            Trace.TraceError("Error : " & excep.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw excep
        Finally
            pioDialogBox = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

#Region " Private Functions "

    ''' <summary>
    ''' Returns Ok only when three checks pass in order: the application object exists, its process
    ''' has not exited, and its main window is visible. Each failure returns ShowDialogAndStartAgain
    ''' with the same warning message. The order matters because getProcess is consulted only after
    ''' the application object is known to exist.
    ''' </summary>
    Private Function IsPowerPointOpened() As AssignedUnit.ReadyState
        Dim pioMessage As MessageBoxContent
        Dim pioDialogBox As New DialogBox
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsPowerPointOpened")

        Try
            ' Built once before the checks, so all three failure returns share the same warning
            ' content.
            pioMessage = New MessageBoxContent
            With pioMessage
                .Message = Resources.GetStringValue("General_Message_AM")
                .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Exclamation
            End With

            If My.Component.ApplicationManager.Application Is Nothing Then
                Trace.TraceInformation("Retour : is Nothing")
                TraceHelp.FinTrace(Me.GetType.ToString, "IsPowerPointOpened", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, pioMessage)
            End If

            If My.Component.ApplicationManager.getProcess.HasExited Then
                Trace.TraceInformation("Retour : HasExited")
                TraceHelp.FinTrace(Me.GetType.ToString, "IsPowerPointOpened", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, pioMessage)
            End If

            If pioDialogBox.IsVisibleWindow(My.Component.ApplicationManager.getProcess.MainWindowHandle) = False Then
                Trace.TraceInformation("Retour : NotVisible")
                TraceHelp.FinTrace(Me.GetType.ToString, "IsPowerPointOpened", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, pioMessage)
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "IsPowerPointOpened", "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As Exception
            Dim excep As New WindowsApplicationException("Une erreur est survenue lors de la fonction IsPowerPointOpened", ex)
            excep.ErrorNumber = AU2x5604.enuExceptionNumber.AU2x5604_IsPowerPointOpened_Error
            Trace.TraceError("Error : " & excep.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsPowerPointOpened")
            Throw excep
        Finally
            pioDialogBox = Nothing
        End Try
    End Function

#End Region

#Region " Enumerations "

    ''' <summary>
    ''' Each stage's catch block assigns its own value, so the ErrorNumber on a thrown
    ''' WindowsApplicationException identifies the method that failed. The six lifecycle values run
    ''' consecutively from PreInit to TestComplete.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x5604_PreInit_Error = 2214485
        AU2x5604_Init_Error = 2214486
        AU2x5604_InitComplete_Error = 2214487
        AU2x5604_PreTest_Error = 2214488
        AU2x5604_Test_Error = 2214489
        AU2x5604_TestComplete_Error = 2214490
        AU2x5604_IsPowerPointOpened_Error = 2214637
    End Enum

#End Region

End Class
