' Runs one PowerPoint exercise through six lifecycle overrides. PreInit checks the machine and
' saves the user's PowerPoint settings, Init copies the exercise file and opens it, InitComplete
' shows slide 2, tags its shapes and saves, PreTest validates the working presentation, Test
' scores it, and TestComplete restores settings and closes and cleans up files. The saved settings
' live in pioUserParameters, so PreInit must run before Init and TestComplete use them. In every
' phase a non-Ok ReadyState from a helper is returned at once, WindowsApplicationException passes
' through unchanged, and any other exception is wrapped with that phase's error number.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports System.IO
Imports win = Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

Friend Class AU2x5409
    Inherits AssignedUnitModel

    ''' <summary>
    ''' One error code per phase is attached to each wrapped exception, so a logged error identifies
    ''' the phase that failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5409_PreInit_Error = 2214346
        AU2x5409_Init_Error = AU2x5409_PreInit_Error + 1
        AU2x5409_InitComplete_Error = AU2x5409_Init_Error + 1
        ''' <summary>
        ''' The explicit value continues the sequence, so the six codes are consecutive: PreInit
        ''' 2214346, Init 2214347, InitComplete 2214348, PreTest 2214349, Test 2214350, TestComplete
        ''' 2214351. Changing one base without the other can make two codes collide or leave a gap.
        ''' </summary>
        AU2x5409_PreTest_Error = 2214349
        AU2x5409_Test_Error = AU2x5409_PreTest_Error + 1
        AU2x5409_TestComplete_Error = AU2x5409_Test_Error + 1
    End Enum

#Region " GlobalVar "

    ''' <summary>
    ''' Assigned only in PreInit from SaveParamApplication, then passed to SaveParamPresentation and
    ''' FinalTasks in Init and to both restore calls in TestComplete; if PreInit has not run on this
    ''' instance, those calls receive Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Funcs & Subs"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property


    ''' <summary>
    ''' Shadows the base Paths so code in this class gets the PowerPoint-specific type. Both
    ''' accessors go through the inherited pioPaths field, so the getter's CType throws if that
    ''' field holds an incompatible object.
    ''' </summary>
    Protected Shadows Property Paths() As win.Component.Paths
        Get
            Return CType(pioPaths, win.Component.Paths)
        End Get
        Set(ByVal value As win.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Events"
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try

            ' initAU runs first, and its non-Ok state is returned before the installation and
            ' dialog-box checks are attempted.
            Dim result As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.initAU(Me.Resources)
            If (result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then Return result

            'Vérifie qu'Office Powerpoint est bien présent sur le poste
            result = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If Not (result.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return result
            End If


            'Vérifie si la boite d'erreur windows est fermée.
            result = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If (result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return result
            End If

            'Tache commune à tous les AU
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Paths)


            'Sauvegarde des parametres utilisateurs Micosoft Office Powerpoint
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch errEx As WindowsApplicationException
            ' A WindowsApplicationException already carries its own error number, so it is
            ' rethrown with a bare Throw, which keeps its stack trace, after the trace is closed.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw

        Catch ex As System.Exception
            ' Any other exception is wrapped so callers always receive a
            ' WindowsApplicationException; the original stays as the inner exception, and the full
            ' text is logged before the throw.
            Dim traceEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType().ToString()), ex)
            traceEx.ErrorNumber = enuExceptionNumber.AU2x5409_PreInit_Error
            Trace.TraceError("Error : " & traceEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw traceEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' The base class supplies the returned state only after every check above has passed.
        Return MyBase.PreInit
    End Function


    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Declared outside Try so the Finally block can clear them whether the copy or the open
        ' succeeds or throws.
        Dim sourceFiles As Client.Plugin.Base.Component.FileInfos = Nothing
        Dim sourceFolders As Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim ActivePresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Try
            ' One source/destination pair is added to the folder description, and FileCopy
            ' receives the whole description.
            sourceFolders = New Client.Plugin.Base.Component.FolderInfos()
            ' Source folder
            sourceFolders.SourceFolder = Paths.SourceFilePath
            ' Destination folder
            sourceFolders.DestinationFolder = Paths(Resources)

            ' File_DestinationName_1 is read again for the Open call below and in PreTest's path
            ' to GetPresentation, so all three must resolve to the same file under
            ' Paths(Resources).
            sourceFiles = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            sourceFolders.FileInfosList.Add(sourceFiles)
            Client.Plugin.Base.Component.FileSystem.FileCopy(sourceFolders, False)


            My.Component.ApplicationManager.Application.Activate()


            ' Open's flags are ReadOnly false, Untitled false and WithWindow true. The copy is
            ' editable, keeps its file name so the FileSave in InitComplete writes back to it, and
            ' gets a window, which ActiveWindow on the next lines needs. InitComplete and Test
            ' later read ActivePresentation from this same Application object.
            ActivePresentation = My.Component.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(sourceFolders.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            ' When Open returns nothing, maximizing is skipped and the window state is left as it
            ' is.
            If (ActivePresentation IsNot Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Sauvegarde des parametres utilisateur Microsoft Office Powerpoint
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'Tache commune à tous les AU
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, pioUserParameters)


        Catch errEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch ex As System.Exception
            Dim traceEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            traceEx.ErrorNumber = enuExceptionNumber.AU2x5409_Init_Error
            Trace.TraceError("Error : " & traceEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw traceEx

        Finally
            ' The locals are cleared on every exit path, including after a rethrow.
            sourceFolders = Nothing
            sourceFiles = Nothing
            ActivePresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init
    End Function


    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try
            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState

                ' The presentation opened in Init is fetched through ActivePresentation rather
                ' than from a field, so it must still be the active presentation when this phase
                ' runs.
                Dim ActivePresentation As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation

                'Tache commune à tous les AU
                My.Component.InitComplete.CommonTasks(ActivePresentation)

                'Afficher le slide principal en vue normale
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)


                ' Slide 2 is the slide that PreTest and Test later inspect. Its shapes are tagged
                ' before the FileSave below, so the tags reach the file on disk.
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 2, False)

                'Sauvegarde
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")


                'Tache commune à tous les AU
                readyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
                ' A non-Ok result from FinalTasks becomes the phase result; otherwise the base
                ' class decides at the end.
                If (readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                    TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                    Return readyState
                End If


        Catch errEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw

        Catch ex As System.Exception
            Dim traceEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            traceEx.ErrorNumber = enuExceptionNumber.AU2x5409_InitComplete_Error
            Trace.TraceError("Error : " & traceEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw traceEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function


    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Remains Nothing until GetPresentation; every later check receives whatever that call
        ' leaves here.
        Dim ActivePresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing


        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try
            'Tache commune à tous les AU
            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If (readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            'Activation de l'application Microsoft Office Powerpoint
            My.Component.ApplicationManager.Activate(False)


            'Récuperation de l'objet Presentation d'Office Powerpoint
            readyState = My.Component.PreTest.GetPresentation(Me.Resources, ActivePresentation, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If (readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If


            'Vérifie si la présentation sur laquelle travaille l'AU est active
            readyState = My.Component.PreTest.IsPresentationActive(Me.Resources, ActivePresentation)
            If (readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

            'Verification que les tags ne sont pas écrit en dur
            readyState = My.Component.PreTest.TagOk(Me.Resources, ActivePresentation)
            If (readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If


            'Vérifie que le document n'est pas corrompu
            readyState = My.Component.PreTest.SlidesOk(Me.Resources, ActivePresentation, 5)
            If (readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If


            'Vérifie qu'aucun objet obligatoire n'a été suppimé ou déplacé
            readyState = My.Component.PreTest.ObjectDeletedOrAdded(Me.Resources, ActivePresentation, 2, Resources.GetStringValue("Var_TagName"), True, 1, Resources.GetBaseStringValue("Var_ObjectName2"))

            'Résultat
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If


            'Vérifie que le tableau est correct
            readyState = My.Component.PreTest.isTableOk(Me.Resources, ActivePresentation, 2, 1, 3, 4)

            'Résultat
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

        Catch ex1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch ex2 As System.Exception
            Dim traceEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex2)
            traceEx.ErrorNumber = enuExceptionNumber.AU2x5409_PreTest_Error
            Trace.TraceError("Error : " & traceEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw traceEx

        Finally
            ActivePresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest
    End Function


    ''' <summary>
    ''' result is ByRef and is replaced with a fresh Result before the Try. The caller therefore
    ''' receives a new object even when scoring throws, with its score and message left at their
    ''' defaults.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ActivePresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim tgc As New Tools.Tag
        Dim sst As New Tools.Tag.ShapeState
        Dim table As Microsoft.Office.Interop.PowerPoint.Table = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' Read outside the Try, so a failure here propagates without the Test error number.
        ActivePresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            ' Only ShapeIndex from the returned state is used, as a position in slide 2's Shapes
            ' collection.
            sst = tgc.CheckPresentationShape(ActivePresentation, 2, Resources.GetStringValue("Var_TagName"), True)

            ' Table throws when the shape at that index holds no table. That failure is wrapped as
            ' AU2x5409_Test_Error instead of being scored.
            table = ActivePresentation.Slides(2).Shapes(sst.ShapeIndex).Table

            ' Grading rests on the table style's name alone. Any name other than Var_StyleName
            ' scores 0 with Html_Response_A, and the phase still returns Ok, because a wrong
            ' answer is a result, not an error.
            If table.Style.Name <> Resources.GetStringValue("Var_StyleName") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the style name matches, which gives full marks.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw

        Catch ex2 As System.Exception
            Dim traceEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex2)
            traceEx.ErrorNumber = enuExceptionNumber.AU2x5409_Test_Error
            Trace.TraceError("Error : " & traceEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw traceEx

        Finally
            ActivePresentation = Nothing
            sst = Nothing
            table = Nothing
            tgc = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try
            'Tache commune à tous les AU
            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            If (readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' On None, both AU folders are cleaned so the user can run a test again. The
                ' cleanup's state replaces None only when the cleanup fails: if CommonTasks gives
                ' None and the cleanup gives Ok, None is returned; if the cleanup fails, its own
                ' state is returned.
                If (readyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None) Then
                    'L'utilisateur s'est trompé de 'poste/presentation' 
                    'on lui permet de'nettoyer' et de relancer un test. 
                    Dim readyState1 As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources),
                                                                                                                  Paths.FullTemplatePath(Resources),
                                                                                                                  Resources)
                    If (readyState1.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return readyState1
                    End If
                End If
                ' Any non-Ok state, including None after cleanup, ends the phase with neither set
                ' of user settings restored.
                Return readyState
            End If

            'Restauration des parametres utilisateurs Microsoft Office Powerpoint
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'Fermeture de la présentation active
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)


            'Fermeture des autres fichiers d'autres modules

            readyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If (readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyState
            End If

            'Restauration des parametres utilisateurs Microsoft Office Powerpoint
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Nettoyage des fichiers dans les dossier de l'AU. 
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources),
                                                                          Paths.FullTemplatePath(Resources),
                                                                          Resources)
            If (readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyState
            End If

            'Tache commune à tous les AU
            readyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If (readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyState
            End If

        Catch ex1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch ex2 As System.Exception
            Dim traceEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex2)
            traceEx.ErrorNumber = enuExceptionNumber.AU2x5409_TestComplete_Error
            Trace.TraceError("Error : " & traceEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw traceEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

End Class
