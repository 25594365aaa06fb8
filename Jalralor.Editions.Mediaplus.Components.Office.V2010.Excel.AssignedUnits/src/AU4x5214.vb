Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports ExcelInterop = Microsoft.Office.Interop.Excel
Imports System.Diagnostics
Imports System.IO
Imports WinApp = Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Plugin = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports PluginComponent = Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

''' <summary>
''' Grading unit for one Excel exercise. Each phase override runs its own steps and calls the base
''' class only when all of them succeed. A not-Ready state returned earlier skips the base call.
''' </summary>
Friend Class AU4x5214
    Inherits AssignedUnitModel

#Region "Enum"
    Private Enum enuExceptionNumber

        ''' <summary>
        ''' Each number is set as ErrorNumber only when a phase wraps an exception that is not
        ''' already a WindowsApplicationException. Those are rethrown and keep their own number.
        ''' </summary>
        AU4x5214_PreInit_Error = 2179720 'Exception during the PreInit phase
        AU4x5214_Init_Error = 2179721 'Exception during the Init phase
        AU4x5214_InitComplete_Error = 2179722  'Exception during the InitComplete phase
        AU4x5214_PreTest_Error = 2179723 'Exception during the PreTest phase
        AU4x5214_Test_Error = 2179724 'Exception during the Test phase
        AU4x5214_TestComplete_Error = 2179725 'Exception during the TestComplete phase

    End Enum
#End Region

#Region "Methods"
    Private pioUserParameters As UserParameters
#End Region

#Region " Shared functions"

    ''' <summary>
    ''' Vérifie que la liste des feuilles du classeur à la liste de feuilles attendues
    ''' </summary>
    ''' <param name="resources"></param>
    ''' <param name="oWorkbook"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsSheetsName214OK(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal oWorkbook As ExcelInterop.Workbook) As Boolean
        Dim oWs As ExcelInterop.Worksheet = Nothing
        Dim iIndex As Integer = 1
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsSheetsName214OK")

        Try
            ' Only sheets that exist are compared, so a missing expected sheet is not caught here.
            ' A chart sheet fails the DirectCast and ends up as a WindowsApplicationException.
            For Each oWorkSheet In oWorkbook.Sheets
                oWs = DirectCast(oWorkSheet, ExcelInterop.Worksheet)
                ' Sheet 1 is skipped because Test checks its name against Var_SheetName1. AndAlso
                ' means Name_Sheet_1 is never looked up. Every other sheet at position N must
                ' match Name_Sheet_N, ignoring case on both sides.
                If Not oWs.Index = 1 AndAlso Not oWs.Name.ToLower = resources.GetStringValue("Name_Sheet_" & iIndex).ToLower Then Return False
                ' iIndex also counts sheet 1, so it stays equal to the sheet's position and the
                ' resource keys line up with the tabs. For example, the third tab is compared with
                ' Name_Sheet_3.
                iIndex += 1
            Next
            TraceHelp.FinTrace(Me.GetType.ToString, "IsSheetsName214OK", "Ok")
            Return True
        Catch eniex As WindowsApplicationException
            'Création des log et arrêt de la méthode
            TraceHelp.FinTrace(Me.GetType.ToString, "IsSheetsName214OK")
            ' Rethrown as is, so the ErrorNumber set by the inner code is kept.
            Throw
        Catch ex As Exception
            'Création des log et arrêt de la méthode
            Dim jalralorExcept As New WindowsApplicationException("Une erreur est survenue durant la vérification du nom de feuilles du classeur de travail", ex)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsSheetsName214OK")
            Throw jalralorExcept
        Finally
            ' Only clears the local reference.
            oWs = Nothing
        End Try
    End Function
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' Nothing for the Guid structure is Guid.Empty.
            Return Nothing
        End Get
    End Property

    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths
        Get
            ' DirectCast throws InvalidCastException if pioPaths holds any other type.
            Return DirectCast(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Surcharge de la fonction PreInit pour les test de pré-initialisation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As WinApp.AssignedUnit.ReadyState
        Dim readystate As WinApp.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            'Vérifie que c'est la bonne applicaion qui est utilisée
            readystate = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Returns without calling MyBase.PreInit and without saving the user settings.
            If readystate.ReadyState <> WinApp.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readystate
            End If

            'Tache commune
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Sauvegarde les paramêtres utilisateur avant exécution du document macro
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources(), Paths.SourceFilePath)
        Catch eniex As WindowsApplicationException
            'Création des log et arrêt de la méthode
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            'Création des log et arrêt de la méthode
            Dim jalralorExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            jalralorExcept.ErrorNumber = enuExceptionNumber.AU4x5214_PreInit_Error
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw jalralorExcept
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function


    ''' <summary>
    ''' Surcharge de la fonction Init pour les test d'initialisation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As WinApp.AssignedUnit.ReadyState
        Dim oFolderInfos As PluginComponent.FolderInfos
        Dim oFileInfos As PluginComponent.FileInfos
        Dim oWb As ExcelInterop.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            'Dossiers source/destination
            oFolderInfos = New PluginComponent.FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            ' PreTest looks the workbook up under Paths(Resources) with the same file name, so
            ' both places must build the path the same way.
            oFolderInfos.DestinationFolder = Paths(Resources)

            'Definition des fichiers
            oFileInfos = New PluginComponent.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            'Ajout de fichiers dans le dossier
            oFolderInfos.FileInfosList.Add(oFileInfos)

            'Copier le dossier
            PluginComponent.FileSystem.FileCopy(oFolderInfos)

            'Ouvrir le classeur
            oWb = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))

            'Activer la fenetre du classeur
            DirectCast(oWb, ExcelInterop._Workbook).Activate()

            If Not oWb Is Nothing Then
                'Maximiser la fenetre
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

            'Tache commune
            My.Component.Init.FinalTasks(Me.Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))
        Catch eniex As WindowsApplicationException
            'Création des log et arrêt de la méthode
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            'Création des log et arrêt de la méthode
            Dim jalralorExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            jalralorExcept.ErrorNumber = enuExceptionNumber.AU4x5214_Init_Error
            Trace.TraceError("Error : " & jalralorExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw jalralorExcept
        Finally
            oWb = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Surcharge de la fonction InitComplete
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As WinApp.AssignedUnit.ReadyState
        Dim oWb As ExcelInterop.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' This is the workbook Init opened and activated; it is not looked up by name here.
            oWb = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Tache commence
            Dim arrCellsWithComments(,) As Object

            'Ajouter des commentaires
            arrCellsWithComments = {{1, "L11"}, {1, "E12"}, {2, "D11"}, {3, "D11"}, {4, "D11"}}
            My.Component.InitComplete.CreateComment(Me.Resources, oWb, arrCellsWithComments)

            'Positionner des cellules actives
            Dim arrCellsActive(,) As Object
            ' Sheet 1 with C12 is listed last of the four.
            arrCellsActive = {{4, "A1"}, {3, "A1"}, {2, "A1"}, {1, "C12"}}
            My.Component.InitComplete.ActiveCell(Me.Resources, oWb, arrCellsActive)

            'Tache finie
            'sauvegarder le classeur
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
        Catch eniex As WindowsApplicationException
            'Création des log et arrêt de la méthode
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            'Création des log et arrêt de la méthode
            Dim jalralorExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            jalralorExcept.ErrorNumber = enuExceptionNumber.AU4x5214_InitComplete_Error
            Trace.TraceError("Error : " & jalralorExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw jalralorExcept
        Finally
            oWb = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Surcharge de la fonction PreTest 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As WinApp.AssignedUnit.ReadyState
        Dim readystate As WinApp.AssignedUnit.ReadyState
        Dim oWb As ExcelInterop.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            'Tache commune
            readystate = My.Component.PreTest.CommonTasks(Me.Resources)
            'Retour en cas d'erreur
            If readystate.ReadyState <> WinApp.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readystate
            End If

            'Activer la fenetre
            My.Component.ApplicationManager.Activate()

            'Le document doit être en mode édition
            readystate = My.Component.PreTest.IsInEditMode(Me.Resources)
            'Retour en cas d'erreur
            If readystate.ReadyState <> WinApp.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readystate
            End If

            'Retrouver le classeur
            readystate = My.Component.PreTest.GetWorkBook(Me.Resources, oWb, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            'Retour en cas d'erreur
            If readystate.ReadyState <> WinApp.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readystate
            End If

            'Vérif que le fichier de travail est caché
            readystate = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            'Retour en cas d'erreur
            If readystate.ReadyState <> WinApp.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readystate
            End If

            'On vérifie que le classeur est l'élément actif de l'utilisateur
            readystate = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWb)
            'Retour en cas d'erreur
            If readystate.ReadyState <> WinApp.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readystate
            End If

            'Vérifie le nombre de feuilles dans le classeur
            readystate = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWb)
            'Retour en cas d'erreur
            If readystate.ReadyState <> WinApp.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readystate
            End If

            'Vérifie les commentaires sur le classeur
            readystate = My.Component.PreTest.IsCommentOK(Me.Resources, oWb, 1, "E12")
            'Retour en cas d'erreur
            If readystate.ReadyState <> WinApp.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readystate
            End If
            readystate = My.Component.PreTest.IsCommentOK(Me.Resources, oWb, 1, "L11")
            'Retour en cas d'erreur
            If readystate.ReadyState <> WinApp.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readystate
            End If
            readystate = My.Component.PreTest.IsCommentOK(Me.Resources, oWb, 2, "D11")
            'Retour en cas d'erreur
            If readystate.ReadyState <> WinApp.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readystate
            End If
            readystate = My.Component.PreTest.IsCommentOK(Me.Resources, oWb, 3, "D11")
            'Retour en cas d'erreur
            If readystate.ReadyState <> WinApp.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readystate
            End If
            readystate = My.Component.PreTest.IsCommentOK(Me.Resources, oWb, 4, "D11")
            'Retour en cas d'erreur
            If readystate.ReadyState <> WinApp.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readystate
            End If
        Catch eniex As WindowsApplicationException
            'Création des log et arrêt de la méthode
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            'Création des log et arrêt de la méthode
            Dim jalralorExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            jalralorExcept.ErrorNumber = enuExceptionNumber.AU4x5214_PreTest_Error
            Trace.TraceError("Error : " & jalralorExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw jalralorExcept
        Finally
            oWb = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
    ''' <summary>
    ''' Surcharge de la fonction Test 
    ''' </summary>
    ''' <param name="result">objet contenant le résultat</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Overrides Function Test(ByRef result As Plugin.AssignedUnit.Result) As WinApp.AssignedUnit.ReadyState
        Dim oWorkbook As ExcelInterop.Workbook = Nothing
        Dim oWorksheet As ExcelInterop.Worksheet = Nothing
        ' The Result is created before anything else, so the caller holds a new one even if
        ' reading ActiveWorkbook fails.
        result = New Plugin.AssignedUnit.Result()
        oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            'Récupération de la première feuille
            oWorksheet = DirectCast(oWorkbook.Sheets(1), ExcelInterop.Worksheet)
            ' Only the sheet name is lowered, so Var_SheetName1 must be stored in lowercase or
            ' this check fails for every answer.
            If oWorksheet.Name.ToLower <> Resources.GetStringValue("Var_SheetName1") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                'Création des log et arrêt de la méthode
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' A wrong answer is still returned as Ready; only the score and the message mark
                ' it as failed.
                Return New WinApp.AssignedUnit.ReadyState(WinApp.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If Not IsSheetsName214OK(Me.Resources, oWorkbook) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                'Création des log et arrêt de la méthode
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New WinApp.AssignedUnit.ReadyState(WinApp.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' -4142 is Excel's xlColorIndexNone, meaning the tab has no colour. Any other colour
            ' index passes this check.
            If CInt(oWorksheet.Tab.ColorIndex) = -4142 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                'Création des log et arrêt de la méthode
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New WinApp.AssignedUnit.ReadyState(WinApp.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch eniex As WindowsApplicationException
            'Création des log et arrêt de la méthode
            Throw
        Catch ex As Exception
            'Création des log et arrêt de la méthode
            Dim jalralorExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            jalralorExcept.ErrorNumber = enuExceptionNumber.AU4x5214_Test_Error
            Trace.TraceError("Error : " & jalralorExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw jalralorExcept
        Finally
            oWorkbook = Nothing
            oWorksheet = Nothing
        End Try

        'Création des log et arrêt de la méthode
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New WinApp.AssignedUnit.ReadyState(WinApp.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Surcharge de la fonction TestComplete 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As WinApp.AssignedUnit.ReadyState
        Dim readystate As WinApp.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Tache commune
            readystate = My.Component.TestComplete.CommonTasks(Me.Resources)
            'Retour en cas d'erreur
            If readystate.ReadyState <> WinApp.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only None leads to closing the files in the working and template folders.
                ' Even when that close succeeds, the original not-ready state is still returned,
                ' so the rest of TestComplete is skipped.
                Select Case readystate.ReadyState
                    Case WinApp.AssignedUnit.ReadyState.EnuReadyState.None
                        'Si le fichier source et un fichier template est en cours d'utilisation.
                        Dim readystate1 As WinApp.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Me.Resources)
                        'Retour en cas d'erreur
                        If readystate1.ReadyState <> WinApp.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                            Return readystate1
                        End If
                End Select
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readystate
            End If

            'Le document doit être en mode édition
            readystate = My.Component.PreTest.IsInEditMode(Me.Resources)
            'Retour en cas d'erreur
            If readystate.ReadyState <> WinApp.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readystate
            End If

            'Fermer le document de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Tache commence
            'Fermer les autres fichiers
            readystate = My.Component.TestComplete.CloseOtherFiles(Resources)
            'Retour en cas d'erreur
            If readystate.ReadyState <> WinApp.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readystate
            End If

            'Restaurer les paramêtres utilisateur de l'utilisateur
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Paths.SourceFilePath, Me.pioUserParameters)


            'Tache commune
            'Fermer les fichiers dans le dossier source et destination
            readystate = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Me.Resources)
            'Retour en cas d'erreur
            If readystate.ReadyState <> WinApp.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readystate
            End If
        Catch eniex As WindowsApplicationException
            'Création des log et arrêt de la méthode
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            'Création des log et arrêt de la méthode
            Dim jalralorExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            jalralorExcept.ErrorNumber = enuExceptionNumber.AU4x5214_TestComplete_Error
            Trace.TraceError("Error : " & jalralorExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw jalralorExcept
        End Try
        'Création des log et arrêt de la méthode
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region
End Class
