' Runs one Excel exercise through a fixed lifecycle of overridden phases: validate and prepare
' (PreInit), copy and open the workbook (Init), set up the task and record a baseline
' (InitComplete), check readiness (PreTest), grade (Test), and clean up (TestComplete). Two pieces
' of state link the phases. The user parameters saved in PreInit are handed back in TestComplete.
' The text box geometry recorded in InitComplete is what Test compares against, so InitComplete
' must run before Test. Each phase rethrows a WindowsApplicationException unchanged and wraps any
' other exception in one carrying that phase's number from the enum.
Imports System.IO
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports ExcelInterop = Microsoft.Office.Interop.Excel

Friend Class AU4x5417
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers attached to the wrapped exception, one per lifecycle phase, so a logged error
    ''' shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x5417_PreInit_Error = 2179925
        AU4x5417_Init_Error = 2179926
        AU4x5417_InitComplete_Error = 2179927
        AU4x5417_PreTest_Error = 2179928
        AU4x5417_Test_Error = 2179929
        AU4x5417_TestComplete_Error = 2179930
    End Enum

    ''' <summary>
    ''' Filled by SaveParamUser in PreInit and passed back to RestoreParamUser in TestComplete; it
    ''' stays Nothing if PreInit returned early before saving.
    ''' </summary>
    Dim pioUserParameters As AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' These four Single fields hold the text box geometry captured in InitComplete. They are the
    ''' reference values Test compares the live shape against.
    ''' </summary>
    Dim lWidth As Single
    Dim lHeight As Single
    Dim lLeft As Single
    Dim lTop As Single

    ''' <summary>
    ''' Récupération de l'ID de la solution
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Exposes the base pioPaths as Component.Paths; DirectCast throws InvalidCastException if an
    ''' object of another type was stored there.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Checks that the running application suits this exercise, runs the shared preparation, and
    ''' saves the user parameters; the base result is returned only when every step succeeds.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Verifie que l'issue est bien compatible avec l'application
            Dim pioRes As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok state returns at once, skipping the shared tasks, the parameter save and
            ' MyBase.PreInit.
            If pioRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return pioRes
            End If

            ' Traitement commun
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)
            ' Sauvegarde des paramètres utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch Ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' An exception that is already a WindowsApplicationException is rethrown as is,
            ' keeping its own error number.
            Throw
        Catch Ex As Exception
            ' Any other failure is wrapped so callers only see WindowsApplicationException, tagged
            ' with the PreInit number.
            Dim pioEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, Ex)

            pioEx.ErrorNumber = enuExceptionNumber.AU4x5417_PreInit_Error
            Trace.TraceError("Error : " & pioEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw pioEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the source file into the working folder, opens the copy in Excel, brings it to the
    ''' front maximized, then runs the shared final tasks; the base result is returned on success.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim pioWb As ExcelInterop.Workbook = Nothing
        Dim pioFolderInfo As FolderInfos
        Dim pioFile As FileInfos

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' Copie du fichier dans Mes cours
            pioFolderInfo = New FolderInfos
            pioFolderInfo.SourceFolder = Paths.SourceFilePath
            ' Paths(Resources) serves as the destination folder here, and PreTest later builds the
            ' workbook path from the same expression, so the two must stay in agreement.
            pioFolderInfo.DestinationFolder = Paths(Resources)
            pioFile = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            pioFolderInfo.FileInfosList.Add(pioFile)
            ' The copy must finish before the Open call, which opens the copy in the destination
            ' folder rather than the source file.
            FileSystem.FileCopy(pioFolderInfo)
            ' Ouvre le classeur
            pioWb = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(pioFolderInfo.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' Place le focus sur le classeur qui vient d'etre ouvert
            DirectCast(pioWb, ExcelInterop._Workbook).Activate()
            ' Agrandir la fenetre (re-placer)
            If Not pioWb Is Nothing Then
                ' ActiveWindow refers to the workbook activated just above, so only that
                ' workbook's window is maximized.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If
            ' Finalisation commune
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))
        Catch Ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch Ex As Exception
            Dim pioEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Ex)

            pioEx.ErrorNumber = enuExceptionNumber.AU4x5417_Init_Error
            Trace.TraceError("Error : " & pioEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw pioEx
        Finally
            ' Only the local references are cleared; the workbook stays open in Excel for the
            ' user.
            pioWb = Nothing
            pioFile = Nothing
            pioFolderInfo = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Sets up the task on the opened workbook and records the text box's size and position before
    ''' the user acts; the workbook is then saved.
    ''' </summary>
    Public Overloads Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim pioWb As ExcelInterop.Workbook = Nothing
        Dim pioSheet As ExcelInterop.Worksheet = Nothing
        Dim pioShape As ExcelInterop.Shape = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Relies on Init having made the copied workbook the active one.
            pioWb = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' Tâche 1 : Création d'un commentaire
            My.Component.InitComplete.CreateComment(Resources, pioWb, {{1, "K9"}})
            My.Component.InitComplete.ActiveCell(Resources, pioWb, {{1, "G2"}})
            ' Récupération des informations utiles sur l'objet
            pioSheet = DirectCast(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), ExcelInterop.Worksheet)
            ' The shape is found by the name stored in Var_NameTextBox; if no shape has that name
            ' the lookup throws, and the error is wrapped with the InitComplete number.
            pioShape = pioSheet.Shapes.Item(Resources.GetStringValue("Var_NameTextBox"))
            ' These values become the baseline for Test; running Test without this step leaves all
            ' four at zero.
            lWidth = pioShape.Width
            lHeight = pioShape.Height
            lLeft = pioShape.Left
            lTop = pioShape.Top
            ' sauvegarde le fichier pour activer le commentaire
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch Ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch Ex As Exception
            Dim pioEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Ex)

            pioEx.ErrorNumber = enuExceptionNumber.AU4x5417_InitComplete_Error
            Trace.TraceError("Error : " & pioEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw pioEx
        Finally
            pioWb = Nothing
            pioSheet = Nothing
            pioShape = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs a chain of readiness checks in a fixed order. The first non-Ok state is returned at
    ''' once and the later checks are skipped; MyBase.PreTest runs only when all checks pass.
    ''' </summary>
    Public Overloads Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim pioRes As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pioWb As ExcelInterop.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Traitement realise systematiquement
            pioRes = My.Component.PreTest.CommonTasks(Resources)
            If pioRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioRes
            End If

            ' Affiche l'application
            My.Component.ApplicationManager.Activate()

            ' Vérification que l'utilisateur n'est pas en train d'éditer une valeur (sinon la sauvegarde n'aura pas le bon contenu)
            pioRes = My.Component.PreTest.IsInEditMode(Resources)
            If pioRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioRes
            End If

            ' Vérifie que le classeur est toujours ouvert 
            pioRes = My.Component.PreTest.GetWorkBook(Resources, pioWb, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If pioRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioRes
            End If

            ' Verifie que le fichier n'est pas caché
            pioRes = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If pioRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioRes
            End If

            ' Mettre le classeur actif
            pioRes = My.Component.PreTest.IsWorkBookActive(Resources, pioWb)
            If pioRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioRes
            End If

            ' verifie que le nombre de feuilles est toujours correct
            pioRes = My.Component.PreTest.IsSheetNumberOK(Resources, pioWb)
            If pioRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioRes
            End If

            ' verifie que le nom des feuilles n'a pas changé
            pioRes = My.Component.PreTest.IsSheetsNameOK(Resources, pioWb)
            If pioRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioRes
            End If

            ' Vérifie que le commentaire existe
            pioRes = My.Component.PreTest.IsCommentOK(Resources, pioWb, 1, "K9")
            If pioRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioRes
            End If
            ' Vérifie que la zone de texte existe
            pioRes = My.Component.PreTest.IsTextBoxOK(Resources, pioWb, 1)
            If pioRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioRes
            End If

        Catch Ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch Ex As Exception
            Dim pioEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, Ex)

            pioEx.ErrorNumber = enuExceptionNumber.AU4x5417_PreTest_Error
            Trace.TraceError("Error : " & pioEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw pioEx
        Finally
            pioWb = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the exercise from the text box geometry: the size must be unchanged and the position
    ''' must have moved. Each outcome returns an Ok state; the score and message carry the verdict.
    ''' </summary>
    Public Overloads Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim pioWb As ExcelInterop.Workbook = Nothing
        Dim pioSheet As ExcelInterop.Worksheet = Nothing
        Dim pioShape As ExcelInterop.Shape = Nothing

        ' A new Result replaces whatever the caller passed in, so the score and message always
        ' come from this run.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        pioWb = My.Component.ApplicationManager.Application.ActiveWorkbook

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' The shape is looked up again by name on sheet 1 of the active workbook, the same
            ' place the baseline was taken from.
            pioSheet = DirectCast(pioWb.Sheets(1), ExcelInterop.Worksheet)
            pioShape = pioSheet.Shapes.Item(Resources.GetStringValue("Var_NameTextBox"))
            ' Exact Single comparison: with a baseline of 200 by 50, a shape now 200 by 51 fails
            ' here with Html_Response_A and score 0, wherever it sits.
            If Not pioShape.Width = lWidth Or Not pioShape.Height = lHeight Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Reached only with the size unchanged. With a baseline of left 100 and top 40, a
            ' shape still at 100, 40 gets Html_Response_B; at 150, 40 the And is false and the
            ' shape passes, so a move along a single axis is enough.
            If pioShape.Left = lLeft And pioShape.Top = lTop Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Full marks need both conditions: size equal to the baseline and position different
            ' from it.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch Ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch Ex As Exception
            Dim pioEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, Ex)

            pioEx.ErrorNumber = enuExceptionNumber.AU4x5417_Test_Error
            Trace.TraceError("Error : " & pioEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw pioEx
        Finally
            pioWb = Nothing
            pioSheet = Nothing
            pioShape = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Closes the exercise files, restores the user parameters and clears the working folders. Each
    ''' step that returns a state stops the sequence on the first non-Ok one; MyBase.TestComplete
    ''' runs only when all succeed.
    ''' </summary>
    Public Overloads Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim pioRes As Client.Plugin.Base.AssignedUnit.ReadyState

            ' Traitement realise systematiquement 
            pioRes = My.Component.TestComplete.CommonTasks(Resources)
            If pioRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only None still closes every file in the working folders before
                ' returning. Any other non-Ok state returns at once and leaves those files
                ' open. If the closing fails, its state is returned instead of the CommonTasks
                ' state.
                If pioRes.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim pioResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If pioResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return pioResult
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioRes
            End If

            ' Vérification que l'utilisateur n'est pas en train d'éditer une valeur (sinon la sauvegarde n'aura pas le bon contenu)
            pioRes = My.Component.PreTest.IsInEditMode(Resources)
            If pioRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioRes
            End If

            ' Fermer le classeur
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Traitement realise systematiquement
            pioRes = My.Component.TestComplete.CloseOtherFiles(Resources)
            If pioRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioRes
            End If

            ' Restaure les parametres utilisateur
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' A final sweep of every file left open in the working and template folders, done
            ' after the parameters are restored.
            pioRes = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If pioRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioRes
            End If

        Catch Ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch Ex As Exception
            Dim pioEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, Ex)

            pioEx.ErrorNumber = enuExceptionNumber.AU4x5417_TestComplete_Error
            Trace.TraceError("Error : " & pioEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw pioEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
End Class
