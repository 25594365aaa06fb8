' Runs one graded Excel exercise through the plugin lifecycle. It checks the Excel application and
' saves the user's settings, copies the exercise workbook into a working folder and opens it, then
' passes H24 to CreateComment and H1 to ActiveCell and saves the file. PreTest reads the cell and
' formula shown in the Evaluate Formula dialog into fields that Test compares with resource
' values, so PreTest must run before Test. The settings saved in PreInit are restored in
' TestComplete. Each phase returns a non-Ok ready state at the first failed check, and turns any
' other exception into a WindowsApplicationException carrying that phase's error number.
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports ExcelInterop = Microsoft.Office.Interop.Excel
Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' Every override ends by returning the base implementation's result, except Test, which builds its
''' own Ok state.
''' </summary>
Class AU4x5508
    Inherits AssignedUnitModel


#Region "Enumération"
    ''' <summary>
    ''' Error numbers, one per lifecycle phase, stored in ErrorNumber when a phase wraps an
    ''' unexpected exception.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x5508_PreInit_Error = 2180170
        AU4x5508_Init_Error = 2180171
        AU4x5508_InitComplete_Error = 2180172
        AU4x5508_PreTest_Error = 2180173
        AU4x5508_Test_Error = 2180174
        AU4x5508_TestComplete_Error = 2180175
    End Enum
#End Region

#Region "Variables membre"
    ''' <summary>
    ''' Filled by PreTest from the Evaluate Formula dialog and read only by Test; until PreTest runs
    ''' they keep these defaults, so Test would answer with Html_Response_A.
    ''' </summary>
    Private bEvaluationVisible As Boolean = False
    Private sCellule As String = ""
    Private sFormule As String = ""
#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

#Region "Protected property"
    ''' <summary>
    ''' Shadows the base Paths member with one typed as the Excel component's Paths class, over the
    ''' same pioPaths field. Code that holds this object through a base-class reference still
    ''' reaches the base member.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Set in PreInit and handed back in TestComplete; it stays Nothing if PreInit returns early or
    ''' throws before SaveParamUser.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.UserParameters



#Region "Pre-Init"
    ''' <summary>
    ''' Validates the host application before any file is touched; an invalid application is
    ''' returned as is, so none of the later setup runs.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            Dim ES As AssignedUnit.ReadyState

            ES = My.Component.PreInit.IsValidApplication(Resources)
            If Not ES.ReadyState = BASE.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return ES
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ' Captures the user's settings now so TestComplete can restore them after the exercise
            ' has changed the environment.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch EX As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch EX As Exception
            ' The original exception stays as the inner exception, and the error is logged before
            ' it is thrown so the trace keeps it even if a caller swallows it.
            Dim Err As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), EX)
            Err.ErrorNumber = enuExceptionNumber.AU4x5508_PreInit_Error
            Trace.TraceError("Error : " & Err.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw Err
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every step succeeded; the base class decides the final ready state.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Init"
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oSourceDirectory As FileInfos
        Dim oFolderInfos As FolderInfos
        Dim oWorkBook As ExcelInterop.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try
            'Copie du fichier Source DANS le répertoire de destination
            oFolderInfos = New FolderInfos
            ' The exercise file is copied from the source folder into the resource-specific
            ' folder, and the copy is what gets opened, so the source file is never edited.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.Item(pioResources)
            ' One source/destination name pair from the resources; File_DestinationName_1 must
            ' match the name used below to open the copy and in PreTest to find it.
            oSourceDirectory = New FileInfos(pioResources.GetStringValue("File_SourceName_1"), pioResources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oSourceDirectory)
            FileSystem.FileCopy(oFolderInfos)

            'Chargement du fichier temporaire
            oWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(oFolderInfos.DestinationFolder, Me.pioResources.GetStringValue("File_DestinationName_1"))))
            ' Activating makes this workbook the ActiveWorkbook that InitComplete relies on.
            oWorkBook.Activate()

            If Not oWorkBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlNormal
            End If
            ' Receives the exercise folder as a full path under the user's personal folder.
            My.Component.Init.FinalTasks(pioResources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Me.pioResources.JalralorExerciseFolder)))
        Catch Ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim Err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            Err.ErrorNumber = enuExceptionNumber.AU4x5508_Init_Error
            Trace.TraceError("Error : " & Err.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw Err
        Finally
            ' Releases the local references in every outcome; the workbook itself stays open in
            ' Excel.
            oWorkBook = Nothing
            oSourceDirectory = Nothing
            oFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Prepares the opened copy before the user starts: each call takes a one-row array pairing a
    ''' number with a cell address.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim oWorkBook As ExcelInterop.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            Dim vObject(,) As Object
            Dim vCellule(,) As Object

            ' Bounds are inclusive, so ReDim (0, 1) gives one row of two entries: (0,0) holds 1
            ' and (0,1) the address.
            ReDim vCellule(0, 1)
            vCellule(0, 0) = 1
            vCellule(0, 1) = "H24"
            ' The pair 1 / H24 is the same one PreTest later passes to IsCommentOK, so changing
            ' one needs the other changed too.
            My.Component.InitComplete.CreateComment(Resources, oWorkBook, vCellule)

            ReDim vObject(0, 1)
            vObject(0, 0) = 1
            vObject(0, 1) = "H1"
            My.Component.InitComplete.ActiveCell(Resources, oWorkBook, vObject)

            ' Saving writes the prepared state into the working copy, so it is already on disk
            ' when the user begins.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch Ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim Err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            Err.ErrorNumber = enuExceptionNumber.AU4x5508_InitComplete_Error
            Trace.TraceError("Error : " & Err.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw Err
        Finally
            oWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Checks run in order and stop at the first non-Ok state; later checks rely on oWorkBook,
    ''' which GetWorkBook fills by reference.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim reponse As AssignedUnit.ReadyState
        Dim oWorkBook As ExcelInterop.Workbook = Nothing
        Dim clsAccessibleDialog As New AccessibleDialog(pioResources)

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            '-------------------------------------
            '----------Recuperation Info----------
            '-------------------------------------
            bEvaluationVisible = clsAccessibleDialog.GetEvaluateFormulaInfo(sCellule, sFormule)
            ' The dialog's cell and formula are read before anything else, since the checks below
            ' activate Excel and could change the dialog. Once read, the dialog is closed; if a
            ' later check fails, the fields keep what was captured.
            If bEvaluationVisible Then
                clsAccessibleDialog.CloseEvaluateBdd()
            End If


            '-------------------------------------
            '---------Controle Generique----------
            '-------------------------------------
            reponse = My.Component.PreTest.CommonTasks(pioResources)
            ' Generic checks come first; a failure here skips all the workbook-specific checks.
            If Not reponse.ReadyState() = BASE.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return reponse
            End If
            My.Component.ApplicationManager.Activate()

            reponse = My.Component.PreTest.IsInEditMode(pioResources)
            If Not reponse.ReadyState = BASE.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return reponse
            End If

            '------------------------------------
            '----------WorkBooksControl----------
            '------------------------------------
            reponse = My.Component.PreTest.GetWorkBook(pioResources, oWorkBook, Path.GetFullPath(Path.Combine(Paths.Item(pioResources), Me.pioResources.GetStringValue("File_DestinationName_1"))))
            ' The workbook is looked up by the full path of the copy made in Init; the same path
            ' building is needed here or the lookup misses.
            If Not reponse.ReadyState = BASE.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return reponse
            End If

            reponse = My.Component.PreTest.IsWorkBookHide(pioResources, pioResources.GetStringValue("File_DestinationName_1"))
            If Not reponse.ReadyState = BASE.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return reponse
            End If

            reponse = My.Component.PreTest.IsWorkBookActive(pioResources, oWorkBook)
            If Not reponse.ReadyState = BASE.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return reponse
            End If

            '------------------------------------
            '-------------SheetControl-----------
            '------------------------------------

            reponse = My.Component.PreTest.IsSheetNumberOK(pioResources, oWorkBook)
            ' Sheet count is checked before sheet names, so the name check only runs on a workbook
            ' with the expected number of sheets.
            If Not reponse.ReadyState = BASE.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return reponse
            End If


            reponse = My.Component.PreTest.IsSheetsNameOK(pioResources, oWorkBook)
            If Not reponse.ReadyState = BASE.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return reponse
            End If

            '------------------------------------
            '---------------CellControl----------
            '------------------------------------
            reponse = My.Component.PreTest.IsCommentOK(pioResources, oWorkBook, 1, "H24")
            ' Confirms the comment placed at H24 of sheet 1 in InitComplete is still there.
            If Not reponse.ReadyState = BASE.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return reponse
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim Err As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            Err.ErrorNumber = enuExceptionNumber.AU4x5508_PreTest_Error
            Trace.TraceError("Error : " & Err.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw Err
        Finally
            clsAccessibleDialog = Nothing
            oWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Grades only the values PreTest captured; each grading outcome returns an Ok state, and the
    ''' verdict travels in result.Score and result.Message.
    ''' </summary>
    Public Overloads Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim clsAccessibleDialog As New AccessibleDialog(pioResources)
        Dim clsCommon As New Tools.Common

        ' Assigned before the Try so the caller's reference points to a fresh result before any
        ' other step runs.
        result = New Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try

            ' Cases are tested in a fixed order, so the first failing rule sets the message. With
            ' the dialog closed the answer is A, whatever the captured cell holds.
            If Not bEvaluationVisible Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf sCellule <> Resources.GetStringValue("Var_CellEValuate") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf sFormule <> clsCommon.convertDecimalSeparator(Resources.GetStringValue("Var_CellResult")).Replace(Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, My.Component.ApplicationManager.CultureInfo.NumberFormat.NumberDecimalSeparator) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Only when the dialog was open, the cell matched and the formula matched does the
                ' score reach 100; this branch falls through to the final Ok return.
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim Err As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            Err.ErrorNumber = enuExceptionNumber.AU4x5508_Test_Error
            Trace.TraceError("Error : " & Err.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw Err
        Finally
            clsAccessibleDialog = Nothing
            clsCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Cleans up after grading: closes the dialog, closes the files and restores the user's
    ''' settings, stopping at the first failed step.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim reponse As AssignedUnit.ReadyState
        Dim readyStateReturn As AssignedUnit.ReadyState
        Dim clsAccessibleDialog As New AccessibleDialog(pioResources)

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            ' The dialog is closed first, whatever PreTest found, since it may have been reopened
            ' after PreTest ran.
            clsAccessibleDialog.CloseEvaluateBdd()

            '-------------------------------------
            '---------Controle Generique----------
            '-------------------------------------
            reponse = My.Component.TestComplete.CommonTasks(pioResources)
            If Not reponse.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' A None state from the generic checks still triggers closing the files in the
                ' working and template folders; a failure there is returned in place of the None
                ' state.
                If reponse.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    readyStateReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(pioResources), _
                        Paths.TemplateFolder(pioResources), pioResources)
                    If Not readyStateReturn.ReadyState = BASE.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return readyStateReturn
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return reponse
            End If

            ' Reuses the PreTest edit-mode check, so files are not closed while Excel is still
            ' editing a cell.
            reponse = My.Component.PreTest.IsInEditMode(pioResources)
            If Not reponse.ReadyState = BASE.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return reponse
            End If

            '-------------------------------------
            '-------------Fichier Source----------
            '-------------------------------------
            My.Component.TestComplete.CloseWorkingFile(pioResources, 1)

            ' The result of CloseWorkingFile above is not checked; only this step and the ones
            ' after it can stop the cleanup.
            reponse = My.Component.TestComplete.CloseOtherFiles(pioResources)
            If Not reponse.ReadyState = BASE.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return reponse
            End If


            ' Restores the settings saved in PreInit; this is reached only after the other files
            ' closed successfully.
            My.Component.TestComplete.RestoreParamUser(Me.pioResources, Paths.SourceFilePath, pioUserParameters)

            ' The final sweep of the working and template folders; its state is returned only when
            ' it is not Ok.
            reponse = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(pioResources), _
                Paths.TemplateFolder(pioResources), pioResources)
            If Not reponse.ReadyState = BASE.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return reponse
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim Err As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            Err.ErrorNumber = enuExceptionNumber.AU4x5508_TestComplete_Error
            Trace.TraceError("Error : " & Err.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw Err
        Finally
            clsAccessibleDialog = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
