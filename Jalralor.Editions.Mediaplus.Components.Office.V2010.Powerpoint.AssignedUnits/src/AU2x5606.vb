' Runs one PowerPoint exercise through the assigned-unit phases PreInit, Init, InitComplete,
' PreTest, Test and TestComplete; each override calls helper tasks under My.Component and then
' returns the base class's result. PreInit captures settings into pioUserParameters, which Init
' hands to the presentation helpers and TestComplete later restores, so PreInit must complete
' before those two phases. Init copies the exercise file into the working folder and opens it,
' PreTest re-finds and checks that same file, and Test scores it by reading one built-in document
' property in GetPropertyContentState and comparing it with a resource string. Each phase stops at
' the first helper returning a state other than Ok and returns that state, and wraps any
' unexpected error in a WindowsApplicationException numbered from enuExceptionNumber.
#Region "Imports"

Imports System.IO

Imports Jalralor.Editions.Common.Exceptions

Imports Jalralor.Editions.Mediaplus.Client
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports PluginBase = Jalralor.Editions.Mediaplus.Client.Plugin.Base
#End Region

''' <summary>
''' Resources, pioPaths and the base phase results come from AssignedUnitModel; this class only adds
''' the exercise-specific steps and the test rule.
''' </summary>
Friend Class AU2x5606
    Inherits AssignedUnitModel

#Region "Declarations"

    ''' <summary>
    ''' Error numbers set on wrapped exceptions, one per phase plus one for GetPropertyContentState;
    ''' the phase values run 2214510 to 2214515 while the last sits apart at 2214635, so any new
    ''' entry needs a value distinct from all of these.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5606_PreInit_Error = 2214510
        AU2x5606_Init_Error = 2214511
        AU2x5606_InitComplete_Error = 2214512
        AU2x5606_PreTest_Error = 2214513
        AU2x5606_Test_Error = 2214514
        AU2x5606_TestComplete_Error = 2214515
        AU2x5606_GetPropertyContentState_Error = 2214635
    End Enum

    ''' <summary>
    ''' Settings returned by SaveParamApplication in PreInit, reused by Init and restored by
    ''' TestComplete; it stays Nothing if PreInit returned early or threw before that call.
    ''' </summary>
    Private pioUserParameters As UserParameters

#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Typed view over the inherited pioPaths; the CType throws if pioPaths holds another type.
    ''' Elsewhere Me.Paths(Me.Resources) calls the default indexed member of this Paths type, and
    ''' its result is the folder Init copies into and PreTest reads from.
    ''' </summary>
    Protected Property Paths() As Powerpoint.Component.Paths
        Get
            Return CType(Me.pioPaths, Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As Powerpoint.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region "Methodes"
    Public Overrides Function PreInit() As Plugin.Base.AssignedUnit.ReadyState
        Dim oReadyState As Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' The three checks run in a fixed order and each short-circuits, so a failed initAU
            ' means the installation and dialog checks never run.
            oReadyState = My.Component.PreInit.initAU(Me.Resources)

            If (oReadyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            oReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)

            If (oReadyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)

            If (oReadyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' Reached only when all three checks returned Ok.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths)

            ' Kept on the instance because Init and TestComplete need this same object later.
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch excWank As WindowsApplicationException
            ' Exceptions already of this type are rethrown unchanged so their own ErrorNumber
            ' survives; any other exception is wrapped below with this phase's number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x5606_PreInit_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every step succeeded; the base class decides the final ready state.
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As Plugin.Base.AssignedUnit.ReadyState
        Dim oSourceFileInfos As Plugin.Base.Component.FileInfos
        Dim oSourceFolderInfos As Plugin.Base.Component.FolderInfos
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' The file named File_SourceName_1 is copied from SourceFilePath into Paths(Resources)
        ' under File_DestinationName_1, then opened from that destination; PreTest later rebuilds
        ' the same path to find it again.
        Try
            'Copy des fichiers
            'Création d'un Folder info
            oSourceFolderInfos = New Plugin.Base.Component.FolderInfos

            'Dossier de Sources.
            oSourceFolderInfos.SourceFolder = Me.Paths.SourceFilePath

            'Donne le repertoire de base a la copie
            oSourceFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            'Definition du fichier
            oSourceFileInfos = New Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            'Ajoute le file info au copy folder info
            oSourceFolderInfos.FileInfosList.Add(oSourceFileInfos)

            'Précision dans le folder info que l'objet copy folder info contient une liste d'objet copy file info
            Plugin.Base.Component.FileSystem.FileCopy(oSourceFolderInfos, False)

            'Ouvre le fichier 
            My.Component.ApplicationManager.Application.Activate()
            'Affiche le fichier
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(oSourceFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            ' Maximise la fenetre
            If Not oPresentation Is Nothing Then
                ' Open was called with ReadOnly and Untitled set to msoFalse and WithWindow set to
                ' msoTrue, so the copy opens editable under its own name in a window that
                ' ActiveWindow is expected to be.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If


            ' Uses the settings object captured in PreInit, so this phase depends on PreInit
            ' having reached SaveParamApplication.
            My.Component.Init.SaveParamPresentation(Me.pioUserParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.pioUserParameters)

        Catch excWank As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x5606_Init_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw e
        Finally
            ' Runs on success and failure alike; clearing these locals does not close the
            ' presentation, which stays open for the user to work on.
            oSourceFolderInfos = Nothing
            oSourceFileInfos = Nothing
            oPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As Plugin.Base.AssignedUnit.ReadyState
        Dim oReadyState As Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'On desactive l'evenement de fermeture de la presentation
            Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation

            ' Works on whichever presentation is active, relying on it still being the one Init
            ' opened.
            My.Component.InitComplete.CommonTasks(oPresentation)

            'Afficher les propriétés
            If Not My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("FileProperties") Then
                ' GetPressedMso reports whether the toggle is already on, so the command only runs
                ' when the pane is off; running it unconditionally would hide a pane that was
                ' already shown.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileProperties")
            End If

            'Enregistre le document initialisé
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'TacheS finales
            oReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            ' The file has already been saved by this point, so a non-Ok state from FinalTasks
            ' returns with the saved document left in place.
            If oReadyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oReadyState
            End If

        Catch excWank As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x5606_InitComplete_Error
            Trace.TraceError("Error : " & e.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oReadyState As PluginBase.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'Vérifie si ok standart....
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Each check returns its non-Ok state as is and skips the ones after it.
            If oReadyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Active l'application
            My.Component.ApplicationManager.Activate(False)

            ' récupère le document dans une variable
            oReadyState = My.Component.PreTest.GetPresentation(Me.Resources, oPresentation, _
               Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' GetPresentation fills oPresentation through its argument, using the same destination
            ' folder and File_DestinationName_1 that Init used, so the later checks all act on the
            ' file Init copied.
            If oReadyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Verifier si le fichier / docuemnt est actif / enregistre 
            oReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, oPresentation)
            If oReadyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Verifier que le fichier n'a pas été tagué
            oReadyState = My.Component.PreTest.TagOk(Me.Resources, oPresentation)
            ' Runs only once the presentation is known to be found and active.
            If oReadyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Verifier le contenu de la feuille
            oReadyState = My.Component.PreTest.SlidesOk(Me.Resources, oPresentation, 4)
            If oReadyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch excWank As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x5606_PreTest_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw e
        Finally
            ' Only the local reference is cleared; the presentation stays open for Test.
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As Plugin.Base.AssignedUnit.ReadyState
        'Test du résultat (réussite ou non)
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The caller's result is replaced with a new object before any check, so on every return
        ' path it carries only this run's Score and Message.
        result = New Plugin.Interfaces.AssignedUnit.Result
        ' Read before the Try, so an exception raised here leaves the method without being wrapped
        ' with AU2x5606_Test_Error.
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation
        Try
            Dim sPropertiesValueState As String
            sPropertiesValueState = Me.GetPropertyContentState(oPresentation)
            ' A property value of Nothing scores 0 with Html_Response_A instead of throwing, and
            ' the phase itself still reports Ok.
            If sPropertiesValueState Is Nothing Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New PluginBase.AssignedUnit.ReadyState(PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Both sides are lowercased, so a property holding "Draft" passes against a resource
            ' of "draft"; any other text scores 0, and this failure path also returns Ok so only
            ' the Score marks the outcome.
            If sPropertiesValueState.ToLower <> Me.Resources.GetStringValue("Var_TextToInsert").ToLower Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New PluginBase.AssignedUnit.ReadyState(PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the lowercase texts are equal.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch excWank As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x5606_Test_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw e
        Finally
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New PluginBase.AssignedUnit.ReadyState(PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Plugin.Base.AssignedUnit.ReadyState
        Dim oReadyState As PluginBase.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'On desactive l'evenement de fermeture de la presentation

            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            ' Only a None state from CommonTasks triggers closing every file under the working and
            ' template folders; if that close fails, its state is returned instead of CommonTasks'
            ' state, and any other non-Ok state returns with no cleanup.
            If oReadyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oReadyState.ReadyState = PluginBase.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oCloseReadyState As PluginBase.AssignedUnit.ReadyState

                    oCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)

                    If oCloseReadyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseReadyState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Remet le fichier dans l'etat initial (ie. Non sauvegarde.)
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            'Ferme le fichier initialisé en mode NON sauvegardé
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Ferme les fichiers non prévus
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' By here presentation settings are restored and the working file closed, so only
            ' unplanned files remain; a failure returns before the application settings are
            ' restored.
            If oReadyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Restored after CloseOtherFiles succeeds, then the folder sweep below runs.
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If oReadyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Tache finales
            oReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            ' Final tasks run only after every earlier cleanup step returned Ok.
            If oReadyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch excWank As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x5606_TestComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

    ''' <summary>
    ''' Reads one built-in document property through late-bound InvokeMember calls rather than typed
    ''' interop: BuiltInDocumentProperties, then its Item indexed by 32, then that item's Value.
    ''' </summary>
    Private Function GetPropertyContentState(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation) As String
        Dim oDocumentProperties As Object
        Dim oValue As Object
        Dim sDocumentPropertiesValue As String

        TraceHelp.DebutTrace(Me.GetType.ToString, "GetPropertyContentState")


        Try
            oDocumentProperties = oPresentation.GetType().InvokeMember("BuiltInDocumentProperties", Reflection.BindingFlags.GetProperty, Nothing, oPresentation, New Object() {})
            oValue = oDocumentProperties.GetType().InvokeMember("Item", Reflection.BindingFlags.GetProperty, Nothing, oDocumentProperties, New Object() {32})
            ' CStr leaves a Nothing value as Nothing, the case Test checks first; other values are
            ' converted to their string form.
            sDocumentPropertiesValue = CStr(oValue.GetType().InvokeMember("Value", Reflection.BindingFlags.GetProperty, Nothing, oValue, New Object() {}))

            ' The returned text is written to the trace, so each run records the value Test
            ' compared.
            TraceHelp.FinTrace(Me.GetType.ToString, "GetPropertyContentState", "Retour oValue : " & sDocumentPropertiesValue)

            Return sDocumentPropertiesValue

        Catch excWank As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "GetPropertyContentState")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du GetPropertyContentState de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x5606_GetPropertyContentState_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "GetPropertyContentState", """")
            ' Errors other than WindowsApplicationException are logged and wrapped with this
            ' function's number, then thrown to Test.
            Throw e
        Finally
            ' Runs after the Return and after either catch block, so this end line follows the
            ' FinTrace call on every path.
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".GetPropertyContentState")
            oDocumentProperties = Nothing
            oValue = Nothing
        End Try
    End Function
#End Region

End Class
