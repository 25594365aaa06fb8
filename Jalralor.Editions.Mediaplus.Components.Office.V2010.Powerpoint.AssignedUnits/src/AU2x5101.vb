' Drives one graded PowerPoint exercise through the plugin's phase sequence. PreInit checks the
' environment and saves the user's settings, Init opens a new maximized presentation, and
' InitComplete adds a first slide and sets a known window split. Test grades the user's change
' against that starting point, and TestComplete restores the settings and cleans up. Fields carry
' state from phase to phase: the saved parameters, the presentations already open, a start tag
' value and the exercise presentation's full name. Each phase returns a helper's non-Ok ReadyState
' at once, re-throws WindowsApplicationException unchanged, and wraps any other exception with its
' own error number.
#Region " Imports "

Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

#End Region

Friend Class AU2x5101
    Inherits AssignedUnitModel

#Region " Attributes "

    ''' <summary>
    ''' User settings captured in PreInit; Init and TestComplete read them, so PreInit must run
    ''' first.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Full names of the presentations that were already open when Init began, before the exercise
    ''' presentation was added; TestComplete hands this list to CloseNewFilesCreated.
    ''' </summary>
    Private oListPresentation As New List(Of String)
    ''' <summary>
    ''' Value returned by InitComplete's tagging step; Test recomputes it on the same presentation,
    ''' and any difference fails the exercise.
    ''' </summary>
    Private iStartTag As Integer
    ''' <summary>
    ''' Full name of the presentation built in InitComplete, read after the slide is added; Test
    ''' uses it to recognise both the active presentation and its window.
    ''' </summary>
    Private sPresentationName As String = ""

#End Region

#Region " Properties "

    ''' <summary>Identifiant de l'unité assignée concrete</summary>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths so callers get the component's own Paths type; CType throws if
    ''' pioPaths holds an object that cannot be converted.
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

#Region " Pre Init "

    ''' <summary>Pré-initialisation de l'unité assignée</summary>
    ''' <returns>Retourne le statut d'execution</returns>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        ' The checks run in a fixed order: component setup, PowerPoint installed, no open dialog
        ' box. The first non-Ok result is returned, and nothing is closed or saved before all
        ' three pass.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' The user's application settings are saved only after CommonTasks has prepared
        ' PowerPoint, and pioUserParameters stays Nothing if an earlier check returns.
        Try

            ' init
            Dim oResult As ReadyState = My.Component.PreInit.initAU(Resources)
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                Return oResult
            End If

            ' Verif la présence de PowerPoint
            oResult = My.Component.PreInit.isApplicationInstalled(Resources)
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oResult
            End If

            ' Verif si la boite de dialogue est fermée
            oResult = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oResult
            End If

            ' Fermer toutes les presentations
            ' deplacer toutes les fenetres powerpoint
            ' supprimer tous les fichiers
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            ' Sauvegarder les parametres du user
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Return MyBase.PreInit()

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Plain Throw keeps the original stack trace of an exception already carrying a plugin
            ' error number.
            Throw

        Catch ex As Exception

            ' Any other exception is wrapped with the class name and this phase's error number,
            ' logged, and thrown to the caller.
            Dim oException As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5101_PreInit_Error

            Trace.TraceError("Error : " & oException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oException

        End Try

    End Function

#End Region

#Region " Init "

    ''' <summary>Initialisation de l'unité assignée</summary>
    ''' <returns>Retourne le statut d'execution</returns>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        ' Opens the exercise presentation and saves its settings; this phase has no early non-Ok
        ' return, so it either succeeds through MyBase.Init or throws.
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oFoldersInfo As Base.Component.FolderInfos
        Dim oFileInfos As Base.Component.FileInfos

        Try

            oFoldersInfo = New Base.Component.FolderInfos
            oFoldersInfo.SourceFolder = Paths.SourceFilePath
            oFoldersInfo.DestinationFolder = Paths(Resources)

            ' CErate List of files opened
            For Each oPpt As Microsoft.Office.Interop.PowerPoint.Presentation In ApplicationManager.Application.Presentations

                ' The list is filled before Presentations.Add, so it holds only the files that
                ' existed beforehand, not the exercise presentation.
                oListPresentation.Add(oPpt.FullName)

            Next

            ' PowerPoint is brought to the front before the presentation is created, so the new
            ' window becomes the ActiveWindow read on the next lines.
            ApplicationManager.Application.Activate()

            ' create a new presentation
            oPresentation = ApplicationManager.Application.Presentations.Add(Microsoft.Office.Core.MsoTriState.msoTrue)

            ' set window state to maximized
            If Not oPresentation Is Nothing Then
                ' Passing msoTrue to Presentations.Add opens the presentation in a window, which
                ' is the window maximized here.
                ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Sauvegarde des paramètres de l'utilisateur
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ' Taches finales
            ' copier tous les fichiers
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            Dim oException As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " _
                & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5101_Init_Error

            Trace.TraceError("Error : " & oException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oException

        Finally

            oFoldersInfo = Nothing
            oFileInfos = Nothing
            oPresentation = Nothing

        End Try

        ' Reached only when the Try block completes; every failure path above leaves by throwing.
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region " Init Complete "

    ''' <summary>Finalisation de l'initialisation de l'unité assignée</summary>
    ''' <returns>Retourne le statut d'execution</returns>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        ' Works on the presentation left active by Init; InitComplete assumes that window is still
        ' the active one.
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            oPresentation = ApplicationManager.Application.ActivePresentation

            ' The PpSlideLayout value is passed to CustomLayouts.Item, which takes a position, so
            ' the layout at that index in the master is used.
            oLayout = ApplicationManager.Application.ActiveWindow.Presentation.SlideMaster.CustomLayouts.Item(Microsoft.Office.Interop.PowerPoint.PpSlideLayout.ppLayoutTitle)

            ' ajout une slide
            ApplicationManager.Application.ActiveWindow.Presentation.Slides.AddSlide(1, oLayout)

            ' The name is read after AddSlide, from the active presentation, so Test compares
            ' against the presentation holding the added slide.
            sPresentationName = ApplicationManager.Application.ActivePresentation.FullName

            ' These two split values are the baseline Test checks: the exercise counts as done
            ' only when both have been changed.
            ApplicationManager.Application.ActiveWindow.SplitHorizontal = 0
            ApplicationManager.Application.ActiveWindow.SplitVertical = 100
            ApplicationManager.Application.ActiveWindow.Activate()

            ' The tagging result is stored before testSave is reset and before FinalTasks, and
            ' Test later compares its own tag value with it.
            iStartTag = My.Component.InitComplete.CommonTasks(oPresentation)
            My.Component.InitComplete.testSave = False

            ' init complete
            Dim oResult As ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oResult
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            Dim oException As New WindowsApplicationException _
                ("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5101_InitComplete_Error

            Trace.TraceError("Error : " & oException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oException

        Finally

            oPresentation = Nothing
            oLayout = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

#Region " PreTest "

    ''' <summary>Pré-test de l’unité assignée</summary>
    ''' <returns>Retourne le statut d'execution</returns>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        ' Lets the shared pre-test checks stop the run before the application is activated.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim oResult As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            ApplicationManager.Activate(False)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim oException As New WindowsApplicationException _
                ("Une erreur est survenue durant la phase de pré-test de la classe : " _
                & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5101_PreTest_Error

            Trace.TraceError("Error : " & oException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

#End Region

#Region " Test "

    ''' <summary>Test de l'unité assignée</summary>
    ''' <param name="result">Resultat de la correction</param>
    ''' <returns>Retourne le statut d'execution</returns>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        ' bDrop becomes True only when a window of the exercise presentation has both split values
        ' changed.
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oTag As New Tools.Tag
        Dim iEndTag As Integer
        Dim bDrop As Boolean = False

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A new Result is always assigned, so the caller gets a score and message on every return
        ' path that does not throw.
        result = New Interfaces.AssignedUnit.Result

        Try
            ' The checks run in order, and the first failing one sets score 0 with its message
            ' key. Its ReadyState is still Ok, because a wrong answer is a graded outcome, not an
            ' error.
            If ApplicationManager.Application.Presentations.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            oPresentation = ApplicationManager.Application.ActivePresentation

            ' Case-insensitive comparison; a different active presentation, including a renamed or
            ' saved-as copy, gets Html_Response_A.
            If oPresentation.FullName.ToLower <> sPresentationName.ToLower Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Tag de la présentation
            iEndTag = oTag.TagPresentationSlides(oPresentation)

            ' Any change in the tag value gives Html_Response_A, the same key as the
            ' wrong-presentation case.
            If Not iStartTag = iEndTag Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Windows is 1-based. A window matches when its caption contains the saved full name
            ' in any case, and the loop stops at the first matching window whose splits both
            ' changed.
            For i As Integer = 1 To ApplicationManager.Application.Windows.Count
                If ApplicationManager.Application.Windows(i).Caption.ToLower.IndexOf(sPresentationName.ToLower) <> -1 Then
                    ' VB's Not binds tighter than And, so both conditions must hold. For example,
                    ' SplitHorizontal 30 with SplitVertical still 100 does not count, while 30 and
                    ' 70 does.
                    If Not ApplicationManager.Application.Windows(i).SplitHorizontal = 0 And Not ApplicationManager.Application.Windows(i).SplitVertical = 100 Then
                        bDrop = True
                        ' The matching window is activated before grading ends, so it is the
                        ' active window afterwards.
                        ApplicationManager.Application.Windows(i).Activate()
                        Exit For
                    End If
                End If
            Next

            If Not bDrop Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when every check passed; the last return then reports Ok with this full
            ' score.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception

            Dim oException As New WindowsApplicationException _
                ("Une erreur est survenue durant la phase du test de la classe : " _
                & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5101_Test_Error

            Trace.TraceError("Error : " & oException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oException

        Finally

            oPresentation = Nothing
            oTag = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region " Test Complete "

    ''' <summary>Finalisation de la correction</summary>
    ''' <returns>Retourne le statut d'exécution</returns>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        ' Restores the user's environment in order. The presentation settings are restored and the
        ' new files closed before the other files, then the application settings, then the folder
        ' cleanup and FinalTasks. Each step's non-Ok result ends the phase.
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim oResult As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' Any state other than Launch ends TestComplete here, without restoring the user's
            ' settings. Only an Error state also empties the Jalralor folders.
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then

                ' si c'est une erreur on nettoie, sinon on sort
                If oResult.ReadyState = ReadyState.EnuReadyState.None Then

                    ' When CommonTasks reports None, the Jalralor and template folders are emptied
                    ' before returning, and a failed cleanup returns its own state instead of
                    ' CommonTasks' state.
                    Dim oResultClean As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If Not oResultClean.ReadyState = ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oResultClean
                    End If

                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If

            ' Restaure les paramètres de l'utilisateur
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' ferme tous les nouveaux fichiers créés
            My.Component.TestComplete.CloseNewFilesCreated(oListPresentation)

            ' ferme tous les autres fichiers
            oResult = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If

            ' Restaure les paramètres de l'utilisateur
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' supprime tous les fichiers des dossiers jalralor
            oResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If

            ' Taches finales
            ' deplace et supprime les fichiers
            oResult = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim oException As New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase du testcomplete de la classe : " _
                    & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x5101_TestComplete_Error
            Trace.TraceError("Error : " & oException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when all cleanup steps returned Ok.
        Return MyBase.TestComplete()

    End Function

#End Region

#Region " Enumerations "

    ''' <summary>
    ''' Internal numbers for output error
    ''' </summary>
    Friend Enum enuExceptionNumber

        ''' <summary>
        ''' Each phase's catch-all handler stamps its own value on the wrapped exception, so the
        ''' logged error number identifies the failing phase.
        ''' </summary>
        AU2x5101_PreInit_Error = 2213939
        AU2x5101_Init_Error = 2213940
        AU2x5101_InitComplete_Error = 2213941

        AU2x5101_PreTest_Error = 2213942
        AU2x5101_Test_Error = 2213943
        AU2x5101_TestComplete_Error = 2213944

    End Enum

#End Region


End Class
