' Runs one PowerPoint exercise through six phases: PreInit checks the environment and saves
' application settings, Init copies the exercise file into the working folder and opens it,
' InitComplete tags shapes, records a paragraph count and saves, PreTest validates the
' presentation, Test grades paragraph 4 of a tagged shape on slide 2, and TestComplete restores
' settings and closes files. Three fields carry state between phases: pioUserParameters from
' PreInit to Init and TestComplete, iCountPar from InitComplete to PreTest, and oReturn2 from
' PreTest to Test, so the phases depend on running in that order. Each phase opens a trace with
' DebutTrace and closes it with FinTrace before every return or throw. Each phase returns early
' with any non-Ok ReadyState that a checked helper returns. It rethrows
' WindowsApplicationException unchanged and wraps any other exception with that phase's error
' number.
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions

Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core

Friend Class AU2x5115
    Inherits AssignedUnitModel

#Region " Enumerations "

    ''' <summary>
    ''' One error number per lifecycle phase, consecutive from PreInit to TestComplete. A phase sets
    ''' its number on the wrapping WindowsApplicationException only when it catches an exception of
    ''' another type.
    ''' </summary>
    Friend Enum enuExceptionNumber As Int32
        AU2x5115_PreInit_Error = 2214054
        AU2x5115_Init_Error = 2214055
        AU2x5115_InitComplete_Error = 2214056
        AU2x5115_PreTest_Error = 2214057
        AU2x5115_Test_Error = 2214058
        AU2x5115_TestComplete_Error = 2214059
    End Enum

#End Region

#Region " Properties "

    ''' <summary>
    ''' Assigned only in PreInit by SaveParamApplication. It is then passed to SaveParamPresentation
    ''' and FinalTasks in Init, and read back by both Restore calls in TestComplete.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Paragraph count of shape 2 on slide 2, taken in InitComplete just before the file is saved.
    ''' PreTest passes it to IsNumberparagraphOK as the reference count, and it stays 0 until
    ''' InitComplete runs.
    ''' </summary>
    Private iCountPar As Integer = 0
    ''' <summary>
    ''' Handed to TagShapeOk in PreTest for the shape tagged JALRALOR2. Test reads its ShapeIndex,
    ''' so Test relies on PreTest having run first. The Finally block of TestComplete sets this
    ''' field back to Nothing.
    ''' </summary>
    Private oReturn2 As Tools.Tag.ShapeState

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths to expose pioPaths as Component.Paths, and CType throws
    ''' InvalidCastException if pioPaths holds an unrelated type. Elsewhere Paths(Resources) applies
    ''' the default member of Component.Paths to Resources. That gives the working folder shared by
    ''' Init, PreTest and TestComplete.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Functions "

#Region " 1. Pré-Init "

    ''' <summary> Pré-Initialiser. </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        ' Three checks run in a fixed order and the first non-Ok state ends PreInit: the working
        ' folder, the installed application, then no open dialog. Common tasks and the settings
        ' snapshot happen only after all three pass.
        Try

            'Initialisation du dossier de travail pédagogique courant
            Dim oReturn As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            If (oReturn.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oReturn
            End If

            'Vérifie que l'application cible est installé
            oReturn = My.Component.PreInit.isApplicationInstalled(Resources)
            If (oReturn.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oReturn
            End If

            'Vérifie si une boite de dialogue est ouverte
            oReturn = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If (oReturn.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oReturn
            End If

            'Effectue les tâches de préinit communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            'Sauvegarde les paramètres utilisateur de l'application
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch oEx As WindowsApplicationException
            ' An exception already of the component's own type passes through untouched, so the
            ' error number set by a helper is kept.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch oEx As Exception
            ' Any other exception is wrapped with the PreInit error number and logged before being
            ' rethrown; the original stays available as the inner exception.
            Dim oBEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), oEx)
            oBEx.ErrorNumber = CInt(enuExceptionNumber.AU2x5115_PreInit_Error)
            Trace.TraceError("Error : " & oBEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw oBEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when every check returned Ok; the base class result then becomes the phase
        ' result.
        Return MyBase.PreInit()
    End Function

#End Region

#Region " 2. Init "

    ''' <summary> Initialiser. </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oFileInfos As Base.Component.FileInfos
        Dim oFoldersInfos As Base.Component.FolderInfos
        Dim ppt As Presentation = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try
            'Copie les fichiers pédagogiques depuis le CD-ROM
            oFoldersInfos = New Base.Component.FolderInfos
            ' The source is the component's SourceFilePath and the destination is the working
            ' folder from Paths(Resources). PreTest later combines that same folder with
            ' File_DestinationName_1, so both phases point at the copied file.
            oFoldersInfos.SourceFolder = Me.Paths.SourceFilePath
            oFoldersInfos.DestinationFolder = Paths(Me.Resources)
            'Fichier Nr 1
            oFileInfos = New Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            ' Only one file pair is queued, so FileCopy handles just this file, renamed to its
            ' destination name.
            oFoldersInfos.FileInfosList.Add(oFileInfos)
            'Crée un copie du fichier
            Base.Component.FileSystem.FileCopy(oFoldersInfos, False)
            'Activation de l'apllication
            My.Component.ApplicationManager.Application.Activate()
            'Ouvre le fichier de travail
            ppt = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(oFoldersInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), , MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' place la presentation au premier plan
            If (Not ppt Is Nothing) Then
                ' Open is called with Untitled false and WithWindow true, so the copy opens under
                ' its own name in a visible window. The window is maximized only when Open
                ' returned a presentation.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If
            'Sauvegarde les paramètres utilisateur de la présentation
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            'Parametre Ms Office
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, pioUserParameters)
        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch oEx As Exception
            Dim oBEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), oEx)
            oBEx.ErrorNumber = CInt(enuExceptionNumber.AU2x5115_Init_Error)
            Trace.TraceError("Error : " & oBEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw oBEx
        Finally
            ' Only the local references are cleared on every exit path; the presentation itself is
            ' not closed and stays open for the later phases.
            oFoldersInfos = Nothing
            oFileInfos = Nothing
            ppt = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region " 3. InitComplete "

    ''' <summary> Terminer l'initialisation. </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        ' Works on the presentation opened by Init through ActivePresentation. The paragraph count
        ' of shape 2 on slide 2 is read after tagging and showing slide 2 but before the FileSave
        ' command, so the saved file and iCountPar start from the same content. Here shape 2 is
        ' addressed by position, whereas PreTest and Test locate their shape through the JALRALOR2
        ' tag.
        Try

            'Affecte la presentation active dans une variable
            Dim oPresentation As Presentation = My.Component.ApplicationManager.Application.ActivePresentation

            'Taches communes a l'InitComplete
            My.Component.InitComplete.CommonTasks(oPresentation)

            'Tag les shapes
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 2, False)

            'Affiche la diapositive active en mode normal

            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)


            ' compte de nombre de paragraphe dans le shape
            iCountPar = My.Component.ApplicationManager.Application.ActivePresentation.Slides(2).Shapes(2).TextFrame.TextRange.Paragraphs.Count

            'Enregistre les modifications de l'utilisateur
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Taches terminales de l'InitComplete
            Dim oReturn As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            ' A non-Ok state from FinalTasks ends the phase without calling the base InitComplete.
            If (oReturn.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return oReturn
            End If

        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch oEx As Exception
            Dim oBEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), oEx)
            oBEx.ErrorNumber = CInt(enuExceptionNumber.AU2x5115_InitComplete_Error)
            Trace.TraceError("Error : " & oBEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw oBEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region " 4. PréTest "

    ''' <summary> Préper les pré - requis à l'exercice 
    '''             avant d'effectuer les vérifications </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oPresentation As Presentation = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        ' Each check returns a ReadyState, and the first non-Ok one ends PreTest, so each later
        ' check can assume the earlier ones passed. For example, TagShapeOk runs only once the
        ' presentation was found, is active, has valid tags and passed the slide check against 5.
        Try
            'Tâche commune du PréTest 
            Dim oReturn As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If (oReturn.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReturn
            End If

            'Activation de l'apllication
            My.Component.ApplicationManager.Activate(False)

            'Ouvre la présentation de travail
            oReturn = My.Component.PreTest.GetPresentation(Me.Resources, oPresentation, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If (oReturn.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReturn
            End If

            'Vérifie que l'on a bien une présentation active 
            oReturn = My.Component.PreTest.IsPresentationActive(Me.Resources, oPresentation)
            If (oReturn.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReturn
            End If

            'Verifie si les tags sont ok
            oReturn = My.Component.PreTest.TagOk(Me.Resources, oPresentation)
            If (oReturn.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReturn
            End If

            'Verifie si le nombre de diapositive est conforme  au besoin
            oReturn = My.Component.PreTest.SlidesOk(Me.Resources, oPresentation, 5)
            If (oReturn.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReturn
            End If

            'Verifie que le tag JALRALOR2 est prèsent
            oReturn = My.Component.PreTest.TagShapeOk(Me.Resources, oPresentation, CInt(2), "JALRALOR2", oReturn2, False)
            ' oReturn2 is handed to TagShapeOk just above. The next step and Test both read its
            ' ShapeIndex, so this check has to pass before either can run.
            If (oReturn.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReturn
            End If

            ' compte de nombre de paragraphe dans le shape
            oReturn = My.Component.PreTest.IsNumberparagraphOK(Resources, oPresentation, 2, oReturn2.ShapeIndex, iCountPar)
            ' Checks the tagged shape on slide 2 against iCountPar from InitComplete; if
            ' InitComplete never ran, the reference count is 0.
            If (oReturn.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReturn
            End If

        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch oEx As Exception
            Dim oBEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), oEx)
            oBEx.ErrorNumber = CInt(enuExceptionNumber.AU2x5115_PreTest_Error)
            Trace.TraceError("Error : " & oBEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw oBEx
        Finally
            ' Only the local reference is cleared; the presentation stays open for Test.
            oPresentation = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region " 5. Test "

    ''' <summary> Méthode de vérification de l'exercice </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim oPresentation As Presentation = Nothing
        Dim iShapeIndex As Integer = 0

        ' After the trace opens, result is replaced by a new Result and the presentation is taken
        ' from ActivePresentation, both before the Try. The caller therefore gets a fresh result
        ' object even when grading throws.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        'Création de l'objet Resultat
        result = New Interfaces.AssignedUnit.Result

        'Valorisation de la présentation
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation
        ' Grades paragraph 4 of the tagged shape on slide 2 through three failure cases, checked
        ' in order and each scoring 0. More than one word gives Response_C. Trimmed text exactly
        ' equal to Var_BlueWord gives Response_A. Text not equal to Var_Synonym when both are
        ' lowercased gives Response_B. A paragraph with two words stops at the first case even if
        ' one of them is the synonym.
        Try
            iShapeIndex = oReturn2.ShapeIndex
            If (oPresentation.Slides(2).Shapes(iShapeIndex).TextFrame.TextRange.Paragraphs(4).Words.Count > 1) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf (oPresentation.Slides(2).Shapes(iShapeIndex).TextFrame.TextRange.Paragraphs(4).Text.Trim() = Resources.GetStringValue("Var_BlueWord")) Then
                ' Var_BlueWord is compared with its exact case, while Var_Synonym below is
                ' compared after lowering both sides. A differently cased BlueWord therefore falls
                ' through to the synonym check.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf Not oPresentation.Slides(2).Shapes(iShapeIndex).TextFrame.TextRange.Paragraphs(4).Text.ToLower.Trim() = Resources.GetStringValue("Var_Synonym").ToLower Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when paragraph 4 has at most one word, is not exactly Var_BlueWord and
            ' equals Var_Synonym ignoring case.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch oEx As Exception
            Dim oBEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), oEx)
            oBEx.ErrorNumber = CInt(enuExceptionNumber.AU2x5115_Test_Error)
            Trace.TraceError("Error : " & oBEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw oBEx
        Finally
            oPresentation = Nothing
        End Try

        ' Unlike the other phases, Test returns its own Ok state instead of the base class result.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region " 6. Test Complete "

    ''' <summary> Terminer le test. </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        ' Cleanup runs in this order: presentation settings are restored while the working file is
        ' still open, and then that file is closed. Next the other presentations are closed,
        ' application settings are restored, files under the working folder and template path are
        ' closed, and FinalTasks runs. Any non-Ok state from a checked step stops the remaining
        ' steps.
        Try

            'Effectue les tâches communes du TestComplete
            Dim oReturn As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If (oReturn.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                ' None is handled apart from other failures. All presentations in the
                ' Jalralor folders are closed, then the original state is still returned
                ' unless that closing fails.
                If (oReturn.ReadyState = ReadyState.EnuReadyState.None) Then
                    'Dans le cas ou la référence n'est pas trouvée, ot=Dû encore une fois à BUG Office, on ferme toutes les présentation JALRALOR
                    Dim oReturn2 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If (oReturn2.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return oReturn2
                    End If
                End If

                ' For a non-Ok state other than None nothing is closed or restored, and the state
                ' from CommonTasks is returned as is.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReturn
            End If

            'Restaure les paramètres utilisateur de la présentation
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'Ferme la présentation de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Ferme toutes les présentations sauf celle de travail
            oReturn = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If (oReturn.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReturn
            End If

            'Restaure les paramètres utilisateur de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Dans le cas ou une référence n'est pas trouvée - dû à la nouvelle GUI office 2007, ce qui engendre un bug office, on ferme toutes les présentations JALRALOR
            oReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)
            ' This closing runs on the normal path too, after settings are restored, not only in
            ' the None branch above.
            If (oReturn.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReturn
            End If

            'Taches terminales de l'InitComplete
            oReturn = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If (oReturn.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReturn
            End If

        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch oEx As Exception
            Dim oBEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), oEx)
            oBEx.ErrorNumber = CInt(enuExceptionNumber.AU2x5115_TestComplete_Error)
            Trace.TraceError("Error : " & oBEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw oBEx
        Finally
            ' This clears the ShapeState field, not the ReadyState local declared in the None
            ' branch, whose scope ends with that If block. A later Test would need PreTest to fill
            ' the field again.
            oReturn2 = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' The base TestComplete runs only after every checked step returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

End Class
