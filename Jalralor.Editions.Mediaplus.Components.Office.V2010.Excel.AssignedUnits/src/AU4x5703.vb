' Drives one Excel exercise through the plugin's lifecycle. PreInit checks the host application
' and saves the user's settings. Init copies the exercise workbook into a working folder and opens
' it maximized. InitComplete places comments and active cells and saves, PreTest runs a chain of
' readiness checks, Test grades cell B2 of the first sheet, and TestComplete closes files and
' restores the saved settings. The steps share state through pioUserParameters, the Paths property
' and the workbook left open in Excel, so they only work in this order. Each step brackets its
' work with DebutTrace and FinTrace and turns unexpected exceptions into a
' WindowsApplicationException carrying that step's error number.
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Microsoft.Office.Interop.Excel
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Friend Class AU4x5703
    Inherits AssignedUnitModel

#Region "Méthodes générales"
    ''' <summary>
    ''' Error numbers set on the WindowsApplicationException that a step builds when it wraps an
    ''' unexpected exception, one value per step. An exception that is already a
    ''' WindowsApplicationException passes through with its own number instead.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x5703_PreInit_Error = 2180095
        AU4x5703_Init_Error = 2180096
        AU4x5703_InitComplete_Error = 2180097
        AU4x5703_PreTest_Error = 2180098
        AU4x5703_Test_Error = 2180099
        AU4x5703_TestComplete_Error = 2180100
    End Enum

    ' Instance du paramétrage utilisateur uniquement pour cet item
    ' Constructeur vers tools.UserParameters
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Permet d'obtenir le Guid de l'unité assignée
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Guid = New System.Guid()
        End Get
    End Property

#End Region


#Region "Implémentation"

    ''' <summary>
    ''' Shadows the base Paths so this class reads and writes pioPaths directly. The same object
    ''' supplies SourceFilePath, PersonalFolder and TemplateFolder, and, when called with Resources,
    ''' the working folder that Init copies into and that PreTest and TestComplete search.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get

        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' ETAPE 1 - Prend en compte les paramétrages - La vérification des paramétrages se fait ici
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Every exit path below, including early returns and both catch branches, calls FinTrace,
        ' so this DebutTrace is always closed before the method leaves.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim oReadyState As ReadyState

            ' Vérifie l'application
            oReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A non-Ok state stops PreInit before SaveParamUser runs, so pioUserParameters stays
            ' Nothing when TestComplete later passes it to RestoreParamUser.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If


            ' Tâches communes
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            ' Sauvegarde le paramétrage utilisateur pour cet exercice
            ' *******************************************************
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Throw on its own rethrows the plugin's exception with its error number and stack
            ' trace intact; any other exception falls to the next branch and is wrapped with this
            ' step's number.
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                                                  Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x5703_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx
        End Try

        ' Fin de l'étape
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when the application check passed and the user settings were saved; the
        ' final readiness then comes from the base class.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oFiles As FileInfos = Nothing
        Dim oFolders As FolderInfos = Nothing
        Dim wkbBook As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' *******************************************************
        ' Mise en place de la présentation à l'écran de l'utilisateur
        '  - à la charge des développeurs -
        ' *******************************************************
        Try

            ' Fichier de départ
            oFolders = New FolderInfos
            ' The copy goes from the exercise's source folder into the working folder given by
            ' Paths(Resources). PreTest and TestComplete look for the workbook in that same
            ' folder, so both ends must use the same Paths call.
            oFolders.SourceFolder = Paths.SourceFilePath
            oFolders.DestinationFolder = Paths(Resources)

            ' A single FileInfos entry pairs the resource-named source file with its destination
            ' name. File_DestinationName_1 is reused to build the path opened below and the path
            ' PreTest resolves, so renaming that resource changes all three together.
            oFiles = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolders.FileInfosList.Add(oFiles)

            ' The copy has to complete before Workbooks.Open, because the open targets the
            ' destination copy; the student's edits therefore land in the copy and not in the
            ' source file.
            FileSystem.FileCopy(oFolders)

            ' Ouverture du fichier
            ' ********************
            wkbBook = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(oFolders.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' Activating makes this the ActiveWorkbook and ActiveWindow. The maximize below and
            ' InitComplete, which fetches ActiveWorkbook, both depend on that.
            wkbBook.Activate()

            ' Affiche le classeur en plein écran pour l'utilisateur
            ' *****************************************************
            If Not (wkbBook Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            ' Tâches communes de fin d'initialisation
            My.Component.Init.FinalTasks(Resources, _
                                  Paths.SourceFilePath, _
                                  IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                     Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x5703_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx
        Finally
            ' Only the local references are cleared here. The workbook stays open in Excel for the
            ' later steps, which find it again through ActiveWorkbook or GetWorkBook.
            wkbBook = Nothing
            oFiles = Nothing
            oFolders = Nothing
        End Try

        ' Fin de l'étape
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim wkbBook As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        ' ************************************
        ' Exemple de création de commentaire
        ' ************************************
        Try
            ' Relies on Init having left the copied workbook active. Nothing here reopens it by
            ' path.
            wkbBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' New Object(2, 1) gives upper bounds 2 and 1, so three rows of two columns: column 0
            ' holds an integer and column 1 a cell address. The pairs 1/D8, 2/K84 and 3/G21 are
            ' the same pairs PreTest later passes to IsCommentOK, so changing one side means
            ' changing the other.
            Dim oComment As Object(,) = New Object(2, 1) {}
            oComment(0, 0) = 1
            oComment(0, 1) = "D8"
            oComment(1, 0) = 2
            oComment(1, 1) = "K84"
            oComment(2, 0) = 3
            oComment(2, 1) = "G21"
            My.Component.InitComplete.CreateComment(Resources, wkbBook, oComment)

            ' ********************************************
            ' Exemple de Cellule active dans le document
            ' ********************************************
            Dim oActiveCell As Object(,) = New Object(2, 1) {}
            ' Same three-row layout as the comment table, passed in the order 3/A1, 2/A80, 1/A1.
            oActiveCell(0, 0) = 3
            oActiveCell(0, 1) = "A1"
            oActiveCell(1, 0) = 2
            oActiveCell(1, 1) = "A80"
            oActiveCell(2, 0) = 1
            oActiveCell(2, 1) = "A1"
            ' The save that follows writes the comments and active cells into the working copy, so
            ' they are present on disk before PreTest and Test run.
            My.Component.InitComplete.ActiveCell(Resources, wkbBook, oActiveCell)

            ' Sauvegarder
            ' ***********
            CType(My.Component.ApplicationManager.Application.ActiveWorkbook, Microsoft.Office.Interop.Excel.Workbook).Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                     Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x5703_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx
        Finally
            wkbBook = Nothing
        End Try

        ' Fin de l'étape
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oReadyState As ReadyState
        Dim wkbBook As Workbook = Nothing


        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' The checks run in a fixed order, and the first non-Ok state is returned, so a check only
        ' runs when every earlier one passed. The order matters: from GetWorkBook onward the
        ' checks use wkbBook, which is Nothing until GetWorkBook sets it through its argument.
        Try

            ' Vérifie les tâches communes
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Fin de l'étape
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' ******************************************************************************
            ' Activer la fenêtre de l'application si celle-ci est choisie par l'utilisateur
            ' ******************************************************************************
            My.Component.ApplicationManager.Activate()

            ' Vérifie si on est en mode édition
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


            ' Variable d'instance : wkbBook
            oReadyState = My.Component.PreTest.GetWorkBook(Resources, wkbBook, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Fin de l'étape
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Vérifie que le document soit en affichage normal
            oReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Vérifie que c'est bien le document en cours
            oReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, wkbBook)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Vérifie le nombre de feuilles - Ajout de n'importe qu'elle feuille
            oReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, wkbBook)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Sheet count and then sheet names are verified before Sheets(1) is addressed below,
            ' so the first sheet is the expected one.
            oReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, wkbBook)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Vérifie que la feuille soit active
            oReadyState = My.Component.PreTest.IsSheetActive(Resources, CType(wkbBook.Sheets(1), Worksheet))
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Exemple de vérification de cellule   - Cellule active dans Component.InitComplete
            Dim oCell As Object(,) = New Object(0, 1) {}
            oCell(0, 0) = 1
            oCell(0, 1) = "B2"
            oReadyState = My.Component.PreTest.IsValidCell(Me.Resources, wkbBook, oCell)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' The three comment checks reuse the number/address pairs created in InitComplete, and
            ' the first one that is not Ok ends PreTest.
            oReadyState = My.Component.PreTest.IsCommentOK(Resources, wkbBook, 1, "D8")
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsCommentOK(Resources, wkbBook, 2, "K84")
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsCommentOK(Resources, wkbBook, 3, "G21")
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & _
                                                   Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x5703_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx
        Finally
            ' Drops only the local reference; the workbook stays open for Test, which reads it
            ' back as ActiveWorkbook.
            wkbBook = Nothing
        End Try

        ' Fin de l'étape
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when every check passed; the final readiness comes from the base class.
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim wkbBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim wksSheet As Worksheet = Nothing
        Dim oRangeCell As [Range] = Nothing

        ' A new Result is assigned before any workbook access, so the caller's ByRef variable
        ' holds this run's object even if a later step throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' Récupère le document adéquat
        ' Il suffit d'avoir 1 seul classeur ouvert - donc test effectué dans la correction
        wkbBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        ' Cette ligne pour être sûr d'avoir la première feuille
        wksSheet = CType(wkbBook.Sheets(1), Worksheet)
        ' Grading reads the first sheet whichever sheet the student left active, so that sheet is
        ' activated first.
        wksSheet.Activate()

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' Graded cases in order: no value or an empty string gives Html_Response_B; a value
            ' without a formula gives Html_Response_A; a formula whose result is not a date gives
            ' Html_Response_C, as does a date whose parts differ from Var_Year, Var_Month and
            ' Var_Day. Only a matching date formula scores 100. Each failing case still returns
            ' Ok, because ReadyState only reports that grading ran; the score carries the verdict.
            oRangeCell = wksSheet.Range("B2")
            If oRangeCell.Value Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                ' Fin de l'étape
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            ElseIf oRangeCell.Value.ToString = "" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                ' Fin de l'étape
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            ElseIf Convert.ToBoolean(oRangeCell.HasFormula) = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                ' Fin de l'étape
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            ElseIf TypeOf oRangeCell.Value Is DateTime = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                ' Fin de l'étape
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            ElseIf DateAndTime.Year(Convert.ToDateTime(oRangeCell.Value)).ToString <> Resources.GetStringValue("Var_Year") _
                    Or DateAndTime.Month(Convert.ToDateTime(oRangeCell.Value)).ToString <> Resources.GetStringValue("Var_Month") _
                    Or DateAndTime.Day(Convert.ToDateTime(oRangeCell.Value)).ToString <> Resources.GetStringValue("Var_Day") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                ' Fin de l'étape
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                ' Reached only when year, month and day all match. The parts are compared as
                ' strings through ToString, which adds no leading zero, so month 3 becomes "3" and
                ' a resource value of "03" would never match. The time of day is not compared, and
                ' Or evaluates all three comparisons.
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & _
                                                Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x5703_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oEx
        Finally
            ' Only local references are released; the workbook and sheet stay open for
            ' TestComplete.
            wkbBook = Nothing
            wksSheet = Nothing
            oRangeCell = Nothing

        End Try

        ' Fin de l'étape
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Reached only by the full-score branch, since every other graded case has already
        ' returned Ok with score 0.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oReadyState As ReadyState
        Dim oCloseState As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        ' Closing order: common tasks, edit-mode check, saving and closing the working file,
        ' closing other files, restoring the user settings, and then closing anything left in the
        ' working and template folders.
        Try
            ' Tâche communes pour l'assigned Unit
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Only None makes the working folders get closed before returning. Any
                ' other non-Ready state is returned with the files left as they are.
                If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    oCloseState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If oCloseState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseState
                    End If
                End If
                ' Fin de l'étape
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Vérifie que l'application n'est pas en mode édition
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' Nothing has been closed or restored yet when this returns, so a non-Ok edit-mode
            ' state leaves the workbook and the user settings as they are.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If


            ' Fermer le document (1 = sauvegarde sans demander - 2 = sauvegarde en demandant - 0 pas de sauvegarde)
            ' *****************************************************************************************************
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' **************************************
            ' Fermer tous les autres documents
            ' **************************************
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A non-Ok state from CloseOtherFiles returns before RestoreParamUser, so the settings
            ' saved in PreInit are not put back on this path.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' ******************************************
            ' Restitue le paramétrage utilisateur
            ' ******************************************
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' **************************************
            ' Fermer tous les documents Jalralor non fermés
            ' **************************************
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' Final sweep over the working folder and the template folder, the same call the None
            ' branch above makes. A failure here comes after the user settings were already
            ' restored.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
               Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x5703_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx
        End Try

        ' Fin de l'étape
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every closing step returned Ok; the final readiness comes from the
        ' base class.
        Return MyBase.TestComplete
    End Function
#End Region


End Class
