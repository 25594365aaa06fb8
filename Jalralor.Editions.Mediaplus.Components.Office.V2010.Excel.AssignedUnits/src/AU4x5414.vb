' Runs one graded Excel exercise through the assigned-unit lifecycle of the base model: PreInit,
' Init, InitComplete, PreTest, Test and TestComplete. Init copies the exercise workbook into the
' destination folder and opens that copy minimized. InitComplete passes K9 on sheet 1 to
' CreateComment and L4:L7 to ActiveCell, then saves. PreTest refuses to grade until the workbook,
' its sheets, the K9 comment, the values in H4:K7 and one line sparkline group on L4:L7 all pass,
' and then Test scores the sparkline formatting. TestComplete closes files and restores the user
' parameters that PreInit stored in pioUserParameters.
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Class AU4x5414
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Set by PreInit from SaveParamUser and read back by RestoreParamUser in TestComplete, so this
    ''' instance must have run PreInit before TestComplete restores anything; if PreInit stopped
    ''' before that call, the field is still Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
    ''' <summary>
    ''' Shadows the base Paths so this class reads and writes pioPaths directly; calls written as
    ''' Paths(Resources) index the returned object with Resources to get the destination folder used
    ''' by Init, PreTest and TestComplete.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property ' Paths

#Region "PreInit"
    ''' <summary>
    ''' The application check comes first and any non-Ok ReadyState is returned at once, so
    ''' CommonTasks and the parameter snapshot only run for an accepted application; when every step
    ''' succeeds, the base PreInit decides the final state.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            Dim oResultat As AssignedUnit.ReadyState


            'tester si l'application est l'application du sol puisse passer à l'étape d'initialisation
            oResultat = My.Component.PreInit.IsValidApplication(Resources)
            If oResultat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oResultat
            End If
            Call My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Sauvegarde des paramétres utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch oEx As WindowsApplicationException
            ' Already a WindowsApplicationException: close the trace and rethrow it as is, without
            ' a second wrapper.
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch oEx As Exception

            'Encapsulation de l'exception non gérée dans une exception de type WindowsApplicationException
            Dim oWinAppEx As New WindowsApplicationException(
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " &
                Me.GetType().ToString, oEx)

            ' Each phase stamps its own number from enuExceptionNumber on the wrapper, so a logged
            ' error shows which phase failed.
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU4x5414_PreInit_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw oWinAppEx
        End Try
        Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Copies File_SourceName_1 from the source folder to File_DestinationName_1 in the destination
    ''' folder, opens that copy in the shared Excel application, minimizes its window and hands the
    ''' source path and the personal exercise folder to FinalTasks. Edits go to the copy, and later
    ''' phases find it either by this path (PreTest) or as the active workbook (InitComplete, Test).
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try
            oFolderInfos = New FolderInfos

            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)

            ' The single FileInfos entry means one file is copied; its destination name is reused
            ' below to open the file and in PreTest to locate it, so these names must stay in
            ' step.
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            FileSystem.FileCopy(oFolderInfos)

            ' Activate makes the copy the active workbook, which InitComplete and Test read
            ' through ActiveWorkbook rather than by path.
            oWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            oWorkBook.Activate()
            If Not oWorkBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMinimized
            End If
            Call My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))
        Catch oEx As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch oEx As Exception

            'Encapsulation de l'exception non gérée dans une exception de type WindowsApplicationException
            Dim oWinAppEx As New WindowsApplicationException(
                "Une erreur est survenue durant la phase d'initialisation de la classe : " &
                Me.GetType().ToString, oEx)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU4x5414_Init_Error


            Trace.TraceError("Error : " & oWinAppEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw oWinAppEx
        Finally
            ' Only the local references are dropped here; the workbook itself stays open for the
            ' learner.
            oWorkBook = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try
        Call TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Works on the active workbook, which Init activated, and saves it, so the prepared comment
    ''' and range are on disk before the learner starts.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try

            oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' A 1-by-2 Object array with bounds (0, 1): element (0,0) is sheet index 1 and element
            ' (0,1) is the address K9; PreTest later passes the same sheet and cell to
            ' IsCommentOK.
            Dim Cell(,) As Object = New Object(0, 1) {{1, "K9"}}

            Call My.Component.InitComplete.CreateComment(Resources, oWorkBook, Cell)
            ' Same shape, naming L4:L7, the range where PreTest and Test later look for the
            ' sparkline group.
            Dim Cell2(,) As Object = New Object(0, 1) {{1, "L4:L7"}}
            Call My.Component.InitComplete.ActiveCell(Resources, oWorkBook, Cell2)

            'Sauvegarder les modifications
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch oEx As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch oEx As Exception

            'Encapsulation de l'exception non gérée dans une exception de type WindowsApplicationException
            Dim oWinAppEx As New WindowsApplicationException(
                "Une erreur est survenue durant la phase d'initialisation de la classe : " &
                Me.GetType().ToString, oEx)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU4x5414_InitComplete_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw oWinAppEx
        Finally
            oWorkBook = Nothing
        End Try
        Call TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first non-Ok ReadyState, so the learner is
    ''' shown one problem at a time; only when all pass does the base PreTest decide. oWorkBook is
    ''' still Nothing when passed to GetWorkBook and every later check that takes it depends on that
    ''' call, so GetWorkBook must stay ahead of them.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oResultat As AssignedUnit.ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try

            oResultat = My.Component.PreTest.CommonTasks(Resources)
            If oResultat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oResultat
            End If
            My.Component.ApplicationManager.Activate()

            oResultat = My.Component.PreTest.IsInEditMode(Resources)
            If oResultat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oResultat
            End If
            '  On verifie que le classeur a été ouvert suite a une copie dans le dossier d'exercice
            oResultat = My.Component.PreTest.GetWorkBook(Resources, oWorkBook, Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oResultat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oResultat
            End If

            'on verifie si le workbook est caché
            oResultat = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If oResultat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oResultat
            End If
            'on verfie si le workbook est actif
            oResultat = My.Component.PreTest.IsWorkBookActive(Resources, oWorkBook)
            If oResultat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oResultat
            End If
            oResultat = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkBook)
            If oResultat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oResultat
            End If
            oResultat = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkBook)
            If oResultat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oResultat
            End If
            ' Sheet 1 and K9 match what InitComplete gave CreateComment.
            oResultat = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 1, "K9")
            If oResultat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oResultat
            End If
            ' The data block is checked before the sparklines, so wrong values are reported even
            ' when the sparkline is also wrong.
            oResultat = isValuesCorrect(Resources, oWorkBook)
            If oResultat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oResultat
            End If
            oResultat = IsSparklineOk(Resources, oWorkBook)
            If oResultat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oResultat
            End If
        Catch oEx As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch oEx As Exception

            'Encapsulation de l'exception non gérée dans une exception de type WindowsApplicationException
            Dim oWinAppEx As New WindowsApplicationException(
                "Une erreur est survenue durant la phase de pré-test de la classe : " &
                Me.GetType().ToString, oEx)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU4x5414_PreTest_Error

            Trace.TraceError("Error : " & oWinAppEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            Throw oWinAppEx
        Finally
            oWorkBook = Nothing
        End Try
        Call TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Grades only the sparkline formatting and reads Item(1) without counting, relying on PreTest
    ''' having required exactly one group on L4:L7. Conditions are tried in order and the first hit
    ''' scores 0 with its message: hidden markers give Html_Response_B, a series colour different
    ''' from Var_DefaultSerieColor gives Html_Response_A, and a low-point colour equal to
    ''' Var_DefaultColor gives Html_Response_C. For example, visible markers, the default series
    ''' colour and a changed low-point colour pass all three and score 100. A failing answer still
    ''' returns Ok, since grading itself ran.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim oWorkSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oRange As Microsoft.Office.Interop.Excel.Range = Nothing
        ' result is replaced before anything else, so the caller never sees a Result left over
        ' from an earlier run.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            oWorkSheet = oWorkBook.Sheets(1)
            oRange = oWorkSheet.Range("L4:L7")

            If oRange.SparklineGroups.Item(1).Points.Markers.Visible = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            ElseIf CInt(oRange.SparklineGroups.Item(1).SeriesColor.Color) <> CInt(Resources.GetStringValue("Var_DefaultSerieColor")) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            ElseIf CInt(oRange.SparklineGroups.Item(1).Points.Lowpoint.Color.Color) = CInt(Resources.GetStringValue("Var_DefaultColor")) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch oEx As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch oEx As Exception

            'Encapsulation de l'exception non gérée dans une exception de type WindowsApplicationException
            Dim oWinAppEx As New WindowsApplicationException(
                "Une erreur est survenue durant la phase du test de la classe : " &
                Me.GetType().ToString, oEx)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU4x5414_Test_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

            Throw oWinAppEx
        Finally
            oWorkBook = Nothing
            oWorkSheet = Nothing
            oRange = Nothing
        End Try
        Call TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' When CommonTasks is not Ok its state is returned, but a None state first calls
    ''' CloseAllFilesInJalralorFolders, and a non-Ok result from that call is returned instead. On
    ''' the normal path the steps run as: edit-mode check, close the working file, close other
    ''' files, restore the saved user parameters, then close files in the destination and template
    ''' folders.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            Dim oResultat As AssignedUnit.ReadyState
            oResultat = My.Component.TestComplete.CommonTasks(Resources)
            If oResultat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If oResultat.ReadyState = ReadyState.EnuReadyState.None Then
                    'Fermer tous les classeurs
                    Dim oReadyState As AssignedUnit.ReadyState
                    oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return oReadyState
                    End If
                End If
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oResultat
            End If
            ' The same edit-mode check as PreTest, applied again before any file is closed.
            oResultat = My.Component.PreTest.IsInEditMode(Resources)
            If oResultat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oResultat
            End If

            Call My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            oResultat = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oResultat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oResultat
            End If
            ' Parameters are restored only after the working file and other files have been
            ' closed, using the snapshot PreInit took.
            Call My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            oResultat = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If oResultat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oResultat
            End If
        Catch oEx As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch oEx As Exception

            'Encapsulation de l'exception non gérée dans une exception de type WindowsApplicationException
            Dim oWinAppEx As New WindowsApplicationException(
                "Une erreur est survenue durant la phase du testcomplete de la classe : " &
                Me.GetType().ToString, oEx)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU4x5414_TestComplete_Error

            Trace.TraceError("Error : " & oWinAppEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw oWinAppEx
        End Try
        Call TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Méthodes Privées"
    ''' <summary>
    ''' Cette Méthode vérifie si les valeurs des cellules H4 : K7 Sont Correctes
    ''' </summary>
    Private Function isValuesCorrect(ByVal oResources As ResourceManager, ByRef oWorkBook As Microsoft.Office.Interop.Excel.Workbook) As AssignedUnit.ReadyState
        ' The same warning message object is returned for an empty cell and for a wrong value, so
        ' the dialog does not say which cell failed.
        Dim oMessage As Forms.MessageBoxContent = Nothing
        Dim oRng As Microsoft.Office.Interop.Excel.Range = Nothing
        ' Running index into CellContent, advanced once per cell in the nested loops below.
        Dim i As Integer = 0
        Dim CellContent() As String = Nothing

        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "isValuesCorrect")
        Try
            Dim row As Integer
            Dim col As Integer

            ' Expected values, one per cell of H4:K7 in row order; the list needs at least 16
            ' entries, since a shorter one makes CellContent(i) throw, which is wrapped as an
            ' isValuesCorrect error.
            CellContent = oResources.GetStringValue("Var_CellValues").Split(";"c)
            oMessage = New Forms.MessageBoxContent

            With oMessage
                .Message = Resources.GetStringValue("General_Message_D")
                .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = MessageBoxButtons.OK
                .Icon = System.Windows.Forms.MessageBoxIcon.Warning
            End With

            ' Rows 4 to 7 and columns 8 to 11 (H to K) are visited row by row, left to right, so
            ' cell (row, col) is entry (row-4)*4 + (col-8); for example J5, row 5 and column 10,
            ' is entry 6.
            For row = 4 To 7
                For col = 8 To 11

                    oRng = CType(oWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet).Cells(row, col)

                    ' An empty cell fails before any text comparison, so ToString is never called
                    ' on Nothing; otherwise the value is compared as text through ToString, so a
                    ' number passes only when its string form equals the list entry exactly.
                    If oRng.Value Is Nothing Then
                        Call TraceHelp.FinTrace(Me.GetType().ToString(), "isValuesCorrect")
                        Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessage)

                    ElseIf oRng.Value.ToString <> CellContent(i) Then
                        Call TraceHelp.FinTrace(Me.GetType().ToString(), "isValuesCorrect")
                        Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessage)
                    End If
                    i += 1
                Next
            Next
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "isValuesCorrect", "Ok")
            ' Reached only when all 16 cells match.
            Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
        Catch oEx As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "isValuesCorrect")
            Throw
        Catch oEx As Exception
            Dim oWinAppEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode isValuesCorrect", oEx)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU4x5414_isValuesCorrect_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "isValuesCorrect")
            Throw oWinAppEx
        Finally
            oRng = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Cette méthode vérifie si l'utilisateur a créer les Sparklines 
    ''' </summary>
    Private Function IsSparklineOk(ByVal oResources As ResourceManager, ByRef oWorkBook As Microsoft.Office.Interop.Excel.Workbook) As AssignedUnit.ReadyState
        ' Requires exactly one sparkline group in L4:L7, whose source is the text H4:K7 and whose
        ' type is line; each failure returns the same warning with ShowDialogAndStartAgain, and
        ' the trace tag #1, #2 or #3 records which check failed.
        Dim oMessage As Forms.MessageBoxContent = Nothing
        Dim oRange As Microsoft.Office.Interop.Excel.Range = Nothing

        Call TraceHelp.DebutTrace(Me.GetType().ToString(), "IsSparklineOk")
        Try



            oMessage = New Forms.MessageBoxContent

            With oMessage
                .Message = Resources.GetStringValue("General_Message_D")
                .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = MessageBoxButtons.OK
                .Icon = System.Windows.Forms.MessageBoxIcon.Warning
            End With

            oRange = CType(oWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet).Range("L4:L7")

            ' Zero groups and several groups are both rejected, so Item(1) below is only read when
            ' the count is exactly 1.
            If (oRange.SparklineGroups.Count = 0) Or oRange.SparklineGroups.Count > 1 Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "IsSparklineOk", "ShowDialogAndStartAgain#1")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessage)
            End If

            ' SourceData is compared to the exact text H4:K7, the block that isValuesCorrect has
            ' just checked.
            If oRange.SparklineGroups.Item(1).SourceData <> "H4:K7" Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "IsSparklineOk", "ShowDialogAndStartAgain#2")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessage)
            End If

            If oRange.SparklineGroups.Item(1).Type <> Microsoft.Office.Interop.Excel.XlSparkType.xlSparkLine Then
                Call TraceHelp.FinTrace(Me.GetType().ToString(), "IsSparklineOk", "ShowDialogAndStartAgain#3")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessage)
            End If
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "IsSparklineOk", "Ok")

            Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)

        Catch oEx As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "IsSparklineOk")
            Throw
        Catch oEx As Exception
            Dim oWinAppEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode isValuesCorrect", oEx)
            Trace.TraceError("Error : " & oWinAppEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType().ToString(), "IsSparklineOk")
            Throw oWinAppEx
        Finally
            oRange = Nothing
        End Try


    End Function
#End Region

    ''' <summary>
    ''' Numbers stamped on the wrapping WindowsApplicationException, one for each lifecycle phase
    ''' and one for isValuesCorrect.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x5414_PreInit_Error = 2179901
        AU4x5414_Init_Error = 2179902
        AU4x5414_InitComplete_Error = 2179903
        AU4x5414_PreTest_Error = 2179904
        AU4x5414_Test_Error = 2179905
        AU4x5414_TestComplete_Error = 2179906
        AU4x5414_isValuesCorrect_Error = 2179907

    End Enum

End Class
