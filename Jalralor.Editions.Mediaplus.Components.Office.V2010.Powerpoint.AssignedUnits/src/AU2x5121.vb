' Drives one PowerPoint exercise step through the lifecycle that AssignedUnitModel calls. PreInit
' checks the application and saves user settings, and Init records the presentations already open
' and creates a new maximized one. InitComplete stores that presentation's name and adds a title
' slide, PreTest checks the presentation is still open and active, Test scores it by its theme
' name, and TestComplete restores settings and closes files. State passes between phases through
' instance fields: the saved user parameters, the recorded presentation name and the list of
' presentations open before Init. The phases therefore must run in that order on the same
' instance. Every method traces its entry, rethrows WindowsApplicationException as is and wraps
' any other exception with its own number from enuExceptionNumber.
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Core

Imports _pptApp = Microsoft.Office.Interop.PowerPoint.Application
Imports _pptPres = Microsoft.Office.Interop.PowerPoint.Presentation


Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms

Imports System.Windows.Forms
Imports PPT = Microsoft.Office.Interop.PowerPoint
Class AU2x5121
    Inherits AssignedUnitModel


    ''' <summary>
    ''' Settings returned by SaveParamApplication in PreInit. Init passes them to
    ''' SaveParamPresentation and FinalTasks, and TestComplete hands them to both restore calls, so
    ''' they stay Nothing if PreInit stopped early.
    ''' </summary>
    Dim pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Name of the active presentation, read in InitComplete; empty until then.
    ''' </summary>
    Dim sPresentationName As String = ""
    ''' <summary>
    ''' Name that IsPresentationActive looks for: sPresentationName, plus a compatibility-mode
    ''' suffix when InitComplete found one in the FullName.
    ''' </summary>
    Dim sPresentationFullName As String = ""
    ''' <summary>
    ''' FullName of each presentation open before Init creates its own, later passed to
    ''' CloseNewFilesCreated. Entries are only ever appended, never cleared, so a second Init on the
    ''' same instance adds them again.
    ''' </summary>
    Dim oListPresentation As New List(Of String)

    '_____________________________________________________________________________________
    '' Protmer l'utilisation de la propriété : Paths (typage dans l'objet composant)
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths
        Get
            ' Shadows the base Paths with the component's typed Paths class; both accessors read
            ' and write pioPaths directly.
            Return pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property
    '_____________________________________________________________________________________
    ' Implémentation de la méthode override PreInit
    ' Précise la pré-initialisation de la classe
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState


        ' Runs three gate checks in order: initAU, isApplicationInstalled, then IsDialogBoxClosed.
        ' The first non-Ok state is returned unchanged so the caller can act on it. Only when all
        ' three pass does it run the common tasks, save the application settings and defer to the
        ' base PreInit.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try

            Dim oReadyState As Base.AssignedUnit.ReadyState

            oReadyState = My.Component.PreInit.initAU(Resources)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return oReadyState
            End If

            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If

            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If

            ' The settings saved right after CommonTasks are the ones TestComplete hands back to
            ' RestoreParamApplication.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException already carries its own error number, so the bare
            ' Throw passes it on unchanged with its stack trace instead of wrapping it.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with this phase's number from enuExceptionNumber and
            ' logged before being thrown; the later methods repeat this pattern with their own
            ' numbers.
            Dim e As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU2x5121_PreInit_Error
            Trace.TraceError("Error : " & e.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw e

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' The base PreInit supplies the final state once every check here has passed.
        Return MyBase.PreInit()


    End Function
    '_____________________________________________________________________________________
    ' Implémentation de la méthode override Init
    ' Précise l'initialisation de la classe
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        Dim oFileInfos As Base.Component.FileInfos
        Dim oFolderInfos As Base.Component.FolderInfos
        Dim pptPresentation As _pptPres = Nothing

        ' Snapshots the open presentations, creates a new presentation in a window and maximizes
        ' it, then saves presentation settings into pioUserParameters and runs the final tasks.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try

            oFolderInfos = New Base.Component.FolderInfos

            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)


            'Récupération des présentations ouvertes
            For Each pres As PPT.Presentation In My.Component.ApplicationManager.Application.Presentations
                ' Recorded before the Add below, so the list holds only presentations that existed
                ' before this step.
                oListPresentation.Add(pres.FullName)
            Next


            ' Brings PowerPoint forward before the new presentation is created.
            My.Component.ApplicationManager.Application.Activate()

            ''' Création du fichier
            pptPresentation = My.Component.ApplicationManager.Application.Presentations.Add(MsoTriState.msoTrue)

            ' msoTrue asks Add to open the new presentation in a window. The window maximized is
            ' whatever ActiveWindow is after Add, and this is skipped when Add returned Nothing.
            If (pptPresentation IsNot Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PPT.PpWindowState.ppWindowMaximized
            End If

            ''' Sauvegarde des paramètres relatifs à la présentation
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            ''' Tâches finales
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)


        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim e As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU2x5121_Init_Error
            Trace.TraceError("Error : " & e.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw e

        Finally
            ' The Finally drops the local references whether or not an error occurred.
            oFolderInfos = Nothing
            oFileInfos = Nothing

            pptPresentation = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()

    End Function
    '_____________________________________________________________________________________
    ' Implémentation de la méthode override InitComplete
    ' Précise l'initialisation complémentaire de la classe
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        Dim oCustomLayout As PPT.CustomLayout

        ' Records the new presentation's name for the later checks and inserts one slide as slide
        ' 1. It then runs the common tasks on the active presentation and returns early if
        ' FinalTasks reports a non-Ok state.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try

            Dim oReadyState As Base.AssignedUnit.ReadyState

            ' Takes the active presentation to be the one Init just created.
            sPresentationName = My.Component.ApplicationManager.Application.ActivePresentation.Name

            'Stockage yu nom de la présentation pour la fermeture plus tard
            If (My.Component.ApplicationManager.Application.ActivePresentation.FullName.IndexOf(Resources.GetStringValue("CompatibilityMode")) <> -1) Then
                ' Example: if Name is Presentation1 and the FullName contains the
                ' CompatibilityMode resource text X, the stored name becomes "Presentation1 X".
                ' The plain resource is tried before the _US one, and when neither appears the
                ' name is kept as is.
                sPresentationFullName = sPresentationName & " " & Resources.GetStringValue("CompatibilityMode")
            ElseIf (My.Component.ApplicationManager.Application.ActivePresentation.FullName.IndexOf(Resources.GetStringValue("CompatibilityMode_US")) <> -1) Then
                sPresentationFullName = sPresentationName & " " & Resources.GetStringValue("CompatibilityMode_US")
            Else
                sPresentationFullName = sPresentationName
            End If


            ''' On créé une nouvelle planche
            oCustomLayout = My.Component.ApplicationManager.Application.ActiveWindow.Presentation.SlideMaster.CustomLayouts(PPT.PpSlideLayout.ppLayoutTitle)
            ' The layout is the slide master's CustomLayouts entry at the index given by the
            ' numeric value of ppLayoutTitle.
            My.Component.ApplicationManager.Application.ActivePresentation.Slides.AddSlide(1, oCustomLayout)

            My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

            ' Reset to False on every InitComplete, before FinalTasks runs.
            My.Component.InitComplete.testSave = False

            oReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return oReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim e As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU2x5121_InitComplete_Error
            Trace.TraceError("Error : " & e.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw e

        Finally

            oCustomLayout = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function
    ''' <summary>
    ''' Implémentation de la méthode override PreTest
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        Dim pptPresentation As PPT.Presentation = Nothing

        ' Gates Test with three checks: the common checks, then IsPresentationActive, then
        ' SlidesOk with 1 as its last argument. IsPresentationActive also returns the matching
        ' presentation through its ByRef argument, which SlidesOk receives. The first non-Ok state
        ' is returned so the caller can show its dialog and wait.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try

            Dim oReadyState As Base.AssignedUnit.ReadyState

            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            My.Component.ApplicationManager.Activate(False)

            ' When this check is Ok, a matching active presentation was found and stored in
            ' pptPresentation, so SlidesOk only ever runs with that presentation.
            oReadyState = Me.IsPresentationActive(pptPresentation)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.SlidesOk(Resources, pptPresentation, 1)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim e As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU2x5121_PreTest_Error
            Trace.TraceError("Error : " & e.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw e
        Finally
            pptPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function
    ''' <summary>
    ''' Implémentation de la méthode Override Test
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        Dim pptPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        ' Scores the active presentation: 0 with Html_Response_A when its TemplateName differs
        ' from the Var_ThemeName resource, otherwise 100 with the well-done message. Both outcomes
        ' return Ok, so the score alone carries pass or fail.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' result is replaced first, so the caller never keeps a previous value even if a later
        ' line throws.
        result = New Interfaces.AssignedUnit.Result

        ' Read outside the Try, so an exception raised by this access reaches the caller without
        ' the wrapping below.
        pptPresentation = My.Component.ApplicationManager.Application.ActivePresentation


        Try
            If (pptPresentation.TemplateName <> Resources.GetStringValue("Var_ThemeName")) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim e As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU2x5121_Test_Error
            Trace.TraceError("Error : " & e.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw e
        Finally
            pptPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
    ''' <summary>
    ''' Rend valide le point si la présentation est sauvegardée au bon endroit
    ''' </summary>
    ''' <param name="oPresentation"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsPresentationActive(ByRef oPresentation As _pptPres) As Base.AssignedUnit.ReadyState
        ' Looks among the open presentations for the name stored in sPresentationFullName and
        ' returns Ok only when a match is the active presentation. Otherwise it returns
        ' ShowDialogAndWaitForManualAction with a warning box. The box shows General_Message_C
        ' when nothing matched and General_Message_A when a match exists but none is active.
        Dim iCpt As Integer
        Dim bSavedAndActive As Boolean
        Dim bSaved As Boolean
        Dim mcMessageBoxContent As New MessageBoxContent


        bSavedAndActive = False
        bSaved = False

        TraceHelp.DebutTrace(Me.GetType().ToString(), "IsPresentationActive")
        Try

            ' PowerPoint collections are 1-based, hence 1 To Count. With no presentation open the
            ' body never runs, giving the not-found case.
            For iCpt = 1 To My.Component.ApplicationManager.Application.Presentations.Count
                ' Both sides are lowercased, so "PRESENTATION1" matches a stored "Presentation1".
                If (My.Component.ApplicationManager.Application.Presentations.Item(iCpt).FullName.ToLower() = sPresentationFullName.ToLower()) Then
                    bSaved = True

                    ' oPresentation is set on every match, so when several match and none is
                    ' active it ends on the last one. The loop stops at the first match that is
                    ' active.
                    oPresentation = My.Component.ApplicationManager.Application.Presentations.Item(iCpt)

                    If My.Component.ApplicationManager.Application.Presentations.Item(iCpt) Is My.Component.ApplicationManager.Application.ActivePresentation Then
                        bSavedAndActive = True
                        Exit For
                    End If
                End If
            Next iCpt


            ' La planche n'est pas sauvegardée au bon endroit (ou  pas sauvegardée :) )
            If (Not bSavedAndActive) Or (Not bSaved) Then
                ' bSavedAndActive is only ever set along with bSaved, so this block runs exactly
                ' when no active match was found.
                With mcMessageBoxContent
                    If Not bSaved Then
                        .Message = Resources.GetStringValue("General_Message_C")
                    Else
                        .Message = Resources.GetStringValue("General_Message_A")
                    End If

                    .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                End With
                ' Both branches return the same state with the box filled above; they differ only
                ' in message and trace tag.
                If Not bSaved Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "IsPresentationActive", "General_Message_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, mcMessageBoxContent)
                Else
                    TraceHelp.FinTrace(Me.GetType().ToString(), "IsPresentationActive", "General_Message_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, mcMessageBoxContent)
                End If
            End If

            TraceHelp.FinTrace(Me.GetType().ToString(), "IsPresentationActive", "Ok")

            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "IsPresentationActive")
            Throw
        Catch ex As Exception
            Dim e As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fonction IsPresentationActive du point AU2x4121", ex)
            e.ErrorNumber = enuExceptionNumber.AU2x5121_IsPresentationActive_Error
            Trace.TraceError("Error : " & e.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "IsPresentationActive")
            Throw e
        End Try

    End Function
    '' <summary>
    '' Implémentation de la méthode override TestComplete()
    '' </summary>
    '' <returns></returns>
    '' <remarks></remarks>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        ' Cleans up after the test. When the common tasks report a non-Ok state, that state is
        ' returned, after first closing the files in the Jalralor folders if the state is None.
        ' Otherwise it restores presentation settings, calls CloseNewFilesCreated and
        ' CloseOtherFiles, and restores application settings. It then closes the Jalralor folder
        ' files and runs the final tasks, stopping at the first non-Ok step.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try

            Dim oReadyState As Base.AssignedUnit.ReadyState

            'Tâches communes finales
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                ' With None the folder files are still closed, and a non-Ok result from that close
                ' is returned in place of None.
                If (oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then

                    'On ferme tous les fichiers des répertoires Jalralor
                    Dim oReadyState2 As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If (oReadyState2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return oReadyState2
                    End If

                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            'Restauration des paramètres de présentation
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Uses the list filled in Init and pioUserParameters from PreInit. On an instance that
            ' never ran those phases the list is empty and the parameters are Nothing.
            My.Component.TestComplete.CloseNewFilesCreated(oListPresentation)

            'On ferme toutes les autres présentations ouvertes
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            'Restauration des paramètres d'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'On ferme tous les fichiers des répertoires Jalralor
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            ' FinalTasks runs only after every earlier cleanup step returned Ok.
            oReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim e As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU2x5121_TestComplete_Error
            Trace.TraceError("Error : " & e.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        ' Reached only when every cleanup step returned Ok; the base TestComplete gives the final
        ' state.
        Return MyBase.TestComplete

    End Function
    '' <summary>
    '' Propriété contenant le GUID de la classe
    '' </summary>
    '' <value></value>
    '' <returns></returns>
    '' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get


        End Get
    End Property


    'Numéro des exceptions utilisé dans cette classe
    '' <summary>
    '' Liste des numéros d'erreurs utilisées dans cet objet exécutable
    '' </summary>
    '' <remarks></remarks>
    Friend Enum enuExceptionNumber

        ''' <summary>
        ''' One code per method, each assigned as ErrorNumber by that method's catch for exceptions
        ''' that are not already WindowsApplicationException.
        ''' </summary>
        AU2x5121_PreInit_Error = 2214096

        AU2x5121_Init_Error = 2214097

        AU2x5121_InitComplete_Error = 2214098

        AU2x5121_PreTest_Error = 2214099

        AU2x5121_Test_Error = 2214100

        AU2x5121_TestComplete_Error = 2214101

        AU2x5121_IsPresentationActive_Error = 2214102

    End Enum


End Class
