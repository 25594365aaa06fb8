Option Explicit On 
Option Strict On

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports System.Runtime.InteropServices.Marshal
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.Utils.FileUtils
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.ExcelCommon


''' <summary>
''' Runs one exercise through the lifecycle PreInit, Init, InitComplete, PreTest, Test,
''' TestComplete. Each phase traces its start and end, and it calls the matching base method
''' only on success.
''' </summary>
Friend Class AU4x5615
    Inherits AssignedUnitModel

    '/* ************************************************************************** */
#Region " Declaration "

    ''' <summary>
    ''' Each lifecycle phase and the slicer check has its own error number. These numbers are
    ''' set only on exceptions wrapped by this class.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x5615_PreInit_Error = 2180190
        AU4x5615_Init_Error = 2180191
        AU4x5615_InitComplete_Error = 2180192
        AU4x5615_PreTest_Error = 2180193
        AU4x5615_Test_Error = 2180194
        AU4x5615_TestComplete_Error = 2180195
        AU4x5615_isSliceCorrect_Error = 2180196

    End Enum

    ''' <summary>
    ''' This is set in PreInit and handed back to RestoreParamUser in TestComplete. It stays
    ''' Nothing if PreInit returned early or failed before saving.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

    '/* ************************************************************************** */
#Region " Public "

    ''' -----------------------------------------------------------------------------
    ''' <summary>Identifie de manierer unique ce composant</summary>
    ''' <remarks>Implémenter le GUID de la classe au format suivant
    ''' "xxxxxxxx-xxxx-xxxx-xxxx-xxxxxxxxxxxx". L'obtention de cette valeur peut 
    ''' être faite de différentes manières comme par exemple l'utilisation de 
    ''' l'utilitaire "GUIDGEN.EXE".
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>Le chemin de chaque dossier de la Méthode Jalralor</summary>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Protected Shadows Property Paths() As Component.Paths

        Get
            ' The base field is cast to Component.Paths. CType throws if it holds a different
            ' Paths type.
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set

    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>Sauvegarder les paramatres personalisés des applications office</summary>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        'Emplacement du fichier de trace : ...\Profiles\%username%\Local Settings\Temp
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' A non-OK application status is returned as is. Then neither the user settings are
        ' saved nor the base PreInit is called.
        Try

            ' Verification ApplicationWorkBook
            Dim PreInitStatus As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)

            ' Si l'application n'est pas valide, le composant n'est pas actif
            If PreInitStatus.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Ecriture dans le fichier de trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return PreInitStatus

            End If

            'Mise à zéros des variable temp
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            'Sauvegardes des parameatres personalisés
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch exception As WindowsApplicationException
            'Ecriture dans le fichier de trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' An exception that already has the wrapper type is rethrown unchanged. This keeps
            ' its original error number and avoids wrapping it twice.
            Throw

        Catch exception As Exception

            ' Any other exception is wrapped with this phase's own error number, so the
            ' failing phase can be told from the number alone.
            Dim windowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, exception)
            windowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU4x5615_PreInit_Error)

            ' Ecriture de l'erreur dans le fichier de trace
            Trace.TraceError("Error : " + windowsApplicationException.ToString)
            'Ecriture dans le fichier de trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw windowsApplicationException
        End Try
        'Ecriture dans le fichier de trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit is called only after the user settings were saved.
        Return MyBase.PreInit()

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>Ouverture du classeur d'exercice</summary>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Init() As AssignedUnit.ReadyState

        ''*******************************
        '' Init : Etape d'initialisation de l'assignation
        '' Ouverture du classeur Excel à analyser
        ''*******************************

        'Emplacement du fichier de trace : ...\Profiles\%username%\Local Settings\Temp
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim oFolderDestination As FolderInfos
        Dim oSourceFileList As FileInfos
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Try

            '************************
            '*** COPIE DU FICHIER ***
            '************************
            ' Creation d'une variable oFolderDestination contenant l'objet FolderInfos
            oFolderDestination = New FolderInfos()
            ' Renseigner le chemin du dossier source
            oFolderDestination.SourceFolder = Me.Paths.SourceFilePath
            ' Renseigner le chemin du dossier de destination
            oFolderDestination.DestinationFolder = Me.Paths.Item(Me.Resources)

            ' File_DestinationName_1 names the copied file. It is looked up again when opening
            ' it, and in PreTest to find and check it, so it must stay a single shared key.
            oSourceFileList = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            oFolderDestination.FileInfosList.Add(oSourceFileList)

            'Copie du fichier de la source vers la destination
            ' - oFolderDestination      : Objet FolderInfos
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderDestination)

            '' Ouvrir le fichier :
            '' - PathNames : Nom du fichier à ouvrir (string)
            oWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderDestination.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))

            'Set the focus in the file
            CType(oWorkBook, Microsoft.Office.Interop.Excel._Workbook).Activate()

            'Maximize the window
            If oWorkBook IsNot Nothing Then
                ' After Activate, the active window belongs to the exercise workbook. This is
                ' the window that gets maximized.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Mise en place des variables propres à l'exo dans le presse papier
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch exception As WindowsApplicationException
            'Ecriture dans le fichier de trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch exception As Exception

            Dim windowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exception)
            windowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU4x5615_Init_Error)

            'Ecriture de l'erreur dans le fichier de trace
            Trace.TraceError("Error : " & windowsApplicationException.ToString)
            'Ecriture dans le fichier de trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw windowsApplicationException

        Finally

            ' Only the local references are cleared. The workbook stays open in Excel for the
            ' learner.
            oWorkBook = Nothing
            oSourceFileList = Nothing
            oFolderDestination = Nothing

        End Try

        'Ecriture dans le fichier de trace
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' The base Init is reached only after the copy, open and FinalTasks steps all
        ' succeeded.
        Return MyBase.Init()

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>Mise en place des objects WorkBook et WorkSheet</summary>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        'Emplacement du fichier de trace : ...\Profiles\%username%\Local Settings\Temp
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        ' ActiveWorkbook is assumed to still be the exercise copy that Init opened and
        ' activated. The save that follows writes the comments and cursor positions into that
        ' copy on disk.
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oData As Object(,)
        Dim oCommentCells As Object(,)

        Try
            ' Objet WorkBook pour faire appel à l'application wordbook
            oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Creation d'un tableau
            oCommentCells = New Object(1, 1) {}
            ' Each row is a sheet number followed by a cell address. PreTest checks the same
            ' two pairs through IsCommentOK, so any change must be made in both places.
            oCommentCells(0, 0) = 1
            oCommentCells(0, 1) = "K79"

            oCommentCells(1, 0) = 2
            oCommentCells(1, 1) = "K13"

            'Création des commentaires
            My.Component.InitComplete.CreateComment(Me.Resources, oWorkBook, oCommentCells)

            'Creation d'un tableau où nous allons inscrire les Comptes cliqués
            oData = New Object(1, 1) {}
            ' Same layout as above: sheet number, then cell. This sets the starting cell on
            ' sheet 1 and on sheet 2.
            oData(0, 0) = 1
            oData(0, 1) = "A29"

            oData(1, 0) = 2
            oData(1, 1) = "A12"
            'Positionner le curseur dans la cellule A29 de la feuille 1 et A12 de la feuille 2
            My.Component.InitComplete.ActiveCell(Me.Resources, oWorkBook, oData)


            '------------------------------------------------------------------
            ' ENREGISTREMENT DU FICHIER
            CType(My.Component.ApplicationManager.Application.ActiveWorkbook, Microsoft.Office.Interop.Excel._Workbook).Save()

        Catch exception As WindowsApplicationException
            'Ecriture dans le fichier de trace
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch exception As Exception
            Dim windowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exception)
            windowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU4x5615_InitComplete_Error)

            'Ecriture de l'erreur dans le fichier de trace
            Trace.TraceError("Error : " & windowsApplicationException.ToString)
            'Ecriture dans le fichier de trace
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw windowsApplicationException
            
        Finally

            oWorkBook = Nothing

        End Try

        'Ecriture dans le fichier de trace
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>Vérifier que le mode edition est terminée</summary>
    ''' <remarks>Récupérer les information du fichier concerné (*.xlsx)</remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        'Emplacement du fichier de trace : ...\Profiles\%username%\Local Settings\Temp
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' Each check returns its own non-OK status at once, so the learner sees the first
        ' unmet condition. The order matters: the workbook is fetched before the checks that
        ' use it.
        Try

            ' Test avant initialisation du Test pour voir si les conditions sont remplies pour passer en status VerivierEtatAssignation
            Dim CommonTasksPreTestStatus As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)

            ' Si CommonTasksPreTestStatus n'est pas OK on ne continue pas
            If CommonTasksPreTestStatus.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Ecriture dans le fichier de trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return CommonTasksPreTestStatus

            End If

            ' Mise au premier plan de l'application Excel, si elle a été lancée
            My.Component.ApplicationManager.Activate()

            ' Verification que le mode editing est terminé pour ne pas oublier de modification
            Dim IsInEditModeStatus As AssignedUnit.ReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)

            ' Si le mode édition n'est pas terminée, on envoi un message d'erreur dans le bandeau au lieu de passer automatiquement au test qui lui est correct
            If IsInEditModeStatus.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Ecriture dans le fichier de trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return IsInEditModeStatus

            End If

            ' Récupération de l'objet WorkBook du fichier attendu
            Dim GetWorkBookStatus As AssignedUnit.ReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, oWorkBook, Path.GetFullPath(Path.Combine(Me.Paths.Item(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))

            ' Si le status de l'objet WorkBook n'est pas correct, on ne continue pas
            If GetWorkBookStatus.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Ecriture dans le fichier de trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                ' oWorkBook starts as Nothing and is only given to this call before the checks
                ' below use it. A non-OK status here stops the method before they run.
                Return GetWorkBookStatus
            End If

            ' Le workbook "Statistiques N-1 N" est visible (et n'est pas masqué)
            Dim IsFileHideStatus As AssignedUnit.ReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If IsFileHideStatus.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Ecriture dans le fichier de trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return IsFileHideStatus
            End If

            ' Le  workbook de données "Statistiques N-1 N" est actif
            Dim IsWorkBookActiveStatus As AssignedUnit.ReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWorkBook)

            ' Si ca ne correspond pas au fichier <Statistiques N-1 N.xlsx>, on n'arrive pas à continuer le processus
            If IsWorkBookActiveStatus.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Ecriture dans le fichier de trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return IsWorkBookActiveStatus
            End If

            ' Le workbook compte 2 feuilles (ni plus ni moins)
            Dim SheetNumberStatut As AssignedUnit.ReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWorkBook)
            If SheetNumberStatut.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Writing the file on the TraceLog
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return SheetNumberStatut
            End If

            ' Le nom des feuilles du workbook est conforme
            Dim SheetNameStatut As AssignedUnit.ReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWorkBook)
            If SheetNameStatut.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Writing the file on the TraceLog
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return SheetNameStatut
            End If

            ' Le workbook compte 1 commentaire dans le range K79 de la feuille "Effectifs 20xx"
            Dim CommentData1 As AssignedUnit.ReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkBook, 1, "K79")
            ' The sheet index and cell address checked here and below must match the pairs
            ' written by CreateComment in InitComplete (sheet 1 K79, sheet 2 K13).
            If CommentData1.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Writing the file on the TraceLog
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return CommentData1
            End If

            '' Le workbook compte 1commentaire dans le range K13 de la feuille "Attributions 20xx"
            Dim CommentData2 As AssignedUnit.ReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkBook, 2, "K13")
            If CommentData2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Writing the file on the TraceLog
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return CommentData2
            End If
            ' Verify that the worksheet contains 1 pivot table
            Dim PivotTableNumberStatus As AssignedUnit.ReadyState = My.Component.PreTest.IsPivotTableNumberOK(Me.Resources, CType(oWorkBook.Sheets(2), Microsoft.Office.Interop.Excel.Worksheet))

            ' Test reads PivotTables().Item(1) on sheet 2 with no guard of its own. It depends
            ' on this check passing first.
            If PivotTableNumberStatus.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Ecriture dans le fichier de trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PivotTableNumberStatus
            End If

        Catch exception As WindowsApplicationException
            'Ecriture dans le fichier de trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch exception As Exception

            Dim windowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exception)
            windowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU4x5615_PreTest_Error)

            'Ecriture de l'erreur dans le fichier de trace
            Trace.TraceError("Error : " & windowsApplicationException.ToString)
            'Ecriture dans le fichier de trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw windowsApplicationException
        Finally
            oWorkBook = Nothing
        End Try

        'Ecriture dans le fichier de trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' The base PreTest is reached only when every check above returned Ok.
        Return MyBase.PreTest()

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>Vérifier Filtres sélectionnés Communes and Mois exist </summary>
    ''' <param name="result">Resultat du test</param>
    ''' <remarks>Traitement du test</remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim ows As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim opivtabs As Microsoft.Office.Interop.Excel.PivotTables = Nothing
        Dim oPt As Microsoft.Office.Interop.Excel.PivotTable = Nothing
        Dim oFilterMonths As Microsoft.Office.Interop.Excel.Slicer = Nothing
        Dim oFilterTowns As Microsoft.Office.Interop.Excel.Slicer = Nothing

        ' The result is created before any check, so every return path hands back a filled
        ' result.
        result = New AssignedUnit.Result()

        'Récupération du WorkBook
        oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        ' Le tableau croisé dynamique est configuré. Pour cela on fait de vérifications par étapes. 
        ' D’abord on vérifie la présence de 2 filtres. S’il n’y a pas de filtre (ou un nombre différent de 2) on n’arrive pas à continuer la vérification
        ows = CType(oWorkBook.Sheets(2), Microsoft.Office.Interop.Excel.Worksheet)
        ' These lines run outside the Try block, so they rely on PreTest having already
        ' confirmed a pivot table on sheet 2. A failure here escapes without the Test error
        ' number and without the closing trace.
        opivtabs = CType(ows.PivotTables(), Microsoft.Office.Interop.Excel.PivotTables)
        oPt = opivtabs.Item(1)

        'Ecriture dans le fichier de trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A wrong answer still returns Ok, with Score 0 and a message. The ReadyState only
        ' reports that the test ran, not that the answer was right.
        Try

            ' Vérifier que les 2 filtres sont création d'un tableau croisé dynamique (TCD)
            If oPt.Slicers.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                If oPt.Slicers.Count <> 2 Then
                    result.Score = 0
                    ' Html_Response_B carries the "#1" placeholder, which is replaced by the
                    ' actual slicer count. For example, 3 slicers give "3".
                    result.Message = Resources.GetStringValue("Html_Response_B").Replace("#1", oPt.Slicers.Count.ToString)
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' ===========================================================================================
            ' Vérifier que les filtres sont bien les bons
            ' c'est-à-dire que les filtres doivent être <tous> les filtres présents des Communes et Mois
            ' No distinguishing both filters
            For index = 1 To 2
                ' Each of the two slicers must have a cache named after either Var_SourceTowns
                ' or Var_SourceMonths. Their order on the pivot table is free, so either one
                ' may come first.
                If oPt.Slicers(index).SlicerCache.Name <> Resources.GetStringValue("Var_SourceTowns") And oPt.Slicers(index).SlicerCache.Name <> Resources.GetStringValue("Var_SourceMonths") Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' Je sais qu'un des 2 filtres sera Communes ou Mois
            If oPt.Slicers(1).SlicerCache.Name = Resources.GetStringValue("Var_SourceMonths") Then
                ' The loop above guarantees that both caches carry one of the two expected
                ' names. So if slicer 1 is not the months slicer, it is taken as the towns
                ' slicer.
                oFilterMonths = oPt.Slicers(1)
                oFilterTowns = oPt.Slicers(2)
            Else
                oFilterTowns = oPt.Slicers(1)
                oFilterMonths = oPt.Slicers(2)
            End If

            ' Vérifier que les villes cochées du filtre <Communes> sont bien celles attendues
            If Not isSliceCorrect(oFilterTowns, 6, Resources.GetStringValue("Var_SelectTowns").Split(";"c)) Then
                ' Reached when the towns slicer's cache does not hold exactly 6 items, or when
                ' its selected item names differ from the ';'-separated Var_SelectTowns list.
                ' For example, "X;Y" requires exactly X and Y to be selected.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Vérifier que le mois coché du filtre <Mois> est bien celui attendu
            If Not isSliceCorrect(oFilterMonths, 3, {Resources.GetStringValue("Var_SelectMonths")}) Then
                ' The months cache must hold exactly 3 items, and exactly one of them, equal
                ' to Var_SelectMonths, may be selected. The value is wrapped in a one-element
                ' array, so it is never split.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Full marks are given only when every check passes. There is no partial score:
            ' every other exit sets 0.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch exception As WindowsApplicationException
            'Ecriture dans le fichier de trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch exception As Exception

            Dim windowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exception)
            windowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU4x5615_Test_Error)

            'Ecriture de l'erreur dans le fichier de trace
            Trace.TraceError("Error : " & windowsApplicationException.ToString)
            'Ecriture dans le fichier de trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw windowsApplicationException
        Finally
            ' The Finally block clears the references on every exit, including the early
            ' score-0 returns.
            oWorkBook = Nothing
            ows = Nothing
            opivtabs = Nothing
            oPt = Nothing
            oFilterMonths = Nothing
            oFilterTowns = Nothing

        End Try

        ' This is reached only after the full-score path. Each early return traces its own
        ' response key instead.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>Fermeture des fichiers de travail et restauration des paramètres personalisés</summary>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        'Emplacement du fichier de trace : ...\Profiles\%username%\Local Settings\Temp
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        ' The order matters. Edit mode is checked before any file is closed, and the working
        ' file is closed before the other files. The user settings are restored before the
        ' final check of the exercise folders.
        Try

            ' Vérification du statut de l'application pour continuer l'instruction du TestComplete
            Dim CommonTasksTestCompleteStatus As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            ' Si CommonTasksTestCompleteStatus n'est pas OK on teste si l'application est sans assignation avec la méthode CloseAllFileInJalralorFolders
            If CommonTasksTestCompleteStatus.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Si l'application active Excel a été supprimée et qu'il y a un dossier de travail, on essaye de fermer le fichier
                '     ==> si aucun fichier ouvert, pas d'erreur et ok pour continuer
                If CommonTasksTestCompleteStatus.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Verifier si le fichier a été fermé par l'apprenant
                    Dim CloseAllFileInJalralorFolderStatus As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    ' Closing files is attempted only when there is no current assignment. A
                    ' failure to close takes priority over the common-tasks status.
                    If CloseAllFileInJalralorFolderStatus.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                        'Ecriture dans le fichier de trace
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return CloseAllFileInJalralorFolderStatus
                    End If
                End If
                'Ecriture dans le fichier de trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' In every non-OK case, the original common-tasks status is returned, even
                ' when closing the files succeeded.
                Return CommonTasksTestCompleteStatus

            End If

            ' Verification que le mode editing est terminé pour ne pas oublier de modification
            Dim IsInEditModeStatus As AssignedUnit.ReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)

            ' Si le mode édition n'est pas terminée, on envoi un message d'erreur dans le bandeau au lieu de passer automatiquement au test qui lui est correct
            If IsInEditModeStatus.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Ecriture dans le fichier de trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return IsInEditModeStatus

            End If

            ' Fermeture de fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Fermeture tous fichier non attendu
            Dim CloseOtherFilesStatus As AssignedUnit.ReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If CloseOtherFilesStatus.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Ecriture dans le fichier de trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                ' Returning here skips RestoreParamUser below. The user's settings are
                ' restored only after the extra files have closed.
                Return CloseOtherFilesStatus

            End If

            '' Restauration des paramètres personalisés
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, Me.pioUserParameters)

            ' On regarde si il n'y a plus de fichiers ouverts dans les dossiers JALRALOR
            Dim CloseAllFileInJalralorFolderStatus2 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' The user settings have already been restored at this point, even if this last
            ' check fails.
            If CloseAllFileInJalralorFolderStatus2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Ecriture dans le fichier de trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return CloseAllFileInJalralorFolderStatus2
            End If

        Catch exception As WindowsApplicationException
            'Ecriture dans le fichier de trace
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch exception As Exception

            Dim windowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exception)
            windowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU4x5615_TestComplete_Error)

            'Ecriture de l'erreur dans le fichier de trace
            Trace.TraceError("Error : " & windowsApplicationException.ToString)
            'Ecriture dans le fichier de trace
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw windowsApplicationException
        End Try

        'Ecriture dans le fichier de trace
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

    '/* ************************************************************************** */
#Region " Private "

    ''' <summary>
    ''' Returns True only when the slicer's cache holds exactly iNumberItems items and its
    ''' selected item names equal sSelectedCaption as a multiset. The item Name is compared, not
    ''' the caption. An empty sSelectedCaption requires that no item is selected.
    ''' </summary>
    Private Function isSliceCorrect(ByVal oSliceBase As Microsoft.Office.Interop.Excel.Slicer, ByVal iNumberItems As Integer, ByVal sSelectedCaption() As String) As Boolean

        Dim oSlicerItem As Microsoft.Office.Interop.Excel.SlicerItem = Nothing
        Dim bRes = False
        Dim sSliceSelectedCaption As New List(Of String)

        ''Ecriture dans le fichier de trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "isSliceCorrect")
        Try

            ' Vérifier que le filtre contient le nombre d'éléments attendu
            If oSliceBase.SlicerCache.SlicerItems.Count <> iNumberItems Then
                'Ecriture dans le fichier de trace
                TraceHelp.FinTrace(Me.GetType.ToString, "isSliceCorrect", "False")
                ' The total item count is checked before any selection is read, so a cache of
                ' the wrong size fails regardless of what is selected.
                Return False
            End If

            ' Récupérer les éléments sélectionnés du filtre
            For index = 1 To oSliceBase.SlicerCache.SlicerItems.Count
                ' SlicerItems is indexed from 1, following the Excel collection.
                oSlicerItem = oSliceBase.SlicerCache.SlicerItems(index)
                If oSlicerItem.Selected Then
                    sSliceSelectedCaption.Add(oSlicerItem.Name)
                End If
            Next

            ' Equal counts are required here so that the indexed loop below cannot run past
            ' the end of the selected-names list.
            If sSelectedCaption.Length <> sSliceSelectedCaption.Count Then
                'Ecriture dans le fichier de trace
                TraceHelp.FinTrace(Me.GetType.ToString, "isSliceCorrect", "False")
                Return False
            End If

            ' Trier les tableau de string pour être sur que l'ordre d'ajout de la valeur du tableau est la même
            Array.Sort(sSelectedCaption)
            ' Both lists are sorted so that the order of selection and the order in the
            ' resource list do not matter. For example, expected {"B","A"} and selected
            ' {"A","B"} both become {"A","B"}. Array.Sort reorders the caller's array in
            ' place. Duplicate names must appear the same number of times in both lists.
            sSliceSelectedCaption.Sort()

            ' Vérifier que les éléments sélectionnés sont bien ceux attendus
            For index = 0 To sSelectedCaption.Length - 1
                ' The <> comparison follows the file's Option Compare setting for case.
                If sSelectedCaption(index) <> sSliceSelectedCaption(index) Then
                    'Ecriture dans le fichier de trace
                    TraceHelp.FinTrace(Me.GetType.ToString, "isSliceCorrect", "False")
                    Return False
                End If
            Next

            ' Si on arrive ici c'est que le filtre est coché correctement
            TraceHelp.FinTrace(Me.GetType.ToString, "isSliceCorrect", "True")
            Return True

        Catch exception As WindowsApplicationException
            ' Writing the file on the TraceLog
            TraceHelp.FinTrace(Me.GetType.ToString, "isSliceCorrect")
            Throw

        Catch exception As Exception

            Dim WindowdApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du isSliceCorrect de la classe : " & Me.GetType.ToString, exception)
            WindowdApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU4x5615_isSliceCorrect_Error)

            ' Writing the error on the TraceLog
            Trace.TraceError("Error : " & WindowdApplicationException.ToString)
            ' Writing the file on the TraceLog
            TraceHelp.FinTrace(Me.GetType.ToString, "isSliceCorrect")
            Throw WindowdApplicationException
        Finally
            ' Only the local reference is cleared; the slicer items themselves are left
            ' untouched.
            oSlicerItem = Nothing
        End Try

    End Function

#End Region

End Class
