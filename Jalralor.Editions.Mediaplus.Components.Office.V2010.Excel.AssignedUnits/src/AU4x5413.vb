' Drives one exercise in an Excel-based assessment. It copies and opens a workbook for the
' learner, checks that the workbook can be tested, grades whether a single line sparkline group
' over H4:K7 was placed in L4:L7, and then closes files and restores the user's Excel settings.
' The host calls the overrides in lifecycle order PreInit, Init, InitComplete, PreTest, Test,
' TestComplete; each one hands shared work to My.Component helpers and, on success, returns the
' base class result. Settings captured in PreInit stay in pioUserParameters until TestComplete
' restores them, so both phases must run on the same instance. Every phase brackets its work with
' DebutTrace/FinTrace and turns unexpected exceptions into a WindowsApplicationException carrying
' its own error number.
#Region " Imports "

Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Office = Microsoft.Office.Core
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices.Marshal

Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit

Imports System.Windows.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports System.IO

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
#End Region

''' <summary>
''' Keeps one piece of state across the lifecycle, pioUserParameters, which PreInit writes and
''' TestComplete reads back. Init and PreTest both build the working file path from Paths(Resources)
''' and the File_DestinationName_1 resource, so the two must stay in step for PreTest to find the
''' file Init opened.
''' </summary>
Class AU4x5413
    Inherits AssignedUnitModel


    '***********************************************************************************************************
    'Personalisation : Gestion des paramètres / configurations utilisateur d'Excel
    'Déclaration de la variable sauvegardant les paramètres
    Dim pioUserParameters As Tools.UserParameters
    '***********************************************************************************************************

#Region " GUID "
    '************************************************************************************************************
    'DIDACTITIEL Vous ne devez jamais modifier le GUID
    '************************************************************************************************************
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#End Region

#Region " Paramètres "

    '********************************************************************************************************
    'Ne modifier pas sauf cas tout à fait particulier
    '********************************************************************************************************

    '*********************************************************************************************************
    Protected Property Paths() As Component.Paths
        Get
            ' Gives access to the path set read by PreInit, Init, PreTest and TestComplete: the
            ' source file path, the working folder, the personal folder and the template folder.
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " Méthodes "


    ''' <summary>
    ''' Runs before anything is copied or opened; if IsValidApplication reports anything but Ok,
    ''' that state goes back at once and neither the common tasks nor the settings snapshot take
    ''' place.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "PreInit")
        Try


            'Vérification des prérequis avant l'initialisation de l'UO
            Dim oReadyStateCommonTasks As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If oReadyStateCommonTasks.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
                ' The host receives the exact state from the validity check so it can act on it,
                ' and the base PreInit is skipped.
                Return oReadyStateCommonTasks
            End If

            'Implémentation des tâches communes à tous les PreInit
            'Par exemple, tâche récurrente Cas Pratique Office (voir Component.CasPratique)
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            '**************************************************************************************************************
            'Personalisation : Gestion de l'enregistrement/réinitialisation des paramètres / configurations utilisateur d'Excel
            '************************************************************************************************************** 
            'Sauvegarde des paramètres de l'utilisateur
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)
            '**************************************************************************************************************

        Catch oCommonExceptionLibrary As Common.Exceptions.WindowsApplicationException
            ' Library exceptions are rethrown untouched so their own error number survives; only
            ' other exceptions are wrapped below with this phase's number, and every method here
            ' follows the same pattern.
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
            Throw
        Catch oException As Exception
            ' The original exception is kept as the inner exception, and the full text is logged
            ' through Trace before the wrapped exception is thrown.
            Dim oAppException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.[GetType]().ToString(), oException)
            oAppException.ErrorNumber = CInt(enuExceptionNumber.AU4x5413_PreInit_Error)
            Trace.TraceError("Error : " & oAppException.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
            Throw oAppException
        End Try
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
        ' Reached only when every step succeeded; the base PreInit state, not a fixed Ok, is what
        ' the host sees.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise's source file into the working folder under its destination name, opens
    ''' that copy in Excel, maximizes its window and then runs the final init tasks. FolderInfos
    ''' carries one source folder, one destination folder and a list of FileInfos name pairs; the
    ''' list here holds a single pair, so one file is copied.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "Init")
        Dim oFiles As FileInfos
        Dim oFolders As FolderInfos
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Try
            'création d'une instance de la classe FolderInfos qui va contenir les informations sur le fichier source à copier et le dossier de destination
            oFolders = New FolderInfos()
            'récupération du chemin de la source du fichier à copier
            oFolders.SourceFolder = Me.Paths.SourceFilePath
            'récupération du chemin de destination où le fichier source sera copié
            oFolders.DestinationFolder = Me.Paths(Me.Resources)

            'création d'une instance de la classe FileInfos qui va contenir le nom du fichier à copier ainsi que le nom du fichier après la copie
            oFiles = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            'ajout à la liste des fichiers à copier, l'instance créee
            oFolders.FileInfosList.Add(oFiles)

            'appel la méthode de copie des fichiers
            FileSystem.FileCopy(oFolders)

            'ouverture du fichier qui vient d'être copié
            oWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(oFolders.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' Activate makes the opened copy the ActiveWorkbook, which InitComplete and Test read
            ' instead of keeping their own reference to it.
            oWorkBook.Activate()

            If oWorkBook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Exécution des tâches finales de l'initialisation de l'UO
            '- Destruction du dossier personnel de travail de l'exercice
            '- Copie du document source dans le dossier personnel de travail
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))
        Catch oCommonExceptionMediaplus As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")
            Throw
        Catch oException As Exception
            Dim oAppException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.[GetType]().ToString(), oException)
            oAppException.ErrorNumber = CInt(enuExceptionNumber.AU4x5413_Init_Error)
            Trace.TraceError("Error : " & oAppException.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")
            Throw oAppException
        Finally
            ' Clearing the locals only drops this method's references; the workbook stays open in
            ' Excel for the later phases.
            oWorkBook = Nothing
            oFiles = Nothing
            oFolders = Nothing
        End Try
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")
        Return MyBase.Init
    End Function


    ''' <summary>
    ''' Adds a comment to the active workbook and sets the starting cell, then saves so these
    ''' changes are on disk before the learner starts. The 1 and "K9" passed to CreateComment are
    ''' the same values PreTest later passes to IsCommentOK, so changing one requires changing the
    ''' other.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "InitComplete")
        'Déclaration de la variable Workbook
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Try
            'Affectation du classeur actif à la variable Workbook
            oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Each row of this two-dimensional array pairs a number with a cell address; there is
            ' one row here, so one comment is created.
            Dim vCoord1(,) As Object = {{1, "K9"}}
            My.Component.InitComplete.CreateComment(Me.Resources, oWorkBook, vCoord1)

            ' Builds the same 1-by-2 shape as vCoord1 element by element: Dim (0, 1) gives indexes
            ' 0..0 by 0..1, so the single row holds 1 and "G2".
            Dim vCoord(0, 1) As Object
            vCoord(0, 0) = 1
            vCoord(0, 1) = "G2"
            ' The G2 pair built above is handed to ActiveCell together with the workbook read from
            ' ActiveWorkbook.
            My.Component.InitComplete.ActiveCell(Me.Resources, oWorkBook, vCoord)

            'enregistrment du classeur
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch oJalralorException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
            Throw
        Catch oException As Exception
            Dim oAppException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.[GetType]().ToString(), oException)
            oAppException.ErrorNumber = CInt(enuExceptionNumber.AU4x5413_InitComplete_Error)
            Trace.TraceError("Error : " & oAppException.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
            Throw oAppException
        Finally
            'Libère la mémoire occupée par la variable Workbook
            oWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs the readiness checks in a fixed order and returns the first state that is not Ok, so
    ''' each later check can assume the earlier ones passed; for example, the sheet checks rely on
    ''' the workbook having been found and made active. Reaching the end returns the base PreTest
    ''' result.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "PreTest")
        'Déclaration de la variable Workbook
        Dim oReadyState As ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Try
            'Vérification des prérequis avant le test
            'Appel du module Test d'Excel de la Bibliothèque
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)

            'Test si les conditions pour lancer le module Test sont vérifiées
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' FinTrace runs before each early return so every DebutTrace is paired with a
                ' FinTrace in the trace log.
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return oReadyState
            End If

            'Active l'application au premier plan 
            My.Component.ApplicationManager.Activate()

            'Vérification que la 1ère application office ouverte est en mode modification
            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' Edit mode is checked only after Excel has been brought to the front, and both happen
            ' before any workbook lookup.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return oReadyState
            End If                     

            'Récupération du classeur de travail
            oReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, oWorkBook, Path.GetFullPath(Path.Combine(Me.Paths.Item(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' oWorkBook starts as Nothing; the checks below receive whatever GetWorkBook leaves in
            ' it for the working file path, which is built the same way as in Init.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return oReadyState
            End If

            'Vérification que le classeur est visible
            oReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            ' This check looks up the workbook by its file name alone, unlike GetWorkBook above,
            ' which is given the full path.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return oReadyState
            End If

            'Vérification que le classeur de travail est actif
            oReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWorkBook)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return oReadyState
            End If

            'Vérification du nombre de feuilles
            oReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWorkBook)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return oReadyState
            End If

            'Vérification que les noms des feuilles ont été changés
            oReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWorkBook)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return oReadyState
            End If

            ' Verifies the comment placed by InitComplete, using the same 1 and "K9" values.
            oReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkBook, 1, "K9")
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return oReadyState
            End If


            ' Last gate: Test assumes H4:K7 still holds the expected data, so any changed or
            ' cleared value stops here with a warning dialog instead of producing a score.
            oReadyState = Me.isValuesCorrect(Me.Resources, oWorkBook)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return oReadyState
            End If

        Catch oCommonExceptionMediaplus As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
            Throw
        Catch oException As Exception
            Dim oAppException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.[GetType]().ToString(), oException)
            oAppException.ErrorNumber = CInt(enuExceptionNumber.AU4x5413_PreTest_Error)
            Trace.TraceError("Error : " & oAppException.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
            Throw oAppException
        Finally
            'Libère la mémoire occupée par la variable Workbook
            oWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function




    ''' <summary>
    ''' Grades only the sparkline in L4:L7 of the first sheet and writes Score and Message into
    ''' result. Every graded outcome, pass or fail, returns an Ok state, so Ok means grading
    ''' finished, not that the learner passed. result is replaced with a new Result before anything
    ''' else, so the caller never sees an earlier result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As ReadyState

        'déclarations des variables 
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        result = New AssignedUnit.Result
        oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oRange As Microsoft.Office.Interop.Excel.Range = Nothing


        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "Test")
        Try

            '---------------------
            'POINT DE VERIFICATION
            '---------------------

            oSheet = oWorkbook.Sheets(1) 'Feuil1

            ' The checks run from coarsest to finest: no group, more than one group, wrong type,
            ' wrong source. The first one that fails selects message A, B, C or D with score 0.
            oRange = oSheet.Range("L4:L7")
            ' Pas de micro graphique dans la plage de cellules
            If oRange.SparklineGroups.Count = 0 Then
                ' Score 0 with an Ok state means the learner's work was graded as wrong, not that
                ' the pipeline failed.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Plus d'un micro graphique dans la plage de cellules
            If oRange.SparklineGroups.Count > 1 Then
                ' More than one group in the range fails here even if each group alone would be
                ' correct.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Mauvais type de micro graphique
            If oRange.SparklineGroups(1).Type <> Microsoft.Office.Interop.Excel.XlSparkType.xlSparkLine Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Mauvaise plage de cellules source de données
            If oRange.SparklineGroups(1).SourceData <> "H4:K7" Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If



            'la solution (note 100)
            'Lorsque tous les points de vérification sont exécutés il ne faut pas oublier de renseigner
            '	 le message de réussite par défaut à trouver dans le .RESX. Le plus souvent ce sera le
            '	 plus grand de tous les scores.
            result.Score = 100
            ' Reached only when all four checks pass; the success text comes from the shared
            ' HtmlWellDone resource rather than from an Html_Response key.
            result.Message = Me.Resources.HtmlWellDone

        Catch oCommonExceptionLibrary As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test")
            Throw
        Catch moneExc As Exception
            Dim oAppException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.[GetType]().ToString(), moneExc)
            oAppException.ErrorNumber = CInt(enuExceptionNumber.AU4x5413_Test_Error)
            Trace.TraceError("Error : " & oAppException.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test")
            Throw oAppException
        Finally
            'Libère les ressources mémoires occupées par les variables suivantes...
            oWorkbook = Nothing
            oSheet = Nothing
            oRange = Nothing

        End Try
        ' The "Ok" tag marks in the trace that grading reached the full score path, as opposed to
        ' the A to D exits above.
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)

    End Function



    ''' <summary>
    ''' Closes the working workbook and any other open files, restores the user's Excel settings
    ''' from the PreInit snapshot, and finally makes sure nothing remains open in the working or
    ''' template folders. The restore comes after the files are closed and before the final sweep;
    ''' if PreInit did not run on this instance, pioUserParameters is still Nothing when passed to
    ''' RestoreParamUser.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "TestComplete")
        Try
            '***********************************************************************************************************
            '1- Tâche commune à tous les TestComplete avec la méthode CommonTasks de la Lib TestComplete              
            ''Vérifie que le classeur "modèle/réponse automatique" est fermé
            '***********************************************************************************************************
            Dim oReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks reports None, a sweep of the working and template folders runs
                ' first; a failing sweep's state replaces None, otherwise None is still returned.
                ' Any other non-Ok state returns straight away without the sweep.
                If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim oReadyState_CloseAllFilesInJalralorFolders As ReadyState
                    oReadyState_CloseAllFilesInJalralorFolders = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If oReadyState_CloseAllFilesInJalralorFolders.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                        Return oReadyState_CloseAllFilesInJalralorFolders
                    End If
                End If
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                Return oReadyState
            End If

            '**********************************************************************************************************
            '2- Test si l'application office est bien ouverte et en mode modification
            '**********************************************************************************************************
            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                Return oReadyState
            End If

            '**********************************************************************************************************
            '3- #8 Fermeture du classeur de travail sans enregistrement 
            '**********************************************************************************************************
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            '**********************************************************************************************************
            '3-2 Fermeture éventuelle des autres classeurs/documents ouverts
            '**********************************************************************************************************
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' A failure to close other files stops here, so the user settings are not restored and
            ' the final sweep is skipped.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                Return oReadyState
            End If

            '************************************************************************************************************
            'Personalisation : Gestion de la restauration des paramètres / configurations utilisateur d'Excel
            '************************************************************************************************************
            '4- Restauration des paramètres éventuellement modifiés par l'enregistrement automatique                  
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, Me.pioUserParameters)
            '************************************************************************************************************  

            '**********************************************************************************************************
            '5- Plus rien ne doit rester ouvert dans les dossiers Jalralor (fichier source/solution)
            '**********************************************************************************************************
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                Return oReadyState
            End If
        Catch oCommonExceptionLibrary As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
            Throw
        Catch oException As Exception
            Dim oAppException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.[GetType]().ToString(), oException)
            oAppException.ErrorNumber = CInt(enuExceptionNumber.AU4x5413_TestComplete_Error)
            Trace.TraceError("Error : " & oAppException.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
            Throw oAppException
        End Try
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
        ' The base TestComplete is reached only after the final folder sweep reports Ok.
        Return MyBase.TestComplete()

    End Function

#Region "fonctions privées"

    ''' <summary>
    ''' Compares the 16 cells H4:K7 of the first sheet with the semicolon-separated Var_CellValues
    ''' resource, reading row by row, so the entry used is (i - 4) * 4 + (j - 8): H4 is entry 0, K4
    ''' entry 3, H5 entry 4 and K7 entry 15. The resource needs at least 16 entries; with fewer, the
    ''' index error is wrapped with the isValuesCorrect error number. oWorkBook is taken ByRef but
    ''' is not reassigned here.
    ''' </summary>
    Private Function isValuesCorrect(ByVal oResources As V1.ResourceManager, ByRef oWorkBook As Microsoft.Office.Interop.Excel.Workbook) As ReadyState
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "isValuesCorrect")
        Dim vcellValuesArray As String()
        Dim oErrorMessage As MessageBoxContent = Nothing
        Dim oCell As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim index As Integer = 0
        Try
            ' Split on ';' keeps empty entries, so a doubled separator shifts every later expected
            ' value by one position.
            vcellValuesArray = oResources.GetStringValue("Var_CellValues").Split(";"c)

            ' One warning message is built up front and reused for both an empty cell and a wrong
            ' value, so the learner is not told which cell differs.
            oErrorMessage = New MessageBoxContent
            With oErrorMessage
                .Message = Me.Resources.GetStringValue("General_Message_D")
                .Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Warning
            End With

            ' Rows 4 to 7 and columns 8 to 11 are H to K, the same block Test expects as the
            ' sparkline source.
            For i As Integer = 4 To 7
                For j As Integer = 8 To 11
                    oCell = CType(oWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet).Cells(i, j)
                    ' An empty cell gives Nothing for Value; checking that first avoids calling
                    ' ToString on Nothing.
                    If oCell.Value Is Nothing Then
                        TraceHelp.FinTrace(Me.[GetType]().ToString(), "isValuesCorrect")
                        Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oErrorMessage)
                    End If
                    ' The check compares text: a numeric cell comes back as a Double and is turned
                    ' into a string with the current culture, so 12 prints as "12" and a decimal
                    ' uses the local separator; the resource text must be written the same way.
                    If oCell.Value.ToString <> vcellValuesArray(index) Then
                        TraceHelp.FinTrace(Me.[GetType]().ToString(), "isValuesCorrect")
                        Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oErrorMessage)
                    End If
                    ' index advances only after a match, and any mismatch leaves the method, so
                    ' index always equals the number of cells matched so far.
                    index += 1
                Next
            Next
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "isValuesCorrect", "Ok")
            Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
        Catch oCommonExceptionLibrary As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "isValuesCorrect")
            Throw
        Catch oException As Exception
            Dim oAppException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode isValuesCorrect", oException)
            oAppException.ErrorNumber = CInt(enuExceptionNumber.AU4x5413_isValuesCorrect_Error)
            Trace.TraceError(String.Concat("Error : ", oAppException.ToString()))
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "isValuesCorrect")
            Throw oAppException
        Finally
            'Libère la mémoire occupée par la variable
            oCell = Nothing
        End Try
    End Function
#End Region

#End Region

#Region "Enumerations"

    ''' <summary>
    ''' Each phase and the private check use their own member when wrapping an unexpected exception,
    ''' so a logged ErrorNumber shows which step failed; the value is converted with CInt when it is
    ''' assigned.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x5413_PreInit_Error = 2179882
        AU4x5413_Init_Error = 2179883
        AU4x5413_InitComplete_Error = 2179884
        AU4x5413_PreTest_Error = 2179885
        AU4x5413_Test_Error = 2179886
        AU4x5413_TestComplete_Error = 2179887
        AU4x5413_isValuesCorrect_Error = 2179900
    End Enum

#End Region

End Class
