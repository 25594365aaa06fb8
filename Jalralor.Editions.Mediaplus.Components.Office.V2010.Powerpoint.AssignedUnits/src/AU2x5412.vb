Option Explicit On

Imports System.Globalization

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Common

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component

Imports Microsoft.Office
Imports Microsoft.Office.Interop.PowerPoint


''' <summary>
''' Grading unit for one exercise. It copies and opens the practice file, tags shapes on slide
''' 2, checks that the learner kept slides and tagged shapes, scores one shape's position, and
''' then restores settings. Later phases rely on pioUserParameters saved in PreInit.
''' </summary>
Friend Class AU2x5412
    Inherits AssignedUnitModel

#Region " Déclaration "

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, then passed to SaveParamPresentation and
    ''' FinalTasks in Init and to both Restore calls in TestComplete. PreInit must finish its
    ''' save before the later phases run, otherwise they are handed Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#Region " ENUM "

    ''' <summary>
    ''' The IDs for this class stay within 2214373 to 2214379. A new member must take a free
    ''' value in that range so event log entries still map back to this class.
    ''' </summary>
    Friend Enum enuExceptionNumber
        'Windows EventLog ID mini de la plage de numéros d'erreurs réservée à cette classe :	2214373
        'Windows EventLog ID maxi:									2214379

        ''' <summary>
        ''' Windows EventLog ID de la gestion d'erreur de la méthode Sub PreInit
        ''' </summary>
        ''' <remarks></remarks>
        AU2x5412_PreInit_Error = 2214373
        ''' <summary>
        ''' Windows EventLog ID de la gestion d'erreur de la méthode Sub Init
        ''' </summary>
        ''' <remarks></remarks>
        AU2x5412_Init_Error = 2214374
        ''' <summary>
        ''' Windows EventLog ID de la gestion d'erreur de la méthode Sub InitComplete
        ''' </summary>
        ''' <remarks></remarks>
        AU2x5412_InitComplete_Error = 2214376
        ''' <summary>
        ''' Windows EventLog ID de la gestion d'erreur de la méthode Sub PreTest
        ''' </summary>
        ''' <remarks></remarks>
        AU2x5412_PreTest_Error = 2214377
        ''' <summary>
        ''' Windows EventLog ID de la gestion d'erreur de la méthode Sub Test
        ''' </summary>
        ''' <remarks></remarks>
        AU2x5412_Test_Error = 2214378
        ''' <summary>
        ''' Windows EventLog ID de la gestion d'erreur de la méthode Sub TestComplete
        ''' </summary>
        ''' <remarks></remarks>
        AU2x5412_TestComplete_Error = 2214379
    End Enum

#End Region

#End Region

#Region " PROPERTIES "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Guid = System.Guid.Empty

        End Get
    End Property
    ''' <summary>
    ''' Supplies the source and destination folders for the copy in Init, and the destination
    ''' and template paths used by PreTest and TestComplete.
    ''' </summary>
    Protected Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " PREINIT "

    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim loReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Try
            ' Each check returns its first non-Ok state. Application settings are saved only
            ' after all three checks pass, so an early return leaves pioUserParameters unset.
            loReadyState = My.Component.PreInit.initAU(Resources)
            If (loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return loReadyState
            End If

            loReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If (loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return loReadyState
            End If

            loReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If (loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return loReadyState
            End If

            'Lance les tâches communes.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            'Sauvegarder les paramètres utilisateur de l'application.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ChoEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' Already carries its own ErrorNumber, so it is rethrown as is rather than
            ' wrapped. Every phase below follows the same pattern.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped once with this phase's ID and logged, so this
            ' method only ever throws WindowsApplicationException.
            Dim appliExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            appliExcept.ErrorNumber = enuExceptionNumber.AU2x5412_PreInit_Error
            Trace.TraceError("Error : " & appliExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw appliExcept
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        'pas de code nécessaire.
        Return MyBase.PreInit()
    End Function

#End Region

#Region " INIT "

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim loFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim loFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim loPresentation As Presentation = Nothing

        Try
            'Création des simili "FolderInfos" et "FileInfos" (4ème Apostrophe en déclaration, c'est un type !)
            loFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            loFolderInfos.SourceFolder = Paths.SourceFilePath
            loFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)
            ' The key File_DestinationName_1 also builds the path opened below and the path
            ' PreTest looks up. All uses must keep the same key, or PreTest will not find the
            ' copied file.
            loFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            loFolderInfos.FileInfosList.Add(loFileInfos)
            'Demande une copie de fichier non déclarée en lecture seule 
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(loFolderInfos, False)

            'Active la fenêtre.
            My.Component.ApplicationManager.Application.Activate()

            'Ouvre le fichier dans l'application Office.
            loPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(loFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), , , Core.MsoTriState.msoTrue)

            'Met la fênêtre en mode active.
            If (Not loPresentation Is Nothing) Then
                ' The window is maximised only when Open returned a presentation. Open is
                ' called with WithWindow set to msoTrue, so the copy opens in a visible
                ' window.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Sauvegarder les paramètres utilisateur de la présentation.
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'Tâches obligatoires de fin d'initialisation commune.
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)
            'Tâches obligatoires de fin d'initialisation commune.

        Catch ChoEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim appliExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            appliExcept.ErrorNumber = enuExceptionNumber.AU2x5412_Init_Error
            Trace.TraceError("Error : " & appliExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            'Remonter l'erreur
            Throw appliExcept
        Finally
            ' Only the local references are dropped. The presentation stays open in PowerPoint
            ' for the learner to work on.
            loFolderInfos = Nothing
            loFileInfos = Nothing
            loPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region " INITCOMPLETE "

    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim loReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Order matters here. Slide 2 is selected, its predefined shapes are tagged, and the
        ' file is saved before FinalTasks. This puts the tags in the saved file that PreTest
        ' reopens by path and checks with TagOk.
        Try
            'Récupère l'objet présentation sur lequel le pointeur est placé (si l'application a été fermée avant l'appel à InitComplete, alors celui-ci renverra une exception)
            Dim polPres As Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation

            'Lance les tâches communes.
            My.Component.InitComplete.CommonTasks(polPres)

            'Sélectionne le slide demandé.
            My.Component.InitComplete.ActiveSlide(Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)

            'Tagger les shapes pré - définis, avec le tag nécessaire.
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 2, False)

            'Enregistrer la présentation.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Tâches obligatoires de fin de testcomplete commune.
            loReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' A non-Ok state from FinalTasks is returned as is, and MyBase.InitComplete is not
            ' reached.
            If (loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return loReadyState
            End If
            'Tâches obligatoires de fin de testcomplete commune.

        Catch ChoEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim appliExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            appliExcept.ErrorNumber = enuExceptionNumber.AU2x5412_InitComplete_Error
            Trace.TraceError("Error : " & appliExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            'Remonter l'erreur
            Throw appliExcept
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region " PRETEST "

    ''' <summary>
    ''' Checks run in this order, and the first non-Ok state is returned: file found,
    ''' presentation active, tags intact, slide check with 5, then shapes on slide 2 against the
    ''' Var_TagName tag. Slide 2 and Var_TagName must stay the same as those used by TagShapes
    ''' in InitComplete and by Test.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim loPresentation As Presentation = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim loReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            'Lance les tâches communes.
            loReadyState = My.Component.PreTest.CommonTasks(Resources)
            If (loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If
            'Lance les tâches communes.

            My.Component.ApplicationManager.Activate(False)

            'Récupère la présentation.
            loReadyState = My.Component.PreTest.GetPresentation(Resources, loPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If (loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If

            'Teste si la présentation est active.
            loReadyState = My.Component.PreTest.IsPresentationActive(Resources, loPresentation)
            If (loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If

            'Vérifie que l'étudiant n'a pas modifié les tags des shapes pré - définis.
            loReadyState = My.Component.PreTest.TagOk(Resources, loPresentation)
            If (loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If

            'Vérifie que l'étudiant n'a pas ajouter ou supprimer de slides.
            loReadyState = My.Component.PreTest.SlidesOk(Resources, loPresentation, 5)
            If (loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If

            'Vérifie que l'étudiant n'a pas supprimé ou ajouté de shape sur le slide.
            loReadyState = My.Component.PreTest.ObjectDeletedOrAdded(Resources, loPresentation, 2, Resources.GetStringValue("Var_TagName"), True, 1, Resources.GetBaseStringValue("Var_ObjectName2"))
            'Si non OK
            If (loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If

        Catch ChoEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim appliExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            appliExcept.ErrorNumber = enuExceptionNumber.AU2x5412_PreTest_Error
            Trace.TraceError("Error : " & appliExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            'Remonter l'erreur
            Throw appliExcept
        Finally
            ' Only the local reference is dropped. Test later reads ActivePresentation rather
            ' than this variable.
            loPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region " TEST "

    ''' <summary>
    ''' Scores 100 when the tagged shape on slide 2 sits exactly at the expected Left and Top,
    ''' otherwise 0. Both outcomes end with an Ok ready state; only an exception signals a
    ''' failure.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim loPres As Presentation = Nothing
        Dim poTag As New Tools.Tag()
        Dim psheState As Tools.Tag.ShapeState = New Tools.Tag.ShapeState()
        Dim pshape As Interop.PowerPoint.Shape = Nothing
        Dim loCommon As New Tools.Common

        Dim positionX As Single
        Dim positionY As Single

        Dim posDefaultActualLeftX As Single
        Dim posDefaultActualTopY As Single

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' result is always replaced by a new Result, so anything the caller put in it is
        ' discarded. If an exception follows, the caller is left with this fresh Result, whose
        ' score and message this method never set.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        ' The active presentation is read before the Try. If it cannot be obtained, the
        ' exception leaves Test without being wrapped as AU2x5412_Test_Error and without the
        ' closing trace.
        loPres = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            'Définie quels unités de mesure est utilisé. Pour ensuite mettre les bonnes coordonées du shape.
            If (RegionInfo.CurrentRegion.IsMetric) Then
                ' Which pair of resource values is read depends on the machine's regional
                ' setting, not on the presentation. When IsMetric is True, the _Cm keys are
                ' used; otherwise the _Pouce keys are used. Both pairs are compared with the
                ' same pshape.Left and pshape.Top, so each pair must hold the values
                ' PowerPoint reports at the target position.
                positionX = loCommon.convertDecimalSeparator(Resources.GetStringValue("Var_LeftEnd_Cm"))
                positionY = loCommon.convertDecimalSeparator(Resources.GetStringValue("Var_TopEnd_Cm"))
            Else
                positionX = loCommon.convertDecimalSeparator(Resources.GetStringValue("Var_LeftEnd_Pouce"))
                positionY = loCommon.convertDecimalSeparator(Resources.GetStringValue("Var_TopEnd_Pouce"))
            End If

            'Récupère l'état, du shape TITLE, ou il contient le trou à compléter (tag à OK).
            psheState = poTag.CheckPresentationShape(loPres, 2, Resources.GetStringValue("Var_TagName"), True)

            'Assigne le shape contenant le tag recherché à la variable pshape.
            pshape = loPres.Slides(2).Shapes(psheState.ShapeIndex)

            ' Left and Top are compared to the expected values with exact equality. The
            ' resource values must therefore match what PowerPoint reports for this shape to
            ' the last digit. A shape off by even a fraction scores 0, and one wrong
            ' coordinate is enough.
            posDefaultActualLeftX = pshape.Left
            posDefaultActualTopY = pshape.Top

            'Définis si l'étudiant a bien positionné le texte.
            If (posDefaultActualLeftX <> positionX) Or (posDefaultActualTopY <> positionY) Then
                'Les coordonées du shape ne sont pas bonnes.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                ' A wrong position is a graded answer, not a failure. The method returns Ok
                ' with Score 0 and the Html_Response_A message, so callers must read Score
                ' rather than the ready state.
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                'Les coordonées du shape sont bien positionnées (OK).
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If


        Catch ChoEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim appliExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            appliExcept.ErrorNumber = enuExceptionNumber.AU2x5412_Test_Error
            Trace.TraceError("Error : " & appliExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            'Remonter l'erreur
            Throw appliExcept
        Finally
            loPres = Nothing
            poTag = Nothing
            psheState = Nothing
            pshape = Nothing
            loCommon = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region " TESTCOMPLETE "

    ''' <summary>
    ''' Cleanup runs in this order. Presentation settings are restored while the working file is
    ''' still open. Then the working file and other applications are closed, then application
    ''' settings are restored. Last, any files left in the destination and template folders are
    ''' closed.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim loReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            'Tâches communes de fin de testcomplete.
            loReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If (loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                If (loReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None) Then
                    ' Only an Error state from CommonTasks triggers closing the files in the
                    ' destination and template folders. If that also fails, its state is
                    ' returned in place of the original one. Any other non-Ok state is
                    ' returned with the files and user settings left as they are.
                    loReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If (loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return loReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loReadyState
            End If
            'Tâches communes de fin de testcomplete.

            'Rétablir les paramètres utilisateur de la présentation.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'Fermer la présentation.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermer les autres applications (Word, Excel, Power...) si elles existent.
            loReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If (loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loReadyState
            End If

            'Rétablir les paramètres utilisateur de l'application.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            loReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
            If (loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loReadyState
            End If

            'Tâches obligatoires de fin de testcomplete commune.
            loReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If (loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loReadyState
            End If
            'Tâches obligatoires de fin de testcomplete commune.

        Catch ChoEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim appliExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            appliExcept.ErrorNumber = enuExceptionNumber.AU2x5412_TestComplete_Error
            Trace.TraceError("Error : " & appliExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            'Remonter l'erreur
            Throw appliExcept
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
