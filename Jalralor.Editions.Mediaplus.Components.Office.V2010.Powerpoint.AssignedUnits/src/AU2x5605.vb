' Runs one graded PowerPoint exercise through a fixed lifecycle: PreInit checks that the host is
' ready and saves the application settings, Init copies a source presentation into the personal
' folder and opens it, and InitComplete saves it. PreTest confirms that a presentation is open,
' Test grades a second file the user had to produce, and TestComplete restores the settings and
' removes the working files and folders. The pioUserParameters field ties the phases together,
' since PreInit fills it and Init and TestComplete read it, so PreInit must run first. In every
' phase a non-Ok ReadyState returns at once and skips the base-class call. Unexpected exceptions
' are wrapped in a WindowsApplicationException that carries this class's error number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint

''' <summary>
''' Supplies the PowerPoint-specific work for each phase and then hands control to AssignedUnitModel
''' when the phase succeeds.
''' </summary>
Friend Class AU2x5605
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by SaveParamApplication at the end of PreInit, then passed to SaveParamPresentation
    ''' and FinalTasks in Init and to both Restore calls in TestComplete. If PreInit throws before
    ''' the save, the field stays Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    'Return Guid of assigned unit.
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths so that this class reads and writes pioPaths directly. The result is
    ''' used both as an indexer, Paths(Resources), and through FullPersonalPath and
    ''' FullTemplatePath.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Returns whatever was last assigned to pioPaths, with no copy or validation.
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#Region "Method of la classe"

#Region "Initialisation de la classe"
    'Used for make controle before init class.
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Each phase opens a trace entry here and closes it with FinTrace on every exit path,
        ' whether it is an early return, a rethrow or a normal end.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' A WindowsApplicationException is rethrown unchanged. Any other exception is wrapped with
        ' a French message and the PreInit_Error number.
        Try
            'call IsApplicationAvailable methode in componnent
            Dim enuReadyState As AssignedUnit.ReadyState

            ' The checks run in order: unit initialisation, application installed, no dialog box
            ' open. The first state that is not Ok is returned to the caller, and the later checks
            ' are not run.
            enuReadyState = My.Component.PreInit.initAU(Me.Resources)
            If enuReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return enuReadyState
            End If

            enuReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If enuReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuReadyState
            End If

            enuReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If enuReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuReadyState
            End If

            ' Runs only after all three checks pass, so the shared setup is never done for a host
            ' that is not ready.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths)

            'Save Parameters Application
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' The original exception becomes the inner exception, so its stack and message stay
            ' available in the traced text.
            Dim exp As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x5605_PreInit_Error
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exp
        End Try

        ' The base PreInit is reached only when no check failed and nothing was thrown.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        'Call pre init of base
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Stages the working copy and opens it. The copy must exist at the destination before
    ''' Presentations.Open is called with the combined destination path.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim pioPresentation As Presentation = Nothing
        Dim pioFolderInfos As FolderInfos
        Dim pioFileInfos As FileInfos

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            'Set  FolderInfos
            pioFolderInfos = New FolderInfos
            ' The source folder comes from Paths, and the destination is the personal folder
            ' resolved with the unit's resources.
            pioFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            pioFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)
            'Set FileInfos
            pioFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            'add FileInfos to FolderInfos
            pioFolderInfos.FileInfosList.Add(pioFileInfos)

            'setup file
            FileSystem.FileCopy(pioFolderInfos, False)

            'Open the document
            ApplicationManager.Application.Activate()
            ' In the PowerPoint interop signature the three flags mean ReadOnly false, Untitled
            ' false and WithWindow true, so the copy opens editable, under its own name and in a
            ' visible window.
            pioPresentation = ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(pioFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' The window is maximised only when Open returned a presentation. ActiveWindow is
            ' assumed to be the window of the file just opened.
            If Not pioPresentation Is Nothing Then
                ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            'Save Parameters Presentation
            My.Component.Init.SaveParamPresentation(Me.pioUserParameters)

            ' Receives the settings saved in PreInit, so Init depends on PreInit having completed.
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.pioUserParameters)
        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exp As WindowsApplicationException
            exp = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x5605_Init_Error
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exp
        Finally
            ' Clearing the locals in Finally drops this method's references on every exit path,
            ' including the exception paths.
            pioFolderInfos = Nothing
            pioFileInfos = Nothing
            pioPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        'Call init of base
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Saves the opened working presentation once the base has set everything up, then runs the
    ''' component's final checks.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'Save presentation
            My.Component.InitComplete.CommonTasks(ApplicationManager.Application.ActivePresentation)
            ' Runs the ribbon's FileSave command, which acts on whatever presentation is active at
            ' that moment.
            ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' A non-Ok state from FinalTasks is returned without calling the base InitComplete.
            Dim MyReadyState As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If MyReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return MyReadyState
            End If
        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exp As WindowsApplicationException
            exp = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x5605_InitComplete_Error
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        'Call initcomplete of base
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "Pretest de la classe"

    ''' <summary>
    ''' The common checks run first. The application is then activated, and the method requires at
    ''' least one open presentation before grading can begin.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim pioPresentation As Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            'Execute common tasks
            Dim MyReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If MyReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return MyReadyState
            End If

            'Activate application
            ApplicationManager.Activate(False)

            ' HasOnePresentationOpen returns ShowDialogAndStartAgain together with a warning
            ' message when PowerPoint has no open presentation. That state is passed back to the
            ' caller unchanged.
            MyReadyState = Me.HasOnePresentationOpen()
            If MyReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return MyReadyState
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exp As WindowsApplicationException
            exp = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x5605_PreTest_Error
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exp
        Finally
            pioPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        'Call pretest of base
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test de la classe"

    ''' <summary>
    ''' Grades the user's work into result. Every normal exit returns Ok, so a failed exercise shows
    ''' up only as Score 0, while real errors surface as exceptions. Unlike the other phases, this
    ''' method does not call the base Test.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
        Dim pioPresentation As Presentation = Nothing
        Dim isOpened As Boolean = False
        Dim nbrTag As Int32
        Dim PresentationAV2003Path As String
        Dim PresentationAV2003Name As String
        Dim converged As Boolean = False
        Dim pioWin As DocumentWindow = Nothing
        Dim pioWin_existant As DocumentWindow = Nothing
        Dim hasCreatedTheNewWindow As Boolean = False
        Dim testedPresentation As Presentation = Nothing
        Dim TestedPresentationCaption As String

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A fresh Result replaces whatever the caller passed in, so no earlier score or message
        ' can leak into this grading.
        result = New Result

        Try
            ' The expected file is File_DestinationName_2 in the folder given by Paths(Resources).
            ' Its bare name is also kept, for matching against the names of open presentations.
            PresentationAV2003Path = System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_2")))
            PresentationAV2003Name = Me.Resources.GetStringValue("File_DestinationName_2")

            ' A missing file is a graded failure rather than an error. The score is set to 0 with
            ' Html_Response_A, and Ok is returned.
            If Not System.IO.File.Exists(PresentationAV2003Path) Then
                'If not exist set score 0 in the result
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'To memorize if the presentation 2003 is already open, before we open it in this method
            For i As Int32 = 1 To ApplicationManager.Application.Presentations.Count
                ' The names are compared case-insensitively, so "Deck.PPT" matches "deck.ppt".
                ' Only the first match is needed.
                If ApplicationManager.Application.Presentations(i).Name.ToLower = PresentationAV2003Name.ToLower Then
                    isOpened = True
                    Exit For
                End If
            Next

            'Memorize the current presentation
            pioPresentation = ApplicationManager.Application.ActivePresentation

            ' The file is opened only when the user does not already have it open. The isOpened
            ' flag later decides whether this method closes it again.
            If (isOpened = False) Then
                'Opening the presentation
                Try
                    ' Open uses the same flags as in Init, with a window. The newly opened file is
                    ' then taken from ActivePresentation.
                    ApplicationManager.Application.Presentations.Open(PresentationAV2003Path, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
                    testedPresentation = ApplicationManager.Application.ActivePresentation
                Catch ex As Exception
                    'If not exist set score 0 in the result
                    result.Score = 0
                    ' If the file exists but cannot be opened, for example because it is corrupt
                    ' or in the wrong format, the exercise scores 0 instead of throwing.
                    result.Message = Me.Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End Try
            End If

            If (isOpened = True) Then
                ' When the user already has the file open, it is looked up by name in the
                ' Presentations collection instead.
                testedPresentation = ApplicationManager.Application.Presentations(PresentationAV2003Name)
            End If

            'Getting the tags count and the caption of the presentation 2003
            nbrTag = testedPresentation.Tags.Count()

            ' The caption is read from a window, so a presentation with no window gets a new
            ' normal-state window first. Otherwise its first window is used, since the collection
            ' is indexed from 1.
            If testedPresentation.Windows.Count() = 0 Then
                hasCreatedTheNewWindow = True
                pioWin = testedPresentation.NewWindow()
                pioWin.WindowState = PpWindowState.ppWindowNormal
            Else
                pioWin = testedPresentation.Windows(1)
            End If
            ' The caption is captured before any close, because the window is gone after Close.
            TestedPresentationCaption = pioWin.Caption

            'Close the presentation 2003 if it was opened by this method
            If (isOpened = False) Then
                ' Only a presentation this method opened is closed, so a file the user had open
                ' stays open.
                testedPresentation.Close()
            End If

            'Attention la langue doit être en français : Prb dans les autres langues !!!
            If ((nbrTag = 0) Or ((TestedPresentationCaption.Contains(Resources.GetStringValue("Var_Presentation2003_1")) = True) And (TestedPresentationCaption.Contains(Resources.GetStringValue("Var_Presentation2003_2")) = True))) Then
                'If not exist set score 0 in the result
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' This is reached only after all three failure checks have passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exp As WindowsApplicationException
            exp = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x5605_Test_Error
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "Testcomplete de la classe"
    ''' <summary>
    ''' Tears the exercise down in order: restore the presentation settings, close the working file,
    ''' close other files, restore the application settings, close the files in the unit folders,
    ''' then delete them.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Execute common tasks
            Dim MyReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A Ko from CommonTasks still tries to close files in the Jalralor folders before
            ' returning. Every other non-Ok state returns at once without that cleanup.
            If MyReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Close all files in Jalralor folders
                If MyReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim MyReadyState2 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If MyReadyState2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return MyReadyState2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return MyReadyState
            End If
            'Restore parameter presentation
            My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)

            'Close working file
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 2)

            'Close other files open in PowerPoint
            MyReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' A non-Ok state from CloseOtherFiles returns before the application settings are
            ' restored and before the folder cleanup.
            If MyReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return MyReadyState
            End If

            'Restore parameter application
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            'Close all files in Jalralor folders
            MyReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            ' Files in the Jalralor folders must be closed before FinalTasks deletes those
            ' files and folders below.
            If MyReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return MyReadyState
            End If

            'Delete all files in Jalralor folders and remove Jalralor folders
            MyReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            ' FinalTasks deletes the unit's files and folders. Any state it returns other than Ok
            ' stops the method before the base TestComplete.
            If MyReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return MyReadyState
            End If
        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exp As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x5605_TestComplete_Error
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        'Call testcomplete of base
        Return MyBase.TestComplete()
    End Function

#End Region

    ''' <summary>
    ''' Gives Ok when PowerPoint has at least one presentation of any kind open. It does not check
    ''' which presentation it is.
    ''' </summary>
    Private Function HasOnePresentationOpen() As AssignedUnit.ReadyState
        Dim pioContent As MessageBoxContent
        pioContent = New MessageBoxContent()

        TraceHelp.DebutTrace(Me.GetType.ToString, "HasOnePresentationOpen")

        Try
            ' With zero presentations open, this builds an OK-only warning box from resource
            ' strings and returns it inside a ShowDialogAndStartAgain state.
            If (ApplicationManager.Application.Presentations.Count() = 0) Then
                With pioContent
                    .Message = Me.Resources.GetStringValue("General_Message_C")
                    .Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace(Me.GetType.ToString, "HasOnePresentationOpen", "ShowDialogAndStartAgain")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, pioContent)
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "HasOnePresentationOpen", "Ok")

            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "HasOnePresentationOpen")
            Throw
        Catch ex As Exception
            Dim exp As WindowsApplicationException
            exp = New WindowsApplicationException("Une erreur est survenue durant la fonction HasOnePresentationOpen de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x5605_HasOnePresentationOpen_Error
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "HasOnePresentationOpen")
            Throw exp
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Each catch-all handler in this class stamps its own member on the wrapped exception, so the
    ''' logged number identifies the phase that failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x5605_PreInit_Error = 2214497
        AU2x5605_Init_Error = 2214498
        AU2x5605_InitComplete_Error = 2214499
        AU2x5605_PreTest_Error = 2214500
        AU2x5605_Test_Error = 2214501
        AU2x5605_TestComplete_Error = 2214502
        AU2x5605_HasOnePresentationOpen_Error = 2214636
    End Enum

End Class
