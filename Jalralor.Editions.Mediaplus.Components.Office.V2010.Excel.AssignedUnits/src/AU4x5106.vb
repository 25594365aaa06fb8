' Defines one Excel exercise unit as a series of phase overrides that the inherited
' AssignedUnitModel flow calls in order. PreInit checks the host application and saves user
' preferences. Init copies and opens the workbook, and InitComplete seeds comments and saves.
' PreTest gates on application and workbook state, Test grades cell A2 of the first sheet, and
' TestComplete closes files and restores preferences. The preferences saved in PreInit live in a
' field and are handed back in TestComplete, so PreInit must run first.
Imports System.IO
Imports System.Reflection
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools

''' <summary>
''' Each phase override does its own work first and, when nothing has returned early, finishes by
''' returning the base class result for the same phase.
''' </summary>
Friend Class AU4x5106
    Inherits AssignedUnitModel
#Region " Déclaration des variables privées "
    ''' <summary>
    ''' Holds the user preferences that PreInit saves before the exercise starts and that
    ''' TestComplete passes back to RestoreParamUser. It stays Nothing until PreInit reaches its
    ''' SaveParamUser call, for example when the application check returns a state other than Ok.
    ''' </summary>
    Dim pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.UserParameters
#End Region
#Region " Guid "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
#End Region
#Region " Properties "
    ''' <summary>
    ''' Hides the base Paths with the Excel component's Paths type so that SourceFilePath,
    ''' PersonalFolder and TemplateFolder can be reached. Both accessors work on the inherited
    ''' pioPaths field, so the getter throws InvalidCastException if that field holds an object of
    ''' another type.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths)
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region
#Region "Enumeration"
    ''' <summary>
    ''' Error numbers set on the WindowsApplicationException that a method builds when it wraps an
    ''' unexpected exception, one value per method, so the caller can tell which step failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x5106_PreInit_Error = 2179361
        AU4x5106_Init_Error = 2179362
        AU4x5106_InitComplete_Error = 2179363
        AU4x5106_PreTest_Error = 2179364
        AU4x5106_Test_Error = 2179365
        AU4x5106_TestComplete_Error = 2179367
        AU4x5106_CheckA2State_Error = 2179366
    End Enum
#End Region
#Region " PreInit "
    ''' <summary>
    ''' Runs first in the lifecycle. It returns the IsValidApplication state unchanged when it is
    ''' not Ok, and otherwise runs the common tasks and saves the user preferences before deferring
    ''' to the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '----------------------------------------------------------------------
        ' Date de création: 26/02/10
        ' Objet:        Contrôler que l'Exercice a était lancée sur une bonne application
        ' Exception:    
        '                     cst_Assignedunit_PreInit_Error - Exception lors de la pré-initialisation de l'exercice
        '----------------------------------------------------------------------
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            'Ici, on ajoute les traitements
            Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            'valide que l'exercice est lancée sur la bonne application
            oReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Any state other than Ok stops the phase here and is returned as is, so CommonTasks
            ' and SaveParamUser do not run and pioUserParameters stays unset.
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' The trace opened by DebutTrace is closed before every exit, including early
                ' returns and both catch blocks, so start and end entries stay paired; the same
                ' rule holds in every method of the class.
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' Receives only the application process name from Resources and runs only after the
            ' application check has passed; the preference save that follows stores its result in
            ' pioUserParameters for TestComplete.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            '---------------------------------------------------------------------
            ' Intégration de la procédure de sauvegarde des préférences utilisateur 
            ' lancée avant chaque nouvel exercices
            '---------------------------------------------------------------------
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' An exception already of type WindowsApplicationException is rethrown with a bare
            ' Throw, which keeps its stack trace and its own error number instead of wrapping it a
            ' second time.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name in the message and the original
            ' as inner exception, given this phase's error number, logged through Trace.TraceError
            ' and thrown; every method repeats this pattern.
            Dim oNewEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                      Me.GetType.ToString, ex)
            oNewEx.ErrorNumber = enuExceptionNumber.AU4x5106_PreInit_Error
            Trace.TraceError("Error : " & oNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oNewEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when all steps succeeded, so the base PreInit result becomes the result of
        ' this phase.
        Return MyBase.PreInit()
    End Function
#End Region
#Region " Init "
    ''' <summary>
    ''' Copies the exercise workbook from the source folder to the destination folder, opens the
    ''' copy in Excel, maximizes its window and runs the component's final init tasks.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '----------------------------------------------------------------------
        ' Date de création: 26/02/10
        '----------------------------------------------------------------------

        'Ajouter vos propres variables
        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oFoldersInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            'Ici, on ajoute les traitements
            oFoldersInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' The source folder is the component's SourceFilePath and the destination comes from
            ' Paths(Resources); both reach FileCopy through this FolderInfos object.
            oFoldersInfos.SourceFolder = Me.Paths.SourceFilePath
            ' Only one file pair is registered, named by the File_SourceName_1 and
            ' File_DestinationName_1 resources. The same destination name is used below to open
            ' the workbook and again in PreTest to find it and check whether it is hidden.
            oFoldersInfos.DestinationFolder = Paths(Resources)
            'Création du FileInfosList
            oFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            'Ajout du fichier dans la liste
            oFoldersInfos.FileInfosList.Add(oFileInfos)
            'Copie des fichiers dans le dossier de destination
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFoldersInfos)

            ' On ouvre le classeur de destination dans Excel
            oWorkBook = My.Component.ApplicationManager.Application _
                        .Workbooks.Open(Path.GetFullPath(Path.Combine(oFoldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            ' On active le classeur
            oWorkBook.Activate()

            ' On affiche la fenêtre de l'application
            If oWorkBook IsNot Nothing Then
                ' After the Activate call above, the active window is the window of the workbook
                ' that was just opened, so that window is the one maximized.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' FinalTasks receives the source path and the full path of the exercise folder under
            ' the personal folder, and runs only once the workbook is open and maximized.
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oNewEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                      Me.GetType.ToString, ex)
            oNewEx.ErrorNumber = enuExceptionNumber.AU4x5106_Init_Error
            Trace.TraceError("Error : " & oNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oNewEx
        Finally
            ' Only the local references are cleared, on success and on failure alike; the workbook
            ' itself stays open in Excel for the later phases.
            oWorkBook = Nothing
            oFileInfos = Nothing
            oFoldersInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

#End Region
#Region " InitComplete "
    ''' <summary>
    ''' Prepares the opened workbook before the learner works on it. It adds comments from a table,
    ''' puts a hidden comment on A2 of the first sheet, sets cells through ActiveCell, saves, and
    ''' then runs a command bar control.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '----------------------------------------------------------------------
        'Date de création:     26/02/10
        '----------------------------------------------------------------------
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oCommandBarControl As Microsoft.Office.Core.CommandBarControl = Nothing
        Dim oRange As Microsoft.Office.Interop.Excel.Range = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'Vous pouvez placer ici le code de creation de donnnée par exemple
            Dim oCutArethuseRange(,), oSelectionRange(,) As Object


            ' Works on whichever workbook is active, which relies on Init having opened and
            ' activated the destination workbook.
            oWorkBook = My.Component.ApplicationManager.Application _
                         .ActiveWorkbook

            ' A 2-by-2 table with one row per comment: column 0 holds a number and column 1 a cell
            ' address, here 1 with D11 and 2 with D11. PreTest later calls IsCommentOK with these
            ' same two pairs, so the table and those checks must change together.
            oSelectionRange = New Object(1, 1) {}
            oSelectionRange(0, 0) = 1
            oSelectionRange(0, 1) = "D11"

            oSelectionRange(1, 0) = 2
            oSelectionRange(1, 1) = "D11"

            My.Component.InitComplete.CreateComment(Me.Resources, oWorkBook, oSelectionRange)

            ' Sheets(1) is the first sheet by index; Missing.Value fills the optional second
            ' argument of Range, so the range is the single cell A2.
            oRange = CType(oWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet).Range("A2", Missing.Value)

            ' NoteText sets the comment text of A2 to the Var_A2Comment resource, creating the
            ' comment when the cell has none, which is why Comment can be used on the next line.
            ' CheckA2State compares the comment against this same resource key.
            oRange.NoteText(Me.Resources.GetStringValue("Var_A2Comment"))
            ' Hides the comment so that it does not stay displayed on the sheet.
            oRange.Comment.Visible = False


            ' Second table, given to ActiveCell, in the same number-and-address shape: row 0 pairs
            ' 2 with A1 and row 1 pairs 1 with A2.
            oCutArethuseRange = New Object(1, 1) {}
            oCutArethuseRange(0, 0) = 2
            oCutArethuseRange(0, 1) = "A1"

            oCutArethuseRange(1, 0) = 1
            oCutArethuseRange(1, 1) = "A2"

            My.Component.InitComplete.ActiveCell(Me.Resources, oWorkBook, oCutArethuseRange)

            ' Saves after all the setup edits so that the file on disk already holds the comments
            ' and the changes above.
            My.Component.ApplicationManager.Application _
                         .ActiveWorkbook.Save()

            ' Only the Id argument of FindControl is given, and the returned control is executed
            ' at once; if the lookup returned Nothing, the call would raise an exception that the
            ' generic Catch wraps with the InitComplete error number.
            oCommandBarControl = My.Component.ApplicationManager.Application _
                                           .CommandBars.FindControl(, 1964, , )
            oCommandBarControl.Execute()


        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oNewEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                      Me.GetType.ToString, ex)
            oNewEx.ErrorNumber = enuExceptionNumber.AU4x5106_InitComplete_Error
            Trace.TraceError("Error : " & oNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oNewEx
        Finally
            oWorkBook = Nothing
            oCommandBarControl = Nothing
            oRange = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region
#Region " PreTest "
    ''' <summary>
    ''' Runs the mandatory checks in a fixed order and returns the first state that is not Ok,
    ''' skipping every later check; the base PreTest result is returned only when all of them pass.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '----------------------------------------------------------------------
        'Date de création: 26/02/10
        'Exception: Contrôles obligatoires
        '----------------------------------------------------------------------
        Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'vérification du nom du processus et de la version d'Office(StopOffice)
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


            'on ramène l'application au premier plan
            My.Component.ApplicationManager.Activate()

            ' Activate just above brings the application to the front before this check reads its
            ' editing state.
            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Finds the workbook by a full path built from the destination folder and the
            ' File_DestinationName_1 resource, which is the same file Init copied and opened. The
            ' following checks are handed oWorkBook after this call.
            oReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, oWorkBook, Path.GetFullPath(Path.Combine(Me.Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' This check takes the file name from the resources rather than the workbook object.
            oReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWorkBook)
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Sheet count and sheet names are checked before the comments, so the comment checks
            ' run only on a workbook whose sheets passed these two checks.
            oReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWorkBook)
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWorkBook)
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' These two calls repeat the rows of the table that InitComplete passed to
            ' CreateComment: 1 with D11, then 2 with D11.
            oReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkBook, 1, "D11")
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkBook, 2, "D11")
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Ajouter vos propres contrôles

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oNewEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & _
                      Me.GetType.ToString, ex)
            oNewEx.ErrorNumber = enuExceptionNumber.AU4x5106_PreTest_Error
            Trace.TraceError("Error : " & oNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oNewEx
        Finally
            'Fermer proprement tous ce qui est instancié à la main
            oWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region
#Region " Test "
    ''' <summary>
    ''' Grades the exercise on cell A2 of the first sheet of the active workbook. On failure,
    ''' CheckA2State has already set a zero score and a message, and Test still returns an Ok state;
    ''' the ready state says that the phase ran, and the grade travels in result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '----------------------------------------------------------------------
        'Date de création:     26/02/10
        '----------------------------------------------------------------------
        Dim oSResult As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oWorkSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        ' Result is replaced with a new object before anything else, so a caller's earlier result
        ' is never graded over.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        ' The active workbook is read before the Try block, so a failure here is not wrapped with
        ' the Test error number.
        oWorkBook = My.Component.ApplicationManager.Application _
                         .ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            Dim oExcel As Microsoft.Office.Interop.Excel.Application = My.Component.ApplicationManager.Application

            oWorkSheet = CType(oWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)

            'Vérifie que A2 n'a pas bougé
            If Not CheckA2State(result, oWorkSheet) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState( _
                                     Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            oExcel = Nothing


            ' Reached only when every A2 check passed: the full score of 100 goes with the
            ' well-done HTML message from Resources.
            result.Score = 100
            'Votre message de felicitation ici
            result.Message = Resources.HtmlWellDone
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oNewEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & _
                      Me.GetType.ToString, ex)
            oNewEx.ErrorNumber = enuExceptionNumber.AU4x5106_Test_Error
            Trace.TraceError("Error : " & oNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oNewEx
        Finally
            oWorkBook = Nothing
            oWorkSheet = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState( _
                     Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region
#Region " TestComplete "
    ''' <summary>
    ''' Cleans up after grading: it runs the common tasks, checks editing mode, closes working and
    ''' other files, restores the saved preferences and closes all files in the exercise folders. It
    ''' stops at the first state that is not Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '----------------------------------------------------------------------
        'Date de création:    26/02/10
        '----------------------------------------------------------------------

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Vous pouvez placer ici le code de creation de donnnée par exemple
            Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' A None state from CommonTasks still leads to closing every file in the exercise and
            ' template folders. If that close is not Ok its state is returned, otherwise the
            ' original None state is. Any other state that is not Ok is returned without closing
            ' anything.
            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oReadyState2 As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

                    ' Ferme tous les fichiers ouverts se trouvant dans les dossiers Jalralor 
                    oReadyState2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Resources)
                    If oReadyState2.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyState2
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'on verifie si le mode d'edition est activé
            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            '---------------------------------------------------------------------
            '   Ferme les classeurs qui ne sont pas des modèles
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            '---------------------------------------------------------------------
            '       Ferme les autres documents
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Files are closed before RestoreParamUser puts back the preferences that PreInit
            ' saved in pioUserParameters, and the close of all files in the exercise folders runs
            ' last.
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            '---------------------------------------------------------------------
            ' Intégration de la procédure de restauration des préférences 
            ' utilisateur modifiées pendant l'exercice
            '---------------------------------------------------------------------
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)

            ' Ferme tous les fichiers ouverts se trouvant dans les dossiers Jalralor 
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Resources)
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oNewEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                      Me.GetType.ToString, ex)
            oNewEx.ErrorNumber = enuExceptionNumber.AU4x5106_TestComplete_Error
            Trace.TraceError("Error : " & oNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oNewEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every cleanup step returned Ok.
        Return MyBase.TestComplete()
    End Function
#End Region

#Region " Private Function CheckA2State(ByRef result As AssignedUnit.Result, ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean "
    ''' <summary>
    ''' Runs five checks on A2 in order: comment present, comment text, style name, displayed text
    ''' and fill color. It stops at the first mismatch with a score of 0, the Html_Response_A
    ''' message and False. True means every check matched its resource, and result is then left
    ''' untouched.
    ''' </summary>
    Private Function CheckA2State(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result, ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean
        '---------------------------------------------------------------------------
        ' Date de création: 26/02/10
        ' Exception: cst_AU4x5106_CheckA2State_Error - Erreur lors de la vérification de la cellule A2
        '----------------------------------------------------------------------
        ' Déclaration des variables 
        Dim oRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oStyle As Microsoft.Office.Interop.Excel.Style = Nothing
        Dim oInterior As Microsoft.Office.Interop.Excel.Interior = Nothing

        '----------------------------------------------------------------------
        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckA2State")
        Try

            oRange = CType(sheet, Microsoft.Office.Interop.Excel.Worksheet).Range("A2", Missing.Value)

            ' This null check must come first, because reading Comment.Text on a cell without a
            ' comment would throw and be wrapped as a CheckA2State error instead of scoring 0.
            If oRange.Comment Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckA2State", "False - Html_Response_A")
                Return False
            End If

            ' Text with all three optional arguments missing returns the whole comment, which is
            ' compared exactly with the Var_A2Comment text that InitComplete wrote.
            If oRange.Comment.Text(Missing.Value, Missing.Value, Missing.Value) <> Resources.GetStringValue("Var_A2Comment") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckA2State", "False - Html_Response_A")
                Return False
            End If

            ' Each Chr(160), the non-breaking space, in the style name is replaced by an ordinary
            ' space before the comparison. For example, a name with Chr(160) between two words
            ' matches a resource holding a normal space there.
            oStyle = CType(oRange.Style, Microsoft.Office.Interop.Excel.Style)
            If oStyle.Value.ToString().Replace(Chr(160), " "c) <> Resources.GetStringValue("Var_A2Style") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckA2State", "False - Html_Response_A")
                Return False
            End If

            ' Range.Text is the value as Excel displays it with the cell's number format, so the
            ' right value shown in another format fails this check.
            If oRange.Text.ToString() <> Resources.GetStringValue("Var_A2Value") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckA2State", "False - Html_Response_A")
                Return False
            End If

            ' The fill color is compared in its string form, so the Var_A2Color resource must hold
            ' the color number exactly as ToString renders the value Excel returns.
            oInterior = oRange.Interior
            If oInterior.Color.ToString() <> Resources.GetStringValue("Var_A2Color") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckA2State", "False - Html_Response_A")
                Return False
            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckA2State")
            Throw
        Catch ex As Exception
            Dim oNewEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue pendant la vérification de la cellule A2 " & _
                     Me.GetType.ToString, ex)
            oNewEx.ErrorNumber = enuExceptionNumber.AU4x5106_CheckA2State_Error
            Trace.TraceError("Error : " & oNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckA2State")
            Throw oNewEx
        Finally
            ' Clearing the local references runs whichever way the method leaves, including the
            ' early False returns.
            oRange = Nothing
            oStyle = Nothing
            oInterior = Nothing
        End Try

        ' Reached only when all five checks matched, leaving the score and message for Test to
        ' set.
        TraceHelp.FinTrace(Me.GetType.ToString, "CheckA2State", "True")
        Return True


    End Function
#End Region

End Class
