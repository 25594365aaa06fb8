Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports System.IO
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component

''' <summary>
''' Assigned unit for a consolidation exercise. Init copies and opens the student's workbook.
''' InitComplete places comments and selections, then saves. PreTest checks that the workbook is
''' ready. Test grades the consolidation on sheet 6. TestComplete closes the files and restores the
''' user's settings. Each phase calls its MyBase counterpart only when it ends without an early
''' return.
''' </summary>
Friend Class AU4x5709
    Inherits AssignedUnitModel
    ' PreInit, Init    : déclaration des variables publiques avec mémorisation du nom de l'unité assignée
    ' InitComplete     : mise en fichier CC_A_INITCOMPLETE des contenus initiaux, des autres données,
    '                  suppressions dans le document de l'étudiant
    ' PreTest, Test    : actions de contrôle
    ' TestComplete : actions de sauvegarde.

#Region "Variables privées"
    ' Enumération des numéros d'exceptions spécifiques à l'unité assignée
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase has its own error number, set on wrapped exceptions, so a logged failure
        ''' names both this unit and the phase. The numbers run from 2180218 to 2180223.
        ''' </summary>
        AU4x5709_PreInit_Error = 2180218
        AU4x5709_Init_Error = 2180219
        AU4x5709_InitComplete_Error = 2180220
        AU4x5709_PreTest_Error = 2180221
        AU4x5709_Test_Error = 2180222
        AU4x5709_TestComplete_Error = 2180223
    End Enum
#End Region

#Region "Variables public"
    ''' <summary>
    ''' Filled by PreInit and handed back to RestoreParamUser in TestComplete, so the settings
    ''' captured before the exercise are restored on exit. It stays Nothing if PreInit returns
    ''' before SaveParamUser.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Propriétés publiques"
    ''' --------------------------------------------------------------------------------
    ''' <summary>
    '''     Identifiant unique du composant
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid As Guid
        Get
        End Get
    End Property
#End Region

#Region "Propriétés protected"
    ''' --------------------------------------------------------------------------------
    ''' <summary>
    '''     Retourne une référence sur l'objet contenant les différents chemins d'accès
    '''     utilisés par le composant
    ''' </summary>
    ''' <remarks>
    '''     Renvoyer soit une classe du namespace Jalralor.Editions.Common.Plugin.Base.Component,
    '''     soit dériver d'une de ces classes afin de pouvoir "étendre" leurs champs
    ''' </remarks>
    ''' --------------------------------------------------------------------------------
    Protected Shadows Property Paths As Component.Paths
        Get
            ' This is Shadows, not Overrides. Code that holds a base-class reference reaches the
            ' base Paths, not this property.
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Méthodes publiques"
    ''' --------------------------------------------------------------------------------
    ''' <summary>
    '''     Cette méthode est exécutée uniquement lors de la première exécution du
    '''     composant.
    ''' </summary>
    ''' <returns>ReadyState.Ok si tout s'est bien passé</returns>
    ''' --------------------------------------------------------------------------------
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim pResult As ReadyState
            ' Any state other than Ok is returned as is. That skips the common tasks, the saving
            ' of user parameters and MyBase.PreInit.
            pResult = My.Component.PreInit.IsValidApplication(Resources)
            ' Seule la valeur ReadyState.Ok permet de poursuivre le déroulement de la méthode
            If pResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return pResult
            End If
            ' ====================================================================================================
            ' Déroulement standard de la PreInit
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)
            ' Captured after CommonTasks and before MyBase.PreInit. TestComplete restores exactly
            ' this object.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)
            ' ====================================================================================================
        Catch ex1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException is rethrown unchanged with Throw, so it keeps its own
            ' ErrorNumber and stack. Any other exception is wrapped below with this phase's
            ' number.
            Throw
        Catch ex As System.Exception
            Dim Excep As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                                     Me.GetType.ToString, ex)
            Excep.ErrorNumber = enuExceptionNumber.AU4x5709_PreInit_Error
            Trace.TraceError("Error : " & Excep.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw Excep
        End Try
        ' FinTrace is called on every exit path, so each DebutTrace has a matching end. Here it
        ' comes before the base call.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Appel de la méthode PreInit du composant de base : permet de sécuriser l'environnement
        Return MyBase.PreInit()

    End Function


    ''' --------------------------------------------------------------------------------
    ''' <summary>
    '''     Cette méthode est exécutée avant l'affichage de la page instruction dans
    '''     chaque test. Elle est idéale pour ouvrir les fichiers nécessaires avant
    '''     la consultation de l'exercice par l'étudiant.
    ''' </summary>
    ''' <returns>ReadyState.Ok si tout s'est bien passé</returns>
    ''' --------------------------------------------------------------------------------
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim pFiles As FileInfos
        Dim pFolders As FolderInfos

        Dim oWorkBk As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            'Déclaration des fichiers à ouvrir
            pFolders = New FolderInfos
            pFolders.SourceFolder = Paths.SourceFilePath
            ' This folder and File_DestinationName_1 must match the path PreTest passes to
            ' GetWorkBook, or PreTest will not find the student's workbook.
            pFolders.DestinationFolder = Paths.Item(Resources)
            pFiles = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            pFolders.FileInfosList.Add(pFiles)
            'Copie des fichiers dans le dossier étudiant s'ils sont présents, sinon les crée à partir du dossier "JalralorTraining"
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(pFolders)
            'Ouverture du fichier dans le dossier étudiant
            oWorkBk = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(pFolders.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' Makes the opened workbook the ActiveWorkbook. InitComplete and Test both read
            ' ActiveWorkbook and do not reopen the file.
            oWorkBk.Activate()
            If Not oWorkBk Is Nothing Then
                ' ActiveWindow is the window of the workbook activated just above, so this
                ' maximizes the student's workbook.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))
        Catch ex1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As System.Exception
            Dim Excep As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                     Me.GetType.ToString, ex)
            Excep.ErrorNumber = enuExceptionNumber.AU4x5709_Init_Error
            Trace.TraceError("Error : " & Excep.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw Excep
        Finally
            ' Clearing these references only drops this method's hold on the objects. Nothing here
            ' closes the workbook, so it stays open for the student.
            oWorkBk = Nothing
            pFiles = Nothing
            pFolders = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' Appel de la méthode Init du composant de base : permet de sécuriser l'environnement
        Return MyBase.Init()
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    '''     Cette méthode est exécutée chaque fois qu'une page instruction est 
    '''     complètement chargée
    ''' </summary>
    ''' <returns>ReadyState.Ok si tout s'est bien passé</returns>
    ''' --------------------------------------------------------------------------------
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim oWorkBk As Microsoft.Office.Interop.Excel.Workbook
        oWorkBk = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'Mise en place d'une commentaire sur chaque cellule
            oWorkBk = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' Each pair is a number and a cell address. The five pairs must stay identical to the
            ' IsCommentOK calls in PreTest, which check the same numbers and cells. Entries 4 and
            ' 5 both use D7.
            Dim oArCommentNumber(,) As Object = {{1, "D8"}, {2, "K84"}, {3, "G21"}, {4, "D7"}, {5, "D7"}}
            My.Component.InitComplete.CreateComment(Resources, oWorkBk, oArCommentNumber)

            'Sélection de la cellules
            Dim oArSheets(,) As Object = {{1, "B3"}, {2, "B83"}, {3, "A4:E6"}, {4, "A1"}, {5, "A1"}, {6, "A2"}}
            ' This list has six entries, one more than the comment list. The workbook is saved
            ' right after, so the comments and selections become part of the file the student
            ' starts from.
            My.Component.InitComplete.ActiveCell(Resources, oWorkBk, oArSheets)

            'Sauvegarde du fichier initcomplete
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
        Catch ex1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim Excep As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                     Me.GetType.ToString, ex)
            Excep.ErrorNumber = enuExceptionNumber.AU4x5709_InitComplete_Error
            Trace.TraceError("Error : " & Excep.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw Excep
        Finally
            oWorkBk = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        ' Appel de la méthode InitComplete du composant de base : permet de sécuriser l'environnement
        Return MyBase.InitComplete()
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    '''     Cette méthode est exécutée avant l'exécution de la méthode Test.
    '''     Elle permet l'exécution de certaines tâches lors de la première exécution
    '''     de la méthode Test.
    ''' </summary>
    ''' <returns>ReadyState.Ok si tout s'est bien passé</returns>
    ''' --------------------------------------------------------------------------------
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim pResult As ReadyState

        Dim oWorkBk As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Déroulement standard de la PreTest
            ' méthode à utiliser quel que soit le type de Document
            pResult = My.Component.PreTest.CommonTasks(Resources)
            ' Each check below returns its non-Ok state straight to the caller. The first failure
            ' wins, and MyBase.PreTest runs only if every check passes.
            If pResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pResult
            End If
            ' Brings the Office application forward before the checks that read its state.
            My.Component.ApplicationManager.Activate()
            ' méthode de vérification concernant Office.
            ' Ces méthodes sont utilisables pour Word, Excel et Power Point
            pResult = My.Component.PreTest.IsInEditMode(Resources)
            If pResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pResult
            End If
            ' Affectation de la référence sur le document appartenant à l'application Office
            pResult = My.Component.PreTest.GetWorkBook(Resources, oWorkBk, Path.GetFullPath(Path.Combine(Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If pResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pResult
            End If
            ' Contrôle si le document n'est pas masqué pour l'étudiant
            pResult = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If pResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pResult
            End If
            ' Contrôle si le document est actif
            pResult = My.Component.PreTest.IsWorkBookActive(Resources, oWorkBk)
            If pResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pResult
            End If
            ' Contrôle du nombre de pages du document( = à une valeur - 3 par défaut)
            pResult = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkBk)
            If pResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pResult
            End If
            ' Contrôle des noms de pages du document(2 noms par défaut)
            pResult = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkBk)
            If pResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pResult
            End If
            ' Contrôle sur la bonne existence d'un commentaire sur la zone sélectionnée dans le document
            pResult = My.Component.PreTest.IsCommentOK(Resources, oWorkBk, 1, "D8")
            If pResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pResult
            End If
            ' Contrôle sur la bonne existence d'un commentaire sur la zone sélectionnée dans le document
            pResult = My.Component.PreTest.IsCommentOK(Resources, oWorkBk, 2, "K84")
            If pResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pResult
            End If
            ' Contrôle sur la bonne existence d'un commentaire sur la zone sélectionnée dans le document
            pResult = My.Component.PreTest.IsCommentOK(Resources, oWorkBk, 3, "G21")
            If pResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pResult
            End If
            ' Contrôle sur la bonne existence d'un commentaire sur la zone sélectionnée dans le document
            pResult = My.Component.PreTest.IsCommentOK(Resources, oWorkBk, 4, "D7")
            If pResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pResult
            End If
            ' Contrôle sur la bonne existence d'un commentaire sur la zone sélectionnée dans le document
            pResult = My.Component.PreTest.IsCommentOK(Resources, oWorkBk, 5, "D7")
            If pResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pResult
            End If
        Catch ex1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim Excep As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & _
                                     Me.GetType.ToString, ex)
            Excep.ErrorNumber = enuExceptionNumber.AU4x5709_PreTest_Error
            Trace.TraceError("Error : " & Excep.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw Excep
        Finally
            oWorkBk = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Appel de la méthode PreTest du composant de base : permet de sécuriser l'environnement
        Return MyBase.PreTest()
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    '''     Cette méthode est exécutée à chaque fois que l'étudiant clique sur le bouton
    '''     "Corriger"
    ''' </summary>
    ''' <param name="result">Résultat de la vérification</param>
    ''' <returns>ReadyState.Ok si tout s'est bien passé</returns>
    ''' --------------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState

        Dim oCurWorkBk As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oCurWorkSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oConsoSources As Object = Nothing


        result = New Result
        oCurWorkBk = My.Component.ApplicationManager.Application.ActiveWorkbook
        ' Sheets is indexed by position starting at 1. Moving or inserting a sheet before the
        ' summary sheet changes which sheet is graded.
        oCurWorkSheet = oCurWorkBk.Sheets(6)
        oCurWorkSheet.Activate()

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            'Check de la source de la fusion dans l'onglet Synthèse
            oConsoSources = oCurWorkSheet.ConsolidationSources
            ' Nothing means no consolidation has been set on this sheet. It is graded as missing
            ' sources, message B.
            If oConsoSources Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' The checks run in a fixed order, and the first failure sets score 0 and its message:
            ' B for missing sources, C for a wrong source, D for the function, E for the options.
            ' Every graded outcome returns ReadyState Ok, so the grade lives only in result.
            If TypeOf oConsoSources Is Array Then
                Dim oCurConso As Array = CType(oConsoSources, Array)
                ' The code reads indexes 1 and 2, matching the 1-based arrays Excel returns. A
                ' source fails only when it equals neither resource string. This means the two
                ' expected sources may appear in either order.
                If (oCurConso.GetValue(1).ToString <> Resources.GetStringValue("Var_ConsoSource1") And oCurConso.GetValue(1).ToString <> Resources.GetStringValue("Var_ConsoSource2")) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                Else
                    ' A single source gets message B, the same as no sources at all. The second
                    ' element is read only after this length check.
                    If oCurConso.Length >= 2 Then
                        If (oCurConso.GetValue(2).ToString <> Resources.GetStringValue("Var_ConsoSource1") And oCurConso.GetValue(2).ToString <> Resources.GetStringValue("Var_ConsoSource2")) Then
                            result.Score = 0
                            result.Message = Resources.GetStringValue("Html_Response_C")
                            TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                            Return New ReadyState(ReadyState.EnuReadyState.Ok)
                        Else
                            'Check de la fonction de la fusion
                            If oCurWorkSheet.ConsolidationFunction <> Microsoft.Office.Interop.Excel.XlConsolidationFunction.xlSum Then
                                result.Score = 0
                                result.Message = Resources.GetStringValue("Html_Response_D")
                                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                                Return New ReadyState(ReadyState.EnuReadyState.Ok)
                            End If
                            'Check des options de la fusion
                            If TypeOf oCurWorkSheet.ConsolidationOptions Is Array Then
                                Dim oOptions As Array = CType(oCurWorkSheet.ConsolidationOptions, Array)
                                ' Excel returns three Booleans here: labels in the top row, labels
                                ' in the left column, and links to the source data. All three must
                                ' be True. Indexes start at 1, as for the sources.
                                For i As Integer = 1 To 3
                                    If Not Convert.ToBoolean(oOptions.GetValue(i)) Then
                                        result.Score = 0
                                        result.Message = Resources.GetStringValue("Html_Response_E")
                                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                                        Return New ReadyState(ReadyState.EnuReadyState.Ok)
                                    End If
                                Next
                            Else
                                ' An options value that is not an array is graded like unchecked
                                ' options, message E.
                                result.Score = 0
                                result.Message = Resources.GetStringValue("Html_Response_E")
                                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                                Return New ReadyState(ReadyState.EnuReadyState.Ok)
                            End If
                        End If
                    Else
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_B")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                        Return New ReadyState(ReadyState.EnuReadyState.Ok)
                    End If
                End If
            End If
            ' Reached when no check above has returned.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw
        Catch ex As System.Exception
            Dim Excep As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & _
                                     Me.GetType.ToString, ex)
            Excep.ErrorNumber = enuExceptionNumber.AU4x5709_Test_Error
            Trace.TraceError("Error : " & Excep.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw Excep
        Finally
            oCurWorkBk = Nothing
            oCurWorkSheet = Nothing
            oConsoSources = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    '''     Cette méthode est exécutée quand l'étudiant clique sur un bouton de 
    '''     fermeture de l'exercice (tels que "Quitter", "Page suivante", ...)
    ''' </summary>
    ''' <returns>ReadyState.Ok si tout s'est bien passé</returns>
    ''' --------------------------------------------------------------------------------
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim pResult As ReadyState


        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Déroulement standard de la TestComplete
            ' Contrôle de la validité de l'exercice
            ' méthode à utiliser quel que soit le type de Document
            pResult = My.Component.TestComplete.CommonTasks(Resources)
            If pResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' No means no student file is open but at least one template is. The files from
                ' the training and template folders are then closed. No is still returned, unless
                ' the closing itself fails, in which case that state is returned.
                If pResult.ReadyState = ReadyState.EnuReadyState.None Then
                    ' Tous les fichiers ne sont pas ouverts : aucun fichier étudiant et un template au moins est ouvert.
                    ' Il faut fermer tous les documents ouverts à partir du dossier JalralorTraining et du dossier Template
                    Dim pResult1 As ReadyState
                    pResult1 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If pResult1.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return pResult1
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pResult
            End If
            ' méthode de vérification concernant office
            ' Ces méthodes sont utilisables pour Word, Excel et PowerPoint
            pResult = My.Component.PreTest.IsInEditMode(Resources)
            If pResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pResult
            End If
            ' Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            ' Close other files
            pResult = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The user's settings are restored only after the working file and the other files are
            ' closed. Any earlier non-Ok return skips the restore.
            If pResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pResult
            End If
            ' Restore user parameters
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)
            ' Close all created files in JalralorTraining and Template folders
            pResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If pResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pResult
            End If


        Catch ex1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim Excep As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                                     Me.GetType.ToString, ex)
            Excep.ErrorNumber = enuExceptionNumber.AU4x5709_TestComplete_Error
            Trace.TraceError("Error : " & Excep.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw Excep
        End Try
        ' MyBase.TestComplete runs only when every step above returned Ok.
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Appel de la méthode TestComplete du composant de base : permet de sécuriser l'environnement
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Méthodes protected"

#End Region

#Region "Méthodes private"
#End Region

End Class
