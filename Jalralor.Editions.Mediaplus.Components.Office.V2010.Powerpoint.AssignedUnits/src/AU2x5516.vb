' Grades a PowerPoint exercise by checking how two tagged shapes on the first slide of the
' student's presentation are animated, running as an assigned unit through the base phases
' PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit checks the environment and
' stores the user's application settings in pioUserParameters, which Init and TestComplete later
' read back. Init copies the exercise file into the working folder and opens it, and InitComplete
' tags the shapes and saves the file. PreTest validates the presentation and hands the two
' shape-state fields to the tag checks, Test scores the slide 1 animation sequence from them, and
' TestComplete restores the settings, closes files and clears the shape states. Each phase
' rethrows WindowsApplicationException unchanged and wraps any other exception with this class's
' error number for that phase.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports System.IO
Imports Tools = Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools


''' <summary>
'''     Quiz 2 Powerpoint 2010 - Lancement d'une animation sur clic
''' </summary>
''' <remarks>
''' </remarks>
Friend Class AU2x5516
    Inherits AssignedUnitModel

#Region " Members "

    ' Objet qui contient les paramètres utilisateurs
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' State for the shape tagged JALRALOR1. In this class it is only handed to TagShapeOk in
    ''' PreTest, read for its ShapeIndex in Test, and cleared in TestComplete's Finally.
    ''' </summary>
    Private oShapeStateJALRALOR1 As Tools.Tag.ShapeState
    ''' <summary>
    ''' Same role as the field above, for the shape tagged JALRALOR2. Test uses its ShapeIndex to
    ''' read that shape's text.
    ''' </summary>
    Private oShapeStateJALRALOR2 As Tools.Tag.ShapeState

#Region " Exception's numbers "

    ''' <summary>
    ''' Liste des numéros d'exceptions pour cette unité applicative
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' One consecutive number per phase, set as ErrorNumber only when a phase wraps an
        ''' unexpected exception. A WindowsApplicationException that is rethrown keeps its own
        ''' number.
        ''' </summary>
        AU2x5516_PreInit_Error = 2214678
        AU2x5516_Init_Error = 2214679
        AU2x5516_InitComplete_Error = 2214680
        AU2x5516_PreTest_Error = 2214681
        AU2x5516_Test_Error = 2214682
        AU2x5516_TestComplete_Error = 2214683
    End Enum

#End Region

#End Region

#Region " Properties "

    ' Pas besoin de l'interface IAssignedUnitRoot, val par défaut Guid.Empty
    ''' <summary>
    '''     Identifiant unique
    ''' </summary>
    ''' <remarks>
    ''' Ne pas faire de set en dur
    ''' </remarks>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

    ''' <summary>
    '''     Chemins de l'unité applicative
    ''' </summary>
    Protected Property Paths() As Powerpoint.Component.Paths
        Get
            ' The base class keeps the paths in pioPaths. The getter casts them to the
            ' PowerPoint-specific type, and the setter stores the value back unchanged.
            Return CType(pioPaths, Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " Methods "

#Region " IAssignedUnitRoot Interface "

    ''' <summary>
    ''' PreInit Method
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every path out of this method that ends the trace calls FinTrace with the same name, so
        ' traces stay paired.
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            Dim oResultReadyState As AssignedUnit.ReadyState

            'Initialisation de l'AU
            oResultReadyState = My.Component.PreInit.initAU(Resources)
            ' Each check runs only if the previous one returned Ok, and the first non-Ok state is
            ' returned to the caller as is. For example, if PowerPoint is not installed, the
            ' dialog-box check never runs.
            If oResultReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oResultReadyState
            End If

            'On vérifie si le logiciel est installé
            oResultReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If oResultReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

                Return oResultReadyState
            End If

            'On vérifie si la boite de dialogue est fermée 
            oResultReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oResultReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

                Return oResultReadyState
            End If

            'on tue tous les processus "Powerpoint" et tous les fichiers ouverts liés à JALRALOR  
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            ' These settings are taken after the cleanup above and stay in the field until
            ' TestComplete restores them. Init also passes them to SaveParamPresentation and
            ' FinalTasks.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch splExcept As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            myException.ErrorNumber = enuExceptionNumber.AU2x5516_PreInit_Error
            Trace.TraceError("Error : " & myException.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            Throw myException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' The base class result is returned only when every check passed and no exception was
        ' raised.
        Return MyBase.PreInit()

    End Function


    ''' <summary>
    '''     Init Method
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim oFolders As Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim oFiles As Client.Plugin.Base.Component.FileInfos = Nothing
        Dim oPresentation As Presentation = Nothing

        Try
            ' The copy is described as one folder pair plus a list of file pairs. Here the list
            ' holds a single entry mapping File_SourceName_1 to File_DestinationName_1.
            oFolders = New Client.Plugin.Base.Component.FolderInfos()
            oFolders.SourceFolder = Paths.SourceFilePath
            ' Paths(Resources) goes through the default member of the Paths object. PreTest and
            ' TestComplete use the same expression, so all of them address the same working
            ' folder.
            oFolders.DestinationFolder = Paths(Resources)
            oFiles = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                            Resources.GetStringValue("File_DestinationName_1"))
            oFolders.FileInfosList.Add(oFiles)
            ' The copy must finish before the Open below, which reads the copied file and not the
            ' source.
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolders, False)
            My.Component.ApplicationManager.Application.Activate()
            ' The path is built from the destination folder and the destination file name. PreTest
            ' rebuilds this same full path to find the presentation.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(oFolders.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' The window is maximised only when Open returned a presentation.
            If oPresentation IsNot Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized

            ' sauvegarde paramètres application presentation 
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ' tâches finales
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch splExcept As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            myException.ErrorNumber = enuExceptionNumber.AU2x5516_Init_Error
            Trace.TraceError("Error : " & myException.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw myException
        Finally
            ' Setting these locals to Nothing only drops the references. The opened presentation
            ' stays open in PowerPoint for the later phases.
            If oFolders IsNot Nothing Then oFolders = Nothing
            If oFiles IsNot Nothing Then oFiles = Nothing
            If oPresentation IsNot Nothing Then oPresentation = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()

    End Function


    ''' <summary>
    '''     InitComplete Method
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            ' This works on whatever presentation is active, which after Init is the copy just
            ' opened.
            Dim oPresentation As Presentation = My.Component.ApplicationManager.Application.ActivePresentation

            My.Component.InitComplete.CommonTasks(oPresentation)
            ' Switches to normal view on slide 1 before the shapes on slide 1 are tagged.
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

            ' The save runs through the ribbon command after TagShapes. This way the file on disk
            ' includes what TagShapes wrote before FinalTasks runs.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            Dim oReadyState As ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)

            ' A non-Ok state from FinalTasks is returned in place of the base class result.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return oReadyState
            End If

        Catch splExcept As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            myException.ErrorNumber = enuExceptionNumber.AU2x5516_InitComplete_Error
            Trace.TraceError("Error : " & myException.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            Throw myException

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function


    ''' <summary>
    ''' PreTest Method
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' Declared outside the Try so that the Finally block can release the reference.
        Dim oPresentation As Presentation = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            Dim oReadyState As ReadyState

            'Contrôles Communs 
            oReadyState = My.Component.PreTest.CommonTasks(Resources)

            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return oReadyState
            End If

            ' PowerPoint is brought forward before the presentation is looked up by its path.
            My.Component.ApplicationManager.Activate(False)

            ' The full path rebuilt here must match the one Init opened. GetPresentation is given
            ' oPresentation, which every later check in this method uses.
            oReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return oReadyState
            End If

            ' présentation active
            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return oReadyState
            End If

            ' controle Tags ok
            oReadyState = My.Component.PreTest.TagOk(Resources, oPresentation)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' controle Nombre de Slides
            oReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 8)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' shape tags JALRALOR1 : visibles sur la 1ère slide
            oReadyState = My.Component.PreTest.TagShapeOk(Resources, oPresentation, 1, "JALRALOR1", oShapeStateJALRALOR1, True)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return oReadyState
            End If

            ' shape tags JALRALOR2 : visibles sur la 1ère slide
            oReadyState = My.Component.PreTest.TagShapeOk(Resources, oPresentation, 1, "JALRALOR2", oShapeStateJALRALOR2, True)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' This is the last gate. If it returns Ok, control falls through to the base class
            ' PreTest.
            oReadyState = My.Component.PreTest.AnimationVisibleOk(Resources, oPresentation)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

        Catch splExcept As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            myException.ErrorNumber = enuExceptionNumber.AU2x5516_PreTest_Error
            Trace.TraceError("Error : " & myException.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            Throw myException
        Finally
            ' Only the local reference is cleared. The presentation itself is left open.
            If oPresentation IsNot Nothing Then oPresentation = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Test Method
    ''' </summary>
    ''' <returns>Result</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        ' These two indexes come from the shape states read through PreTest's tag checks. They
        ' address slide 1 shapes in Test.
        Dim nIndexShapeJALRALOR1 As Integer = 0
        Dim nIndexShapeJALRALOR2 As Integer = 0
        ' These counters hold how many main-sequence effects on slide 1 belong to each tagged
        ' shape. Later, nNbTagJALRALOR2 is also reused as a first-match flag.
        Dim nNbTagJALRALOR1 As Integer = 0
        Dim nNbTagJALRALOR2 As Integer = 0
        Dim oPresentation As Presentation = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' A fresh Result is assigned to the ByRef argument, so the caller always receives a new
        ' object, even on the early returns below.
        result = New AssignedUnit.Result()
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            ' Comptage des animations de chaque Shape
            Dim i, j As Integer
            ' Every effect in slide 1's main sequence is visited, and its shape's "Identite" tag
            ' is read. Effects on shapes with any other tag value fall through the Select and are
            ' not counted.
            For i = 1 To oPresentation.Slides(1).TimeLine.MainSequence.Count
                Dim strTag As String = oPresentation.Slides(1).TimeLine.MainSequence(i).Shape.Tags("Identite")
                Select Case strTag
                    Case "JALRALOR1"
                        nNbTagJALRALOR1 += 1
                    Case "JALRALOR2"
                        nNbTagJALRALOR2 += 1
                End Select
            Next

            ' Controles Animation de la Shape 1
            If nNbTagJALRALOR1 = 0 Then
                ' Aucune animation n'a été trouvée sur la première Shape
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf nNbTagJALRALOR1 <> 1 Then
                ' Trop d'animations ont été trouvées pour la première Shape
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' On selectionne la Shape portant le TAG "JALRALOR1"
            '------------------------------------------------
            nIndexShapeJALRALOR1 = oShapeStateJALRALOR1.ShapeIndex
            ' Shape 1's legacy AnimationSettings must match every listed value at once. VB's And
            ' is not short-circuit, so all of these properties are read even when an early one
            ' already differs.
            With oPresentation.Slides(1).Shapes(nIndexShapeJALRALOR1).AnimationSettings
                If Not (.EntryEffect = 3588 And _
                        .TextLevelEffect = PpTextLevelEffect.ppAnimateByAllLevels And _
                        .AnimateTextInReverse = MsoTriState.msoFalse And _
                        .TextUnitEffect = PpTextUnitEffect.ppAnimateByParagraph And _
                        .SoundEffect.Type = PpSoundEffectType.ppSoundNone And _
                        .AfterEffect = PpAfterEffect.ppAfterEffectNothing) Then
                    ' Les paramètres d'animation de la première Shape sont incorrects
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")

                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End With


            ' Controles Animation de la Shape 2
            If nNbTagJALRALOR2 = 0 Then
                ' Aucune animation n'a été trouvée sur la seconde Shape
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf nNbTagJALRALOR2 <> 2 Then
                ' Nombre d'animations incorrect pour la deuxieme Shape
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            nIndexShapeJALRALOR2 = oShapeStateJALRALOR2.ShapeIndex
            ' Effects are matched to shape 2 by comparing the effect's DisplayName with shape 2's
            ' text, both trimmed and lowercased. On the first match the counter is still 2, so
            ' that effect must be Fly, and the counter is then set to 1. Every later match must be
            ' Wave. Example: a sequence of shape 1 effect, shape 2 Fly, shape 2 Wave passes. With
            ' Wave before Fly, message F is returned.
            For j = 1 To oPresentation.Slides(1).TimeLine.MainSequence.Count
                If oPresentation.Slides(1).TimeLine.MainSequence(j).DisplayName.Trim().ToLower() = oPresentation.Slides(1).Shapes(nIndexShapeJALRALOR2).TextFrame2.TextRange.Text.ToLower().Trim Then
                    If Not (nNbTagJALRALOR2 = 1) Then
                        If oPresentation.Slides(1).TimeLine.MainSequence(j).EffectType <> MsoAnimEffect.msoAnimEffectFly Then
                            result.Score = 0
                            result.Message = Resources.GetStringValue("Html_Response_F")
                            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_F")
                            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                        End If
                        ' From here on, the counter only marks that the first shape 2 effect has
                        ' been seen. It no longer holds a count.
                        nNbTagJALRALOR2 = 1
                    Else
                        If oPresentation.Slides(1).TimeLine.MainSequence(j).EffectType <> MsoAnimEffect.msoAnimEffectWave Then
                            result.Score = 0
                            result.Message = Resources.GetStringValue("Html_Response_G")
                            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_G")
                            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                        End If
                    End If
                End If
            Next

            ' Controles Animation d'objets visibles sur la Slide 1
            If (oPresentation.Slides(1).TimeLine.MainSequence.Count <> 3) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_H")

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_H")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf ((Not (oPresentation.Slides(1).TimeLine.MainSequence(1).DisplayName.Trim().ToLower() = oPresentation.Slides(1).Shapes(nIndexShapeJALRALOR1).TextFrame2.TextRange.Text.ToLower().Trim)) Or _
                (Not (oPresentation.Slides(1).TimeLine.MainSequence(2).DisplayName.Trim().ToLower() = oPresentation.Slides(1).Shapes(nIndexShapeJALRALOR2).TextFrame2.TextRange.Text.ToLower().Trim)) Or _
                (Not (oPresentation.Slides(1).TimeLine.MainSequence(3).DisplayName.Trim().ToLower() = oPresentation.Slides(1).Shapes(nIndexShapeJALRALOR2).TextFrame2.TextRange.Text.ToLower().Trim))) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_I")

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_I")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Bravo !
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch splExcept As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            myException.ErrorNumber = enuExceptionNumber.AU2x5516_Test_Error
            Trace.TraceError("Error : " & myException.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

            Throw myException

        Finally
            ' Clearing the local here does not close the active presentation. TestComplete does
            ' the closing.
            If oPresentation IsNot Nothing Then oPresentation = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function


    ''' <summary>
    ''' TestComplete Method
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            Dim oResultReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' The common checks decide the path. Ok continues to the restore and close steps
            ' below. None skips them, closes the files in the JALRALOR folders and returns None,
            ' or the close state if closing failed. Any other state is returned immediately.
            Select Case oResultReadyState.ReadyState

                Case AssignedUnit.ReadyState.EnuReadyState.Ok

                Case AssignedUnit.ReadyState.EnuReadyState.None
                    ' On Critical every file in the JALRALOR folders is closed, then Critical
                    ' is returned. A failed close returns its own state instead.
                    Dim oCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)

                    If oCloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                        Return oCloseReadyState
                    End If

                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                    Return oResultReadyState

                Case Else
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                    Return oResultReadyState
            End Select

            ' Restore params présentation courante
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' On ferme le fichier portant le Tag "Working"
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Si d'autres fichiers sont ouverts, on ne va pas plus loin
            oResultReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oResultReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return oResultReadyState
            End If

            ' Restore params de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' On ferme tous les fichiers PowerPoint ouverts dans les répertoires JALRALOR
            oResultReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' si KO : quitter
            If oResultReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return oResultReadyState
            End If

            ' Suppression du répertoire créé par l'unité applicative
            oResultReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            ' FinalTasks runs last, only after every file in the JALRALOR folders has been
            ' closed.
            If oResultReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return oResultReadyState
            End If

        Catch splExcept As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)

            myException.ErrorNumber = enuExceptionNumber.AU2x5516_TestComplete_Error
            Trace.TraceError("Error : " & myException.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw myException
        Finally
            ' Finally runs on every return and on exceptions, so both shape states are cleared
            ' whatever the outcome. The next PreTest then starts from empty fields.
            oShapeStateJALRALOR1 = Nothing
            oShapeStateJALRALOR2 = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        ' The base class result is reached only when the common checks returned Ok and every
        ' closing and final step succeeded.
        Return MyBase.TestComplete()

    End Function


#End Region

#End Region

End Class
