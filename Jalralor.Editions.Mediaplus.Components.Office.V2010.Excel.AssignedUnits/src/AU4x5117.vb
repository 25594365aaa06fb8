' Sets up an Excel exercise and grades the learner's font formatting in it. Init copies a source
' workbook into a destination folder, opens the copy and makes it active. InitComplete then adds
' cell comments to the active workbook and saves it, and PreTest checks that the same workbook,
' its sheets, comments and theme are still in place. Test compares the fonts and sizes of several
' ranges against reference values held in Resources and writes a score and message into the
' Result. The user parameters captured in PreInit are kept in a field and handed back in
' TestComplete, so PreInit must run before TestComplete for the restore to have a value.
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports ExcelInterop = Microsoft.Office.Interop.Excel
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Friend Class AU4x5117
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled only by SaveParamUser in PreInit and read only by RestoreParamUser in TestComplete;
    ''' if PreInit returns early or throws, it stays Nothing.
    ''' </summary>
    Private pioUserParameters As UserParameters

#Region "Overrides"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member of the same name, so code that reaches this object through a
    ''' base-typed reference does not use this accessor; both accessors go straight to pioPaths.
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
    ''' Validates the application first and returns any non-Ok state at once, skipping the common
    ''' tasks and the parameter save; only a fully successful pass reaches the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim ioReadyState As AssignedUnit.ReadyState

            ioReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ioReadyState
            End If
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ioEx As Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged so that its ErrorNumber
            ' survives; any other exception is wrapped below with this method's own error number.
            ' Every method in the class follows the same pattern.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ioEx As System.Exception
            Dim ioNewEx As Common.Exceptions.WindowsApplicationException
            ioNewEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ioEx)
            ioNewEx.ErrorNumber = enuExceptionNumber.AU4x5117_PreInit_Error
            Trace.TraceError("Error : " & ioNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ioNewEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is returned only when every step above has succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies one source file into the destination folder, opens the copy in the running Excel
    ''' instance, maximizes its window and then runs the final setup tasks.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim ooSourceAndDestinationFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim ooFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim ooWorkBook As ExcelInterop.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ooSourceAndDestinationFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ooSourceAndDestinationFolderInfos.SourceFolder = Paths.SourceFilePath
            ' The destination folder comes from Paths(Resources); PreTest and TestComplete use the
            ' same expression, so the three stages work on the same folder.
            ooSourceAndDestinationFolderInfos.DestinationFolder = Paths(Resources)
            ' A single source/destination name pair is copied; the destination name is reused
            ' below to open the copy and again in PreTest to find it.
            ooFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ooSourceAndDestinationFolderInfos.FileInfosList.Add(ooFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(ooSourceAndDestinationFolderInfos)
            ' The folder and the destination name are combined and normalized with GetFullPath.
            ' PreTest later builds the same full path to locate this workbook.
            ooWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(ooSourceAndDestinationFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ooWorkBook.Activate()
            ' After Activate, ActiveWindow is the window of the workbook just opened, so the
            ' maximize applies to that window.
            If Not ooWorkBook Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            ' FinalTasks receives the source path and the full path of the exercise folder, built
            ' from the personal folder and the exercise folder name.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ioEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ioEx As System.Exception
            Dim ioNewEx As Common.Exceptions.WindowsApplicationException
            ioNewEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ioEx)
            ioNewEx.ErrorNumber = enuExceptionNumber.AU4x5117_Init_Error
            Trace.TraceError("Error : " & ioNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ioNewEx
        Finally
            ' Only the local references are cleared, on success and on failure alike; releasing a
            ' reference does not close the workbook, which stays open in Excel for the next stage.
            ooWorkBook = Nothing
            ooFileInfos = Nothing
            ooSourceAndDestinationFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function


    ''' <summary>
    ''' Works on the active workbook, which depends on Init having activated the copied file. It
    ''' adds comments, sets the active cells and saves the workbook.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim ooWorkBook As ExcelInterop.Workbook = Nothing
        Dim ovActiveCells As Object(,)
        Dim ovCommentCells As Object(,)
        Try
            ooWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' New Object(1, 1) gives bounds 0..1 in each dimension, so this is 2 rows by 2
            ' columns. Each row pairs a number with a cell address: (1, D11) and (2, D11), the
            ' same pairs that PreTest checks with IsCommentOK.
            ovCommentCells = New Object(1, 1) {{1, "D11"}, {2, "D11"}}
            My.Component.InitComplete.CreateComment(Resources, ooWorkBook, ovCommentCells)
            ' Another 2x2 array, this time listing (2, A1) before (1, A1); A1 is also the first
            ' cell that Test examines.
            ovActiveCells = New Object(1, 1) {{2, "A1"}, {1, "A1"}}
            My.Component.InitComplete.ActiveCell(Resources, ooWorkBook, ovActiveCells)
            ' Saving writes the comments and active-cell settings into the copied file, so they
            ' are still there when the workbook is checked later.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
        Catch ioEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ioEx As System.Exception
            Dim ioNewEx As Common.Exceptions.WindowsApplicationException
            ioNewEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ioEx)
            ioNewEx.ErrorNumber = enuExceptionNumber.AU4x5117_InitComplete_Error
            Trace.TraceError("Error : " & ioNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ioNewEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs a chain of readiness checks in a fixed order and returns the first non-Ok state, so
    ''' later checks are skipped. The workbook checks use ooWorkBook as GetWorkBook leaves it.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim ioReadyState As AssignedUnit.ReadyState
        Dim ooWorkBook As ExcelInterop.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ioReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If
            ' Excel is brought to the front after the common tasks pass and before the edit-mode
            ' check.
            My.Component.ApplicationManager.Activate()
            ioReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If
            ' Looks up the workbook by the same full path that Init opened: Paths(Resources)
            ' combined with File_DestinationName_1.
            ioReadyState = My.Component.PreTest.GetWorkBook(Resources, ooWorkBook, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If
            ioReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If
            ioReadyState = My.Component.PreTest.IsWorkBookActive(Resources, ooWorkBook)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If
            ioReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, ooWorkBook)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If
            ioReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, ooWorkBook)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If
            ' Excel collections are 1-based, so Sheets(1) is the first sheet. If that sheet is not
            ' a worksheet the cast throws, and the exception is wrapped as a PreTest error.
            ioReadyState = My.Component.PreTest.IsSheetActive(Resources, CType(ooWorkBook.Sheets(1), ExcelInterop.Worksheet))
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If
            ' The two IsCommentOK calls check the pairs (1, D11) and (2, D11) that InitComplete
            ' passed to CreateComment.
            ioReadyState = My.Component.PreTest.IsCommentOK(Resources, ooWorkBook, 1, "D11")
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If
            ioReadyState = My.Component.PreTest.IsCommentOK(Resources, ooWorkBook, 2, "D11")
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If
            ioReadyState = My.Component.PreTest.isMedianTheme(Resources, ooWorkBook.Theme)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If
        Catch ioEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ioEx As System.Exception
            Dim ioNewEx As Common.Exceptions.WindowsApplicationException
            ioNewEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ioEx)
            ioNewEx.ErrorNumber = enuExceptionNumber.AU4x5117_PreTest_Error
            Trace.TraceError("Error : " & ioNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ioNewEx
        Finally
            ' Only the local reference is cleared; the workbook stays open.
            ooWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the active workbook. Each failed rule sets Score to 0, sets Message from a resource
    ''' key and still returns Ok. Ok therefore means the grading ran; the grade itself is in result.
    ''' Score is 100 only when every rule passes, in the order written. The Result is created before
    ''' the Try, so the caller holds a Result even when an exception is thrown.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim ooWorkBook As ExcelInterop.Workbook = Nothing
        Dim ooWorkSheet As ExcelInterop.Worksheet = Nothing


        Dim ooRange As ExcelInterop.Range = Nothing

        ' Si le test est en erreur mettre un message d'erreur dans l'objet result

        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        ooWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ooWorkSheet = ooWorkBook.Worksheets(1)

            'La cellule A1 ne peut pas être vide
            ooRange = ooWorkSheet.Range("A1")
            ' Range.Text is the text the cell displays, so a cell that shows nothing fails with
            ' Html_Response_B.
            If ooRange.Text.ToString = "" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'de A1 à Z100 la police et la taille, si uniformes, doivent être celles de référence
            If Not CheckFontSize(result, ooWorkSheet, "A1:Z100", "Html_Response_C") Then
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'La police de la cellule A1 doit être différente de la police de référence
            If IsDBNull(ooRange.Font.Name) _
                Or ooRange.Font.Name.ToString = Resources.GetStringValue("Var_Font") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'de A2 à A100 la police et la taille, si uniformes, doivent être celles de référence
            If Not CheckFontSize(result, ooWorkSheet, "A2:A100", "Html_Response_E") Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'de B1 à Z1 la police et la taille, si uniformes, doivent être celles de référence
            If Not CheckFontSize(result, ooWorkSheet, "B1:Z1", "Html_Response_D") Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'de A1 à B1 la police et la taille, si uniformes, doivent être celles de référence
            If Not CheckFontSize(result, ooWorkSheet, "A1:B1", "Html_Response_F") Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            'de A1 à A2 la police et la taille, si uniformes, doivent être celles de référence
            If Not CheckFontSize(result, ooWorkSheet, "A1:A2", "Html_Response_F") Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'La taille de la police de la cellule A1 doit être différente de la taille de référence
            If IsDBNull(ooRange.Font.Size) _
                Or ooRange.Font.Size.ToString = Resources.GetStringValue("Var_Size") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' This point is reached only when every rule above has passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ioEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ioEx As System.Exception
            Dim ioNewEx As Common.Exceptions.WindowsApplicationException
            ioNewEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString, ioEx)
            ioNewEx.ErrorNumber = enuExceptionNumber.AU4x5117_Test_Error
            Trace.TraceError("Error : " & ioNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ioNewEx
        Finally
            ' Only the local references are cleared; the workbook is left open for TestComplete.
            ooWorkBook = Nothing
            ooWorkSheet = Nothing
            ooRange = Nothing
        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' When CommonTasks reports None, all files in the exercise folders are closed first. If that
    ''' close fails, its state is returned instead of None; any other non-Ok state is returned
    ''' without closing anything. After the edit-mode check, the working file and other files are
    ''' closed, and then the user parameters saved in PreInit are restored.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim ioReadyState As ReadyState
            ioReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If ioReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim ioCloseState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If ioCloseState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ioCloseState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If
            ioReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If
            ' The result of this call is not checked; the CloseOtherFiles state that follows
            ' decides whether to continue.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            ioReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If
            ' Hands back the parameters that PreInit stored; the value is Nothing if PreInit never
            ' reached SaveParamUser.
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)
            ioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If
        Catch ioEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ioEx As System.Exception
            Dim ioNewEx As Common.Exceptions.WindowsApplicationException
            ioNewEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ioEx)
            ioNewEx.ErrorNumber = enuExceptionNumber.AU4x5117_TestComplete_Error
            Trace.TraceError("Error : " & ioNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ioNewEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Methodes privées"
    ''' <summary>
    ''' Returns True when the range's font name and size are each either mixed (DBNull) or equal to
    ''' Var_Font and Var_Size. Otherwise it sets Score to 0, sets Message from the resource key
    ''' sResponse and returns False, and the caller then returns Ok without checking further.
    ''' </summary>
    Private Function CheckFontSize(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result, ByVal oSheet As ExcelInterop.Worksheet, ByVal sRange As String, ByVal sResponse As String) As Boolean
        Dim ooRange As ExcelInterop.Range = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckFontSize")
        Try
            ooRange = oSheet.Range(sRange)
            'Vérifier si la police est différente de la police de référence (ignoré si mixte)
            If Not IsDBNull(ooRange.Font.Name) Then
                If ooRange.Font.Name.ToString <> Resources.GetStringValue("Var_Font") Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue(sResponse)
                    TraceHelp.FinTrace(Me.GetType.ToString, "CheckFontSize", "False")
                    Return False
                End If
            End If

            'Vérifier si la taille de la police est différente de la taille de référence (ignoré si mixte)
            If Not IsDBNull(ooRange.Font.Size) Then
                If ooRange.Font.Size.ToString <> Resources.GetStringValue("Var_Size") Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue(sResponse)
                    TraceHelp.FinTrace(Me.GetType.ToString, "CheckFontSize", "False")
                    Return False
                End If
            End If
        Catch ioEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckFontSize")
            Throw
        Catch ioEx As System.Exception
            Dim ioNewEx As Common.Exceptions.WindowsApplicationException
            ioNewEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la police et taille de la plage de cellules" & sRange & Me.GetType.ToString, ioEx)
            ioNewEx.ErrorNumber = enuExceptionNumber.AU4x5117_CheckFontSize_Error
            Trace.TraceError("Error : " & ioNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckFontSize")
            Throw ioNewEx
        Finally
            ooRange = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "CheckFontSize", "True")
        Return True
    End Function

#End Region

#Region "Gestion des erreurs"
    ''' <summary>
    ''' Each member tags the wrapped exception of one method through ErrorNumber. The values run
    ''' consecutively, one for each method that wraps errors.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer

        AU4x5117_PreInit_Error = 2179461
        AU4x5117_Init_Error = 2179462
        AU4x5117_InitComplete_Error = 2179463
        AU4x5117_PreTest_Error = 2179464
        AU4x5117_Test_Error = 2179465
        AU4x5117_TestComplete_Error = 2179466
        AU4x5117_CheckFontSize_Error = 2179467

    End Enum
#End Region


End Class
