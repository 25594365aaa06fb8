' Runs one assigned unit against a live PowerPoint instance through six phases: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit checks the environment and captures the
' user's application settings. Init copies a source presentation into the user's personal folder,
' opens it and applies those settings. InitComplete selects the first slide and saves the file.
' PreTest finds the copy again and checks it, Test scores the active view, and TestComplete
' restores the settings and closes files. pioUserParameters is the state shared between phases:
' PreInit writes it, while Init and TestComplete read it, so PreInit has to run first.
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices

Friend Class AU2x5504
    Inherits AssignedUnitModel

#Region "Module's variables"
    ''' <summary>
    ''' Filled only by SaveParamApplication at the end of a successful PreInit, and nothing in this
    ''' class resets it. If PreInit returns early or throws, it stays Nothing when Init and
    ''' TestComplete pass it on to the restore helpers.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Interface's variables"
#End Region

#Region "Module's enums"
    ''' <summary>Numéro des erreurs propres au module</summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' One number per phase, in consecutive order. Each phase's catch block sets the matching
        ''' number on the exception it wraps, so a logged error shows which phase failed.
        ''' </summary>
        AU2x5504_PreInit_Error = 2214525
        AU2x5504_Init_Error = 2214526
        AU2x5504_InitComplete_Error = 2214527
        AU2x5504_PreTest_Error = 2214528
        AU2x5504_Test_Error = 2214529
        AU2x5504_TestComplete_Error = 2214530
    End Enum
#End Region

#Region "Interface's properties"
    ''' <summary>Guid associé a l'unitée assignée</summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' Assigning Nothing to the property name returns the default value of the Guid
            ' structure; no identifier specific to this unit is set.
            Guid = Nothing
        End Get
    End Property
#End Region

#Region "Interface's methods"
    ''' <summary>Phase de pré-initialisation de l'unitée assignée</summary>
    ''' <returns>Etat du déroulement de l'initialisation</returns>
    Public Overrides Function PreInit() As ReadyState
        ' Holds the state returned by each check in turn; each check overwrites it, so only the
        ' last result counts.
        Dim oReadyState As ReadyState

        ' Tracage de debug
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Initialisation standard des scripts
            oReadyState = My.Component.PreInit.initAU(Resources)
            ' The checks run in a fixed order: script setup, then whether the application is
            ' installed, then whether dialog boxes are open. The first non-Ok state is returned to
            ' the caller unchanged, which skips the common tasks and the capture of the user's
            ' settings.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            ' Tester si l'application est deja ouverte
            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' Tester si des boites de dialogues sont ouvertes
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' Tache commune
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            ' Sauvegarde des paramètres enregistrés de l'utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch oException As WindowsApplicationException
            ' Remontée de l'erreur
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException is rethrown with a bare Throw, which keeps its stack
            ' trace and ErrorNumber. Only other exception types are wrapped below.
            Throw

        Catch oException As Exception
            ' Levée d'une nouvelle exception
            Dim e As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, _
                oException)
            ' Stamps the PreInit number on the wrapper; the original exception is kept as its
            ' inner exception.
            e.ErrorNumber = enuExceptionNumber.AU2x5504_PreInit_Error
            Trace.TraceError("Error : " + e.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw e
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Once every check passes, the caller receives the base class result rather than the Ok
        ' state from the checks.
        Return MyBase.PreInit

    End Function

    ''' <summary>Phase d'initialisation de l'unitée assignée</summary>
    ''' <returns>Etat du déroulement de l'initialisation</returns>
    Public Overrides Function Init() As ReadyState
        ' oFolderInfos describes one folder-to-folder copy, and oFilesInfos is the single source
        ' and destination file pair added to it.
        Dim oFolderInfos As FolderInfos
        Dim oFilesInfos As FileInfos
        Dim opres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        ' Tracage de debug
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' Construction de l'objet à copier
            oFolderInfos = New FolderInfos
            ' The source is Paths.SourceFilePath and the destination is the user's personal path
            ' resolved through Resources. Open below reads the destination, so the copy must
            ' finish first.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

            'Ajout du fichier ppt
            oFilesInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' Only one file pair is listed; its names come from the resource keys
            ' File_SourceName_1 and File_DestinationName_1.
            oFolderInfos.FileInfosList.Add(oFilesInfos)
            FileSystem.FileCopy(oFolderInfos, False)

            My.Component.ApplicationManager.Application.Activate()

            'Ouverture du fichier ppt
            opres = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), _
                                                Microsoft.Office.Core.MsoTriState.msoFalse, _
                                                Microsoft.Office.Core.MsoTriState.msoFalse, _
                                                Microsoft.Office.Core.MsoTriState.msoTrue)
            ' Open was called with ReadOnly and Untitled set to false and WithWindow set to true,
            ' so the copy gets its own window. That window is maximized only when Open returned a
            ' presentation object.
            If Not opres Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' setup la présentation avec les paramètres de l'utilisateur enregistrés
            My.Component.Init.SaveParamPresentation(Me.pioUserParameters)

            ' Tache finales
            My.Component.Init.FinalTasks(Resources, Paths, Me.pioUserParameters)

        Catch oException As WindowsApplicationException
            ' Remontée de l'erreur
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            ' A bare Throw keeps the original exception; the Finally block below still runs.
            Throw

        Catch oException As Exception
            ' Levée d'une nouvelle exception
            Dim e As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, _
                oException)
            ' Marks the wrapped failure as an Init failure.
            e.ErrorNumber = enuExceptionNumber.AU2x5504_Init_Error
            Trace.TraceError("Error : " + e.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw e
        Finally
            ' Runs on every exit, including a throw. It only drops the local references; the
            ' presentation stays open in PowerPoint for the later phases.
            oFolderInfos = Nothing
            oFilesInfos = Nothing
            opres = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Reached only when every step succeeds, and defers to the base class for the returned
        ' state.
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Phase de post initialisation de l'unitée assignée
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        Dim oReadyState As ReadyState

        ' Tracage de debug
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Works on whatever presentation is active, which after Init is the copy opened there.
            ' It then selects slide 1 in normal view and saves through the FileSave ribbon
            ' command, all before FinalTasks.
            My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

            'premiere diapo sélectionnée par défaut
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            'sauvegarde du fichier
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' A non-Ok state from FinalTasks is returned as is, instead of the base result.
            oReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oReadyState
            End If

        Catch oException As WindowsApplicationException
            ' Remontée de l'erreur
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch oException As Exception
            ' Remontée de l'erreur
            Dim e As New WindowsApplicationException( _
            "Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, _
            oException)
            ' The message text is the same as in Init; this number is what identifies an
            ' InitComplete failure.
            e.ErrorNumber = enuExceptionNumber.AU2x5504_InitComplete_Error
            Trace.TraceError("Error : " + e.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw e
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Pré test 
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        ' Passed to GetPresentation and then to each later check; the Finally block clears it.
        Dim opres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        ' Tracage de debug
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Lancement du Pretest
            Dim oReadyState As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' If the common pre-test tasks fail, the application is not activated and no
            ' presentation is looked up.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Activation de l'application
            My.Component.ApplicationManager.Activate(False)

            ' Récupére la présentation
            oReadyState = My.Component.PreTest.GetPresentation(Resources, opres, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The presentation is looked up by full path: the file name from
            ' File_DestinationName_1, combined with Paths(Resources), the same resource key Init
            ' used to name the copy.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' controle si le document est actif
            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, opres)
            ' The three checks on the presentation run in order: active, tag, then slide count.
            ' The first non-Ok state stops the rest and is returned as is.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' controle si le tag est OK
            oReadyState = My.Component.PreTest.TagOk(Resources, opres)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' controle si les diapos sont ok (= 5 diapos))
            oReadyState = My.Component.PreTest.SlidesOk(Resources, opres, 5)
            ' Five is the slide count handed to SlidesOk for this unit.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch oException As WindowsApplicationException
            ' Remontée de l'erreur
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch oException As Exception
            ' Levée d'une nouvelle exception
            Dim e As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, _
                oException)
            e.ErrorNumber = enuExceptionNumber.AU2x5504_PreTest_Error
            Trace.TraceError("Error : " + e.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw e
        Finally
            ' Drops the local reference only; the presentation is not closed here.
            opres = Nothing
        End Try

        ' Tracage de debug
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Phase de test de l'unitée assignée 
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        ' Name of the view inserted into the "#1" placeholder of Html_Response_B; it stays empty
        ' for views the Select below does not list.
        Dim sTextEntry As String = ""
        Dim oDocumentWindow As Microsoft.Office.Interop.PowerPoint.DocumentWindow = Nothing

        ' Tracage de debug
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The result is created before the Try, so every early return below also hands back a
        ' filled result through the ByRef parameter.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            '---------------------------------------------------- Controles requis sur le document

            'Vue normale activée
            Try
                ' Reading ActiveWindow can raise a COMException. The handler treats that as the
                ' wrong view being shown, not as an error.
                oDocumentWindow = My.Component.ApplicationManager.Application.ActiveWindow
            Catch ex As COMException
                ' The window caption is compared with the base, not the localized, value of
                ' Var_CaptionModeLecture. A match names the view with Var_View4, any other caption
                ' with Var_View1.
                If My.Component.ApplicationManager.Application.Caption.StartsWith(Resources.GetBaseStringValue("Var_CaptionModeLecture")) Then
                    sTextEntry = Resources.GetStringValue("Var_View4")
                Else
                    sTextEntry = Resources.GetStringValue("Var_View1")
                End If
                ' A wrong view scores 0 but still returns Ok, because failing the task is a valid
                ' result and not a fault of the unit.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B").Replace("#1", sTextEntry)
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End Try

            ' The plain slide and thumbnail views get their own message, Html_Response_A. VB's Or
            ' evaluates both comparisons, so ActivePane is read twice.
            If oDocumentWindow.ActivePane.ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewSlide _
                Or oDocumentWindow.ActivePane.ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewThumbnails Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            ElseIf Not oDocumentWindow.ActivePane.ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewSlideMaster _
            And Not oDocumentWindow.ActivePane.ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewMasterThumbnails Then
                ' Every view except the slide master and master thumbnail views lands here. For
                ' example, ppViewNotesPage maps to Var_View3, which replaces "#1" in
                ' Html_Response_B, and the score is 0.
                Select Case My.Component.ApplicationManager.Application.ActiveWindow.ActivePane.ViewType
                    Case Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewHandoutMaster
                        sTextEntry = Resources.GetStringValue("Var_View6")
                    Case Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNotesMaster
                        sTextEntry = Resources.GetStringValue("Var_View7")
                    Case Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNotesPage
                        sTextEntry = Resources.GetStringValue("Var_View3")
                    Case Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewOutline
                        sTextEntry = Resources.GetStringValue("Var_ViewOutline")
                    Case Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewSlideSorter
                        sTextEntry = Resources.GetStringValue("Var_View2")
                    Case Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewPrintPreview
                        sTextEntry = Resources.GetStringValue("Var_PrintPreview")
                    Case Else
                        sTextEntry = ""
                End Select
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B").Replace("#1", sTextEntry)
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            '---------------------------------------------------- Evaluation de la tache

            'La tache est réussie
            result.Score = 100
            ' Reached only when the active pane is ppViewSlideMaster or ppViewMasterThumbnails,
            ' because every other view returned above. Those two views are the only way to score
            ' 100.
            result.Message = Resources.HtmlWellDone
        Catch oException As WindowsApplicationException
            ' Remontée de l'erreur
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch oException As Exception
            ' Levée d'une nouvelle exception
            Dim e As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, _
                oException)
            e.ErrorNumber = enuExceptionNumber.AU2x5504_Test_Error
            Trace.TraceError("Error : " + e.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw e
        Finally
            ' Clears the window reference on every exit, including the early returns inside the
            ' Try.
            oDocumentWindow = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Unlike the other phases, Test returns Ok directly and does not call the base Test.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Phase de post test
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        Dim oReadyState As ReadyState

        'Tracage de debug
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            ' Any non-Ok state from the common tasks skips every restore step below.
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None state first closes the files in the personal and template folders, and
                ' the close result replaces None. If that close succeeds, the method returns Ok
                ' without restoring the presentation or application settings.
                If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            '---------------------------------------------------- Restoration de la presentation

            'restoration de la présentation avec les paramètres de l'utilisateur 
            My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)

            'fermeture du fichier avec enregistrement s'il est modifié
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' The presentation settings are restored while the working file is still open. The
            ' file is then closed, the other files are closed, the application settings are
            ' restored, and only then are the folders cleaned.
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            '---------------------------------------------------- restoration de l'application

            'restoration l'application avec les paramètres de l'utilisateur 
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            ' The same folder cleanup the None branch performs above, run here after a full
            ' restore.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            '---------------------------------------------------- Taches communes aux AU de Mediaplus

            oReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch oException As WindowsApplicationException
            ' Remontée de l'erreur
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch oException As Exception
            ' Levée d'une nouvelle exception
            Dim e As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, _
                oException)
            ' Marks the wrapped failure as a TestComplete failure.
            e.ErrorNumber = enuExceptionNumber.AU2x5504_TestComplete_Error
            Trace.TraceError("Error : " + e.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw e
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every close and final task returned Ok.
        Return MyBase.TestComplete
    End Function

#End Region

#Region "Module's properties"
    ''' <summary>Obtention et/ou mise à jour des chemins de ressources.</summary>
    ''' <value>Object Path</value>
    ''' <returns>Object Path</returns>
    Protected Property Paths() As Component.Paths
        Get
            ' Backed by the pioPaths field. Init, PreTest and TestComplete read it to build every
            ' file and folder location, so it has to be set before those phases run.
            Return Me.pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

#End Region

#Region "Module's methods"
#End Region

End Class
