' Runs one PowerPoint exercise through six phases that grade whether the learner has marked a
' working copy of a presentation as final. PreInit checks that the application is ready and
' captures user parameters into pioUserParameters, so it must run before Init and TestComplete,
' which both read that field. Init copies the source file into the personal folder and opens it,
' and PreTest later finds the open presentation at that same folder and destination name. Test
' scores the active presentation, and TestComplete restores the parameters and closes files. In
' every phase a non-Ok ReadyState from a helper ends the phase early and is passed back unchanged.
Option Explicit On

Imports System.Diagnostics
Imports System.Reflection
Imports Jalralor.Editions.Common.Exceptions
Imports __Client_ = Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports __Interfaces_ = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports __AssignedUnit_ = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports __Component_ = Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports __Res_ = Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager
Imports userParam = Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.UserParameters
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component


''' <summary>
''' Each phase override either returns a helper's non-Ok state or falls through to the base
''' implementation, so the base class has the last word when every step succeeds.
''' </summary>
Friend Class AU2x5611
    Inherits AssignedUnitModel

#Region "Variables privées"
    ''' <summary>
    ''' Written only by PreInit; Init and TestComplete read it, so calling them before PreInit hands
    ''' Nothing to the presentation save and restore helpers.
    ''' </summary>
    Private pioUserParameters As userParam
#End Region


#Region "Propriétés"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
#End Region

#Region "Overiddes"

    ''' <summary>
    ''' Gives a typed view of the inherited pioPaths field, and the setter writes the same field, so
    ''' the base class and this unit share one paths object.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Each phase has its own error number, stamped only on exceptions that this class wraps;
    ''' exceptions that are already WindowsApplicationException keep whatever number they carry.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5611_PreInit_Error = 2214549
        AU2x5611_Init_Error = 2214550
        AU2x5611_InitComplete_Error = 2214551
        AU2x5611_PreTest_Error = 2214552
        AU2x5611_Test_Error = 2214553
        AU2x5611_TestComplete_Error = 2214554
    End Enum

#Region "PreInit"

    ''' <summary>
    ''' The checks run in a fixed order (unit setup, application installed, dialog box closed), and
    ''' the first non-Ok state is returned at once, so later steps and the base PreInit are skipped.
    ''' </summary>
    Public Overrides Function PreInit() As __AssignedUnit_.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Dim general As __AssignedUnit_.ReadyState
        ' Any exception other than WindowsApplicationException is wrapped with this phase's number
        ' and logged through Trace.TraceError before it is thrown again.
        Try

            '------------------------------------------------------
            ' récupération du code du module  
            '------------------------------------------------------
            general = My.Component.PreInit.initAU(Me.Resources)
            If general.ReadyState <> __AssignedUnit_.ReadyState.EnuReadyState.Ok Then
                Return general
            End If


            '-----------------------------------------------------------------------------------------------
            ' test si application MSPOW non lancée  
            '-----------------------------------------------------------------------------------------------
            general = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If Not general.ReadyState = __AssignedUnit_.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return general
            End If


            '-----------------------------------------------------------------------------------------------
            '   test si la boite de dialogue important n'est pas ouverte pour la desactiver
            '-----------------------------------------------------------------------------------------------
            general = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If Not general.ReadyState = __AssignedUnit_.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return general
            End If
            ' Shared preparation runs only after all three checks have returned Ok.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths)


            '-----------------------------------------------------------------------------------------------
            ' sauvegarde de la config clien, et configuration pour l'unité
            '----------------------------------------------------------------------------------------------

            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)



        Catch ex As WindowsApplicationException

            '---- erreur métier ---
            '---- relance erreur ---
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original stack trace and error number of a business exception
            ' instead of wrapping it a second time.
            Throw

        Catch ex As Exception

            '---- erreur fonctionnelle ---
            Dim handledEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            handledEx.ErrorNumber = CInt(enuExceptionNumber.AU2x5611_PreInit_Error)
            Trace.TraceError("Error : " & handledEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw handledEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every check returned Ok and nothing threw; the returned state then
        ' comes from the base class.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' Copies the exercise file into the personal folder, opens that copy in PowerPoint, then
    ''' applies the unit's presentation settings using the parameters saved by PreInit.
    ''' </summary>
    Public Overrides Function Init() As __AssignedUnit_.ReadyState

        Dim actPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim obFolderInfos As __Component_.FolderInfos
        Dim obFileInfos As __Component_.FileInfos
        Try

            '-----------------------------------------------------------------------------------------------
            ' copy path of the file that contain the doc
            '-----------------------------------------------------------------------------------------------

            obFolderInfos = New __Component_.FolderInfos
            ' The source is the component's file folder and the destination is the learner's
            ' personal folder; PreTest rebuilds this same destination path to find the open
            ' presentation.
            obFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            obFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)

            ' Source and destination names come from resources, so the copy can be given a
            ' different name than the original; the same destination key is used to open it below.
            obFileInfos = New __Component_.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            obFolderInfos.FileInfosList.Add(obFileInfos)
            ' One FileInfos entry is added, so exactly one file is copied, and it is copied before
            ' the open call, which depends on the file being in the destination folder.
            __Component_.FileSystem.FileCopy(obFolderInfos, False)

            '-----------------------------------------------------------------------------------------------
            ' ouverture de la présentation
            '-----------------------------------------------------------------------------------------------

            My.Component.ApplicationManager.Application.Activate()
            ' Following the PowerPoint interop Open signature, the copy opens editable (ReadOnly
            ' false), under its own file name (Untitled false), and inside a visible window
            ' (WithWindow true).
            actPres = My.Component.ApplicationManager.Application.Presentations.Open( _
            IO.Path.GetFullPath(IO.Path.Combine(obFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), _
            Microsoft.Office.Core.MsoTriState.msoFalse, _
            Microsoft.Office.Core.MsoTriState.msoFalse, _
            Microsoft.Office.Core.MsoTriState.msoTrue)

            ' The window is maximized only when Open returned a presentation; otherwise the
            ' maximize step is skipped and the remaining steps still run.
            If Not actPres Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = _
                Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            '-----------------------------------------------------------------------------------------------
            ' modifs propres a l'unité de travail ; valeurs trés certainement dépendantes du contexte
            '-----------------------------------------------------------------------------------------------

            '-----------------------------
            ' sauve ses params
            '-----------------------------
            My.Component.Init.SaveParamPresentation(Me.pioUserParameters)


            '-----------------------------------------------------------------------------------------------
            ' premier jeu de modif perso à cette présentation en prévision du test
            '-----------------------------------------------------------------------------------------------

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.pioUserParameters)

        Catch ex As WindowsApplicationException

            '---- erreur métier ---
            '---- relance erreur ---
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            '---- erreur fonctionnelle ---
            Dim handledEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            handledEx.ErrorNumber = CInt(enuExceptionNumber.AU2x5611_Init_Error)
            Trace.TraceError("Error : " & handledEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw handledEx

        Finally

            ' libération de la mémoire 
            obFolderInfos = Nothing
            obFileInfos = Nothing
            ' Clearing the locals only drops the references held by this method; the presentation
            ' itself stays open for the later phases.
            actPres = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' As in PreInit, success hands the final state to the base class.
        Return MyBase.Init()
    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Puts the digital signatures pane into its hidden state and resets the save flag before the
    ''' component's final InitComplete tasks run.
    ''' </summary>
    Public Overrides Function InitComplete() As __AssignedUnit_.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Dim pressedMSO As Boolean


        Try

            '------------------------------------------------------------------------
            ' ouvrir ou fermer le volet document à signer automatiquement
            '------------------------------------------------------------------------

            pressedMSO = My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("FileViewDigitalSignatures")

            ' When the ribbon control is not pressed, the pane is shown and then hidden; when it
            ' is pressed, it is only hidden, so either way the pane ends up closed.
            If Not pressedMSO Then
                My.Component.ApplicationManager.Application.ActivePresentation.Signatures.ShowSignaturesPane = True
                My.Component.ApplicationManager.Application.ActivePresentation.Signatures.ShowSignaturesPane = False
            Else
                My.Component.ApplicationManager.Application.ActivePresentation.Signatures.ShowSignaturesPane = False
            End If

            '------------------------------------------------------------------------
            ' permettre la sauvegarde de la présentation (initialisation)
            '------------------------------------------------------------------------

            My.Component.InitComplete.testSave = False


            ' A non-Ok state from the final tasks is returned directly and skips the base
            ' InitComplete.
            Dim general As __AssignedUnit_.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If Not general.ReadyState = __AssignedUnit_.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return general
            End If


        Catch ex As WindowsApplicationException

            '---- erreur métier ---
            '---- relance erreur ---
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            '---- erreur fonctionnelle ---
            Dim handledEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            handledEx.ErrorNumber = CInt(enuExceptionNumber.AU2x5611_InitComplete_Error)
            Trace.TraceError("Error : " & handledEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw handledEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        ' Reached only when FinalTasks returned Ok.
        Return MyBase.InitComplete
    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' Confirms that PowerPoint and the expected presentation are active and carry the required tag
    ''' before Test reads ActivePresentation; each check stops the phase on its first non-Ok state.
    ''' </summary>
    Public Overrides Function PreTest() As __AssignedUnit_.ReadyState

        Dim actPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            '-----------------------------------------------------------------------------------------------
            ' Activation de l'application et de la bonne présentation
            '----------------------------------------------------------------------------------------------


            '-----------------------------------------------------------------------------------------------
            ' récupération du code du module  
            '------------------------------------------------------
            Dim general As __AssignedUnit_.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' CommonTasks runs before the application is activated, so a non-Ok result here leaves
            ' PowerPoint untouched.
            If Not general.ReadyState = __AssignedUnit_.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return general
            End If

            '-----------------------------------------------------------------------------------------------
            ' Activation de l'application MSPOW rendue active ( appartient au FRAMEWORK )     
            '-----------------------------------------------------------------------------------------------

            My.Component.ApplicationManager.Activate(False)

            '-----------------------------------------------------------------------------------------------
            ' Activation du doc rendu actif
            '-----------------------------------------------------------------------------------------------

            general = My.Component.PreTest.GetPresentation(Me.Resources, actPres, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' The path is built from the same personal folder and File_DestinationName_1 key that
            ' Init used, so it points to the copy that Init opened; actPres is then passed to the
            ' next two checks.
            If Not general.ReadyState = __AssignedUnit_.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return general
            End If

            ' Runs only after GetPresentation returned Ok, and checks the same actPres that
            ' GetPresentation was handed.
            general = My.Component.PreTest.IsPresentationActive(Me.Resources, actPres)
            If Not general.ReadyState = __AssignedUnit_.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return general
            End If

            '-----------------------------------------------------------------------------------------------
            ' vérification de présence du TAG EditeurCréateur dans le document actif
            '-----------------------------------------------------------------------------------------------

            general = My.Component.PreTest.TagOk(Me.Resources, actPres)
            ' The tag check comes last, so it only runs on a presentation that has already passed
            ' the activity check.
            If Not general.ReadyState = __AssignedUnit_.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return general
            End If


        Catch ex As WindowsApplicationException

            '---- erreur métier ---
            '---- relance erreur ---
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            '---- erreur fonctionnelle ---
            Dim handledEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            handledEx.ErrorNumber = CInt(enuExceptionNumber.AU2x5611_PreTest_Error)
            Trace.TraceError("Error : " & handledEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw handledEx

        Finally

            ' libération de la mémoire 
            actPres = Nothing

        End Try

        ' All four checks returned Ok, so the base PreTest decides the final state.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' The grade is returned through result, while the ReadyState return value reports only whether
    ''' the phase ran; both failing branches and the passing path return Ok.
    ''' </summary>
    Public Overrides Function Test(ByRef result As __Interfaces_.AssignedUnit.Result) As __AssignedUnit_.ReadyState

        Dim actPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim boResult As Boolean = False

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")


        ' A new Result object is assigned on every call, so a caller's earlier object is never
        ' reused.
        result = New __Interfaces_.AssignedUnit.Result()
        ' The grade is read from PowerPoint's active presentation, and PreTest is the phase that
        ' confirms the right presentation is active.
        actPres = My.Component.ApplicationManager.Application.ActivePresentation

        '----------------------------------------------------------------------------------------------- 
        ' test si le doc est non modifiable ( type FINAL ) 
        '----------------------------------------------------------------------------------------------- 

        Try

            ' A presentation that is not marked final fails first with response B, whatever its
            ' signatures are; for example, Final false with two signatures still gets response B.
            If actPres.Final = False Then

                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New __AssignedUnit_.ReadyState(__Client_.AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf actPres.Signatures.Count <> 0 Then

                ' The presentation is final but carries at least one signature, so it fails with
                ' response A; a final presentation with zero signatures falls through to the pass.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New __AssignedUnit_.ReadyState(__Client_.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The only passing case is Final true together with Signatures.Count equal to 0, which
            ' gives score 100 and the standard well-done message.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

            '-------------------------------------------------
            ' Erreur fonctionnelle = mauvais résultat
            '_______________________________________________ 

        Catch ex As WindowsApplicationException

            '---- erreur métier ---
            '---- relance erreur ---
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception

            '---- erreur fonctionnelle ---
            Dim handledEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ' An exception here is reported as a phase error under the Test number, not turned
            ' into a score of 0.
            handledEx.ErrorNumber = CInt(enuExceptionNumber.AU2x5611_Test_Error)
            Trace.TraceError("Error : " & handledEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw handledEx

        Finally
            actPres = Nothing
        End Try

        ' The passing path logs "Ok", while the failing branches log the key of the response they
        ' chose.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New __AssignedUnit_.ReadyState(__Client_.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Cleans up after grading: runs the common tasks, then restores the presentation settings from
    ''' pioUserParameters and closes the working file and any other files.
    ''' </summary>
    Public Overrides Function TestComplete() As __AssignedUnit_.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            '-----------------------------------------------------------------------------------------------
            ' tâches communes 
            '-----------------------------------------------------------------------------------------------

            Dim general As __AssignedUnit_.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A non-Ok state skips the restore and close steps below and is passed back to the
            ' caller.
            If Not general.ReadyState = __AssignedUnit_.ReadyState.EnuReadyState.Ok Then

                '-------------------------------------------------------------------------------------
                ' si pas ok, on doit fermer tous fichiers dans les dossiers CLIENT et FORMATION
                ' puis on sort.
                '-------------------------------------------------------------------------------------

                If general.ReadyState = __AssignedUnit_.ReadyState.EnuReadyState.None Then
                    ' fermeture de tous fichiers dans les dossiers CLIENT et FORMATION
                    Dim generalSub As __AssignedUnit_.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.FullPersonalPath(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    ' Only the None state triggers closing every file in the personal and template
                    ' folders; if that close fails, its own state is returned in place of the
                    ' original one.
                    If Not generalSub.ReadyState = __AssignedUnit_.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return generalSub
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Other non-Ok states, and None after a successful close, return the original
                ' CommonTasks state.
                Return general
            End If


            '-----------------------------------------------------------------------------------------------
            ' re - paramettrage initial des classes
            '-----------------------------------------------------------------------------------------------

            My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)


            '-----------------------------------------------------------------------------------------------
            ' ferme le document actif dans l'application MSPOW
            '-----------------------------------------------------------------------------------------------

            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            '-----------------------------------------------------------------------------------------------
            ' fermeture de tous fichiers dans les dossiers CLIENT et FORMATION, sauf document traité
            '-----------------------------------------------------------------------------------------------

            general = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Unlike the other phases, TestComplete returns the CloseOtherFiles state directly and
            ' does not call the base TestComplete.
            If Not general.ReadyState = __AssignedUnit_.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            End If
            Return general

        Catch ex As WindowsApplicationException

            '---- erreur métier ---
            '---- relance erreur ---
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            '---- erreur fonctionnelle ---
            Dim handledEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ' As in the other phases, exceptions that are not WindowsApplicationException are
            ' wrapped under this phase's own number and logged before they are thrown again.
            handledEx.ErrorNumber = CInt(enuExceptionNumber.AU2x5611_TestComplete_Error)
            Trace.TraceError("Error : " & handledEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw handledEx
        End Try

    End Function

#End Region

#End Region


End Class
