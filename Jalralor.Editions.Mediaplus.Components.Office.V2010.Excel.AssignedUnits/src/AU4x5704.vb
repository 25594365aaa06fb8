' Grades one Excel exercise by running a fixed sequence of lifecycle overrides. PreInit checks the
' application and saves the user's settings. Init copies the exercise workbook into a working
' folder and opens it, InitComplete places cell comments and active cells, and PreTest runs guard
' checks that stop at the first state other than Ok. Test then grades the formulas in F33:F77 of
' the second sheet through CheckRangeContent, which uses countCriteria to count the If, Or and And
' tokens read from Resources. TestComplete closes files and restores the settings saved in
' PreInit, the only state carried between steps.
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools

''' <summary>
''' The base AssignedUnitModel supplies Resources and the pioPaths field. Every override except Test
''' ends by returning the base implementation's state, unless it has already returned an earlier
''' state that was not Ok.
''' </summary>
Friend Class AU4x5704
    Inherits AssignedUnitModel

#Region "Enum"
    ''' <summary>
    ''' Numbers set on wrapped exceptions. They run consecutively from 2180101, so PreInit_Error is
    ''' 2180101, Init_Error 2180102 and CheckRangeContent_Error 2180107. Inserting or reordering a
    ''' member shifts every number after it.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x5704_PreInit_Error = 2180101
        AU4x5704_Init_Error
        AU4x5704_InitComplete_Error
        AU4x5704_PreTest_Error
        AU4x5704_Test_Error
        AU4x5704_TestComplete_Error
        AU4x5704_CheckRangeContent_Error
        AU4x5704_countCriteria_Error
    End Enum
#End Region

#Region "Variables"
    'Tableau contenant les paramètres utilisateurs modifiés pendant l'unité
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Attributs"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows the base member so the inherited pioPaths is seen as Component.Paths, which gives
    ''' SourceFilePath, PersonalFolder, TemplateFolder and, indexed by Resources, the working folder
    ''' that holds the copied exercise file.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' CType on a reference type throws InvalidCastException if pioPaths holds an object of
            ' another type, so whatever fills pioPaths must store a Component.Paths.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region

#Region "Etats"
    ''' <summary>
    ''' Validates the running application, then runs the common preparation and stores the user's
    ''' current settings in pioUserParameters, which TestComplete needs later to put those settings
    ''' back.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            Dim eEtatATester As Base.AssignedUnit.ReadyState

            ' This check comes first. A state other than Ok is returned as is, before the common
            ' tasks and the settings save, so pioUserParameters is not written on that path.
            eEtatATester = My.Component.PreInit.IsValidApplication(Resources)
            If Not eEtatATester.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return eEtatATester
            End If

            'Tâches communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Sauvegarde des paramètres utilisateurs
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch woExcept As Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException already carries its own error number, so it is
            ' rethrown unchanged; only the trace is closed. The same pattern is used in every
            ' lifecycle method below.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch oExce As Exception
            ' Any other exception is wrapped with the class name and a number from
            ' enuExceptionNumber, logged through Trace.TraceError and thrown. The original
            ' exception is kept as the inner exception.
            Dim woNewExcept As Common.Exceptions.WindowsApplicationException
            woNewExcept = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oExce)
            woNewExcept.ErrorNumber = enuExceptionNumber.AU4x5704_PreInit_Error
            Trace.TraceError("Error : " & woNewExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw woNewExcept
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' Reached only when the local steps succeed, and the base class's state is what the caller
        ' receives.
        Return MyBase.PreInit()


    End Function

    ''' <summary>
    ''' Copies the source exercise file into the working folder under its destination name, opens
    ''' that copy in the running Excel instance, brings it forward maximized, and then hands over to
    ''' the shared final init tasks.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Dim woSourceFileInfos As Base.Component.FileInfos
        Dim woFolderInfos As Base.Component.FolderInfos
        Dim myWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try
            'Création de l'array contenant les dossiers et fichiers à copier
            woFolderInfos = New Base.Component.FolderInfos
            woFolderInfos.SourceFolder = Paths.SourceFilePath
            ' The working folder comes from the indexed Paths. PreTest later rebuilds the same
            ' full path from Paths(Resources) and File_DestinationName_1, so the two must stay in
            ' step.
            woFolderInfos.DestinationFolder = Paths(Resources)
            ' One source/destination name pair, both read from Resources. FileCopy copies each
            ' pair in FileInfosList from SourceFolder to DestinationFolder.
            woSourceFileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            woFolderInfos.FileInfosList.Add(woSourceFileInfos)

            'Copie du fichier
            Base.Component.FileSystem.FileCopy(woFolderInfos)

            'Ouverture du fichier
            myWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(woFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' The cast to _Workbook picks the Activate method rather than the Activate event of
            ' the same name on the interop Workbook interface.
            CType(myWorkBook, Microsoft.Office.Interop.Excel._Workbook).Activate()
            ' Maximizes the active window, which Activate on the line above has just made the
            ' opened workbook's window.
            If Not myWorkBook Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized

            'Tâches communes
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))


        Catch woExcept As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch oExce As Exception
            Dim woNewExcept As Common.Exceptions.WindowsApplicationException
            woNewExcept = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oExce)
            woNewExcept.ErrorNumber = enuExceptionNumber.AU4x5704_Init_Error
            Trace.TraceError("Error : " & woNewExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw woNewExcept
        Finally
            ' Only clears the local references; no COM object is released here.
            myWorkBook = Nothing
            woSourceFileInfos = Nothing
            woFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Writes the cell comments and active cell positions into the workbook that Init left active,
    ''' then saves it so those marks are in the file on disk.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
            'Création des commentaires dans les cellules
            Dim aObjComment As Object(,) = New Object(,) {{1, "D8"}, {2, "K84"}, {3, "G21"}}
            My.Component.InitComplete.CreateComment(Resources, oWorkBook, aObjComment)

            'Activation du bon onglet, positionnement de la cellule active sur chaque onglet
            Dim aObjActiveCell As Object(,) = New Object(,) {{3, "A1"}, {1, "B3"}, {2, "A29"}}
            ' One start cell per sheet. Sheet 2 is listed last, and sheet 2 is the sheet PreTest
            ' requires to be active and the sheet Test grades.
            My.Component.InitComplete.ActiveCell(Resources, oWorkBook, aObjActiveCell)

            ' Saves through the application's ActiveWorkbook, not oWorkBook, so it relies on the
            ' active workbook not having changed during the two calls above.
            CType(My.Component.ApplicationManager.Application.ActiveWorkbook, Microsoft.Office.Interop.Excel._Workbook).Save()
        Catch woExcept As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch oExce As Exception
            Dim woNewExcept As Common.Exceptions.WindowsApplicationException
            woNewExcept = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oExce)
            woNewExcept.ErrorNumber = enuExceptionNumber.AU4x5704_InitComplete_Error
            Trace.TraceError("Error : " & woNewExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw woNewExcept
        Finally
            oWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs guard checks in a fixed order and returns the first state that is not Ok, after closing
    ''' the trace. Only when all of them pass is the base PreTest's state returned.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim eEtatATester As Base.AssignedUnit.ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            ' The shared checks come first. The application window is brought forward only after
            ' they pass.
            eEtatATester = My.Component.PreTest.CommonTasks(Resources)
            If Not eEtatATester.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return eEtatATester
            End If

            'Récupération de la fenêtre de l'application
            My.Component.ApplicationManager.Activate()

            'Vérifie si l'utilisateur est en mode édition
            eEtatATester = My.Component.PreTest.IsInEditMode(Resources)
            If Not eEtatATester.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return eEtatATester
            End If

            'Vérifie si le fichier est ouvert
            eEtatATester = My.Component.PreTest.GetWorkBook(Resources, oWorkBook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If Not eEtatATester.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return eEtatATester
            End If

            'Vérifie si le fichier excel (le classeur) est visible
            eEtatATester = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If Not eEtatATester.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return eEtatATester
            End If

            'Vérifie si le fichier sur lequel l'utilisateur travail est actif
            eEtatATester = My.Component.PreTest.IsWorkBookActive(Resources, oWorkBook)

            If Not eEtatATester.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return eEtatATester
            End If

            'Vérifie que le nombre de feuilles correspond au nombre de feuilles de l'unité de départ
            eEtatATester = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkBook)
            ' Sheet count and sheet names are checked before a sheet is reached by position below,
            ' so index 2 still refers to the sheet the exercise expects.
            If Not eEtatATester.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return eEtatATester
            End If

            'Vérifie que les feuilles n'ont pas été renommées
            eEtatATester = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkBook)
            If Not eEtatATester.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return eEtatATester
            End If

            'Vérifie que la feuille sur laquelle travail l'utilisateur est active'
            eEtatATester = My.Component.PreTest.IsSheetActive(Resources, CType(oWorkBook.Sheets(2), Microsoft.Office.Interop.Excel.Worksheet))
            ' Sheets(2) is the second sheet by position, because Excel collections start at 1, and
            ' it is the sheet Test grades. A state other than Ok means the user is on another
            ' sheet.
            If Not eEtatATester.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return eEtatATester
            End If

            'Vérifie si les commentaires, formules n'ont pas été modfiés
            eEtatATester = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 1, "D8")
            If Not eEtatATester.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return eEtatATester
            End If

            ' These three IsCommentOK calls mirror the aObjComment pairs written in InitComplete:
            ' sheet 1 D8, sheet 2 K84 and sheet 3 G21.
            eEtatATester = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 2, "K84")
            If Not eEtatATester.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return eEtatATester
            End If

            eEtatATester = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 3, "G21")
            If Not eEtatATester.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return eEtatATester
            End If

        Catch woExcept As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch oExce As Exception

            Dim woNewExcept As Common.Exceptions.WindowsApplicationException
            woNewExcept = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oExce)
            woNewExcept.ErrorNumber = enuExceptionNumber.AU4x5704_PreTest_Error
            Trace.TraceError("Error : " & woNewExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw woNewExcept

        Finally
            oWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the second sheet of the active workbook. result is always replaced; it gets score 0
    ''' and a specific message from CheckRangeContent, or score 100 and HtmlWellDone when every cell
    ''' passes.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oWorkSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oRange As Microsoft.Office.Interop.Excel.Range = Nothing

        result = New Interfaces.AssignedUnit.Result()
        oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
        ' The second sheet by position, converted implicitly from the Object returned by Sheets.
        ' The cast below again selects the Activate method over the event.
        oWorkSheet = oWorkBook.Sheets(2)
        CType(oWorkSheet, Microsoft.Office.Interop.Excel._Worksheet).Activate()

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        Try
            ' Rows 33 through 77 of column F, 45 cells, checked top to bottom.
            oRange = oWorkSheet.Range("F33:F77")

            ' A failed check still returns an Ok state. The grading outcome is carried only in
            ' result.Score and result.Message, which CheckRangeContent has already filled.
            If Not CheckRangeContent(result, oRange) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", result.Message)
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch woExcept As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch oExce As Exception
            Dim woNewExcept As Common.Exceptions.WindowsApplicationException
            woNewExcept = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, oExce)
            woNewExcept.ErrorNumber = enuExceptionNumber.AU4x5704_Test_Error
            Trace.TraceError("Error : " & woNewExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw woNewExcept
        Finally
            oWorkBook = Nothing
            oWorkSheet = Nothing
            oRange = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up after grading. It closes the working file and any others still open, restores the
    ''' user settings saved in PreInit and closes everything in the working and template folders.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            Dim eEtatATester As Base.AssignedUnit.ReadyState

            eEtatATester = My.Component.TestComplete.CommonTasks(Resources)
            If Not eEtatATester.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When the shared checks return None, the files in the working and template
                ' folders are still closed. A failure of that close is returned in place of the
                ' None state; otherwise the None state itself is returned.
                If eEtatATester.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim eEtatFermeture As Base.AssignedUnit.ReadyState
                    eEtatFermeture = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If Not eEtatFermeture.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return eEtatFermeture
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return eEtatATester
            End If

            'Vérifie si l'utilisateur est en mode édition
            eEtatATester = My.Component.PreTest.IsInEditMode(Resources)
            If Not eEtatATester.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return eEtatATester
            End If

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermes tous les fichiers qui peuvent rester ouverts
            eEtatATester = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Other files must be closed before the folder files are closed below. Between those
            ' two steps, the user parameters saved in PreInit are restored from pioUserParameters.
            If Not eEtatATester.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return eEtatATester
            End If

            'Restitue les paramètres utilisateurs modifiés au début de l'unité
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            'Supprime les fichiers copiés
            eEtatATester = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If Not eEtatATester.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return eEtatATester
            End If

        Catch woExcept As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch oExce As Exception
            Dim woNewExcept As Common.Exceptions.WindowsApplicationException
            woNewExcept = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oExce)
            woNewExcept.ErrorNumber = enuExceptionNumber.AU4x5704_TestComplete_Error
            Trace.TraceError("Error : " & woNewExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw woNewExcept
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Methodes"
    ''' <summary>
    ''' Checks each cell of oRange in turn and stops at the first failure, setting result.Score to 0
    ''' and a message key from Resources and returning False. A passing cell holds a formula with
    ''' either one If wrapping an Or of two town comparisons, or two nested Ifs each testing one
    ''' town. The comparisons must name two different towns, the value returned must be the criteria
    ''' text, and the last value must be empty text. True means every cell passed.
    ''' </summary>
    Private Function CheckRangeContent(ByRef result As Interfaces.AssignedUnit.Result, ByVal oRange As Microsoft.Office.Interop.Excel.Range) As Boolean
        Dim oCell As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oComClass As Tools.Common = Nothing
        Dim aFirstFormula As String()
        Dim asIfCriteria As String()
        Dim asOrCriteria As String()
        Dim asAndCriteria As String()
        Dim asSeparator As String()
        Dim iCountFirstFormula As Integer
        Dim iCountSecondFormula As Integer
        Dim iCountThirdFormula As Integer
        Dim aSecondFormula As String()
        Dim sParam1 As String = ""
        Dim sParam2 As String = ""
        Dim sFirstCondition As String = ""

        ' The If, Or and And tokens come from Resources and are wrapped in one-element arrays
        ' because String.Split and countCriteria take string arrays.
        oComClass = New Tools.Common
        asIfCriteria = {Resources.GetStringValue("Var_CharIf")}
        asOrCriteria = {Resources.GetStringValue("Var_CharOr")}
        asAndCriteria = {Resources.GetStringValue("Var_CharAnd")}
        ' The separator read from Resources is passed through convertListSeparator before use, and
        ' every split of a formula's arguments below uses this converted value.
        asSeparator = {oComClass.convertListSeparator(Resources.GetStringValue("Var_CharSeparator"))}


        TraceHelp.DebutTrace(Me.GetType.ToString(), "CheckRangeContent")
        Try

            For Each oCell In oRange

                ' HasFormula comes back as Object, hence Convert.ToBoolean. A cell without a
                ' formula fails at once.
                If Convert.ToBoolean(oCell.HasFormula) = False Then
                    ' Row 33 is the first cell of the range and gets a detailed message (B, C, D
                    ' or E) for these structural failures. Every later row gets Html_Response_I
                    ' for the same failures.
                    If oCell.Row = 33 Then ' Cellule contenant du texte
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_B")
                        TraceHelp.FinTrace(Me.GetType.ToString(), "CheckRangeContent", "Html_Response_B")
                        Return False
                    Else ' Cellule vide
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_I")
                        TraceHelp.FinTrace(Me.GetType.ToString(), "CheckRangeContent", "Html_Response_I")
                        Return False
                    End If
                End If

                'Vérifie si la fonction excel [SI] n'est pas utilisée
                If Me.countCriteria(oCell.Formula.ToString, asIfCriteria) = 0 Then
                    If oCell.Row = 33 Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_C")
                        TraceHelp.FinTrace(Me.GetType.ToString(), "CheckRangeContent", "Html_Response_C")
                        Return False
                    Else
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_I")
                        TraceHelp.FinTrace(Me.GetType.ToString(), "CheckRangeContent", "Html_Response_I")
                        Return False
                    End If
                End If

                'Vérifie que seule la fonction "SI" a été utilisé
                If Me.countCriteria(oCell.Formula.ToString, asIfCriteria) > 2 Then
                    If oCell.Row = 33 Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_E")
                        TraceHelp.FinTrace(Me.GetType.ToString(), "CheckRangeContent", "Html_Response_E")
                        Return False
                    Else
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_I")
                        TraceHelp.FinTrace(Me.GetType.ToString(), "CheckRangeContent", "Html_Response_I")
                        Return False
                    End If
                End If

                ' Element 0 is the text before the first If token. Elements 1 and up are the text
                ' after each If token, so the upper bound equals the If count: one If gives bound
                ' 1 and two Ifs give bound 2.
                aFirstFormula = oCell.Formula.ToString.Split(asIfCriteria, System.StringSplitOptions.None)

                ' Starts at 1 because element 0 is the text before the first If and holds none of
                ' its arguments.
                For iCountFirstFormula = aFirstFormula.GetLowerBound(0) + 1 To aFirstFormula.GetUpperBound(0)

                    ' With two nested Ifs, no segment may contain an Or token (message E on row
                    ' 33) or an And token (message D on row 33).
                    If aFirstFormula.GetUpperBound(0) = 2 Then

                        'Vérifie si seule la fonction 'ET' a été utilisé
                        If Me.countCriteria(aFirstFormula(iCountFirstFormula), asOrCriteria) >= 1 Then
                            If oCell.Row = 33 Then
                                result.Score = 0
                                result.Message = Resources.GetStringValue("Html_Response_E")
                                TraceHelp.FinTrace(Me.GetType.ToString(), "CheckRangeContent", "Html_Response_E")
                                Return False
                            Else
                                result.Score = 0
                                result.Message = Resources.GetStringValue("Html_Response_I")
                                TraceHelp.FinTrace(Me.GetType.ToString(), "CheckRangeContent", "Html_Response_I")
                                Return False
                            End If
                        End If

                        'Vérifie si seule la fonction 'SI' a été utilisé
                        If Me.countCriteria(aFirstFormula(iCountFirstFormula), asAndCriteria) >= 1 Then
                            If oCell.Row = 33 Then
                                result.Score = 0
                                result.Message = Resources.GetStringValue("Html_Response_D")
                                TraceHelp.FinTrace(Me.GetType.ToString(), "CheckRangeContent", "Html_Response_D")
                                Return False
                            Else
                                result.Score = 0
                                result.Message = Resources.GetStringValue("Html_Response_I")
                                TraceHelp.FinTrace(Me.GetType.ToString(), "CheckRangeContent", "Html_Response_I")
                                Return False
                            End If
                        End If

                    End If

                    ' With a single If, the segment must not contain And (message D on row 33) and
                    ' must contain at least one Or (message E on row 33).
                    If aFirstFormula.GetUpperBound(0) = 1 Then

                        'Vérifie si seule la fonction 'ET' a été utilisé
                        If Me.countCriteria(aFirstFormula(iCountFirstFormula), asAndCriteria) >= 1 Then
                            If oCell.Row = 33 Then
                                result.Score = 0
                                result.Message = Resources.GetStringValue("Html_Response_D")
                                TraceHelp.FinTrace(Me.GetType.ToString(), "CheckRangeContent", "Html_Response_D")
                                Return False
                            Else
                                result.Score = 0
                                result.Message = Resources.GetStringValue("Html_Response_I")
                                TraceHelp.FinTrace(Me.GetType.ToString(), "CheckRangeContent", "Html_Response_I")
                                Return False
                            End If
                        End If

                        'Vérifie si seule la fonction 'OU' a été utilisé
                        If Me.countCriteria(aFirstFormula(iCountFirstFormula), asOrCriteria) = 0 Then
                            If oCell.Row = 33 Then
                                result.Score = 0
                                result.Message = Resources.GetStringValue("Html_Response_E")
                                TraceHelp.FinTrace(Me.GetType.ToString(), "CheckRangeContent", "Html_Response_E")
                                Return False
                            Else
                                result.Score = 0
                                result.Message = Resources.GetStringValue("Html_Response_I")
                                TraceHelp.FinTrace(Me.GetType.ToString(), "CheckRangeContent", "Html_Response_I")
                                Return False
                            End If
                        End If

                    End If


                Next


                ' Single-If form. The text after the first Or token is stripped of spaces,
                ' parentheses, plus signs and dollar signs, then split on the list separator.
                ' Pieces 0 and 1 are then the two comparisons, piece 2 is the value if true, and
                ' piece 3, when present, the value if false.
                If Me.countCriteria(oCell.Formula.ToString, asIfCriteria) = 1 Then

                    aSecondFormula = aFirstFormula(1).Split(asOrCriteria, System.StringSplitOptions.None)(1).Replace(" ", "").Replace("(", "").Replace(")", "").Replace("+", "").Replace("$", "").Split(asSeparator, System.StringSplitOptions.None)

                    ' sParam1 and sParam2 both end up holding the two town names, in whichever
                    ' order the piece matched. Each comparison must read C, the current row, an
                    ' equals sign and one quoted town, without regard to case.
                    For iCountSecondFormula = 0 To 1
                        If aSecondFormula(iCountSecondFormula).ToLower.Contains(Resources.GetStringValue("Var_Town1").ToLower) Then
                            sParam1 = Resources.GetStringValue("Var_Town1").ToLower
                            sParam2 = Resources.GetStringValue("Var_Town2").ToLower
                        End If
                        If aSecondFormula(iCountSecondFormula).ToLower.Contains(Resources.GetStringValue("Var_Town2").ToLower) Then
                            sParam2 = Resources.GetStringValue("Var_Town1").ToLower
                            sParam1 = Resources.GetStringValue("Var_Town2").ToLower
                        End If

                        ' Worked example: for cell F40, a piece must equal c40= followed by one
                        ' quoted town name in lower case. Because dollar signs were stripped,
                        ' $C$40 is accepted as C40, while a comparison on C39 fails with message
                        ' F.
                        If (aSecondFormula(iCountSecondFormula).ToLower <> ("C" & oCell.Row.ToString & "=" & Chr(34) & sParam1 & Chr(34)).ToLower) And (aSecondFormula(iCountSecondFormula).ToLower <> ("C" & oCell.Row.ToString & "=" & Chr(34) & sParam2 & Chr(34)).ToLower) Then
                            result.Score = 0
                            result.Message = Resources.GetStringValue("Html_Response_F")
                            TraceHelp.FinTrace(Me.GetType.ToString(), "CheckRangeContent", "Html_Response_F")
                            Return False
                        End If
                    Next

                    ' Les deux comparaisons doivent porter sur deux villes différentes
                    If aSecondFormula(0).ToLower = aSecondFormula(1).ToLower Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_F")
                        TraceHelp.FinTrace(Me.GetType.ToString(), "CheckRangeContent", "Html_Response_F")
                        Return False
                    End If

                    ' Vérifie si le bon critère été utilisé
                    If aSecondFormula(2).ToLower <> (Chr(34) & Resources.GetStringValue("Var_Criteria").ToLower.Replace(" ", "") & Chr(34)).ToLower Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_G")
                        TraceHelp.FinTrace(Me.GetType.ToString(), "CheckRangeContent", "Html_Response_G")
                        Return False
                    End If

                    ' Checks the unstripped formula for the criteria with its spaces, so a value
                    ' that matches only after space removal still fails with G.
                    If Not oCell.Formula.ToString.ToLower.Contains(Resources.GetStringValue("Var_Criteria").ToLower) Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_G")
                        Return False
                    End If

                    ' Vérifie si il n'y a pas une autre condition d'utilisé
                    If aSecondFormula.GetUpperBound(0) = 3 Then
                        If aSecondFormula(3) <> Chr(34) & Chr(34) Then
                            result.Score = 0
                            result.Message = Resources.GetStringValue("Html_Response_H")
                            TraceHelp.FinTrace(Me.GetType.ToString(), "CheckRangeContent", "Html_Response_H")
                            Return False
                        End If
                    End If

                End If

                ' Two-If form. Each of segments 1 and 2 (the text after each If token) is stripped
                ' and split the same way, so piece 0 is that If's comparison and piece 1 its value
                ' if true.
                If Me.countCriteria(oCell.Formula.ToString, asIfCriteria) = 2 Then

                    For iCountSecondFormula = 1 To 2

                        aSecondFormula = aFirstFormula(iCountSecondFormula).Replace(" ", "").Replace("(", "").Replace(")", "").Replace("+", "").Replace("$", "").Split(asSeparator, System.StringSplitOptions.None)

                        For iCountThirdFormula = 0 To 1

                            ' The same town and row rule as the single-If form applies to each
                            ' If's comparison. Segment 1's comparison is kept in sFirstCondition
                            ' so segment 2 can be compared with it.
                            If iCountThirdFormula = 0 Then
                                If aSecondFormula(iCountThirdFormula).ToLower.Contains(Resources.GetStringValue("Var_Town1").ToLower) Then
                                    sParam1 = Resources.GetStringValue("Var_Town1").ToLower
                                    sParam2 = Resources.GetStringValue("Var_Town2").ToLower
                                End If
                                If aSecondFormula(iCountThirdFormula).ToLower.Contains(Resources.GetStringValue("Var_Town2").ToLower) Then
                                    sParam2 = Resources.GetStringValue("Var_Town1").ToLower
                                    sParam1 = Resources.GetStringValue("Var_Town2").ToLower
                                End If

                                If (aSecondFormula(iCountThirdFormula).ToLower <> ("C" & oCell.Row.ToString & "=" & Chr(34) & sParam1 & Chr(34)).ToLower) And (aSecondFormula(iCountThirdFormula).ToLower <> ("C" & oCell.Row.ToString & "=" & Chr(34) & sParam2 & Chr(34)).ToLower) Then
                                    result.Score = 0
                                    result.Message = Resources.GetStringValue("Html_Response_F")
                                    TraceHelp.FinTrace(Me.GetType.ToString(), "CheckRangeContent", "Html_Response_F")
                                    Return False
                                End If

                                ' Les deux SI doivent porter sur deux villes différentes
                                If iCountSecondFormula = 1 Then
                                    sFirstCondition = aSecondFormula(iCountThirdFormula).ToLower
                                ElseIf aSecondFormula(iCountThirdFormula).ToLower = sFirstCondition Then
                                    result.Score = 0
                                    result.Message = Resources.GetStringValue("Html_Response_F")
                                    TraceHelp.FinTrace(Me.GetType.ToString(), "CheckRangeContent", "Html_Response_F")
                                    Return False
                                End If
                            End If

                            ' Each If must return the criteria text, checked first without spaces
                            ' against the stripped piece and then with spaces against the whole
                            ' formula, as in the single-If form.
                            If iCountThirdFormula = 1 Then
                                If aSecondFormula(iCountThirdFormula).ToLower <> (Chr(34) & Resources.GetStringValue("Var_Criteria").ToLower.Replace(" ", "") & Chr(34)).ToLower Then
                                    result.Score = 0
                                    result.Message = Resources.GetStringValue("Html_Response_G")
                                    TraceHelp.FinTrace(Me.GetType.ToString(), "CheckRangeContent", "Html_Response_G")
                                    Return False
                                End If
                                ' Vérifie si un critère a été modifié dans la première condition
                                If Not oCell.Formula.ToString.ToLower.Contains(Resources.GetStringValue("Var_Criteria").ToLower) Then
                                    result.Score = 0
                                    result.Message = Resources.GetStringValue("Html_Response_G")
                                    TraceHelp.FinTrace(Me.GetType.ToString(), "CheckRangeContent", "Html_Response_G")
                                    Return False
                                End If

                            End If
                        Next

                        ' Only the inner If is checked for a third piece. When present, it must be
                        ' empty text, or the cell fails with H.
                        If iCountSecondFormula = 2 Then
                            ' Vérifie si il n'y a pas une autre condition d'utilisé
                            If aSecondFormula.GetUpperBound(0) = 2 Then
                                If aSecondFormula(2) <> Chr(34) & Chr(34) Then
                                    result.Score = 0
                                    result.Message = Resources.GetStringValue("Html_Response_H")
                                    TraceHelp.FinTrace(Me.GetType.ToString(), "CheckRangeContent", "Html_Response_H")
                                    Return False
                                End If
                            End If
                        End If

                    Next
                End If

            Next

        Catch woExcep As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "CheckRangeContent")
            Throw
        Catch oExce As Exception
            Dim woNewExcept As Common.Exceptions.WindowsApplicationException
            woNewExcept = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification du contenu de la cellule C3" & Me.GetType.ToString, oExce)
            woNewExcept.ErrorNumber = enuExceptionNumber.AU4x5704_CheckRangeContent_Error
            Trace.TraceError("Error : " & woNewExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "CheckRangeContent")
            Throw woNewExcept
        Finally
            oCell = Nothing
            oComClass = Nothing
        End Try

        ' Reached only when no cell returned False, so every cell in the range passed all checks.
        TraceHelp.FinTrace(Me.GetType.ToString(), "CheckRangeContent", "True")
        Return True
    End Function

    ''' <summary>
    ''' Counts non-overlapping occurrences of the separator strings in sFindCriteria as the number
    ''' of Split pieces minus one. For example, a formula containing the If token twice splits into
    ''' three pieces and gives 2.
    ''' </summary>
    Private Function countCriteria(ByVal sFindCriteria As String, ByVal sSeparator As String()) As Integer
        Dim asFormula As String()

        TraceHelp.DebutTrace(Me.GetType.ToString, "countCriteria")
        Try
            ' StringSplitOptions.None keeps empty pieces, so tokens that sit next to each other or
            ' at either end of the text are still counted.
            asFormula = sFindCriteria.Split(sSeparator, System.StringSplitOptions.None)
            TraceHelp.FinTrace(Me.GetType.ToString, "countCriteria", (asFormula.Length - 1).ToString)
            Return asFormula.Length - 1

        Catch oExce As Exception
            ' Any exception yields 0. Callers read 0 as the token being absent, so for the If
            ' token that becomes a failed cell rather than an error.
            TraceHelp.FinTrace(Me.GetType.ToString, "countCriteria", "0")
            Return 0
        End Try
    End Function

#End Region
End Class
