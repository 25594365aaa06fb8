' Sets up and grades a PowerPoint exercise in which the trainee adjusts the window zoom in Normal
' view, by overriding each lifecycle phase of AssignedUnitModel. PreInit checks the environment
' and captures the application settings into pioUserParameters. Init copies the source file into
' the destination folder, opens it maximized and records the presentation settings. InitComplete
' puts slide 1 in Normal view at zoom 100 and saves the file, and PreTest runs its checks on that
' same copied file. Test scores the active window's view type and zoom against the Var_ZoomPane
' resource, and TestComplete restores the saved settings and closes the files. Every phase wraps
' unexpected exceptions in a WindowsApplicationException carrying that phase's number from
' enuExceptionNumber.
Option Strict On
Option Explicit On

Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.TraceHelp
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint

''' <summary>
''' 	Réglage du zoom de la fenêtre en mode d'affichage Normal
''' </summary>
Friend Class AU2x5104
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Settings captured in PreInit and extended in Init by SaveParamPresentation. TestComplete
    ''' passes the same object to RestoreParamPresentation and RestoreParamApplication, so PreInit
    ''' has to run first on this instance, or those calls receive Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#Region "Public propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#End Region

    ''' <summary>
    ''' Shadows the base Paths so callers get the component-specific Paths type. The getter casts
    ''' the shared pioPaths field, so whatever is stored there must be of this type, or CType throws
    ''' InvalidCastException.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return CType(Me.pioPaths, Paths)
        End Get
        Set(value As Paths)
            Me.pioPaths = value
        End Set
    End Property

#Region "Méthodes protégées surchargées"

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' DebutTrace opens a trace that the exit paths below close with FinTrace.
        DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            Dim verifReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            'Initialisation de la bibliothèque de ressources
            verifReadyState = My.Component.PreInit.initAU(Resources)
            ' Checks run in sequence, and the first non-Ok state is returned to the caller
            ' unchanged, so the later checks and the settings capture are skipped.
            If verifReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return verifReadyState

            'On teste le fait que l'application soit bien installé.
            verifReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If verifReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreInit")
                Return verifReadyState
            End If

            'On teste que toutes les fenêtres de dialogue soient bien été fermées
            verifReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If verifReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreInit")
                Return verifReadyState
            End If

            'Initialisation des taches communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            ' Captured last, only once every check has passed; Init and TestComplete both depend
            ' on this value.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch ex As Exceptions.WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "PreInit")
            ' Exceptions already of the plugin's type are rethrown as is and keep their own error
            ' number; only other exceptions are wrapped below.
            Throw
        Catch ex As Exception
            Dim VarLocalException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            ' The phase-specific number lets a caller tell which phase of this unit failed.
            VarLocalException.ErrorNumber = CInt(enuExceptionNumber.AU2x5104_PreInit_Error)
            Trace.TraceError("Error : " & VarLocalException.ToString)
            FinTrace(Me.GetType().ToString(), "PreInit")
            Throw VarLocalException
        End Try

        FinTrace(Me.GetType().ToString(), "PreInit")
        ' On success, the base implementation decides the final ready state.
        Return MyBase.PreInit()


    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim filesInfosList As Client.Plugin.Base.Component.FileInfos
        Dim foldersInfosList As Client.Plugin.Base.Component.FolderInfos
        Dim varPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        DebutTrace(Me.GetType().ToString(), "Init")

        Try

            'Création de la maquette

            'Instanciation des variables
            foldersInfosList = New Client.Plugin.Base.Component.FolderInfos()

            'Renseignement des informations de dossier
            foldersInfosList.SourceFolder = Paths.SourceFilePath
            ' Paths(Resources) is the destination folder. PreTest and TestComplete rebuild the
            ' same location from it, so this folder and the File_DestinationName_1 resource must
            ' stay in step with them.
            foldersInfosList.DestinationFolder = Paths(Resources)

            'Isole le fichier à copier dans une variable
            filesInfosList = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            'Ajoute le fichier dans la liste des fichiers a copier
            foldersInfosList.FileInfosList.Add(filesInfosList)
            'Copier le fichier, tout en l'écrasant
            Client.Plugin.Base.Component.FileSystem.FileCopy(foldersInfosList, False)

            'Active l'application powerpoint
            My.Component.ApplicationManager.Application().Activate()

            'Ouverture de la maquette dans Powerpoint
            varPresentation = CType(My.Component.ApplicationManager.Application().Presentations.Open(FileName:=System.IO.Path.GetFullPath(System.IO.Path.Combine(foldersInfosList.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), ReadOnly:=MsoTriState.msoFalse, Untitled:=MsoTriState.msoFalse, WithWindow:=MsoTriState.msoTrue), Microsoft.Office.Interop.PowerPoint.Presentation)
            ' The window is maximized only when Open returned a presentation; because WithWindow
            ' is msoTrue, the newly opened window is the one that ActiveWindow reaches here.
            If Not varPresentation Is Nothing Then
                'On s'assure qu'elle est bien visible (pas de type icone dans la barre de tache...)
                My.Component.ApplicationManager.Application().ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If
            ' Records presentation-level settings into the same object filled in PreInit, once the
            ' file is open.
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As Exceptions.WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim VarLocalException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            VarLocalException.ErrorNumber = CInt(enuExceptionNumber.AU2x5104_Init_Error)
            Trace.TraceError("Error : " & VarLocalException.ToString)
            FinTrace(Me.GetType().ToString(), "Init")
            Throw VarLocalException
        Finally
            'Desalloue les variables
            foldersInfosList = Nothing
            filesInfosList = Nothing
            ' Clearing locals in Finally drops the references on both success and error paths. It
            ' does not close the presentation, which stays open for the following phases.
            varPresentation = Nothing
        End Try

        FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType().ToString(), "InitComplete")
        Dim wnd As DocumentWindow = Nothing
        Dim varPresentation As Microsoft.Office.Interop.PowerPoint.Presentation

        Try
            Try

                ' wnd is captured once and later receives the zoom, so the document window must
                ' already be active when this phase starts.
                wnd = My.Component.ApplicationManager.Application().ActiveWindow()
                varPresentation = My.Component.ApplicationManager.Application().ActivePresentation()
                Dim RetourInitComplete As Client.Plugin.Base.AssignedUnit.ReadyState
                My.Component.InitComplete.CommonTasks(varPresentation)
                ' Puts the window in Normal view on slide 1, the view type that Test later
                ' requires.
                My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, False)

                ' Selecting the first shape on slide 1 puts the selection on the slide before the
                ' zoom is set. If slide 1 has no shape this call throws, and the error surfaces as
                ' InitComplete_Error.
                CType(My.Component.ApplicationManager.Application().ActivePresentation.Slides(1), Microsoft.Office.Interop.PowerPoint.Slide).Shapes(1).Select(MsoTriState.msoTrue)

                ' This is the known starting zoom that is saved into the file; if Var_ZoomPane
                ' were 100, an untouched file would already pass Test.
                wnd.View.Zoom = 100

                ' The temporary selection is cleared before saving.
                My.Component.ApplicationManager.Application.ActiveWindow.Selection.Unselect()

                ' Runs PowerPoint's own Save command so the prepared state is written to the
                ' copied file.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

                RetourInitComplete = My.Component.InitComplete.FinalTasks(Resources, Paths)
                ' A non-Ok result from FinalTasks is returned instead of the base result.
                If RetourInitComplete.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    FinTrace(Me.GetType().ToString(), "InitComplete")
                    Return RetourInitComplete
                End If
            Catch ex As Exceptions.WindowsApplicationException
                FinTrace(Me.GetType().ToString(), "InitComplete")
                Throw
            Catch ex As Exception
                Dim VarLocalException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
                VarLocalException.ErrorNumber = CInt(enuExceptionNumber.AU2x5104_InitComplete_Error)
                Trace.TraceError("Error : " & VarLocalException.ToString)
                FinTrace(Me.GetType().ToString(), "InitComplete")
                Throw VarLocalException
            End Try
        Finally
            'desalloue les variables
            wnd = Nothing
        End Try

        FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType().ToString(), "PreTest")

        Dim varPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try
            Dim verifReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            'Activation de la presentation
            verifReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' CommonTasks must succeed before PowerPoint is brought forward and the file is looked
            ' up.
            If verifReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return verifReadyState
            End If

            'Activation de Powerpoint
            My.Component.ApplicationManager.Activate(False)

            'Active la presentation
            verifReadyState = My.Component.PreTest.GetPresentation(Resources, varPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' varPresentation went into GetPresentation while still Nothing and is then handed to
            ' each later check. The path is rebuilt exactly as Init built it, from
            ' Paths(Resources) and File_DestinationName_1.
            If verifReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return verifReadyState
            End If

            'On teste le fait que la presentation soit active
            verifReadyState = My.Component.PreTest.IsPresentationActive(Resources, varPresentation)
            If verifReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return verifReadyState
            End If

            'On teste que le tag des blocs des pages s'affiche convenablement
            verifReadyState = My.Component.PreTest.TagOk(Resources, varPresentation)
            If verifReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return verifReadyState
            End If

            ' The value 3 is passed to SlidesOk as given. As with the other checks, a non-Ok state
            ' stops PreTest before the base call.
            verifReadyState = My.Component.PreTest.SlidesOk(Resources, varPresentation, 3)
            If verifReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return verifReadyState
            End If

        Catch ex As Exceptions.WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim VarLocalException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            VarLocalException.ErrorNumber = CInt(enuExceptionNumber.AU2x5104_PreTest_Error)
            Trace.TraceError("Error : " & VarLocalException.ToString)
            FinTrace(Me.GetType().ToString(), "PreTest")
            Throw VarLocalException
        Finally
            'desalloue les variables
            varPresentation = Nothing
        End Try

        FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType().ToString(), "Test")
        ' A fresh Result is created on every call, so nothing from an earlier run carries into
        ' this one.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Dim VarDocumentWindow As DocumentWindow = Nothing

        Try

            'Recuperation de la vue active
            Try
                ' A COMException here, for instance when no document window is open, is graded
                ' with Html_Response_B rather than treated as an error, and Score is not set on
                ' this path.
                VarDocumentWindow = My.Component.ApplicationManager.Application().ActiveWindow()
            Catch ex As System.Runtime.InteropServices.COMException
                result.Message = Resources.GetStringValue("Html_Response_B")
                FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                ' Ok means the grading ran; the outcome for the trainee is carried in result, not
                ' in the ready state.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End Try

            'On teste si l'affichage est dans le mode "Normal"
            If VarDocumentWindow.ViewType <> PpViewType.ppViewNormal Then
                ' Reached when the view is not Normal. The view is checked before the zoom, so
                ' such a window gets Html_Response_B whatever its zoom is.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Teste si le zoom est bien celui attendu
            If My.Component.ApplicationManager.Application.ActiveWindow.View.Zoom <> CInt(Resources.GetStringValue("Var_ZoomPane")) Then
                ' Reached when the zoom differs from Var_ZoomPane. For example, if that resource
                ' held "75" and the window showed 100, CInt gives 75, 100 <> 75, and the score is
                ' 0 with Html_Response_A. A resource value that is not a number makes CInt throw,
                ' which surfaces as Test_Error.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full score only when both the Normal view and the expected zoom were found.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Exceptions.WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim VarLocalException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            VarLocalException.ErrorNumber = CInt(enuExceptionNumber.AU2x5104_Test_Error)
            Trace.TraceError("Error : " & VarLocalException.ToString)
            FinTrace(Me.GetType().ToString(), "Test")
            Throw VarLocalException
        Finally
            'desalloue les variables
            VarDocumentWindow = Nothing

        End Try

        FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' Every grading outcome returns Ok; only exceptions signal a failure of this phase.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)


    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim verifReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            verifReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If verifReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still triggers closing the files in the working
                ' and template folders. If that close fails, its state is returned; otherwise the
                ' original None state is.
                If verifReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim verifCloseState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If verifCloseState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return verifCloseState
                    End If
                End If
                FinTrace(Me.GetType().ToString(), "TestComplete")
                Return verifReadyState
            End If

            'On restore les parametres de l'application avant toutes choses
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Presentation settings were restored just above, while the working file is still
            ' open. Application settings wait until the other files are closed too. The value 1 is
            ' passed as given.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Ferme tout fichier restant ouvert.
            verifReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If verifReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "TestComplete")
                Return verifReadyState
            End If

            'On restore les parametres de l'application avant toutes choses
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Ferme la fenêtre active (qui est en principe la maquette Powerpoint)
            verifReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' A second folder-wide close runs after the application settings are restored and
            ' covers any file still open from the destination or template folders.
            If verifReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "TestComplete")
                Return verifReadyState
            End If

            'Finalisation de l'AU
            verifReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If verifReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "TestComplete")
                Return verifReadyState
            End If

        Catch ex As Exceptions.WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim VarLocalException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            VarLocalException.ErrorNumber = CInt(enuExceptionNumber.AU2x5104_TestComplete_Error)
            Trace.TraceError("Error : " & VarLocalException.ToString)
            FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw VarLocalException
        End Try
        FinTrace(Me.GetType().ToString(), "TestComplete")
        ' The base implementation runs only when every step above returned Ok.
        Return MyBase.TestComplete()
    End Function


#End Region

    ''' <summary>
    ''' One number per phase, consecutive in lifecycle order. Each is assigned to ErrorNumber only
    ''' when an unexpected exception is wrapped; a rethrown WindowsApplicationException keeps its
    ''' own number.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x5104_PreInit_Error = 2213972
        AU2x5104_Init_Error = 2213973
        AU2x5104_InitComplete_Error = 2213974
        AU2x5104_PreTest_Error = 2213975
        AU2x5104_Test_Error = 2213976
        AU2x5104_TestComplete_Error = 2213977
    End Enum

End Class
