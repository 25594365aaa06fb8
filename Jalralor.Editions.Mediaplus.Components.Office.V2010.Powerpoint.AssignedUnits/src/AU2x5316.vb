' Grades a PowerPoint exercise in which three tagged squares on the first slide must end up
' sharing one top edge. The host calls the overrides in lifecycle order. PreInit checks the
' environment and saves the user's Office settings, and Init copies the exercise file into the
' personal folder and opens it. InitComplete tags the squares and records their starting
' positions, PreTest checks that the squares still exist ungrouped, Test scores the result, and
' TestComplete restores settings and closes files. State passes between phases only through the
' private fields, so InitComplete must run before Test for the reference positions to exist. Each
' phase returns the first non-Ok ReadyState it meets, rethrows WindowsApplicationException
' unchanged and wraps any other exception with a phase-specific error number.
Option Strict On
Imports System.Math
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.Tag
Imports MsoCore = Microsoft.Office.Core
Imports PPT = Microsoft.Office.Interop.PowerPoint
Imports BaseComponent = Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Common.Exceptions


''' <summary>
''' Praticien - Module 2 - Cours 1 - UA 1
''' Séance 3 - Les Objets et les formes
''' Créer un carré
''' Aligner des objets (Réel) - Session 16
''' </summary>
''' <remarks>
'''     Guide d'implémentation APP en date du 22/11/2007
''' </remarks>
Friend Class AU2x5316
    Inherits AssignedUnitModel


    '
    ' Déclaration des variables locales propres au test.
    Private pioUserParameters As UserParameters 'Stocker les informations utlisateurs d'Office
    ''' <summary>
    ''' ShapeState results for the three tagged squares, whose ShapeIndex is the position of each
    ''' square in slide 1's Shapes collection. InitComplete fills them, PreTest looks them up again
    ''' on the user's current file, and Test reads whichever lookup ran last.
    ''' </summary>
    Private oReturn1 As ShapeState
    Private oReturn2 As ShapeState
    Private oReturn3 As ShapeState
    ''' <summary>
    ''' One Tag helper serves the square lookups in both InitComplete and PreTest. TestComplete sets
    ''' it to Nothing in its Finally block, so neither of those phases may run again on this
    ''' instance afterwards.
    ''' </summary>
    Private oTag As New Tag
    ''' <summary>
    ''' Reference positions captured in InitComplete: the top of square 2 and the left edge of each
    ''' square. PreTest never reassigns them, so Test always compares the final shapes against the
    ''' InitComplete values.
    ''' </summary>
    Private fTop2 As Single
    Private fLeft1 As Single
    Private fLeft2 As Single
    Private fLeft3 As Single


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Exposes the base class's pioPaths field typed as Component.Paths. The getter casts on every
    ''' read, so whatever was stored must be a Component.Paths or CType fails at run time.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property


#Region "Execute"
    ''' <summary>
    '''  Pré Initialisation de la classe
    ''' </summary>
    ''' <returns>Retour : Boolean</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As ReadyState
        '
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        '
        Try

            '
            ' ###> AU = PreInit   : Activité(Porte sur l'ouverture de l'application)
            ' Traces et récuperation du paramétrage Office
            Dim res As ReadyState = My.Component.PreInit.initAU(Resources)
            ' A non-Ok result from any check goes back to the host unchanged. MyBase.PreInit is
            ' reached only after every check passed and the settings were saved.
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return res
            End If
            '
            ' On verifie que l'application Office est bien installée
            res = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Returning here skips CommonTasks and SaveParamApplication, so no user settings are
            ' captured when the application is missing or the dialog was closed.
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return res
            End If
            '
            ' Assure que l'utilisateur au début est prêt, et qu'il n'à pas fermé la boite de dialogue
            res = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return res
            End If
            '
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)
            '
            ' Sauvegarde du paramétrage de l'application
            pioUserParameters = (My.Component.PreInit.SaveParamApplication(Resources))

            '
        Catch ex As WindowsApplicationException

            ' An exception that is already a WindowsApplicationException keeps its own error
            ' number, and the bare Throw preserves its stack.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
            '
        Catch ex As Exception

            ' Any other failure is wrapped with the PreInit error number and traced before being
            ' thrown, so the host sees a WindowsApplicationException that identifies this phase.
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase " & _
            "de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = CType(enuExceptionNumber.AU2x5316_PreInit_Error, Integer)
            Trace.TraceError("Error : " & e.ToString)
            '
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw e
            '
        Finally
            '
        End Try

        '
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        '
        'Init nécessaire au bon fonctionnement, ne pas enlever.
        Return MyBase.PreInit()
        '

    End Function


    ''' <summary>
    '''  Initialisation de la classe
    ''' </summary>
    ''' <returns>Retour : Boolean</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        '
        Dim oFolder As BaseComponent.FolderInfos
        Dim oFile As BaseComponent.FileInfos
        '
        Dim ppPres As PPT.Presentation = Nothing
        '

        Try
            '
            ' Création des objets pour le traitement
            oFolder = New BaseComponent.FolderInfos()
            '
            oFolder.SourceFolder = Me.Paths.SourceFilePath
            ' The file named by File_SourceName_1 is copied from the source path into the user's
            ' personal folder under File_DestinationName_1. PreTest later reopens it by the same
            ' folder and destination name.
            oFolder.DestinationFolder = Me.Paths.FullPersonalPath(Resources)
            oFile = New BaseComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolder.FileInfosList.Add(oFile)
            '
            ' Fichier exercice + Fichier solution.
            BaseComponent.FileSystem.FileCopy(oFolder, False)
            '
            'Ouvre la présentation dans l'application
            My.Component.ApplicationManager.Application.Activate()
            ' Presentations.Open is called with ReadOnly and Untitled both msoFalse. The copy
            ' therefore opens editable under its own name, and the FileSave command in
            ' InitComplete writes back to that copy.
            ppPres = My.Component.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(oFolder.DestinationFolder, _
            Resources.GetStringValue("File_DestinationName_1"))), MsoCore.MsoTriState.msoFalse, MsoCore.MsoTriState.msoFalse)

            ' The window is maximized only when Open returned a presentation. The window changed
            ' is the application's ActiveWindow, not a window taken from ppPres.
            If ppPres IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PPT.PpWindowState.ppWindowMaximized
            End If
            '
            ' Enregistrement du paramètre source.
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            '

            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)
            '
        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
            '
        Catch ex As Exception

            ' Init's generic failures carry the Init error number. The message wording is the same
            ' as InitComplete's, so only the number tells the two phases apart.
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase " & _
            "d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = CType(enuExceptionNumber.AU2x5316_Init_Error, Integer)
            Trace.TraceError("Error : " & e.ToString)
            '
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw e

        Finally
            oFolder = Nothing
            oFile = Nothing
            '
            ppPres = Nothing
        End Try
        '
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        '
        Return MyBase.Init()
        '
    End Function


    ''' <summary>
    '''     Pré traitement des variables locales avant le test.
    ''' </summary>
    ''' <returns>Retour : Boolean</returns>
    Public Overrides Function InitComplete() As ReadyState
        '
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        '
        Try

            '========================
            'Etat du présentation en terme de SELECTION
            '========================
            'Sauvegarde et enregistre les informations dans les variables 
            'Note :   On test la présence de la forme carré.
            '=========================================================================
            Dim oPres As PPT.Presentation = My.Component.ApplicationManager.Application.ActivePresentation
            '
            'Tags for identifying the Squares - Initall
            My.Component.InitComplete.CommonTasks(oPres)
            '
            ' Active la diapositive.
            My.Component.InitComplete.ActiveSlide(PPT.PpViewType.ppViewNormal, 1, True)
            '
            ' Séléctionne l'objet 3 (petit carré)
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)
            '
            'Tag the Squares for the user
            oReturn1 = oTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagSquare1"), True)
            oReturn2 = oTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagSquare2"), True)
            oReturn3 = oTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagSquare3"), True)
            ' The three squares were found on slide 1 by the tag names in Var_TagSquare1 to
            ' Var_TagSquare3, and their positions are read here, right after tagging. Only square
            ' 2's Top is kept because Test treats it as the line the other two must reach, while
            ' Left is kept for all three because none may move sideways.
            fLeft1 = My.Component.ApplicationManager.Application.ActivePresentation.Slides(1).Shapes(oReturn1.ShapeIndex).Left
            fLeft2 = My.Component.ApplicationManager.Application.ActivePresentation.Slides(1).Shapes(oReturn2.ShapeIndex).Left
            fLeft3 = My.Component.ApplicationManager.Application.ActivePresentation.Slides(1).Shapes(oReturn3.ShapeIndex).Left
            fTop2 = My.Component.ApplicationManager.Application.ActivePresentation.Slides(1).Shapes(oReturn2.ShapeIndex).Top
            '

            '========================
            'Etat de la présentation en fonction du travail utilsateur
            '=========================
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            '
            Dim res As ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            '
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' By this point the presentation has already been saved through the FileSave
                ' command. A non-Ok result from FinalTasks is returned without calling
                ' MyBase.InitComplete.
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return res
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
            '
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase " & _
            "d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = CType(enuExceptionNumber.AU2x5316_InitComplete_Error, Integer)
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete
    End Function


    ''' <summary>
    '''     Pré traitement des variables locales avant le test.
    ''' </summary>
    ''' <returns>Retour : Boolean</returns>
    Public Overrides Function PreTest() As ReadyState
        '
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        '
        Dim oPres As PPT.Presentation = Nothing
        '
        ' Préparation état de sortie
        Dim res As ReadyState
        '
        Dim slShapeListTest As New List(Of ShapeState)
        Dim State As ShapeState
        Dim oMsoAutoShapeType As MsoCore.MsoAutoShapeType = Nothing
        '
        Try
            '
            res = My.Component.PreTest.CommonTasks(Resources)
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If

            '
            'Active l'application
            My.Component.ApplicationManager.Activate(False)
            '
            'Récupère le document utilisateur
            res = My.Component.PreTest.GetPresentation(Resources, oPres, Path.GetFullPath(Path.Combine(Me.Paths.FullPersonalPath(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The user's file is looked up by the same personal folder and destination name that
            ' Init copied to, and the checks below receive the resulting oPres.
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If
            '
            ' Vérifie que la présentation est active 
            res = My.Component.PreTest.IsPresentationActive(CType(Resources, V1.ResourceManager), oPres)
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If
            '
            ' Verifie que les TAG sont présents
            res = My.Component.PreTest.TagOk(CType(Resources, V1.ResourceManager), oPres)
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If
            '

            res = My.Component.PreTest.SlidesOk(CType(Resources, V1.ResourceManager), oPres, 4)
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If


            ' The squares are looked up again by tag instead of reusing the InitComplete indexes,
            ' so Test indexes the shapes as they stand in the file now.
            oReturn1 = oTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagSquare1"), True)
            oReturn2 = oTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagSquare2"), True)
            oReturn3 = oTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagSquare3"), True)
            slShapeListTest.Add(oReturn1)
            slShapeListTest.Add(oReturn2)
            slShapeListTest.Add(oReturn3)
            oMsoAutoShapeType = MsoCore.MsoAutoShapeType.msoShapeRectangle
            ' Each square is checked first for deletion, with msoShapeRectangle as the expected
            ' type, and then for grouping. The first square that fails either check ends PreTest
            ' with that result, so the squares after it are not examined.
            For Each State In slShapeListTest
                res = My.Component.PreTest.IsFormDeleted(CType(Resources, V1.ResourceManager), oPres, 1, State, oMsoAutoShapeType)
                '
                If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return res
                End If


                res = My.Component.PreTest.IsFormGrouped(CType(Resources, V1.ResourceManager), oPres, 1, State)
                If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return res
                End If

            Next
        '
        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
            '
        Catch ex As Exception

            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase " & _
            "de pré-test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = CType(enuExceptionNumber.AU2x5316_PreTest_Error, Integer)
            Trace.TraceError("Error : " & e.ToString)
            '
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            '
            Throw e
            '
        Finally
            '
            oPres = Nothing
            slShapeListTest = Nothing
            State = Nothing
            oMsoAutoShapeType = Nothing
            '
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' This return is reached only when all three squares passed both checks.
        Return MyBase.PreTest
        '
    End Function


    ''' <summary>
    ''' Test de la classe.
    ''' </summary>
    ''' <returns>Retour : Boolean</returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        '
        Dim oPres As PPT.Presentation = Nothing
        '
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        '
        result = New Result()
        ' ActivePresentation is read outside the Try, so a failure here is not wrapped with the
        ' Test error number.
        oPres = My.Component.ApplicationManager.Application.ActivePresentation
        Try

            ' The checks run in a fixed order, and the first failure sets score 0 with its own
            ' message. A means a square is not a rectangle of the expected side, C that square 2
            ' moved vertically, B that the tops differ, and D that a square moved horizontally. A
            ' failed exercise still returns Ok, with Result carrying the outcome, and Or evaluates
            ' all three SquareOK calls even after one fails.
            If Not (SquareOK(oPres.Slides(1).Shapes(oReturn1.ShapeIndex))) Or Not (SquareOK(oPres.Slides(1).Shapes(oReturn2.ShapeIndex))) Or Not (SquareOK(oPres.Slides(1).Shapes(oReturn3.ShapeIndex))) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Square 2's top is compared with its recorded value at three decimals. For example, a
            ' recorded 120 and a current 120.0004 both round to 120 and pass, while 120.0006
            ' rounds to 120.001 and gives Html_Response_C.
            If System.Math.Round(oPres.Slides(1).Shapes(oReturn2.ShapeIndex).Top, 3) <> System.Math.Round(fTop2, 3) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Tops are compared exactly here, unlike the rounded check above. With square 2 at 120
            ' and square 1 at 120.0004, the result is Html_Response_B. Passing both checks means
            ' all three squares share square 2's top.
            If oPres.Slides(1).Shapes(oReturn2.ShapeIndex).Top <> oPres.Slides(1).Shapes(oReturn1.ShapeIndex).Top Or oPres.Slides(1).Shapes(oReturn2.ShapeIndex).Top <> oPres.Slides(1).Shapes(oReturn3.ShapeIndex).Top Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Left positions must match the InitComplete values exactly, so any horizontal move of
            ' any square, however small, gives Html_Response_D.
            If oPres.Slides(1).Shapes(oReturn1.ShapeIndex).Left <> fLeft1 Or oPres.Slides(1).Shapes(oReturn2.ShapeIndex).Left <> fLeft2 Or oPres.Slides(1).Shapes(oReturn3.ShapeIndex).Left <> fLeft3 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' L'utilisateur a réalisé l'alignement demandé. 
            result.Score = 100
            ' This is reached only when every square is a rectangle of the expected height, keeps
            ' its left edge, and sits at square 2's unchanged top.
            result.Message = Resources.HtmlWellDone
            '
        Catch ex As Common.Exceptions.WindowsApplicationException
            '
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
            '
        Catch ex As Exception
            '
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase " & _
            "du test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = CType(enuExceptionNumber.AU2x5316_Test_Error, Integer)
            Trace.TraceError("Error : " & e.ToString)
            '
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            '
            Throw e
            '
        Finally
            '
            oPres = Nothing
            '
        End Try
        '
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
        '
    End Function


    ''' <summary>
    '''     Tâches de fin de test et remise en état de l'application.
    ''' </summary>
    ''' <returns>Retour : Boolean</returns>
    Public Overrides Function TestComplete() As ReadyState
        '
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        '
        Try
            '
            ' Tâches communes
            Dim res As ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            ' A None result is handled specially: all files in the personal and template folders
            ' are closed, and then None is returned unless that close fails. Any other non-Ok
            ' result is returned without closing or restoring anything in this method.
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If res.ReadyState = ReadyState.EnuReadyState.None Then
                    ' Cas où l'utilisateur n'a pas sauvegardé ou enregistré
                    ' ===> On ferme tous les fichiers et on recommence, 
                    Dim resClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.FullPersonalPath(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
                    If resClose.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return resClose
                    End If
                    '
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return res
            End If
            '
            ' On remet les paramètres Utilisateur de l'application dans le même état qu'initialement.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            ' Ferme les fichiers si ces fichiers sont encore ouverts.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            ' Fermer tous les autres fichiers.
            '
            res = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The working file at index 1 is closed after the presentation settings are put back
            ' and before the other files. The application settings are restored only once
            ' CloseOtherFiles returned Ok.
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return res
            End If
            '
            ' On remet les paramètres Utilisateur de l'application dans le même état qu'initialement.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
            '
            ' Ferme l'exercice utilisateur, qui est un doublon et donc pas enregistré par le moniteur
            res = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.FullPersonalPath(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
            ' The personal and template folders are swept once more after the settings are
            ' restored, and FinalTasks runs only when this sweep succeeds.
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return res
            End If
            '
            ' Tâches finales
            res = My.Component.TestComplete.FinalTasks(Resources, Me.Paths)
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return res
            End If
            '
        Catch ex As Common.Exceptions.WindowsApplicationException
            '
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
            '
        Catch ex As Exception
            '
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase " & _
            "du testcomplete de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = CType(enuExceptionNumber.AU2x5316_TestComplete_Error, Integer)
            Trace.TraceError("Error : " & e.ToString)
            '
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            '
            Throw e
        Finally

            '
            oTag = Nothing
            ' These fields are cleared on every exit from TestComplete, including failures, so the
            ' square references and the tag helper are gone afterwards.
            oReturn1 = Nothing
            oReturn2 = Nothing
            oReturn3 = Nothing
            '
        End Try
        '
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        '
        Return MyBase.TestComplete()
        '
    End Function

#End Region


#Region "Routines Privates"

    ''' <summary>
    ''' VERIFIE QUE LES COORDONNEES SONT CORRECTS
    ''' </summary>
    ''' <param name="oShape"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SquareOK(ByVal oShape As PPT.Shape) As Boolean

        ' The shape passes only when it is a rectangle AutoShape and its height, rounded to three
        ' decimals, equals Var_SideSquare. Width is not compared.
        Dim oCommon As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "SquareOK")
        '
        Try
            '
            If oShape.AutoShapeType <> MsoCore.MsoAutoShapeType.msoShapeRectangle Then
                ' Any other AutoShapeType fails at once, before the size is read.
                TraceHelp.FinTrace(Me.GetType.ToString, "SquareOK", "False")
                Return False
            End If

            'Vérifie que le petit carré a bien la bonne taille. 
            If System.Math.Round(oShape.Height, 3) <> System.Convert.ToDouble(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_SideSquare"))) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "SquareOK", "False")
                Return False
            End If
            '
            TraceHelp.FinTrace(Me.GetType.ToString, "SquareOK", "True")
            Return True
            '
        Catch ex As WindowsApplicationException
            '
            TraceHelp.FinTrace(Me.GetType.ToString, "SquareOK")
            Throw
            '
        Catch ex As Exception
            '
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction SquareOK " & _
            "du point : " & Me.GetType.ToString, ex)
            ' The failure is wrapped with the SquareOK error number. Test calls this method inside
            ' its own Try, so the exception then passes through Test's WindowsApplicationException
            ' handler unchanged.
            e.ErrorNumber = CType(enuExceptionNumber.AU2x5316_SquareOK_Error, Integer)
            Trace.TraceError("Error : " & e.ToString)
            '
            TraceHelp.FinTrace(Me.GetType.ToString, "SquareOK")
            '
            Throw e
            '
        Finally
            '
            oCommon = Nothing
            '
        End Try
        '
    End Function

#End Region


    ''' <summary>
    ''' Error numbers that the catch-all handlers put into WindowsApplicationException.ErrorNumber.
    ''' The handlers in this class use one value per lifecycle phase and one for SquareOK, so a
    ''' logged error shows where it was raised.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x5316_PreInit_Error = 2214240
        AU2x5316_Init_Error = 2214241
        AU2x5316_InitComplete_Error = 2214242
        AU2x5316_PreTest_Error = 2214243
        AU2x5316_Test_Error = 2214244
        AU2x5316_TestComplete_Error = 2214245
        AU2x5316_SquareOK_Error = 2214252
        AU2x5316_OptionOK_Error = 2214253
    End Enum

End Class
