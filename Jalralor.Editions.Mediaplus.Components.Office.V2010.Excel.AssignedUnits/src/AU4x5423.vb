' Grades one Excel exercise through the six phase overrides of AssignedUnitModel. PreInit checks
' the application and saves the user's settings, and Init copies the exercise workbook and opens
' it. InitComplete marks K9 with a comment, sets G2 as the active cell and saves; it relies on
' Init having left that workbook active. PreTest runs a chain of state checks, Test scores the
' picture on the first sheet, and TestComplete closes files and restores the settings saved in
' PreInit. A helper returning a non-Ok ReadyState ends the phase at once with that state, and
' exceptions other than WindowsApplicationException are wrapped with the phase's number.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports c_Xls = Microsoft.Office.Interop.Excel


''' <summary>
''' Phase overrides share one instance, so state set in an early phase, such as pioUserParameters,
''' is read back in TestComplete.
''' </summary>
Friend Class AU4x5423
    Inherits AssignedUnitModel

#Region "Enumerations"

    ''' <summary>
    ''' One error number per phase, set on the wrapping WindowsApplicationException so a caller can
    ''' tell which phase failed; the values run consecutively from PreInit to TestComplete.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x5423_PreInit_Error = 2180032
        AU4x5423_Init_Error = 2180033
        AU4x5423_InitComplete_Error = 2180034
        AU4x5423_PreTest_Error = 2180035
        AU4x5423_Test_Error = 2180036
        AU4x5423_TestComplete_Error = 2180037
    End Enum
#End Region

    ''' <summary>
    ''' Filled by PreInit from SaveParamUser and handed back to RestoreParamUser in TestComplete; it
    ''' stays Nothing if PreInit returned early or failed before that call.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#Region "Properties"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths so this class sees the Excel component's Paths type, which exposes
    ''' SourceFilePath, PersonalFolder, TemplateFolder and the default indexer taking Resources.
    ''' </summary>
    Protected Shadows Property Paths As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths
        Get
            ' DirectCast throws InvalidCastException if the inherited pioPaths field holds any
            ' other Paths type; it is not converted.
            Return DirectCast(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths)
        End Get
        Set(value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "PreInit"
    ''' <summary>
    ''' Runs before Init; success here means the application is valid and the user's settings have
    ''' been captured for later restoration.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim ClientApplicationState As AssignedUnit.ReadyState

            'Vérification de la programmation d'exercice
            ClientApplicationState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' An invalid application ends the phase before CommonTasks or SaveParamUser, so
            ' nothing is changed on the user's side and pioUserParameters stays unset.
            If ClientApplicationState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ClientApplicationState
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            ' Saves the settings under Paths.SourceFilePath; TestComplete restores them with the
            ' same path, so the two calls must keep the same arguments.
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the PreInit number and logged through
            ' Trace.TraceError before being rethrown; the original stays as the inner exception.
            Dim sioEx As WindowsApplicationException
            sioEx = New WindowsApplicationException("Une erreur est survenue durant la phase de " &
            "pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            sioEx.ErrorNumber = enuExceptionNumber.AU4x5423_PreInit_Error
            Trace.TraceError("Error : " & sioEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw sioEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is returned only once every step above has succeeded.
        Return MyBase.PreInit
    End Function

#End Region

#Region "Init"
    ''' <summary>
    ''' Copies the exercise file into the working folder, opens the copy in Excel, maximises it and
    ''' finishes with the component's final tasks.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim sioFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim sioFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim ClientWorkbook As c_Xls.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            sioFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            'Initialisation des propriétés de la classe que je vais utiliser pour copier les fichiers
            sioFolderInfos.SourceFolder = Paths.SourceFilePath
            ' The destination comes from the Paths default indexer; PreTest and TestComplete call
            ' the same indexer, so they look in the folder this copy lands in.
            sioFolderInfos.DestinationFolder = Paths(Resources)

            ' Exactly one source/destination name pair is queued, so FileCopy handles a single
            ' file; both names are resource strings, not literals.
            sioFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"),
                                                   Resources.GetStringValue("File_DestinationName_1"))
            sioFolderInfos.FileInfosList.Add(sioFileInfos)

            'Copie des fichiers
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(sioFolderInfos)

            'Ouverture des fichiers
            ClientWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(
                System.IO.Path.GetFullPath(Path.Combine(sioFolderInfos.DestinationFolder,
                                                        Resources.GetStringValue("File_DestinationName_1"))))
            ' Activation makes this workbook the ActiveWorkbook that InitComplete and Test read
            ' later instead of holding a reference.
            ClientWorkbook.Activate()

            'Activate Workbook and maximize window
            If ClientWorkbook IsNot Nothing Then
                ' Maximising acts on ActiveWindow, which is the window of the workbook activated
                ' just above.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = c_Xls.XlWindowState.xlMaximized
            End If

            ' The exercise folder passed here is PersonalFolder combined with
            ' JalralorExerciseFolder and normalised by GetFullPath.
            My.Component.Init.FinalTasks(Me.Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim sioEx As WindowsApplicationException
            sioEx = New WindowsApplicationException("Une erreur est survenue durant la phase " &
            "d'initialisation de la classe : " & Me.GetType.ToString, ex)
            sioEx.ErrorNumber = enuExceptionNumber.AU4x5423_Init_Error
            Trace.TraceError("Error : " & sioEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw sioEx
        Finally
            ' Dropping the local references lets the interop wrappers for the workbook be
            ' collected; the workbook itself stays open in Excel for the next phases.
            ClientWorkbook = Nothing
            sioFileInfos = Nothing
            sioFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Prepares the opened copy: adds the comment, positions the cursor, then saves so the file on
    ''' disk carries both changes.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim ClientWorkbook As c_Xls.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            Dim objData(,) As Object
            Dim objActiveCell(,) As Object

            ' Reads the active workbook instead of reopening by path, so this phase depends on
            ' Init having just activated the copy.
            ClientWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Each row of the two-dimensional array pairs the number 1 with a cell address; 1 and
            ' K9 is the same pair PreTest later passes to IsCommentOK.
            objData = {{1, "K9"}}
            My.Component.InitComplete.CreateComment(Resources, ClientWorkbook, objData)

            ' Same row layout as objData, here naming G2 as the cell to make active.
            objActiveCell = {{1, "G2"}}
            My.Component.InitComplete.ActiveCell(Resources, ClientWorkbook, objActiveCell)

            ' Saving after both edits means that a reopened or checked file already holds the
            ' comment at K9 and the active cell G2.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim sioEx As WindowsApplicationException
            sioEx = New WindowsApplicationException("Une erreur est survenue durant la phase " &
            "d'initialisation de la classe : " & Me.GetType.ToString, ex)
            sioEx.ErrorNumber = enuExceptionNumber.AU4x5423_InitComplete_Error
            Trace.TraceError("Error : " & sioEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw sioEx
        Finally
            ClientWorkbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function
#End Region

#Region "PreTest"

    ''' <summary>
    ''' Each check runs only if all earlier ones returned Ok; the first failing state is returned as
    ''' is, so the order below decides which problem is reported first.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim ClientWorkbook As c_Xls.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim ClientApplicationState As AssignedUnit.ReadyState

            ' Common checks come first; nothing else, not even activating the application, happens
            ' if they fail.
            ClientApplicationState = My.Component.PreTest.CommonTasks(Me.Resources)
            If ClientApplicationState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ClientApplicationState
            End If

            ' Excel is brought forward before the edit-mode check and the workbook lookups that
            ' follow.
            My.Component.ApplicationManager.Activate()

            ' Stops while a cell is still being edited, before any later check touches the
            ' workbook.
            ClientApplicationState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If ClientApplicationState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ClientApplicationState
            End If

            ' The full path is built like the one Init opened: Paths(Resources) combined with
            ' File_DestinationName_1. ClientWorkbook, still Nothing before this call, is the
            ' variable handed to every later check.
            ClientApplicationState = My.Component.PreTest.GetWorkBook(Resources, ClientWorkbook,
            Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If ClientApplicationState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ClientApplicationState
            End If

            ' Checked by file name rather than through ClientWorkbook.
            ClientApplicationState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If ClientApplicationState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ClientApplicationState
            End If

            'Quelle est le classeur actif
            ClientApplicationState = My.Component.PreTest.IsWorkBookActive(Resources, ClientWorkbook)
            If ClientApplicationState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ClientApplicationState
            End If

            'Vérifier le nombre de feuille
            ClientApplicationState = My.Component.PreTest.IsSheetNumberOK(Resources, ClientWorkbook)
            If ClientApplicationState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ClientApplicationState
            End If

            'Verifie le nom de la feuille active
            ClientApplicationState = My.Component.PreTest.IsSheetsNameOK(Resources, ClientWorkbook)
            If ClientApplicationState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ClientApplicationState
            End If

            ' Sheet 1 and K9 match the comment InitComplete created.
            ClientApplicationState = My.Component.PreTest.IsCommentOK(Resources, ClientWorkbook, 1, "K9")
            If ClientApplicationState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ClientApplicationState
            End If

            'Zone de texte vide
            ClientApplicationState = My.Component.PreTest.IsTextBoxOK(Resources, ClientWorkbook, 1)
            ' The text box check and the picture check both use the number 1, like the comment
            ' check above.
            If ClientApplicationState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ClientApplicationState
            End If

            'Image insérée
            ClientApplicationState = My.Component.PreTest.IsPictureOK(Resources, ClientWorkbook, 1)
            If ClientApplicationState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ClientApplicationState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim sioEx As WindowsApplicationException
            sioEx = New WindowsApplicationException("Une erreur est survenue durant la phase " &
            "de pré-test de la classe : " & Me.GetType.ToString, ex)
            sioEx.ErrorNumber = enuExceptionNumber.AU4x5423_PreTest_Error
            Trace.TraceError("Error : " & sioEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw sioEx
        Finally
            ClientWorkbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when every check returned Ok.
        Return MyBase.PreTest
    End Function

#End Region

#Region "Test"
    ''' <summary>
    ''' Always returns Ok when no exception occurs; pass or fail is carried in result.Score and
    ''' result.Message, not in the ReadyState.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim ClientWorkbook As c_Xls.Workbook
        Dim ClientWorksheet As c_Xls.Worksheet = Nothing
        Dim ClientShape As c_Xls.Shape = Nothing
        ' result is replaced with a fresh object before anything else, so a caller's earlier
        ' Result is never reused.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        ' Read before the Try, so a failure on this line is not wrapped with the Test number.
        ClientWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Only the first sheet is inspected, whatever sheet is active.
            ClientWorksheet = ClientWorkbook.Sheets(1)

            ' Shapes.Item raises an exception if no shape has the configured name; that surfaces
            ' as a Test_Error exception rather than as a score of 0.
            ClientShape = ClientWorksheet.Shapes.Item(Resources.GetStringValue("Var_PictureName"))


            'Test sur le type de l'image - Le but de cet exercice n'est pas de recadrer l'image
            If ClientShape.PictureFormat.ColorType <> Microsoft.Office.Core.MsoPictureColorType.msoPictureGrayscale Then
                ' Any color type other than grayscale, such as automatic or black and white,
                ' scores 0 and returns straight away with the Html_Response_A message.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reaching here means the picture's color type is grayscale, which is the only case
            ' that scores 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim sioEx As WindowsApplicationException
            sioEx = New WindowsApplicationException("Une erreur est survenue durant la phase du " &
            "test de la classe : " & Me.GetType.ToString, ex)
            sioEx.ErrorNumber = enuExceptionNumber.AU4x5423_Test_Error
            Trace.TraceError("Error : " & sioEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw sioEx
        Finally
            ' Only the local references are dropped; the workbook stays open for TestComplete to
            ' close.
            ClientWorkbook = Nothing
            ClientWorksheet = Nothing
            ClientShape = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete"
    ''' <summary>
    ''' The order is close the working file, close other files, restore user settings, then close
    ''' everything in the Jalralor folders. Any non-Ok state stops the sequence at that point.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim ClientApplicationState As AssignedUnit.ReadyState

            ' CommonTasks gates the whole teardown; none of the later steps runs unless it reports
            ' Ok.
            ClientApplicationState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If ClientApplicationState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only the No state closes the open Jalralor files before returning; any other
                ' non-Ok state returns with the files left open.
                If ClientApplicationState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'On ferme tous les fichiers ouverts dans le dossier Jalralor
                    Dim ClientApplicationStateTestComplete As AssignedUnit.ReadyState
                    ' In the None case the Jalralor folders are closed with the same arguments as
                    ' the final step below; if that fails, its own state replaces the one from
                    ' CommonTasks.
                    ClientApplicationStateTestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(
                    Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If ClientApplicationStateTestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return ClientApplicationStateTestComplete
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' When the folder close succeeds, or for any non-Ok state other than None, the
                ' CommonTasks state is what the caller receives.
                Return ClientApplicationState
            End If

            ' The PreTest edit-mode check is reused so that files are not closed while a cell is
            ' being edited.
            ClientApplicationState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If ClientApplicationState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ClientApplicationState
            End If

            'D'abord, fermer le fichier créés
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Ensuite, fermer les autres fichiers s'il y en a
            ClientApplicationState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' If other files cannot be closed, the phase stops before RestoreParamUser, leaving
            ' the user's settings unrestored.
            If ClientApplicationState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ClientApplicationState
            End If

            'Puis restaurer les paramètres utilisateurs
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, Me.pioUserParameters)

            'Enfin, on ferme tous les fichiers ouverts dans le dossier Jalralor
            ClientApplicationState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(
            Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' Last step; the base TestComplete result is returned only after this succeeds.
            If ClientApplicationState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ClientApplicationState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim sioEx As WindowsApplicationException
            sioEx = New WindowsApplicationException("Une erreur est survenue durant la phase du " &
            "testcomplete de la classe : " & Me.GetType.ToString, ex)
            sioEx.ErrorNumber = enuExceptionNumber.AU4x5423_TestComplete_Error
            Trace.TraceError("Error : " & sioEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw sioEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Every close and the restore have completed when this line is reached.
        Return MyBase.TestComplete
    End Function

#End Region

End Class
