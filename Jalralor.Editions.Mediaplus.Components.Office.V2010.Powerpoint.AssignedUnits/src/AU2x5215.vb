' Grades a PowerPoint exercise by moving through the framework's lifecycle stages, each of which
' returns a ReadyState that is passed back early whenever a helper reports anything other than Ok.
' PreInit checks readiness and saves the application settings into pioUserParameters. Init copies
' the exercise file, records the presentations already open in oListPresentation, then adds and
' maximizes a new presentation. InitComplete gives that presentation a first slide, and PreTest
' reactivates the application. Test scores the user's work as 0 or 100 through a fixed chain of
' checks, with GetPresentationList doing the slide, shape and layout inspection. TestComplete uses
' both saved fields to restore settings and close files, and it calls CheckWordDocument to hold
' the run until the copied file is closed in Word.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.My.Component

''' <summary>
''' Overrides each stage of AssignedUnitModel. Every stage catches a WindowsApplicationException and
''' rethrows it unchanged, and wraps any other exception in a new one that carries the stage's own
''' error number.
''' </summary>
Friend Class AU2x5215
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, then passed to SaveParamPresentation and
    ''' FinalTasks in Init and to both restore calls in TestComplete, so PreInit must run first.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the FullName of every presentation open before Init adds its own and is handed to
    ''' CloseNewFilesCreated in TestComplete; this class only appends to it and never clears it.
    ''' </summary>
    Private oListPresentation As New List(Of String)

#Region "Declarations"

    ''' <summary>
    ''' Each member is assigned as ErrorNumber on the exception that wraps an unexpected error in
    ''' the stage or helper named by the member.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU2x5215_PreInit_Error = 2214444      'Erreurs liées au preinit
        AU2x5215_Init_Error = 2214445         'Erreurs liées a l'init
        AU2x5215_InitComplete_Error = 2214446 'Erreurs liées a l'initcomplete
        AU2x5215_PreTest_Error = 2214447      'Erreurs liées au preTest
        AU2x5215_Test_Error = 2214448         'Erreurs liées au test
        AU2x5215_TestComplete_Error = 2214449 'Erreurs liées au testcomplete | OtherFiles erreurs | WordDocument a fermer
        AU2x5215_GetPresentationList_Error = 2214458
        AU2x5215_CheckWordDocument_Error = 2214459

    End Enum

#End Region


#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Wraps pioPaths. Indexing the returned object with Resources gives the destination folder
    ''' that Init copies into and that TestComplete scans for open files.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "Functions/Methods"

#Region "Pre-initialization"
    ''' <summary> Function which samples the user preferences 
    ''' and, if necessary, change preference that we want to test.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        '-- Initialize trace component
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' The three readiness checks run in sequence, and the first one that is not Ok is
        ' returned, so the later checks and the parameter saving are skipped.
        Try
            '-- Initialize component
            Dim rsReadyStatereadyState As Base.AssignedUnit.ReadyState = My.Component.PreInit.initAU(Me.Resources)
            If rsReadyStatereadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return rsReadyStatereadyState
            End If

            '-- Check if the application is installed
            rsReadyStatereadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If rsReadyStatereadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '-- Close trace component
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rsReadyStatereadyState
            End If

            '-- Check if a manual actions is waiting (dialog box opened) or not
            rsReadyStatereadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If rsReadyStatereadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '-- Close trace component
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rsReadyStatereadyState
            End If

            '-- Actions that must be done in every AU/component pre-initilization
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Me.Resources, Paths)

            '-- Action that must be made by the user before testing the AU
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch exp As WindowsApplicationException
            ' Exceptions that already carry an error number from a helper are rethrown with Throw,
            ' which keeps both their number and their stack trace.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped so that callers only ever see a
            ' WindowsApplicationException carrying the PreInit number, and the original is kept as
            ' the inner exception.
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x5215_PreInit_Error
            Trace.TraceError("Error : " & exp.ToString)
            '-- Close trace component
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exp
        End Try

        '-- Close trace component
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok and the settings were saved; the base class
        ' then supplies the final state.
        Return MyBase.PreInit
    End Function


#End Region

#Region "Initialization"
    ''' <summary>
    ''' Prepares the test environment: it copies the exercise file, takes a snapshot of the open
    ''' presentations, and opens a fresh presentation for the user to work in.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState


        '-- Initialize trace component
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim pioFoldersInfo As FolderInfos
        Dim pioFile As FileInfos
        Dim pioApplication As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try

            '-- Copy the Input File in the Output directory. 
            pioFoldersInfo = New FolderInfos
            pioFoldersInfo.SourceFolder = Paths.SourceFilePath
            ' Paths indexed by Resources gives the destination, and SourceFilePath gives the
            ' source.
            pioFoldersInfo.DestinationFolder = Paths(Resources)

            ' Both file names come from resource keys. File_DestinationName_1 is the same key that
            ' Test and CheckWordDocument use to detect the copy open in Word.
            pioFile = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            pioFoldersInfo.FileInfosList.Add(pioFile)
            FileSystem.FileCopy(pioFoldersInfo, False)


            ' The snapshot must be taken before Presentations.Add, so that the new presentation is
            ' not in the list passed to CloseNewFilesCreated at teardown.
            For Each oPres As Microsoft.Office.Interop.PowerPoint.Presentation In ApplicationManager.Application.Presentations
                oListPresentation.Add(oPres.FullName)
            Next

            ' Bringing PowerPoint forward first means the window created by Presentations.Add is
            ' the one that ActiveWindow returns in the maximize below.
            ApplicationManager.Application.Activate()
            pioApplication = ApplicationManager.Application.Presentations.Add


            ' The window is maximized only when Add returned a presentation, so a Nothing result
            ' skips the maximize without failing.
            If Not pioApplication Is Nothing Then
                ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            '-- Save parameter(s) concerning the document(s)
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            '-- Do final tasks
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x5215_Init_Error
            Trace.TraceError("Error : " & exp.ToString)
            '-- Close trace component
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exp
        Finally

            ' These locals are released whether the stage succeeded or threw, dropping the
            ' references to the COM presentation and the copy descriptors.
            pioFoldersInfo = Nothing
            pioFile = Nothing
            pioApplication = Nothing
        End Try

        '-- Close trace component
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function
#End Region

#Region "Initialization complete"

    ''' <summary>
    ''' Adds a first slide to the presentation that Init just opened, then runs the shared
    ''' completion tasks.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState


        '-- Initialize trace component
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim rsReadyState As Base.AssignedUnit.ReadyState

        Dim pioPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try

            pioPresentation = ApplicationManager.Application.ActivePresentation

            ' PpSlideLayout.ppLayoutTitle is passed as a plain integer index into CustomLayouts,
            ' so the layout chosen is whichever sits at that position on the slide master, not one
            ' matched by layout type.
            Dim myLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout = ApplicationManager.Application.ActiveWindow.Presentation.SlideMaster.CustomLayouts(Microsoft.Office.Interop.PowerPoint.PpSlideLayout.ppLayoutTitle)

            ' Index 1 inserts the new slide at the front of the active window's presentation,
            ' which is the one Init created and maximized.
            ApplicationManager.Application.ActiveWindow.Presentation.Slides.AddSlide(1, myLayout)


            '-- Actions that must be made in every testcomplete
            My.Component.InitComplete.testSave = False

            ' testSave is set on the shared helper just before this call, so FinalTasks runs with
            ' that flag cleared.
            rsReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If rsReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '-- Close trace component
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return rsReadyState
            End If


        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x5215_InitComplete_Error
            Trace.TraceError("Error : " & exp.ToString)
            '-- Close trace component
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exp
        End Try

        '-- Close trace component
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()


    End Function
#End Region

#Region "Pre-test after the initialisation"
    ''' <summary>
    ''' Runs the shared pre-test checks and, when they pass, brings the application back to the
    ''' foreground before Test runs.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        '-- Initialize trace component
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim rsReadyStatereadyState As Base.AssignedUnit.ReadyState

        Dim pioPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Try
            ' A non-Ok result here returns before the application is activated.
            rsReadyStatereadyState = My.Component.PreTest.CommonTasks(Resources)
            If rsReadyStatereadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '-- Close trace component
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsReadyStatereadyState
            End If

            ApplicationManager.Activate(False)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x5215_PreTest_Error
            Trace.TraceError("Error : " & exp.ToString)
            '-- Close trace component
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exp
        Finally
            pioPresentation = Nothing

        End Try
        '-- Close trace component 
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region "Test"
    ''' <summary>
    ''' Every path that finishes normally returns an Ok ReadyState, so the outcome is carried only
    ''' by result.Score and result.Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Dim bFoundOnePresentation As Boolean
        Dim bFoundWith2Shape As Boolean
        Dim bFoundWithLayout As Boolean

        Dim oDialogBox As New DialogBox

        '-- Initialize trace component
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The caller's reference is replaced with a fresh Result before any check runs, so no
        ' score or message from an earlier run can survive.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        ' The checks run in a fixed order and the first one that fails decides the message. The
        ' copied file still open in Word gives Html_Response_C, no open presentation gives A, an
        ' active presentation with a non-empty Path (that is, one that has been saved) gives D,
        ' and a failed inspection gives B. For example, if Word is open and the presentation is
        ' also saved, only C is reported.
        Try
            'Vérifier si le Word n'est pas ouvert
            If oDialogBox.IsWordDocumentOpened(Resources.GetStringValue("File_DestinationName_1")) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                '-- Close trace component 
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifier si le PowerPoint est resté ouvert
            If ApplicationManager.Application.Presentations.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                '-- Close trace component 
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            'Vérifier si le fichier est tjs à sa place
            If Not ApplicationManager.Application.ActivePresentation.Path = "" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                '-- Close trace component
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifier si les 2 présentations sont ouvertes
            GetPresentationList(bFoundOnePresentation, bFoundWith2Shape, bFoundWithLayout)
            ' All three flags must be True. One presentation that meets the slide count but has no
            ' matching layout name still gives Html_Response_B.
            If bFoundOnePresentation = False Or bFoundWith2Shape = False Or bFoundWithLayout = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                '-- Close trace component
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only after all four checks pass; this is the only place the score is set to
            ' 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch exp As WindowsApplicationException
            '-- Close trace component
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x5215_Test_Error
            Trace.TraceError("Error : " & exp.ToString)
            '-- Close trace component
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exp
        Finally

            oDialogBox = Nothing


        End Try

        '-- Close trace component
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "Test complete"
    ''' <summary>
    ''' Tears down in a fixed order: it restores the presentation settings, closes the presentations
    ''' created during the exercise and any other files, makes sure the copy is closed in Word,
    ''' restores the application settings, then closes files in the working folders and runs the
    ''' final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState


        '-- Initialize trace component
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim rsReadyState As Base.AssignedUnit.ReadyState

        Try


            '-- Actions that must be made in every testcomplete
            rsReadyState = My.Component.TestComplete.CommonTasks(Resources)

            ' A non-Ok result from the common tasks ends the stage here and is returned to the
            ' caller.
            If rsReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If rsReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    'Fermeture des éventuels classeurs ouverts
                    Dim rsReadyStateRunning = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If rsReadyStateRunning.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        '-- Close trace component
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return rsReadyStateRunning
                    End If
                End If
                '-- Close trace component
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rsReadyState
            End If

            ' Uses the same pioUserParameters object that PreInit filled and Init passed to
            ' SaveParamPresentation.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Receives the snapshot taken in Init, before the exercise presentation was added.
            My.Component.TestComplete.CloseNewFilesCreated(oListPresentation)

            'Fermeture de fichiers ouverts par l'utilisateur
            rsReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

            ' If the other files could not all be closed, the stage stops before the Word check
            ' and the restores.
            If rsReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '-- Close trace component
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rsReadyState
            End If

            'Fermeture current Word Document et pas de réouverture
            rsReadyState = CheckWordDocument()
            ' While the copied file is still open in Word, the stage returns a manual-action
            ' state, and RestoreParamApplication and the later steps do not run on that pass.
            If rsReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '-- Close trace component
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rsReadyState
            End If

            'Réactiver mode affichage des messages d'avertissements
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)


            ' Passes the destination folder from Init together with the full template path.
            rsReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If rsReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '-- Close trace component
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rsReadyState
            End If

            '-- Do final tasks
            rsReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If rsReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '-- Close trace component
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rsReadyState
            End If


        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x5215_TestComplete_Error
            Trace.TraceError("Error : " & exp.ToString)
            '-- Close trace component
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exp
        End Try

        '-- Close trace component
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every teardown step returned Ok.
        Return MyBase.TestComplete 'ok
    End Function
#End Region

    ''' <summary>
    ''' Inspects every open presentation and reports three results through the ByRef flags. The
    ''' first flag means at least one unsaved presentation has exactly four slides. The second means
    ''' at least one of those has exactly two shapes on each slide. The third means at least one of
    ''' the survivors has a custom layout whose name matches Var_CustomLayoutName.
    ''' </summary>
    Private Sub GetPresentationList(ByRef bFoundOnePresentation As Boolean, ByRef bFoundWith2Shape As Boolean, ByRef bFoundWithLayout As Boolean)

        Dim oListPres As New List(Of Microsoft.Office.Interop.PowerPoint.Presentation)
        Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        ' All three flags are reset first, so values passed in by the caller can never leak into
        ' the result.
        bFoundOnePresentation = False
        bFoundWith2Shape = False
        bFoundWithLayout = False

        TraceHelp.DebutTrace(Me.GetType.ToString, "GetPresentationList")

        Try

            ' The PowerPoint collection is 1-based, so the loop runs from 1 to Count inclusive.
            For numPres As Integer = 1 To ApplicationManager.Application.Presentations.Count
                oPres = ApplicationManager.Application.Presentations(numPres)
                'Présentation(s) en cours, 4 slides, présentation non sauvegarde
                If oPres.Slides.Count = 4 And oPres.Path = "" Then
                    ' Only presentations with exactly four slides and an empty Path, meaning never
                    ' saved, become candidates. A saved copy or a three-slide draft is ignored.
                    bFoundOnePresentation = True
                    oListPres.Add(oPres)
                End If
            Next

            '2 formes par Slide
            For numPres As Integer = oListPres.Count - 1 To 0 Step -1
                ' The outer loop walks the candidates from the end so that RemoveAt never shifts
                ' an item that has not yet been checked. For example, with candidates at positions
                ' 0, 1 and 2, removing position 1 moves the last item down to position 1, which
                ' has already been visited.
                For numSlide As Integer = 1 To 4
                    ' Exit For follows the removal so that the inner loop never reads
                    ' Item(numPres) again after that entry has gone.
                    If oListPres.Item(numPres).Slides(numSlide).Shapes.Count <> 2 Then
                        oListPres.RemoveAt(numPres)
                        Exit For
                    End If
                Next
            Next
            ' Presentations without two shapes on every slide were removed from the list, so the
            ' flag is True if at least one remains. An empty list leaves it False.
            bFoundWith2Shape = oListPres.Count > 0

            'Les présentations ont le layout attendu
            For Each oPres In oListPres

                ' Each surviving presentation's slide master is searched for a layout name equal
                ' to the resource value, ignoring case. This checks what layouts the master
                ' contains, not which layout the slides use. If no candidate survived, the flag
                ' stays False.
                For oLayout As Integer = oPres.SlideMaster.CustomLayouts.Count To 1 Step -1
                    'Résultat en Français (ppTextLayoutObjectTextOnly)
                    'Résultat Anglais (Title Only),
                    If oPres.SlideMaster.CustomLayouts(oLayout).Name.ToLower = Resources.GetStringValue("Var_CustomLayoutName").ToLower Then
                        ' Exit For leaves only the layout loop, and the remaining presentations
                        ' are still visited. Once the flag is True, nothing resets it.
                        bFoundWithLayout = True
                        Exit For
                    End If
                Next
            Next


        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "GetPresentationList")
            Throw
        Catch ex As System.Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la fonction GetPresentationList", ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x5215_GetPresentationList_Error
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "GetPresentationList")
            Throw exp
        Finally
            ' The local references to the COM presentations are dropped on every exit path.
            oPres = Nothing
            oListPres = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "GetPresentationList")

    End Sub

    ''' <summary>
    ''' Uses the same Word check as the first test in Test. Instead of failing, it returns a state
    ''' that asks the caller to show a warning and wait for the user to close the file.
    ''' </summary>
    Private Function CheckWordDocument() As Base.AssignedUnit.ReadyState
        Dim dialogBoxWarning As New V1.Forms.MessageBoxContent
        Dim oDialogBox As New DialogBox


        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckWordDocument")

        Try
            ' The message box content is built before this check but is used only when the file is
            ' open.
            If oDialogBox.IsWordDocumentOpened(Resources.GetStringValue("File_DestinationName_1")) Then

                ' The message text and title come from resources, and the box has a single OK
                ' button and an exclamation icon.
                With dialogBoxWarning
                    'Manual action before to continue
                    .Message = Resources.GetStringValue("General_Message_G")
                    .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                End With

                TraceHelp.FinTrace(Me.GetType.ToString, "CheckWordDocument", "ShowDialogAndWaitForManualAction")
                ' The message box settings travel with the ShowDialogAndWaitForManualAction state rather
                ' than being shown here.
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, dialogBoxWarning)
            Else
                ' When the file is not open in Word, the stage gets a plain Ok state and teardown
                ' continues.
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckWordDocument", "Ok")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckWordDocument")
            Throw
        Catch ex As System.Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckWordDocument", ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x5215_CheckWordDocument_Error
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckWordDocument")
            Throw exp
        Finally
            ' The Word-check helper is released on both the return paths and the exception paths.
            oDialogBox = Nothing
        End Try
    End Function

#End Region
End Class
