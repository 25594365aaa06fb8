' Grades a PowerPoint exercise through the assigned-unit lifecycle that the base model drives.
' PreInit checks the application and saves the user's settings. Init copies the exercise file into
' the working folder and opens it, and InitComplete prepares and saves it. PreTest checks the
' reopened presentation, Test scores it, and TestComplete restores the settings and closes files.
' The user parameters saved in PreInit are the one piece of state shared across phases; Init and
' TestComplete read them, so PreInit must run first, and each phase stops the sequence by
' returning a non-Ok ReadyState or throwing a WindowsApplicationException.
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
#Region " Imports "


Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports System.IO
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.My
Imports Microsoft.Office.Interop.PowerPoint
Imports Jalralor.Editions.Common.Exceptions

#End Region

Class AU2x5509
    Inherits AssignedUnitModel

#Region "Enum"
    ''' <summary>
    ''' One error number per lifecycle phase, set on the wrapping WindowsApplicationException so
    ''' that a logged failure shows which phase it came from.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5509_PreInit_Error = 2214580
        AU2x5509_Init_Error = 2214581
        AU2x5509_InitComplete_Error = 2214582
        AU2x5509_PreTest_Error = 2214583
        AU2x5509_Test_Error = 2214584
        AU2x5509_TestComplete_Error = 2214585
    End Enum
#End Region

#Region "Variables locales"
    '--- Objets --- 
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Propriétés"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
    ''' <summary>
    ''' Exposes the pioPaths folder set. Elsewhere, Paths(Resources) calls that object's default
    ''' member with the resources, and the result is used as the working folder where the exercise
    ''' file is copied, reopened and later closed.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " Functions "

    ''' <summary>
    ''' Preinit
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try
            Dim pioReadiness As AssignedUnit.ReadyState
            ' The checks run in order: unit init, then application installed, then no dialog box
            ' open. The first one that is not Ok is returned, so later checks, the common tasks
            ' and the settings save never run after a failed check.
            pioReadiness = My.Component.PreInit.initAU(Resources)
            If pioReadiness.ReadyState <> ReadyState.EnuReadyState.Ok Then Return pioReadiness

            pioReadiness = My.Component.PreInit.isApplicationInstalled(Resources)
            If pioReadiness.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return pioReadiness
            End If
            pioReadiness = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If pioReadiness.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return pioReadiness
            End If


            ' Common tasks run and the current application settings are saved into
            ' pioUserParameters only after all three checks pass. Init and TestComplete both read
            ' that object, so this save must happen before them.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)


            '--- Modifications paramètres application

            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown as is, keeping its own error number, once
            ' the trace has been closed.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the PreInit error number and the class name,
            ' logged, then thrown, with the original kept as the inner exception.
            Dim piowinapp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & MyClass.GetType().ToString, ex)
            piowinapp.ErrorNumber = enuExceptionNumber.AU2x5509_PreInit_Error
            Trace.TraceError("Error : " & piowinapp.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw piowinapp
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

        ' Once every check is Ok and the settings are saved, the readiness returned is the base
        ' model's own PreInit result.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Init
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim pioFilesToCopy As FileInfos
        Dim pioFoldersToCopy As FolderInfos
        Dim pioActivePresentation As Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Try
            '--- Copie fichier
            pioFoldersToCopy = New FolderInfos
            ' The source folder comes from Paths and the destination from Paths(Resources).
            ' PreTest and TestComplete later use that same folder, so the file opened here is the
            ' one that gets checked and closed.
            pioFoldersToCopy.SourceFolder = Paths.SourceFilePath
            pioFoldersToCopy.DestinationFolder = Paths(Resources)

            ' A single file pair is copied: the resource File_SourceName_1 becomes
            ' File_DestinationName_1 in the destination folder.
            pioFilesToCopy = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            pioFoldersToCopy.FileInfosList.Add(pioFilesToCopy)
            Base.Component.FileSystem.FileCopy(pioFoldersToCopy, False)

            '--- Power Point
            My.Component.ApplicationManager.Application.Activate()
            ' The Open arguments are ReadOnly false, Untitled false and WithWindow true, so the
            ' copy opens editable, under its own name, in a visible window.
            pioActivePresentation = My.Component.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(pioFoldersToCopy.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' The window is maximized only when Open returned a presentation. The settings steps
            ' after this block run either way.
            If pioActivePresentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized

                '-- Modifications paramètres présentation
            End If
            ' Presentation settings are saved into the same pioUserParameters filled in PreInit,
            ' and TestComplete later restores them through RestoreParamPresentation.
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim piowinapp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyClass.GetType().ToString, ex)
            piowinapp.ErrorNumber = enuExceptionNumber.AU2x5509_Init_Error
            Trace.TraceError("Error : " & piowinapp.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw piowinapp
        Finally
            ' The local references to the copy descriptors and the interop presentation are
            ' dropped whether Init succeeds or throws.
            pioFoldersToCopy = Nothing
            pioFilesToCopy = Nothing
            pioActivePresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' InitComplete
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pioReadiness As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try
            ' Works on whichever presentation is active when this runs, which after Init is
            ' normally the copy that was just opened.
            Dim oPresentation As Presentation = My.Component.ApplicationManager.Application.ActivePresentation

            My.Component.InitComplete.CommonTasks(oPresentation)

            ' Normal view is requested here, while Test only passes when the window shows the
            ' notes master, so the starting view never already satisfies Test's first check.
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)

            ' The FileSave ribbon command saves the prepared presentation, so the working file on
            ' disk holds the state set up above.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' A non-Ok state from FinalTasks is returned as is and skips the base InitComplete.
            pioReadiness = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If pioReadiness.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return pioReadiness
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim piowinapp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyClass.GetType().ToString, ex)
            piowinapp.ErrorNumber = enuExceptionNumber.AU2x5509_InitComplete_Error
            Trace.TraceError("Error : " & piowinapp.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw piowinapp
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Pretest
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Starts as Nothing and is handed to GetPresentation, then to the active, tag and
        ' slide-count checks. It is released in Finally.
        Dim pioActivePresentation As Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try
            Dim pioReadiness As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            '--- Initialisation du test
            pioReadiness = My.Component.PreTest.CommonTasks(Resources)
            If pioReadiness.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadiness
            End If
            ' The application is brought forward without waiting only after the common pre-test
            ' checks pass.
            My.Component.ApplicationManager.Activate(False)


            '--- Récupération de la présentation
            pioReadiness = My.Component.PreTest.GetPresentation(Resources, pioActivePresentation, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' GetPresentation looks up the file at the same full path Init built from
            ' Paths(Resources) and File_DestinationName_1, so PreTest checks the copied file and
            ' not the source.
            If pioReadiness.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadiness
            End If

            '--- Vérifie que la présentation est active
            pioReadiness = My.Component.PreTest.IsPresentationActive(Resources, pioActivePresentation)
            If pioReadiness.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadiness
            End If

            '--- Check de la balise
            pioReadiness = My.Component.PreTest.TagOk(Resources, pioActivePresentation)
            ' Each check must be Ok before the next one runs. The order is: presentation found,
            ' presentation active, tag present, then slide count.
            If pioReadiness.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadiness
            End If

            '--- Check du nombre de slides obtenu
            pioReadiness = My.Component.PreTest.SlidesOk(Resources, pioActivePresentation, 5)
            ' The SlidesOk call above passes 5 as the slide count to check. Any non-Ok state stops
            ' PreTest before Test scores the presentation.
            If pioReadiness.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadiness
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim piowinapp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & MyClass.GetType().ToString, ex)
            piowinapp.ErrorNumber = enuExceptionNumber.AU2x5509_PreTest_Error
            Trace.TraceError("Error : " & piowinapp.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw piowinapp
        Finally
            pioActivePresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        ' Once all four checks pass, the readiness comes from the base model's PreTest.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' test
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oActivePresentation As Presentation = Nothing
        Dim oActiveDocumentWindow As DocumentWindow = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        ' A new Result replaces whatever the caller passed in, and each return path below sets
        ' Score and Message on it.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        ' This read happens before the Try, so an exception raised here is not wrapped with the
        ' Test error number.
        oActivePresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            ' When no document window is open, reading ActiveWindow raises a COMException. That
            ' case is scored 0 with the same message as a wrong view.
            Try
                ' Déclare une erreur si la fenêtre active n'existe pas
                oActiveDocumentWindow = My.Component.ApplicationManager.Application.ActiveWindow
            Catch exCOM As System.Runtime.InteropServices.COMException
                ' Déclaration de l'erreur
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' A failed check still returns Ok: the ReadyState reports that the test ran, while
                ' the score and message carry the outcome.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End Try

            ' Vérifie que le mode masque des pages de notes est actif
            If oActiveDocumentWindow.ViewType <> PpViewType.ppViewNotesMaster Then
                ' Code erreur
                result.Score = 0
                ' The notes master view is checked first, and a failure here stops the test before
                ' any page orientation is read.
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' Vérifie le format du slide est paysage
            If oActivePresentation.PageSetup.SlideOrientation <> MsoOrientation.msoOrientationHorizontal Then
                ' Code erreur
                result.Score = 0
                ' Checks stop at the first failure, so only one message is returned. For example,
                ' notes master view with portrait slides and landscape notes gets Html_Response_B,
                ' never Html_Response_C.
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' Vérifie l'orientation des notes en portrait
            If oActivePresentation.PageSetup.NotesOrientation <> MsoOrientation.msoOrientationVertical Then
                ' Code erreur
                result.Score = 0
                ' Notes pages must be portrait, which is the opposite orientation to the landscape
                ' slides required just above.
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the window shows the notes master, the slides are landscape and
            ' the notes are portrait, so this is the one path that scores 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim piowinapp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & MyClass.GetType().ToString, ex)
            piowinapp.ErrorNumber = enuExceptionNumber.AU2x5509_Test_Error
            Trace.TraceError("Error : " & piowinapp.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw piowinapp
        Finally
            ' The interop references are dropped whether Test returns early, finishes or throws.
            oActivePresentation = Nothing
            oActiveDocumentWindow = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Testcomplete
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pioReadiness As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(GetType(AU2x5509).ToString, "TestComplete")
        Try

            pioReadiness = My.Component.TestComplete.CommonTasks(Resources)
            If pioReadiness.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Only None triggers closing the files in the Jalralor folders before
                ' returning. Other non-Ready states are returned as they are. If that closing
                ' fails, its state is returned instead of the original one.
                If pioReadiness.ReadyState = ReadyState.EnuReadyState.None Then
                    ' Closing covers both the working folder and the full template path, so files
                    ' left open in either location are closed before returning.
                    Dim pioReadinessAU As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If pioReadinessAU.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return pioReadinessAU
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return pioReadiness
            End If


            '--- Paramètres application
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            '--- Ferme la présentation
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            ' The result of CloseWorkingFile is not checked, so only CloseOtherFiles can stop
            ' the sequence here. When it fails, application settings are not restored and the
            ' Jalralor folders are not cleaned.
            pioReadiness = My.Component.TestComplete.CloseOtherFiles(Resources)
            If pioReadiness.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return pioReadiness
            End If

            '--- Replace the application options 
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            '--- Close All Files that belongs to the Jalralor directories
            pioReadiness = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' Application settings have already been restored by this point, so a failure here
            ' still leaves the user's application options restored.
            If pioReadiness.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return pioReadiness
            End If

            ' FinalTasks runs only after every file is closed, and a non-Ok state from it is
            ' returned instead of the base result.
            pioReadiness = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If pioReadiness.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return pioReadiness
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim piowinapp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & MyClass.GetType().ToString, ex)
            piowinapp.ErrorNumber = enuExceptionNumber.AU2x5509_TestComplete_Error
            Trace.TraceError("Error : " & piowinapp.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw piowinapp
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        ' When every step is Ok, the readiness comes from the base model's TestComplete.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
