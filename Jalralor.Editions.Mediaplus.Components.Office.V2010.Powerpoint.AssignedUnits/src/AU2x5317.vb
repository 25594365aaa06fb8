' Runs one graded PowerPoint exercise through the phases PreInit, Init, InitComplete, PreTest,
' Test and TestComplete, which the host calls in that order. PreInit checks the environment and
' saves the user's application settings into pioUserParameters. Init copies the exercise file into
' the personal folder, opens it and saves the window settings. InitComplete prepares and tags
' slide 1 and saves the file. PreTest validates the open file and stores the triangle and title
' shape states in oReturn1 and oReturn2, which Test reads to score the shapes' geometry and
' stacking order. TestComplete restores the saved settings, closes files and cleans up, so the
' shared fields tie each phase to the earlier ones.
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports System.IO

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions
Imports Microsoft.Office.Core

Friend Class AU2x5317
    Inherits AssignedUnitModel

#Region "Global variables"

    ''' <summary>
    ''' Filled by SaveParamApplication at the end of a successful PreInit, extended in Init and
    ''' restored in TestComplete. It stays Nothing if PreInit returned early or failed before that
    ''' call.
    ''' </summary>
    Dim pioUserParameters As AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Set by PreTest from the triangle tag on slide 1, then read by Test for the triangle's
    ''' ShapeIndex, so Test is only meaningful after PreTest succeeded. It is cleared in
    ''' TestComplete's Finally block.
    ''' </summary>
    Dim oReturn1 As Tag.ShapeState
    ''' <summary>
    ''' Set by PreTest from the title tag on slide 1 and read by Test for the title's ShapeIndex. It
    ''' is cleared together with oReturn1 in TestComplete.
    ''' </summary>
    Dim oReturn2 As Tag.ShapeState
    ''' <summary>
    ''' A single Tag helper created with the instance and used by PreTest to locate tagged shapes.
    ''' TestComplete sets it to Nothing, so it is available only until that phase has run.
    ''' </summary>
    Dim oTag As New Tag

#End Region ' Global variables

#Region "Ennumérations"

    ''' <summary>
    ''' One error number per phase, stored on the WindowsApplicationException that wraps an
    ''' unexpected error. Callers can then tell which phase failed without parsing the message.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5317_PreInit_Error = 2214254
        AU2x5317_Init_Error = 2214255
        AU2x5317_InitComplete_Error = 2214256
        AU2x5317_PreTest_Error = 2214257
        AU2x5317_Test_Error = 2214258
        AU2x5317_TestComplete_Error = 2214259
    End Enum

#End Region

#Region "Guid"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get

    End Property
#End Region

#Region "Phase"
    ' Parent's Members redefinition
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows hides the base Paths member by name only, so code that reaches Paths through
            ' a base-class reference does not pass through this property. Both accessors work
            ' directly on the pioPaths field.
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            ' Writes go to the same pioPaths field the getter returns. Init, PreTest and
            ' TestComplete all build their folder paths from it.
            pioPaths = value
        End Set
    End Property
#End Region ' Phase

#Region "PreInit"
    '-------------------------------------------------------------------------------------
    ' Opis Connector : (fnPreInit) Vérifie que le client dispose du programme PowerPoint
    '-------------------------------------------------------------------------------------
    Public Overrides Function PreInit() As ReadyState
        ' Every later exit path is meant to close this trace with FinTrace for the same method
        ' name, so that entries and exits pair up in the log.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim oReadyState As ReadyState

        ' The checks run in a fixed order, and the first one that does not return OK stops the
        ' phase and hands its ReadyState back to the host unchanged.
        Try
            '---------------------------------------------------------------------------
            'Initialisation 
            oReadyState = My.Component.PreInit.initAU(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                Return oReadyState
            End If

            'Vérifie que l'application soit installée sur le poste du stagaire
            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            'Vérifie qu'il n'y a pas de boite de dialogue ouverte
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' CommonTasks runs only after all three checks passed. The user's application
            ' parameters are captured right after it, which must happen before Init uses them and
            ' before TestComplete restores them.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            'Sauvegarde les paramètres applicatifs utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch WACExc As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException already carries its own
            ' error number, so a bare Throw rethrows it unchanged with its original stack trace.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch Exc As Exception
            ' Any other error is wrapped with the original as inner exception, given the PreInit
            ' error number and written to the trace listeners before being thrown.
            Dim WAExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, Exc)
            WAExc.ErrorNumber = enuExceptionNumber.AU2x5317_PreInit_Error

            System.Diagnostics.Trace.TraceError("Error : " & WAExc.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw WAExc

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Only when every check passed and the settings were saved does the base class get to
        ' produce the final ReadyState.
        Return MyBase.PreInit

    End Function
#End Region ' PreInit

#Region "Init"
    '---------------------------------------------------------------------------------------------
    ' Opis Connector : (fnInit) initialisation
    '---------------------------------------------------------------------------------------------
    Public Overrides Function Init() As ReadyState
        ' These three locals are released in the Finally block whether Init succeeds or fails.
        Dim oFolderInfos As FolderInfos = Nothing
        Dim oFileInfos As FileInfos = Nothing
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            '-------------------------------------------------------------------------------------
            ' Copie de la source et ouverture d'un fichier PowerPoint
            '-------------------------------------------------------------------------------------
            oFolderInfos = New FolderInfos
            ' The copy job has one source folder, one destination folder under the personal path,
            ' and a list of file pairs. Here the list holds a single pair taken from the
            ' File_SourceName_1 and File_DestinationName_1 resources.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' The copy must finish before the Open below, because that call opens the destination
            ' copy rather than the source file.
            FileSystem.FileCopy(oFolderInfos, False)

            ' PowerPoint is brought to the foreground before the file opens, so the new window
            ' becomes the active one that later code reads through ActiveWindow and
            ' ActivePresentation.
            My.Component.ApplicationManager.Application.Activate()

            ' Opens the copy as not read-only and not untitled, with a window. The path is built
            ' from the same folder and resource name that PreTest later rebuilds to find the file
            ' again.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            ' The window is maximized only when Open returned a presentation, which avoids
            ' touching ActiveWindow when nothing was opened.
            If Not (oPresentation Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            '----------------------------------------------------------------------------------
            'Sauvegarde les paramètres de la fenêtre Powerpoint.
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            '----------------------------------------------------------------------------------
            'affichage de la barre des menus correspondant à l'UP
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch WACExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch Exc As Exception
            Dim WAExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Exc)
            WAExc.ErrorNumber = enuExceptionNumber.AU2x5317_Init_Error

            System.Diagnostics.Trace.TraceError("Error : " & WAExc.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw WAExc

        Finally
            ' Only local references are cleared here; the PowerPoint presentation itself stays
            ' open for the next phases.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' A normal completion ends with the base class deciding the ReadyState.
        Return MyBase.Init

    End Function
#End Region ' Init

#Region "InitComplete"

    ''' <summary>
    ''' Works on whatever presentation is active, which it expects to be the file Init opened.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation
        Dim oReadyState As ReadyState

        Try
            '----------------------------------------------------------------------------------
            'Supprime la présence des formes si elles existent et sauvegarde le fichier Powerpoint
            oPresentation = My.Component.ApplicationManager.Application.ActivePresentation
            ' According to its comment, this removes leftover shapes from the active presentation.
            My.Component.InitComplete.CommonTasks(oPresentation)
            ' Switches to Normal view on slide 1, so the tagging below and the user's later work
            ' both happen on that slide.
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)
            ' Tags the shapes of slide 1. PreTest later finds the triangle and the title by these
            ' tags, so this step must run before PreTest.
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)
            ' Saves through the ribbon command FileSave, so the tagged, cleaned state is stored in
            ' the personal copy before the user starts working.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            '----------------------------------------------------------------------------------
            'Affichage d'un message d'erreur s'il reste des fichiers powerpoint ouverts lors de la phase d'Initialisation.
            oReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' A non-OK result from FinalTasks, described in its comment as an error message about
            ' other PowerPoint files still open, is returned to the host instead of the base
            ' result.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then

                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oReadyState
            End If

        Catch WACExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch Exc As Exception
            Dim WAExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Exc)
            WAExc.ErrorNumber = enuExceptionNumber.AU2x5317_InitComplete_Error

            System.Diagnostics.Trace.TraceError("Error : " & WAExc.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw WAExc

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

#End Region ' InitComplete

#Region "PreTest"
    '---------------------------------------------------------------------------------------------
    ' Opis Connector : (fnPreTest) PreTest
    '---------------------------------------------------------------------------------------------

    Public Overrides Function PreTest() As ReadyState
        ' oAutoshape only carries the expected shape type into IsFormDeleted for the triangle
        ' check.
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oReadyState As ReadyState
        Dim oAutoshape As Microsoft.Office.Core.MsoAutoShapeType

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            '-------------------------------------------------------------------------------------
            'Le nom du fichier ouvert est le bon s'il n'y pas d'action de l'utilisateur entre la fin de la phase
            'd'initialisation et le début de la phase de test
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Fails early if, according to its comment, the user changed which file is open
            ' between the end of initialization and this phase.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Brings PowerPoint forward, passing False to ApplicationManager.Activate, before the
            ' file is located.
            My.Component.ApplicationManager.Activate(False)

            'Récupère l'objet Powerpoint contenant le document.
            oReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, Path.GetFullPath(Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The path is rebuilt exactly as in Init, from the personal folder and
            ' File_DestinationName_1, so the same working copy is located.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            '-------------------------------------------------------------------------------------
            'Differents tests
            '-------------------------------------------------------------------------------------

            'Le fichier du stagiaire est ouvert
            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            ' Every check below stops at its first failure, so later checks can assume the earlier
            ' ones held.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Le nombre de Tags est ok 
            oReadyState = My.Component.PreTest.TagOk(Resources, oPresentation)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Calls SlidesOk with the literal 4 as its third argument and returns its ReadyState
            ' if it is not OK.
            oReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 4)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Récupère l'association des balises avec la forme du stagiaire.
            oReturn1 = oTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagTriangle"), True)
            'La forme du triangle pertinente correspond à un Autoshape
            oAutoshape = MsoAutoShapeType.msoShapeIsoscelesTriangle
            ' The triangle shape state comes from the Var_TagTriangle tag on slide 1.
            ' IsFormDeleted also receives the isosceles triangle autoshape type, so the found
            ' shape's type is part of the check.
            oReadyState = My.Component.PreTest.IsFormDeleted(Resources, oPresentation, 1, oReturn1, oAutoshape)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' The title is looked up by the Var_TagTitle tag on slide 1 of the active
            ' presentation, not through oPresentation.
            oReturn2 = oTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagTitle"), True)
            ' No autoshape type is given here, only Nothing, unlike the triangle check.
            oReadyState = My.Component.PreTest.IsFormDeleted(Resources, oPresentation, 1, oReturn2, Nothing)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'La forme du stagiaire ne doit pas être groupée avec d'autres formes
            oReadyState = My.Component.PreTest.IsFormGrouped(Resources, oPresentation, 1, oReturn1)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch WACExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch Exc As Exception
            Dim WAExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, Exc)
            WAExc.ErrorNumber = enuExceptionNumber.AU2x5317_PreTest_Error

            System.Diagnostics.Trace.TraceError("Error : " & WAExc.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw WAExc

        Finally
            oPresentation = Nothing
            ' Setting the enum variable to Nothing resets it to its default value of zero.
            oAutoshape = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function

#End Region ' PreTest

#Region "Test"
    '---------------------------------------------------------------------------------------------
    ' Opis Connector : (fnTest) Test
    '---------------------------------------------------------------------------------------------

    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim iTriangleIndex As Integer = 0
        Dim iTitleIndex As Integer = 0
        Dim oCommon As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' result is replaced at the very start, so the caller never sees a Result from an earlier
        ' call.
        result = New Result
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            ' Both indexes come from the shape states stored by PreTest, so this reads stale or
            ' Nothing state if PreTest was skipped or failed.
            iTriangleIndex = oReturn1.ShapeIndex
            iTitleIndex = oReturn2.ShapeIndex

            '-------------------------------------------------------------------------------------
            ' Verif : Test de la position du triangle et de l'entête
            '-------------------------------------------------------------------------------------

            'Test de la position et de la forme du triangle
            If Math.Round(oPresentation.Slides(1).Shapes(iTriangleIndex).Left, 2) <> Convert.ToDouble(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_LeftTriangle"))) Or _
           Math.Round(oPresentation.Slides(1).Shapes(iTriangleIndex).Top, 2) <> Convert.ToDouble(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_TopTriangle"))) Or _
           Math.Round(oPresentation.Slides(1).Shapes(iTriangleIndex).Width, 2) <> Convert.ToDouble(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_WidthTriangle"))) Or _
            Math.Round(oPresentation.Slides(1).Shapes(iTriangleIndex).Height, 2) <> Convert.ToDouble(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_HeightTriangle"))) Then
                ' Each triangle value is rounded to 2 decimals and must match its resource
                ' exactly. For example, a Left of 120.456 becomes 120.46 and passes only if
                ' Var_LeftTriangle reads 120.46. Checks are made in order and the first failure
                ' decides the message, here Html_Response_A with score 0.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.OK)

                'Test de la position et de la forme de l'entête
            ElseIf Math.Round(oPresentation.Slides(1).Shapes(iTitleIndex).Left, 2) <> Convert.ToDouble(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_LeftTitle"))) Or _
               Math.Round(oPresentation.Slides(1).Shapes(iTitleIndex).Top, 2) <> Convert.ToDouble(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_TopTitle"))) Then
                ' Only Left and Top of the title are compared, so resizing the title does not fail
                ' this check. A mismatch gives Html_Response_B.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.OK)

                'test de la position relative du triangle et de l'entête
            ElseIf iTitleIndex < iTriangleIndex Then
                ' In PowerPoint a shape's index in Shapes is its z-order position, with higher
                ' indexes in front. A title at index 2 and a triangle at index 3 therefore means
                ' the title sits behind the triangle and gives Html_Response_C.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.OK)

            Else
                ' Full marks need the triangle geometry, the title position and the title in front
                ' of the triangle, all checked above.
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch WACExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch Exc As Exception
            Dim WAExc As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, Exc)
            WAExc.ErrorNumber = enuExceptionNumber.AU2x5317_Test_Error

            System.Diagnostics.Trace.TraceError("Error : " & WAExc.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw WAExc

        Finally
            ' Only local references are released; the stored shape states stay for TestComplete to
            ' clear.
            oPresentation = Nothing
            oCommon = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Every scored outcome, pass or fail, returns OK; the grade travels only in result. Test
        ' does not call the base Test.
        Return New ReadyState(ReadyState.EnuReadyState.OK)

    End Function
#End Region ' Test

#Region "TestComplete"
    '---------------------------------------------------------------------------------------------
    ' Opis Connector : (fnTestComplete) Réinitialisation de l'environnement
    '---------------------------------------------------------------------------------------------
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim oReadyState As ReadyState
        Dim oCloseReadyState As ReadyState

        Try
            ' When CommonTasks reports the None state, the files in the personal and template
            ' folders are still closed before returning, and a failed close takes precedence over
            ' the original state.
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    oCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oCloseReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseReadyState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            '----------------------------------------------------------------------------------
            ' Restauration des paramètres utilisateur de Powerpoint.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Ferme le fichier Powerpoint
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            '' Vérifie que tous les documents ouverts pendant l'UP sont fermés
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' By this point the presentation settings were restored while the working file was
            ' still open, and that file was then closed. If other files fail to close, the phase
            ' stops before the application settings are restored.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Restauration des paramètres utilisateur de Powerpoint.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            '' Ferme tous les fichiers présents dans le répertoire STAGIAIRE\<NumPage>
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' The application settings captured in PreInit are now restored, and all files left in
            ' the personal and template folders must close before the final cleanup.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState

            End If

            'nettoyage fichiers et répertorie de l'UA
            oReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            ' According to its comment, FinalTasks cleans up the unit's files and folder; it is
            ' the last step before the base TestComplete runs.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch WACExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch Exc As Exception
            Dim WAExc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, Exc)
            WAExc.ErrorNumber = enuExceptionNumber.AU2x5317_TestComplete_Error

            System.Diagnostics.Trace.TraceError("Error : " & WAExc.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WAExc

        Finally
            ' This runs on every exit, including early returns and exceptions, so the tag helper
            ' and both shape states are gone after TestComplete whatever its outcome.
            oTag = Nothing
            oReturn1 = Nothing
            oReturn2 = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete runs only when every step above returned OK.
        Return MyBase.TestComplete

    End Function

#End Region ' TestComplete

End Class
