' Grades one Excel exercise by driving a copied workbook through a fixed lifecycle. PreInit checks
' the application and saves the user's parameters. Init copies the source workbook into the
' working folder and opens it maximized, and InitComplete places comments and active cells, tints
' A4 and saves. PreTest confirms that the same workbook is open, active, correctly structured and
' still carries its comments, then Test scores row 11 of the first sheet through three private
' checks plus a tint test on F11, A10 and G10. TestComplete closes the files and restores the
' parameters captured in PreInit, so PreInit must have run on the same instance first, and the
' tint constant lTint is shared by InitComplete, Test and checkGlobalRange.
Imports Jalralor.Editions.Mediaplus.Client
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports System.Windows.Forms

''' <summary>
''' Every public override and private check follows one error pattern: a WindowsApplicationException
''' is closed in the trace and rethrown unchanged, while any other exception is wrapped with the
''' matching enuExceptionNumber value, written with Trace.TraceError and thrown in its place, so
''' callers see only WindowsApplicationException from inside the Try blocks.
''' </summary>
Friend Class AU4x5207
    Inherits AssignedUnitModel

#Region "Code Practices : Guid & Exceptions Numbers"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim objGuid As System.Guid
            Return objGuid
        End Get
    End Property

    'Message d'erreur
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each value is set as ErrorNumber on the wrapper exception by the method whose name it
        ''' carries, so every wrapped failure reports which phase or check raised it.
        ''' </summary>
        AU4x5207_PreInit_Error = 2179614
        AU4x5207_Init_Error = 2179615
        AU4x5207_InitComplete_Error = 2179616
        AU4x5207_PreTest_Error = 2179617
        AU4x5207_Test_Error = 2179618
        AU4x5207_TestComplete_Error = 2179619
        AU4x5207_checkFirstRange_Error = 2179620
        AU4x5207_checkSecondRange_Error = 2179621
        AU4x5207_checkGlobalRange_Error = 2179622
    End Enum
#End Region

#Region "Code Practices : Member Variables"
    'Chemin des fichiers
    Protected Property Paths() As Global.Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths
        Get
            ' The getter narrows the stored field to the Excel Paths type that supplies
            ' SourceFilePath, PersonalFolder, TemplateFolder and Item(Resources) below; CType
            ' throws InvalidCastException if an object of another, incompatible type was stored.
            Return CType(pioPaths, Global.Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths)
        End Get
        Set(ByVal value As Global.Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths)
            ' Writing here replaces pioPaths itself, so every reader of that field sees the same
            ' object.
            pioPaths = value
        End Set
    End Property

    'Informations utilisateurs
    Private pioUserParameters As Tools.UserParameters

    'Tint & Shade Selected Cell
    Private Const lTint As Double = 0.05
#End Region


#Region "Code Practices : Standard initialization methods"
    ''' <summary>
    ''' The application check runs first, and a non-Ok state is returned at once, skipping the
    ''' template tasks and the user-parameter save; in that case pioUserParameters stays Nothing,
    ''' and that field is what TestComplete later passes to RestoreParamUser.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' The returned ReadyState is passed back as is, so the caller receives the reason the
            ' application was refused.
            Dim objReturn As ReadyState = My.Component.PreInit.IsValidApplication(Resources)

            If objReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReturn
            End If

            'Gestion du template
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Sauvegarde des paramatres utilisateurs
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Exceptions already of this type pass through untouched, keeping the error number set
            ' where they were raised.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch Ex As Exception
            ' Any other exception becomes the inner exception of a new
            ' WindowsApplicationException, so the original error and its stack trace stay
            ' reachable through InnerException.
            Dim oWinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, Ex)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU4x5207_PreInit_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oWinAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above succeeded; the base class supplies the final state.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' The source workbook is copied before it is opened, so edits land on the copy in
    ''' Paths.Item(Resources), and this method never opens the file under SourceFilePath.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Dim oFileInfos As Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Plugin.Base.Component.FolderInfos
        Dim oWb As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            oFolderInfos = New Plugin.Base.Component.FolderInfos()
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            ' The destination folder built here is the same expression PreTest and TestComplete
            ' use, so all three phases agree on where the working workbook lives.
            oFolderInfos.DestinationFolder = Paths.Item(Resources)

            'Classeur
            oFileInfos = New Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' A single FileInfos entry, so exactly one file is listed for copying, from the
            ' File_SourceName_1 name to the File_DestinationName_1 name.
            oFolderInfos.FileInfosList.Add(oFileInfos)

            'Copy des fichiers du sourcefolder vers le destinationfolder
            Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            'Ouverture du classeur.
            'Il est placé dans le controle
            oWb = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            oWb.Activate()
            If Not oWb Is Nothing Then
                ' Maximizing goes through ActiveWindow, which is the window of the workbook
                ' activated just above.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Gestion du template 
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch Ex As Exception
            Dim oWinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Ex)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU4x5207_Init_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oWinAppEx
        Finally
            ' Only the local references are cleared, on every exit path; the opened workbook stays
            ' open in Excel for the later phases, which find it again through ActiveWorkbook or
            ' GetWorkBook.
            oWb = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Works on whatever workbook is active, which after Init is the copied workbook, and the final
    ''' Save writes these preparations into that working copy on disk.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        Dim oWB As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            oWB = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Commentaires 
            Dim oCommentPlace(,) As Object = {{1, "L12"}, {1, "E12"}, {2, "D11"}, {3, "D11"}, {4, "D11"}}
            ' Each row is {sheet index, cell address}: sheet 1 gets L12 and E12, and sheets 2 to 4
            ' get D11. PreTest checks these same five places with IsCommentOK, so a change here
            ' must be made there too.
            My.Component.InitComplete.CreateComment(Resources, oWB, oCommentPlace)

            'Cell Active  
            Dim oPlaceActiveCell(,) As Object = {{4, "A1"}, {3, "A1"}, {2, "A1"}, {1, "B9:B10"}}
            ' Rows run from sheet 4 down to sheet 1, with sheet 1 given the range B9:B10. The
            ' following lines use ActiveSheet rather than Sheets(1), so the A4 tint of lTint
            ' (0.05) lands on whichever sheet is active once this call returns, before the
            ' workbook is saved.
            My.Component.InitComplete.ActiveCell(Resources, oWB, oPlaceActiveCell)

            'Cible la sheet1 (ONGLETS 1)
            oSheet = My.Component.ApplicationManager.Application.ActiveWorkbook.ActiveSheet

            'Colore la cellule directement dans oSheet
            oSheet.Range("A4").Interior.TintAndShade = lTint

            'Enregister 
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch Ex As Exception
            Dim oWinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Ex)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU4x5207_InitComplete_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oWinAppEx
        Finally
            oSheet = Nothing
            oWB = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs a chain of readiness checks and returns the first ReadyState that is not Ok, so order
    ''' matters: Excel must pass the common tasks and not be in edit mode before the workbook is
    ''' located, and the workbook must be found before any sheet, cell or comment check can use oWB.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim objReadyStateValue As ReadyState
        Dim oWB As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            objReadyStateValue = My.Component.PreTest.CommonTasks(Resources)
            If objReadyStateValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyStateValue
            End If

            ' Excel is brought to the front between the common tasks and the edit-mode check.
            My.Component.ApplicationManager.Activate()

            objReadyStateValue = My.Component.PreTest.IsInEditMode(Resources)
            If objReadyStateValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyStateValue
            End If

            ' oWB goes in as Nothing and the later checks read it, so this call is what supplies
            ' the workbook; the path is built exactly as Init built the copy's path,
            ' Paths.Item(Resources) plus File_DestinationName_1.
            objReadyStateValue = My.Component.PreTest.GetWorkBook(Resources, oWB, IO.Path.GetFullPath(IO.Path.Combine(Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If objReadyStateValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyStateValue
            End If

            objReadyStateValue = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If objReadyStateValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyStateValue
            End If

            objReadyStateValue = My.Component.PreTest.IsWorkBookActive(Resources, oWB)
            If objReadyStateValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyStateValue
            End If

            ' Vérifie que la WB a le bon nombre de SHEET
            objReadyStateValue = My.Component.PreTest.IsSheetNumberOK(Resources, oWB)
            If objReadyStateValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return objReadyStateValue
            End If

            ' Vérifie que les SHEET ont le bon nom
            objReadyStateValue = My.Component.PreTest.IsSheetsNameOK(Resources, oWB)
            If objReadyStateValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyStateValue
            End If

            ' Vérifie que la SHEET est bien active
            objReadyStateValue = My.Component.PreTest.IsSheetActive(Resources, oWB.Sheets(1))
            ' Only sheet 1 is checked for being active, the same sheet Test grades through
            ' Sheets(1).
            If objReadyStateValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyStateValue
            End If

            ' Vérifie La priorite sur les cellules
            Dim oCellPlaces(,) As Object = {{1, "D11:E11"}, {1, "J11:L11"}}
            ' Rows are {sheet index, range}: D11:E11 and J11:L11 on sheet 1 are the cells whose
            ' values checkFirstRange and checkSecondRange later compare with resource strings.
            objReadyStateValue = My.Component.PreTest.IsValidCell(Resources, oWB, oCellPlaces)
            If objReadyStateValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyStateValue
            End If

            ' Vérifie que les commentaires sont bien presents
            objReadyStateValue = My.Component.PreTest.IsCommentOK(Resources, oWB, 1, "E12")
            ' This and the next four calls cover the five places commented in InitComplete: E12
            ' and L12 on sheet 1, then D11 on sheets 2, 3 and 4.
            If objReadyStateValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyStateValue
            End If

            ' Vérifie que les commentaires sont bien presents
            objReadyStateValue = My.Component.PreTest.IsCommentOK(Resources, oWB, 1, "L12")
            If objReadyStateValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyStateValue
            End If

            ' Vérifie que les commentaires sont bien presents 
            objReadyStateValue = My.Component.PreTest.IsCommentOK(Resources, oWB, 2, "D11")
            If objReadyStateValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyStateValue
            End If

            ' Vérifie que les commentaires sont bien presents
            objReadyStateValue = My.Component.PreTest.IsCommentOK(Resources, oWB, 3, "D11")
            If objReadyStateValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyStateValue
            End If

            ' Vérifie que les commentaires sont bien presents 
            objReadyStateValue = My.Component.PreTest.IsCommentOK(Resources, oWB, 4, "D11")
            If objReadyStateValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyStateValue
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch Ex As Exception
            Dim oWinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, Ex)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU4x5207_PreTest_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oWinAppEx
        Finally
            oWB = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only after every check returned Ok; the base class supplies the final state.
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Scores the first sheet all or nothing: 100 when every check passes, otherwise 0 with the
    ''' message of the first failing check. Checks run in the order A (A11:E11 contents), D (G11:L11
    ''' contents), B (row 11 tint), E (tint of F11, A10, G10), and a failed check still returns
    ''' ReadyState Ok, because the verdict travels in result rather than in the state.
    ''' </summary>
    Public Overrides Function Test(ByRef result As [Plugin].Interfaces.AssignedUnit.Result) As ReadyState
        ' Bounds 0 to 2 give exactly three slots, one per cell read in the final tint check.
        Dim aRanges(2) As Microsoft.Office.Interop.Excel.Range
        'Workbook   
        Dim oWB As Microsoft.Office.Interop.Excel.Workbook = Nothing
        'Récupération de la sheet1
        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        ' result is replaced before anything else, so the caller's earlier object is never reused,
        ' even when an exception follows.
        result = New Plugin.Interfaces.AssignedUnit.Result

        ' This read happens before the Try, so an exception here is not wrapped with
        ' AU4x5207_Test_Error.
        oWB = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            'Cible la sheet1
            oSheet = oWB.Sheets(1)

            ' Contents of A11:E11 are checked first; a failure sets Html_Response_A and skips
            ' every later check.
            If Not checkFirstRange(oSheet) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when A11:E11 matched; G11:L11 is checked next and a failure answers
            ' with Html_Response_D.
            If Not checkSecondRange(oSheet) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Both content checks passed, so the tint of row 11 with F11 excluded is checked,
            ' answering with Html_Response_B on failure.
            If Not checkGlobalRange(oSheet) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'LE TEST EST VALIDE SI LES CELLULES F11, A10 et G10 ONT UNE COULEUR DIFFERENTE DU TINT ET SHADE 0.05
            'CE TEST NE DOIT POURRIR QU'APRES AVOIR SASIE UNE BONNE REPONSE

            'Le range
            aRanges(0) = oSheet.Range("F11")
            ' Each tint is rounded to three decimals before comparison, and the test fails if any
            ' of the three equals lTint. Example: F11 at 0.0504 rounds to 0.05 and gives
            ' Html_Response_E, while 0.049 stays 0.049 and passes. F11 is the cell
            ' checkGlobalRange skips, so it must differ from the rest of row 11.
            aRanges(1) = oSheet.Range("A10")
            aRanges(2) = oSheet.Range("G10")

            'Si la couleur des 3 cellules est differente du TINT et SHADE 0.05 
            If Math.Round(Convert.ToDouble(aRanges(0).Interior.TintAndShade), 3) = lTint Or Math.Round(Convert.ToDouble(aRanges(1).Interior.TintAndShade), 3) = lTint Or Math.Round(Convert.ToDouble(aRanges(2).Interior.TintAndShade), 3) = lTint Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only after all four checks passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch Ex As Exception
            Dim oWinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Ex)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU4x5207_Test_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oWinAppEx
        Finally
            oWB = Nothing
            oSheet = Nothing
            aRanges = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Closes down the exercise in order: template common tasks, the edit-mode check, closing the
    ''' working file and the other files, restoring the user parameters saved in PreInit, and
    ''' finally closing every file in the working and template folders. A non-Ok state from any step
    ''' whose result is checked ends the method with that state and skips what follows.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Gestion du template 
            Dim objReadyStateValue As ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            'Pas de fichier User alors on arque le repertoire
            If objReadyStateValue.ReadyState <> ReadyState.EnuReadyState.Ok Then

                ' Only None triggers closing the folder files before returning. Any other
                ' state that is not Ok is returned with the files left open.
                If objReadyStateValue.ReadyState = ReadyState.EnuReadyState.None Then
                    'Fermeture de tous les fichiers  
                    Dim objReadyStateValue2 As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
                    ' If closing the folder files fails, that cleanup's state is returned instead
                    ' of the original None.
                    If objReadyStateValue2.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return objReadyStateValue2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' For None after a successful cleanup, and for every other non-Ok state, the
                ' CommonTasks state itself is returned and nothing later in this method runs.
                Return objReadyStateValue
            End If

            ' The same edit-mode check PreTest uses runs here before any workbook is closed.
            objReadyStateValue = My.Component.PreTest.IsInEditMode(Resources)
            If objReadyStateValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyStateValue
            End If

            'Fermeture du fichier source
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermeture de tous les fichiers
            objReadyStateValue = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The result of CloseWorkingFile is not inspected; the first state examined after it
            ' comes from CloseOtherFiles.
            If objReadyStateValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyStateValue
            End If

            'Restauration des paramètres utilisateur
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            'Fermeture de tous les fichiers  
            objReadyStateValue = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
            ' The parameters restored just above come from pioUserParameters filled in PreInit,
            ' and restoring happens before the folder files are closed.
            If objReadyStateValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyStateValue
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch Ex As Exception
            Dim oWinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, Ex)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU4x5207_TestComplete_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oWinAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function
#End Region

#Region "Code Specific : Methods"
    ''' <summary>
    ''' Checks A11:E11 of the graded sheet: A11 and C11 must show no text, B11's trimmed displayed
    ''' text must equal Var_CellTotal, and the Value of D11 and E11, turned into a string, must
    ''' equal Var_CellD11Value and Var_CellE11Value. Text is the formatted display while Value is
    ''' the stored content, so D11 holding 1500 with a currency format still compares as "1500".
    ''' </summary>
    Private Function checkFirstRange(ByVal oSheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean
        'CETTE FONCTION TESTE LES VALEURS SUIVANTES :
        'A11 = VIDE :: B11 = TOTAL :: C11 = VIDE :: D11 = D11 :: E11 = E11
        Dim oRangeA11 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oRangeB11 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oRangeC11 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oRangeD11 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oRangeE11 As Microsoft.Office.Interop.Excel.Range = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "checkFirstRange")
        Try
            oRangeA11 = oSheet.Range("A11")
            oRangeB11 = oSheet.Range("B11")
            oRangeC11 = oSheet.Range("C11")
            oRangeD11 = oSheet.Range("D11")
            oRangeE11 = oSheet.Range("E11")

            'PremiÃ¨re cellule: A11 = VIDE
            'DeuxiÃ¨me cellule: B11 = TOTAL
            'TroisiÃ¨me cellule C11
            If oRangeA11.Text.ToString <> "" Or oRangeB11.Text.ToString.Trim <> Resources.GetStringValue("Var_CellTotal") Or oRangeC11.Text.ToString <> "" Then
                ' The three conditions are joined with Or, which does not short-circuit, so all
                ' three cells are read even when the first already fails.
                TraceHelp.FinTrace(Me.GetType.ToString, "checkFirstRange", "FAlse")
                Return False
            Else
                ' An empty cell's Value comes back as Nothing and is treated as a mismatch, not as
                ' an empty string.
                If Not oRangeD11.Value Is Nothing Then
                    ' The empty Then branch lets a match fall through to the E11 check; only a
                    ' mismatch leaves the method.
                    If oRangeD11.Value.ToString = Resources.GetStringValue("Var_CellD11Value") Then
                    Else
                        TraceHelp.FinTrace(Me.GetType.ToString, "checkFirstRange", "False")
                        Return False
                    End If
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "checkFirstRange", "False")
                    Return False
                End If

                If Not oRangeE11.Value Is Nothing Then
                    If oRangeE11.Value.ToString = Resources.GetStringValue("Var_CellE11Value") Then
                    Else
                        TraceHelp.FinTrace(Me.GetType.ToString, "checkFirstRange", "False")
                        Return False
                    End If
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "checkFirstRange", "False")
                    Return False
                End If
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "checkFirstRange")
            Throw
        Catch Ex As Exception
            Dim oWinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction checkFirstRange de la classe : " & Me.GetType.ToString, Ex)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU4x5207_checkFirstRange_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "checkFirstRange")
            Throw oWinAppEx
        Finally
            oRangeA11 = Nothing
            oRangeB11 = Nothing
            oRangeC11 = Nothing
            oRangeD11 = Nothing
            oRangeE11 = Nothing
        End Try
        ' True only after A11, B11, C11, D11 and E11 all matched.
        TraceHelp.FinTrace(Me.GetType.ToString, "checkFirstRange", "True")
        Return True
    End Function

    ''' <summary>
    ''' Same scheme for G11:L11: G11's trimmed text must equal Var_CellTotal, H11 and I11 must show
    ''' no text, and the values of J11, K11 and L11 must equal Var_CellJ11Value, Var_CellK11Value
    ''' and Var_CellL11Value.
    ''' </summary>
    Private Function checkSecondRange(ByVal oSheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean
        'CETTE FONCTION TESTE LES VALEURS SUIVANTES :
        'G11 = TOTAL :: H11 = VIDE :: I11 = VIDE :: J11 = J11 :: K11 = K11 :: L11 = L11
        Dim oRangeG11 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oRangeH11 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oRangeI11 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oRangeJ11 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oRangeK11 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oRangeL11 As Microsoft.Office.Interop.Excel.Range = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "checkSecondRange")
        Try
            oRangeG11 = oSheet.Range("G11")
            oRangeH11 = oSheet.Range("H11")
            oRangeI11 = oSheet.Range("I11")
            oRangeJ11 = oSheet.Range("J11")
            oRangeK11 = oSheet.Range("K11")
            oRangeL11 = oSheet.Range("L11")

            'PremiÃ¨re cellule: G11 = TOTAL
            'DeuxiÃ¨me cellule: H11 = VIDE
            'TroisiÃ¨me cellule I11 = VIDE
            If oRangeG11.Text.ToString.Trim <> Resources.GetStringValue("Var_CellTotal") Or oRangeH11.Text.ToString <> "" Or oRangeI11.Text.ToString <> "" Then
                ' Only the TOTAL cell's text is trimmed, so a single space displayed in H11 or I11
                ' counts as content and fails this check.
                TraceHelp.FinTrace(Me.GetType.ToString, "checkSecondRange", "False")
                Return False
            Else
                ' As in checkFirstRange, an empty cell gives Nothing and fails, while a match
                ' falls through to the next cell.
                If Not oRangeJ11.Value Is Nothing Then
                    If oRangeJ11.Value.ToString = Resources.GetStringValue("Var_CellJ11Value") Then
                    Else
                        TraceHelp.FinTrace(Me.GetType.ToString, "checkSecondRange", "False")
                        Return False
                    End If
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "checkSecondRange", "False")
                    Return False
                End If

                If Not oRangeK11.Value Is Nothing Then
                    If oRangeK11.Value.ToString = Resources.GetStringValue("Var_CellK11Value") Then
                    Else
                        TraceHelp.FinTrace(Me.GetType.ToString, "checkSecondRange", "False")
                        Return False
                    End If
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "checkSecondRange", "False")
                    Return False
                End If

                If Not oRangeL11.Value Is Nothing Then
                    If oRangeL11.Value.ToString = Resources.GetStringValue("Var_CellL11Value") Then
                    Else
                        TraceHelp.FinTrace(Me.GetType.ToString, "checkSecondRange", "False")
                        Return False
                    End If
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "checkSecondRange", "False")
                    Return False
                End If
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "checkSecondRange")
            Throw
        Catch Ex As Exception
            Dim oWinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction checkSecondRange de la classe : " & Me.GetType.ToString, Ex)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU4x5207_checkSecondRange_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "checkSecondRange")
            Throw oWinAppEx
        Finally
            oRangeG11 = Nothing
            oRangeH11 = Nothing
            oRangeI11 = Nothing
            oRangeJ11 = Nothing
            oRangeK11 = Nothing
            oRangeL11 = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "checkSecondRange", "True")
        Return True
    End Function

    ''' <summary>
    ''' Walks every cell of A11:L11 and returns False at the first cell other than F11 whose
    ''' TintAndShade, rounded to three decimals, is not lTint. Eleven of the twelve cells must carry
    ''' 0.05: for example 0.0504 rounds to 0.05 and passes, while 0.0506 rounds to 0.051 and fails.
    ''' </summary>
    Private Function checkGlobalRange(ByVal oSheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean
        Dim oRangeIn As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oRangeSection As Microsoft.Office.Interop.Excel.Range = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "checkGlobalRange")
        Try
            'A11 jusque L11
            oRangeSection = oSheet.Range("A11:L11")
            ' For Each over a multi-cell Range yields one single-cell Range per cell, so each
            ' cell's own tint is read.
            For Each oRangeIn In oRangeSection
                ' Address returns the absolute form by default, so F11 is matched as "$F$11"; F11
                ' is graded separately by Test, where it must have a tint other than 0.05.
                If oRangeIn.Address <> "$F$11" Then
                    ' Rounding to three decimals lets tiny floating-point differences between the
                    ' stored tint and 0.05 still count as equal.
                    If Math.Round(Convert.ToDouble(oRangeIn.Interior.TintAndShade), 3) <> lTint Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "checkGlobalRange", "False")
                        Return False
                    End If
                End If
            Next
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "checkGlobalRange")
            Throw
        Catch Ex As Exception
            Dim oWinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction checkGlobalRange de la classe : " & Me.GetType.ToString, Ex)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU4x5207_checkGlobalRange_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "checkGlobalRange")
            Throw oWinAppEx
        Finally
            oRangeSection = Nothing
            oRangeIn = Nothing
        End Try
        ' True only when all eleven checked cells carried the expected tint.
        TraceHelp.FinTrace(Me.GetType.ToString, "checkGlobalRange", "True")
        Return True
    End Function

#End Region
End Class
