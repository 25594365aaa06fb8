' Runs one Excel exercise as a series of lifecycle phases on AssignedUnitModel. PreInit checks the
' application and saves the user's settings. Init copies the exercise workbook into the
' destination folder and opens it maximized. InitComplete sets up the K9 comment and the G2 start
' cell, then saves. PreTest stops at the first failing check, Test scores the data labels of
' series 2 in the first chart, and TestComplete closes files and restores the settings saved by
' PreInit. Each method rethrows WindowsApplicationException unchanged and wraps any other
' exception with its own error number from enuExceptionNumber.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports System.Runtime.InteropServices
Imports ApplicationManager = Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.My.Component.ApplicationManager
Imports ExcelInterop = Microsoft.Office.Interop.Excel
Imports Forms = System.Windows.Forms

Friend Class AU4x5404
    Inherits AssignedUnitModel

    ''' <summary>
    ''' User settings captured by PreInit and passed back to RestoreParamUser in TestComplete. If
    ''' PreInit returns early or throws before SaveParamUser, the field is still Nothing when
    ''' TestComplete uses it.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.UserParameters

    ''' <summary>
    ''' Guid du composant
    ''' </summary>
    ''' <value></value>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Accés aux chemins
    ''' </summary>
    ''' <value></value>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Reads the pioPaths field held by the base class and casts it to Component.Paths.
            ' DirectCast throws InvalidCastException if another Paths type was stored there.
            Return DirectCast(Me.pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            ' Writes the same base field, so the base class and this shadowed property always see
            ' one shared paths object.
            Me.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' PreInit de l'ui
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' Ne peut pas modifier l'enregistrement
    ''' </remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every exit from this method, whether a return or a throw, is preceded by a matching
        ' FinTrace so begin and end trace entries stay paired.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            'Si tâche ok, on continue
            Dim iooReadyState = My.Component.PreInit.IsValidApplication(resources)

            ' Any state other than Ok is passed straight back to the caller. CommonTasks and
            ' SaveParamUser are then skipped, so pioUserParameters is not set.
            If iooReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return iooReadyState
            End If

            'Taches communes
            My.Component.PreInit.CommonTasks(resources.ApplicationProcessName)

            'Sauvegarde des paramètres de l'utilisateur 
            pioUserParameters = My.Component.PreInit.SaveParamUser(resources, [Paths].SourceFilePath)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' Throw with no argument keeps the original stack trace. Exceptions already of the
            ' application's own type are passed up unchanged.
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a WindowsApplicationException.
            ' This lets the caller see the phase-specific error number together with the original
            ' cause.
            Dim iooEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            iooEx.ErrorNumber = enuExceptionNumber.AU4x5404_PreInit_Error
            Trace.TraceError(("Error : " & iooEx.ToString))
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            'Ajouter les lignes suivantes
            Throw iooEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' Reached only when every step succeeded, so the base class has the final say on the ready
        ' state.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Phase d'initialisation de ui
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' Ne peut pas modifier l'enregistrement
    ''' </remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim ioFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim ioFoldersInfos As Client.Plugin.Base.Component.FolderInfos
        Dim owb As ExcelInterop.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try

            ' Builds a one-file copy job. The source comes from Paths.SourceFilePath and the
            ' destination folder is resolved from the resources, the same folder PreTest later
            ' searches for the workbook.
            ioFoldersInfos = New Client.Plugin.Base.Component.FolderInfos()
            ioFoldersInfos.SourceFolder = Paths.SourceFilePath
            ioFoldersInfos.DestinationFolder = Paths(resources)

            ' The source and destination file names are read from resource keys.
            ' File_DestinationName_1 is used again below to open the copy and in PreTest to find
            ' it.
            ioFileInfos = New Client.Plugin.Base.Component.FileInfos(resources.GetStringValue("File_SourceName_1"), resources.GetStringValue("File_DestinationName_1"))
            ioFoldersInfos.FileInfosList.Add(ioFileInfos)

            ' The copy must finish before the Open call below, which opens the destination copy
            ' rather than the source file.
            Client.Plugin.Base.Component.FileSystem.FileCopy(ioFoldersInfos)

            'Open in the app the workbook
            owb = ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(ioFoldersInfos.DestinationFolder, resources.GetStringValue("File_DestinationName_1"))))
            ' Makes the opened workbook active. InitComplete depends on this because it works on
            ' ActiveWorkbook, not on a stored reference.
            owb.Activate()

            'Window maximize
            If owb IsNot Nothing Then
                ' ActiveWindow is the window of the workbook just activated, so that window is the
                ' one maximized.
                ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

            'Tache de finalisation
            My.Component.Init.FinalTasks(resources, Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths.PersonalFolder, resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim iooEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            iooEx.ErrorNumber = enuExceptionNumber.AU4x5404_Init_Error
            Trace.TraceError(("Error : " & iooEx.ToString))
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            'Ajouter les lignes suivantes
            Throw iooEx
        Finally
            ' Clears the local references on every path, including after an exception, so this
            ' method keeps no Excel objects after it returns.
            owb = Nothing
            ioFileInfos = Nothing
            ioFoldersInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Phase d'initialisation de ui
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' Peut modifier l'enregistrement
    ''' </remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim owb As ExcelInterop.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            ' Takes whatever workbook is active, which relies on Init having activated the copied
            ' workbook and nothing having replaced it since.
            owb = ApplicationManager.Application.ActiveWorkbook

            ' A 1-by-2 array, since VB bounds (0, 1) give one row and two columns. Column 0 holds
            ' the key action and column 1 holds the cell address, so this row pairs Save with K9.
            Dim iooSaveKeybardEvent(0, 1) As Object
            iooSaveKeybardEvent(0, 0) = enuKeyActions.Save
            iooSaveKeybardEvent(0, 1) = "K9"

            ' Creates the comment tied to the Save action at K9. PreTest later checks comment 1 at
            ' K9 with IsCommentOK, so both cell addresses must be changed together.
            My.Component.InitComplete.CreateComment(resources, owb, iooSaveKeybardEvent)

            ' Same row layout as above, pairing the GoTo action with cell G2.
            Dim iooKeyBoardEvent(0, 1) As Object
            iooKeyBoardEvent(0, 0) = enuKeyActions.GoTo
            iooKeyBoardEvent(0, 1) = "G2"

            ' Uses the GoTo/G2 pair to set the cell the user starts from. The workbook is then
            ' saved so the comment and selection are stored in the file.
            My.Component.InitComplete.ActiveCell(resources, owb, iooKeyBoardEvent)

            'Save workbook 
            ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim iooEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            iooEx.ErrorNumber = enuExceptionNumber.AU4x5404_InitComplete_Error
            Trace.TraceError(("Error : " & iooEx.ToString))
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            'Ajouter les lignes suivantes
            Throw iooEx
        Finally
            owb = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Pre test du point
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' Ne peut pas modifier l'enregistrement
    ''' </remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Reused for each check in turn. Each result is tested right after its call, and the first
        ' non-Ok state ends the method and is returned as is.
        Dim iooReadyState As AssignedUnit.ReadyState
        Dim owb As ExcelInterop.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            'Si tâche ok, on continue
            iooReadyState = My.Component.PreTest.CommonTasks(resources)

            ' This early-return block repeats after every check. The order matters: later checks
            ' assume the earlier ones passed, for example that the workbook is open before its
            ' sheets or charts are inspected.
            If iooReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iooReadyState
            End If

            ' Brings the application forward before the edit-mode check and the workbook checks
            ' query it.
            ApplicationManager.Activate()

            'Check if in edition mode
            iooReadyState = My.Component.PreTest.IsInEditMode(resources)

            If iooReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iooReadyState
            End If

            'Check if the workbook is open
            iooReadyState = My.Component.PreTest.GetWorkBook(resources, owb, IO.Path.GetFullPath(IO.Path.Combine(Paths(resources), resources.GetStringValue("File_DestinationName_1"))))

            ' Looks up the workbook at the same destination path that Init copied to. The owb
            ' variable passed here is the one used by every later check.
            If iooReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iooReadyState
            End If

            'Check if the workbook is hide
            iooReadyState = My.Component.PreTest.IsWorkBookHide(resources, resources.GetStringValue("File_DestinationName_1"))

            If iooReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iooReadyState
            End If

            'Check if the workbook is the active workbook
            iooReadyState = My.Component.PreTest.IsWorkBookActive(resources, owb)

            If iooReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iooReadyState
            End If

            '''Check des données du classeur ----------------------------------------------

            'Check if the data sheet is still here
            iooReadyState = My.Component.PreTest.IsSheetNumberOK(resources, owb)

            If iooReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iooReadyState
            End If

            'Check if the data sheet name is still Sheet1
            iooReadyState = My.Component.PreTest.IsSheetsNameOK(resources, owb)

            If iooReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iooReadyState
            End If

            'Check if the Comment 1 is still OK
            iooReadyState = My.Component.PreTest.IsCommentOK(resources, owb, 1, "K9")

            ' Expects comment 1 at K9, matching the comment InitComplete created there.
            If iooReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iooReadyState
            End If

            'Check if the number of charts is correct
            iooReadyState = My.Component.PreTest.IsChartOK(resources, owb, 1)

            ' Works on sheet 1. Test and Serie2OK also read sheet 1 and its first chart object, so
            ' these checks protect those fixed indexes.
            If iooReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iooReadyState
            End If

            'Check the number of the series (4)
            iooReadyState = My.Component.PreTest.SeriesNb4OK(resources, owb, 1)

            ' Series-count check on sheet 1. Test and CheckAllDataLabels later index series 1 to 4
            ' directly.
            If iooReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iooReadyState
            End If

            'Check the second serie is OK
            iooReadyState = Serie2OK(resources, owb, 1)

            ' Last gate before Test. If series 2 cannot be read or any of its first four values is
            ' zero, the user gets a dialog and is asked to start again instead of being scored.
            If iooReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iooReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim iooEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            iooEx.ErrorNumber = enuExceptionNumber.AU4x5404_PreTest_Error
            Trace.TraceError(("Error : " & iooEx.ToString))
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            'Ajouter les lignes suivantes
            Throw iooEx
        Finally
            owb = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        ' Reached only when every check returned Ok.
        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Exécute des tests sur l'application pour vérifier les consignes de l'exercice
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' Excel objects are held in locals so the Finally block can clear them on every path.
        Dim iooworkBook As ExcelInterop.Workbook = Nothing
        Dim iooworkSheet As ExcelInterop.Worksheet = Nothing
        Dim iooChartObjects As ExcelInterop.ChartObjects = Nothing
        Dim iooChart As ExcelInterop.Chart = Nothing
        Dim iooSeries As ExcelInterop.Series = Nothing
        Dim iooPoints As ExcelInterop.Points = Nothing
        'Init
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' Test works on the active workbook, not on a stored reference. This relies on PreTest
        ' having confirmed the exercise workbook is the active one.
        iooworkBook = ApplicationManager.Application.ActiveWorkbook

        'Debut de l'enregistrement
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try

            ' Fixed indexes: sheet 1, its first chart object, and series 2 of that chart. A
            ' missing item throws and is wrapped as a Test error.
            iooworkSheet = iooworkBook.Sheets(1)
            iooChartObjects = iooworkSheet.ChartObjects
            iooChart = CType(iooChartObjects.Item(1), ExcelInterop.ChartObject).Chart          'Get the chart
            iooSeries = iooChart.SeriesCollection(2)                              'Get the seies 2
            'If the series 2 has no DataLabels then test faults
            If iooSeries.HasDataLabels = False Then
                ' Reached when the series has no labels as a whole. Individual point labels are
                ' then inspected to tell response C from response A.
                iooPoints = iooSeries.Points()
                'If the user has put one Datalabel in one point of the series then it's a wrong answer
                If iooPoints.Item(1).HasDataLabel Or iooPoints.Item(2).HasDataLabel Or iooPoints.Item(3).HasDataLabel Or iooPoints.Item(4).HasDataLabel Then
                    result.Score = 0
                    result.Message = resources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    result.Score = 0
                    result.Message = resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Else
                'If the user has considered all datalabels and no the last one when he did the ChartWizard
                If CheckAllDataLabels(iooChart) = True Then
                    result.Score = 0
                    result.Message = resources.GetStringValue("Html_Response_D")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
                ' Labels exist only where expected. Any position other than outside-end gives
                ' response B with score 0. Example: series 2 labelled, series 1 point 3
                ' unlabelled, position outside-end, so the code goes on to score 100.
                If CType(iooSeries.DataLabels(), ExcelInterop.DataLabels).Position <> ExcelInterop.XlDataLabelPosition.xlLabelPositionOutsideEnd Then
                    result.Score = 0
                    result.Message = resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' Only path to full marks: series 2 has labels, not every point of series 1 to 4 is
            ' labelled, and the label position is outside-end.
            result.Score = 100

            result.Message = resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim iooEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            iooEx.ErrorNumber = enuExceptionNumber.AU4x5404_Test_Error
            Trace.TraceError(("Error : " & iooEx.ToString))
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw iooEx
        Finally
            ' Clears every Excel reference whether grading returned early, finished or threw.
            iooworkBook = Nothing
            iooworkSheet = Nothing
            iooChartObjects = Nothing
            iooChart = Nothing
            iooSeries = Nothing
            iooPoints = Nothing

        End Try

        ' Wrong answers also return Ok. The grade travels in result.Score and result.Message,
        ' while the ready state only reports whether grading could run.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Exécute des actions demandées en fin de test
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim iooReadyState As AssignedUnit.ReadyState

            ' The outcome of the common tasks decides the path. Ok continues with the full cleanup
            ' below, None triggers only the folder cleanup, and any other state is returned at
            ' once.
            iooReadyState = My.Component.TestComplete.CommonTasks(resources)

            If iooReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If iooReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    ' Files in the exercise folders are closed only when CommonTasks reports
                    ' None. Other non-Ok states return without closing anything.
                    Dim iooFiles As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(resources), Paths.TemplateFolder(resources), resources)

                    ' A failed folder cleanup replaces the None state as the value returned.
                    If iooFiles.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return iooFiles
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                ' Returns the original non-Ok state from CommonTasks, including None after a
                ' successful folder cleanup.
                Return iooReadyState
            End If

            'Check if in edition mode
            iooReadyState = My.Component.PreTest.IsInEditMode(resources)

            ' Stops before closing anything if the application is still in edit mode.
            If iooReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return iooReadyState
            End If

            'Close working excel file
            My.Component.TestComplete.CloseWorkingFile(resources, 1)

            'Close all other residual files(the user might have open a file such as graphics.png, a random text file.This way we are sure that ui can do )
            iooReadyState = My.Component.TestComplete.CloseOtherFiles(resources)

            ' The result of CloseWorkingFile above is not checked. Only the residual-file close
            ' can stop the method here.
            If iooReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return iooReadyState
            End If

            'Restore user's parameters 
            My.Component.TestComplete.RestoreParamUser(resources, Me.Paths.SourceFilePath, pioUserParameters)

            ' Runs after RestoreParamUser and uses the same folder-closing call as the None
            ' branch, so both paths end by closing the files in the exercise and template folders.
            iooReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(resources), Paths.TemplateFolder(resources), resources)

            If iooReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return iooReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim iooEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            iooEx.ErrorNumber = enuExceptionNumber.AU4x5404_TestComplete_Error
            Trace.TraceError(("Error : " & iooEx.ToString))
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw iooEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        ' Reached only when every cleanup step returned Ok.
        Return MyBase.TestComplete

    End Function

    ''' <summary>
    ''' The resources parameter hides the inherited member of the same name within this method. The
    ''' sheet index comes from the caller, while chart object 1 and series 2 are fixed.
    ''' </summary>
    Private Function Serie2OK(resources As Client.Plugin.Base.V1.ResourceManager, oWorkbook As ExcelInterop.Workbook, NumSheet As Integer) As AssignedUnit.ReadyState
        Dim ioWorkSheet As ExcelInterop.Worksheet = Nothing
        Dim ioChartObjects As ExcelInterop.ChartObjects = Nothing
        Dim ioChart As ExcelInterop.Chart = Nothing
        Dim ioSeries As ExcelInterop.Series = Nothing
        ' One message object serves both failure paths, which show the same warning text, title,
        ' button and icon.
        Dim ioMessageCheck As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim strName1 As String = ""
        Dim strName2 As String = ""
        Dim strName3 As String = ""
        Dim strName4 As String = ""

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Serie2OK")

        Try

            ioWorkSheet = oWorkbook.Sheets(NumSheet)
            ioChartObjects = ioWorkSheet.ChartObjects
            ioChart = CType(ioChartObjects.Item(1), ExcelInterop.ChartObject).Chart
            ioSeries = ioChart.SeriesCollection(2)

            Try

                ' Series.Values is read as an Array at indexes 1 to 4, so at least four entries
                ' are expected. A missing index, or a Nothing entry whose ToString fails, goes to
                ' the bare Catch below.
                strName1 = CType(ioSeries.Values, Array).GetValue(1).ToString
                strName2 = CType(ioSeries.Values, Array).GetValue(2).ToString
                strName3 = CType(ioSeries.Values, Array).GetValue(3).ToString
                strName4 = CType(ioSeries.Values, Array).GetValue(4).ToString

            Catch

                ' Any read failure becomes a retry dialog, not an exception, so the user can fix
                ' the chart and start again.
                With ioMessageCheck
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = Forms.MessageBoxButtons.OK
                    .Icon = Forms.MessageBoxIcon.Exclamation
                End With

                TraceHelp.FinTrace(Me.GetType().ToString(), "Serie2OK", "ShowDialogAndStartAgain-1")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, ioMessageCheck)
            End Try

            ' Or does not short-circuit, so all four values are converted. CInt rounds, so "0.4"
            ' counts as zero. A non-numeric string throws InvalidCastException, which goes to the
            ' outer catch as a Serie2OK error. Example: values 3, 0, 5, 7 fail on the second one.
            If CInt(strName1) = 0 Or CInt(strName2) = 0 Or CInt(strName3) = 0 Or CInt(strName4) = 0 Then

                With ioMessageCheck
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = Forms.MessageBoxButtons.OK
                    .Icon = Forms.MessageBoxIcon.Exclamation
                End With

                TraceHelp.FinTrace(Me.GetType().ToString(), "Serie2OK", "ShowDialogAndStartAgain-2")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, ioMessageCheck)
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Serie2OK")
            Throw
        Catch ex As Exception
            Dim iooEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la série 2 du graphique dans le point : " & Me.GetType().ToString(), ex)
            iooEx.ErrorNumber = enuExceptionNumber.AU4x5404_Serie2OK_Error
            Trace.TraceError(("Error : " & iooEx.ToString))
            TraceHelp.FinTrace(Me.GetType().ToString(), "Serie2OK")
            'Ajouter les lignes suivantes
            Throw iooEx
        Finally
            ' Clears the Excel references on every exit path, including the early returns from the
            ' inner Catch and the zero check.
            ioWorkSheet = Nothing
            ioChartObjects = Nothing
            ioChart = Nothing
            ioSeries = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Serie2OK", "Ok")
        ' Ok means the first four values of series 2 could all be read and none converted to zero.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    'Check if every point of the series 1,2,3,4 of the chart has a Datalabel
    Private Function CheckAllDataLabels(oChart As ExcelInterop.Chart) As Boolean
        ' Holds the series being inspected and is reassigned on each pass of the outer loop.
        Dim ioSerie1 As ExcelInterop.Series = Nothing
        Dim nIndex As Integer

        ' Trace entries for this method are written under the name "CheckDataLabels".
        TraceHelp.DebutTrace(Me.GetType().ToString(), "CheckDataLabels")

        Try

            ' Loops over series 1 to 4 and points 1 to 4 of each, sixteen points in total. The
            ' first unlabelled point returns False at once. A chart with fewer series or points
            ' throws, and the error is wrapped.
            For i = 1 To 4
                ioSerie1 = oChart.SeriesCollection(i)
                For nIndex = 1 To 4
                    ' Checks labels point by point, because a series can have some labelled points
                    ' even when its HasDataLabels property is False.
                    If CType(ioSerie1.Points, ExcelInterop.Points).Item(nIndex).HasDataLabel = False Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "CheckDataLabels", "False")
                        Return False
                    End If
                Next
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "CheckDataLabels")
            Throw
        Catch ex As Exception
            Dim iooEx As New WindowsApplicationException("Une erreur est survenue durant la vérification des étiquettes du graphique dans le point : " & Me.GetType().ToString(), ex)
            iooEx.ErrorNumber = enuExceptionNumber.AU4x5404_CheckAllDataLabels_Error
            Trace.TraceError(("Error : " & iooEx.ToString))
            TraceHelp.FinTrace(Me.GetType().ToString(), "CheckDataLabels")
            'Ajouter les lignes suivantes
            Throw iooEx
        Finally
            ' Runs even when the loop returns False early, so the series reference is cleared in
            ' every case.
            ioSerie1 = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "CheckDataLabels", "True")
        Return True
    End Function

    ''' <summary>
    ''' Exception Number
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum enuExceptionNumber

        ''' <summary>
        ''' Each phase and helper has its own code. The matching catch block assigns it to
        ''' ErrorNumber, so the logged exception shows which step failed.
        ''' </summary>
        AU4x5404_PreInit_Error = 2179778
        AU4x5404_Init_Error = 2179779
        AU4x5404_InitComplete_Error = 2179780
        AU4x5404_PreTest_Error = 2179781
        AU4x5404_Test_Error = 2179782
        AU4x5404_TestComplete_Error = 2179783
        AU4x5404_Serie2OK_Error = 2179784
        AU4x5404_CheckAllDataLabels_Error = 2179793

    End Enum

End Class
