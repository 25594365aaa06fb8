' An Excel exercise unit is driven through fixed phases. PreInit validates the application and
' saves user parameters. Init copies the exercise workbook into the working folder and opens it.
' InitComplete adds four comments and active cells, then saves, and PreTest checks the workbook's
' state and those comments. Test grades B3:B5 on the fourth sheet, and TestComplete closes files
' and restores the saved parameters. Paths must hold a value before PreInit, which already reads
' its source folder, and each phase returns the first non-Ok ReadyState a helper gives, otherwise
' the base class's result.
Option Strict On
Option Explicit On
Option Infer Off

Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports ExcelInterop = Microsoft.Office.Interop.Excel
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports System.IO

''' <summary>
''' Besides the inherited storage behind Paths, the only state this class keeps between phases is
''' the user parameters captured in PreInit.
''' </summary>
Friend Class AU4x5708

    Inherits AssignedUnitModel

#Region "Variables"

    ''' <summary>
    ''' Set by PreInit from SaveParamUser and handed back to RestoreParamUser in TestComplete; if
    ''' PreInit returned early or failed before that step, the field still holds Nothing (or an
    ''' older value) when TestComplete uses it.
    ''' </summary>
    Private pioUserParameters As AssignedUnits.Tools.UserParameters
#End Region

#Region "Properties"

    ''' <summary>
    ''' Le GUID de l'AssignedUnit
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' WorkAround property from ESL-3129
    ''' Paths must be loaded in Init Phase, 
    ''' then used in PreTest Phase
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            ' DirectCast reinterprets the inherited pioPaths storage as this component's Paths
            ' type; it yields Nothing if nothing was stored and throws InvalidCastException if an
            ' object of another type was.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            ' Writes the same inherited field, so base-class code reading pioPaths sees the value
            ' assigned through this property.
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Methods"
    'Numéros d'erreur des différentes méthodes
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' One number per phase, assigned to ErrorNumber only when a foreign exception is wrapped;
        ''' keeping them distinct lets a log entry identify the phase that failed.
        ''' </summary>
        AU4x5708_PreInit_Error = 2180212
        AU4x5708_Init_Error = 2180213
        AU4x5708_InitComplete_Error = 2180214
        AU4x5708_PreTest_Error = 2180215
        AU4x5708_Test_Error = 2180216
        AU4x5708_TestComplete_Error = 2180217
    End Enum

    ''' <summary>
    ''' Cette méthode permet au UA d’effectuer les opérations nécessaires à son démarrage.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'Vérification
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Any state other than Ok ends PreInit here, so the common tasks and the saving of
            ' user parameters are skipped and the validation state is returned as is.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If


            'Tâches communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ' Save the userparmeters
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch oWindowsAppEx As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            ' Exceptions already of this type are rethrown unchanged so the error number set by
            ' deeper code survives; only the trace is closed.
            Throw
        Catch ex As Exception

            ' Any other exception is wrapped with the original as inner exception, so the full
            ' cause appears in the traced text below.
            Dim oWindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oWindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x5708_PreInit_Error
            Trace.TraceError("Error : " & oWindowsAppEx.ToString)

            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            ' The trace is closed before throwing, so each exit from PreInit, normal, early or
            ' failing, ends the trace once.
            Throw oWindowsAppEx
        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when validation passed and both setup steps completed; the returned state
        ' then comes from the base class, not from the validation result.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Cette méthode permet l’initialisation de l’UA.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Declared as Nothing before the Try so the Finally block can clear them whichever step
        ' failed.
        Dim oFileInfos As FileInfos = Nothing
        Dim oFoldersInfos As FolderInfos = Nothing

        Dim oWorkbook As ExcelInterop.Workbook = Nothing

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            'Copie des fichiers
            oFoldersInfos = New FolderInfos
            ' The copy goes from the source folder to the folder Paths resolves for these
            ' resources; PreTest later rebuilds the workbook path from that same folder.
            oFoldersInfos.SourceFolder = Paths.SourceFilePath
            oFoldersInfos.DestinationFolder = Paths.Item(Me.Resources)
            ' Source and destination names come from resources, so the copy may be renamed; the
            ' destination name is reused to open the file here and to find and check it in
            ' PreTest.
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFoldersInfos.FileInfosList.Add(oFileInfos)
            ' The copy must finish before Workbooks.Open below, which opens the destination file,
            ' not the source.
            FileSystem.FileCopy(oFoldersInfos)

            'Affectations
            oWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open( _
                            System.IO.Path.GetFullPath(System.IO.Path.Combine(oFoldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            ' Activating makes this workbook Excel's active workbook, which InitComplete and Test
            ' later rely on instead of keeping a reference.
            oWorkbook.Activate()

            If oWorkbook IsNot Nothing Then
                ' Maximizes Excel's active window, the one belonging to the workbook just
                ' activated.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

            ' Set final tasks, like screen centering and application foreground
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))


        Catch oWindowsAppEx As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw
        Catch ex As Exception

            Dim oWindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oWindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x5708_Init_Error
            Trace.TraceError("Error : " & oWindowsAppEx.ToString())

            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw oWindowsAppEx

        Finally
            ' Only local references are released; the workbook stays open in Excel for the next
            ' phases.
            oWorkbook = Nothing
            oFileInfos = Nothing
            oFoldersInfos = Nothing
        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Returned only after the copy, the opening and the final tasks all succeeded.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Cette méthode permet l’initialisation complémentaire lorsque l’application support est lancée.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oWorkbook As ExcelInterop.Workbook = Nothing

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Takes the active workbook rather than a stored reference, so it depends on Init
            ' having activated the copied file.
            oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Creation des commentaires
            Dim oCommentCells As Object(,) = New Object(3, 1) {}
            ' Bounds (3, 1) are inclusive in VB, giving four rows of number and address; the pairs
            ' 1/D8, 2/K84, 3/G21 and 4/D7 must match the IsCommentOK calls in PreTest, so a change
            ' here needs the same change there.
            oCommentCells(0, 0) = 1
            oCommentCells(0, 1) = "D8"

            oCommentCells(1, 0) = 2
            oCommentCells(1, 1) = "K84"

            oCommentCells(2, 0) = 3
            oCommentCells(2, 1) = "G21"

            oCommentCells(3, 0) = 4
            oCommentCells(3, 1) = "D7"

            My.Component.InitComplete.CreateComment(Resources, oWorkbook, oCommentCells)

            ' Determination des cellules
            Dim oActiveCells As Object(,) = New Object(3, 1) {}
            ' Same number-and-address layout as the comment table, passed to ActiveCell; rows 3
            ' and 4 both use A1.
            oActiveCells(0, 0) = 1
            oActiveCells(0, 1) = "B3"

            oActiveCells(1, 0) = 2
            oActiveCells(1, 1) = "B83"

            oActiveCells(2, 0) = 3
            oActiveCells(2, 1) = "A1"

            oActiveCells(3, 0) = 4
            oActiveCells(3, 1) = "A1"

            My.Component.InitComplete.ActiveCell(Resources, oWorkbook, oActiveCells)

            ' Saving after the comments and cell choices makes them part of the file that PreTest
            ' reopens and checks.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch oWindowsAppEx As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw
        Catch ex As Exception

            Dim oWindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oWindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x5708_InitComplete_Error
            Trace.TraceError("Error : " & oWindowsAppEx.ToString())

            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw oWindowsAppEx

        Finally

            oWorkbook = Nothing

        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Cette méthode permet à l’UA d’effectuer les opérations nécessaires au lancement des tests.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oReadyState As AssignedUnit.ReadyState
        Dim oWorkBook As ExcelInterop.Workbook = Nothing

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'Tâches communes
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' The checks run in a fixed order and the first non-Ok state is returned, so later
            ' checks are skipped once one fails.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' The application is activated before the edit-mode check and the workbook checks that
            ' follow.
            My.Component.ApplicationManager.Activate()

            'Application en mode MODIF
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' Grading is not attempted while this check reports a state other than Ok.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Charger et tester le fichier
            oReadyState = My.Component.PreTest.GetWorkBook(Resources, oWorkBook, Path.GetFullPath(Path.Combine(Paths.Item(Me.Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The path is rebuilt from the same folder and destination name Init copied to, and
            ' oWorkBook is then passed on to the remaining checks.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Workbook masqué 
            oReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            ' This check is given the file name rather than the workbook reference, unlike the
            ' checks after it.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Test workbook Actif. 
            oReadyState = My.Component.PreTest.IsWorkBookActive(Resources, oWorkBook)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Test nombre de worksheet
            oReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkBook)
            ' Sheet count and names are checked before grading because Test picks its sheet by
            ' position only.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Test nom des worksheet
            oReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkBook)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


            ' Each comment check uses the number and address pair created in InitComplete for the
            ' same comment.
            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, CInt(1), "D8")
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, CInt(2), "K84")
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, CInt(3), "G21")
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, CInt(4), "D7")
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch oWindowsAppEx As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw
        Catch ex As Exception

            Dim oWindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oWindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x5708_PreTest_Error
            Trace.TraceError("Error : " & oWindowsAppEx.ToString())

            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw oWindowsAppEx
        Finally
            ' Clearing the local reference leaves the workbook open for Test.
            oWorkBook = Nothing

        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Reached only when every check returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Cette méthode permet l’exécution des tests de l’UA.
    ''' </summary>
    ''' <param name="result">Le résultat du test.</param>
    Public Overrides Function Test(ByRef result As Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWorkbook As ExcelInterop.Workbook = Nothing
        Dim oWorksheet As ExcelInterop.Worksheet = Nothing
        Dim oRangePlage As ExcelInterop.Range = Nothing
        Dim oRange As ExcelInterop.Range = Nothing

        'utilitaire permettant de trouver l'erreur dans les formules
        Dim oUtilitaire As New Tools.Common

        'retour du test en cours
        Dim oReadyState As AssignedUnit.ReadyState

        'plage de cellules à lire
        Dim arOldValueCellules As String() = New String() {Resources.GetStringValue("Var_B3OldValue"), Resources.GetStringValue("Var_B4OldValue"), Resources.GetStringValue("Var_B5OldValue")}
        ' Both arrays are indexed with i - 1 while cells are counted from 1: i = 1 is B3 with
        ' element 0, i = 3 is B5 with element 2.
        Dim arNewValueCellules As String() = New String() {Resources.GetStringValue("Var_B3NewValue"), Resources.GetStringValue("Var_B4NewValue"), Resources.GetStringValue("Var_B5NewValue")}

        'initialisation du résultat
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        'récupération du classeur actif
        oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        'récupération de la quatrième feuille du classeur
        oWorksheet = CType(oWorkbook.Worksheets.Item(4), ExcelInterop.Worksheet)
        ' The sheet is taken by position, so the fourth sheet is graded whatever its name; this
        ' lookup happens before the Try, so its errors are not wrapped.
        oWorksheet.Activate()


        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            oRangePlage = oWorksheet.Range("B3:B5")

            '1)On boucle sur toutes les cellules du range et on regarde si elles ont une erreur de formule ou de valeur.
            For i As Integer = 1 To 3
                ' Cells(i) on the single-column range B3:B5 counts downward, so 1, 2 and 3 are B3,
                ' B4 and B5.
                oRange = CType(oRangePlage.Cells(i), ExcelInterop.Range)
                ' Or does not short-circuit, so isErrorValue is evaluated even when isErrorFormula
                ' already returned True.
                If oUtilitaire.isErrorFormula(oRange, Resources) Or oUtilitaire.isErrorValue(oRange) Then
                    ' A failed check still returns Ok: the outcome is carried by Score and
                    ' Message, while the ReadyState only reports that the test ran.
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    oReadyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
                    ' GoTo leaves the Try, so the Finally block runs before the label; unlike the
                    ' B and C exits, this one writes no extra trace.
                    GoTo Finally_Return
                End If
            Next

            '2)On boucle sur toutes les cellules du range et on regarde que la valeur obtenue n'est pas vide ou qu'elle n'est pas deja une ancienne valeur 
            For i As Integer = 1 To 3
                oRange = CType(oRangePlage.Cells(i), ExcelInterop.Range)
                ' An empty cell gives Nothing, which must be caught here before ToString is called
                ' in this loop or the next.
                If (oRange.Value Is Nothing) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    'trace
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    oReadyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
                    GoTo Finally_Return
                ElseIf (oRange.Value.ToString = arOldValueCellules(i - 1)) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    'trace
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    oReadyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
                    GoTo Finally_Return
                End If
            Next

            '3) On boucle sur toutes les cellules du range et on regarde si les valeurs obtenues correspondent aux valeurs attendues (new value)
            For i As Integer = 1 To 3
                oRange = CType(oRangePlage.Cells(i), ExcelInterop.Range)
                ' Loop 2 has already returned for any empty cell, so Value is not Nothing here;
                ' each cell must equal its expected text exactly.
                If (Not oRange.Value.ToString = CStr(arNewValueCellules(i - 1))) Then
                    result.Score = 0
                    ' A wrong final value gets the same message as an empty cell.
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    'trace
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    oReadyState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
                    GoTo Finally_Return
                End If
            Next

            'dans tous les autres cas, test réussi.
            result.Score = 100
            ' Reached only when no cell has an error, none is empty or still holds its old value,
            ' and all three match.
            result.Message = Resources.HtmlWellDone

        Catch oWindowsAppEx As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw
        Catch ex As Exception

            Dim oWindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oWindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x5708_Test_Error
            Trace.TraceError("Error : " & oWindowsAppEx.ToString())

            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw oWindowsAppEx

        Finally
            ' Runs on both normal and GoTo exits, releasing all local references.
            oWorkbook = Nothing
            oWorksheet = Nothing
            oRangePlage = Nothing
            oRange = Nothing
            oUtilitaire = Nothing
        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Score is 100 here; the early exits return through the label below instead.
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)

Finally_Return:
        ' oReadyState is assigned Ok just before every jump to this label.
        Return oReadyState

    End Function

    ''' <summary>
    ''' Cette méthode permet à l’UA d’effectuer les traitements nécessaires à la fin des tests.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'Tâches communes
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' Any non-Ok result from the common tasks ends TestComplete; the working file is not
            ' closed and user parameters are not restored.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then

                ' If the common tasks returned Break, try to find and close any file in jalralor folders
                If oReadyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.None Then

                    ' When the common tasks report None, files in the working and template folders
                    ' are closed; a failed close replaces the original state, otherwise that
                    ' original state is returned below.
                    Dim oCloseReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)

                    If oCloseReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then

                        'Trace
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                        Return oCloseReadyState

                    End If

                End If

                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return oReadyState

            End If

            'Application en mode MODIF
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' Reuses the PreTest edit-mode check so that files are not closed while it reports a
            ' state other than Ok.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' close working file
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Called after CloseWorkingFile and before parameters are restored; a non-Ok state
            ' stops TestComplete before the restore.
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then

                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return oReadyState

            End If

            ' Restauration des données d'origine
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' The folder sweep runs after the restore, so a failure here is reported while the
            ' user parameters have already been put back.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then

                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return oReadyState

            End If

        Catch oWindowsAppEx As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw
        Catch ex As Exception

            Dim oWindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oWindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x5708_TestComplete_Error
            Trace.TraceError("Error : " & oWindowsAppEx.ToString())

            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw oWindowsAppEx

        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when every closing step returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
