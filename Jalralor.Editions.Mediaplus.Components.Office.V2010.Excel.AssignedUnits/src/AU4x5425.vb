' Defines one Excel exercise unit that prepares a workbook, checks that it is still usable, then
' grades how a picture and a text box were placed on its first sheet. The host calls the phases
' PreInit, Init, InitComplete, PreTest, Test and TestComplete, and each one hands control to the
' base class only when it succeeds. PreInit saves the user's parameters into a field, and
' TestComplete restores them, so PreInit must run before TestComplete. Init copies the exercise
' file to a destination folder, and every later phase works on that copy. Each phase traces its
' entry and exit and raises errors in one shared form.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions

Friend Class AU4x5425
    Inherits AssignedUnitModel

    'Déclaration de constantes
    'Creation d'un enum constituant les différentes erreurs.
    Private Enum enuExceptionNumber

        ''' <summary>
        ''' Only the first member has an explicit value, so each later one is one more than the
        ''' member before it (Init is 2180065 and TestComplete is 2180069). Each phase's catch block
        ''' uses its own member, so the error number tells which phase failed.
        ''' </summary>
        AU4x5425_PreInit_Error = 2180064
        AU4x5425_Init_Error
        AU4x5425_InitComplete_Error
        AU4x5425_PreTest_Error
        AU4x5425_Test_Error
        AU4x5425_TestComplete_Error

    End Enum


    ''' <summary>
    ''' Guid dynamic
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Filled by PreInit from SaveParamUser and read only by TestComplete, which passes it to
    ''' RestoreParamUser. If PreInit has not run or has failed, TestComplete passes Nothing.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.UserParameters


    ''' <summary>
    ''' Path Specific
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths)
            ' Shadows hides the inherited Paths member, so inside this class every Me.Paths call
            ' gets the Excel component's Paths type, with its SourceFilePath, Item and
            ' TemplateFolder members.
            pioPaths = value
        End Set
        Get
            Return pioPaths
        End Get
    End Property


    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            ' A first state other than Ok is returned to the caller as it is, so a failed
            ' application check skips CommonTasks and does not save the user's parameters.
            Dim objReturnCheck As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If objReturnCheck.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "PreInit")
                Return objReturnCheck
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            ' The parameters are saved before the exercise starts, so that TestComplete can put
            ' them back after grading.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch exBase As WindowsApplicationException

            ' A WindowsApplicationException is rethrown unchanged, which keeps the error number
            ' set where it was raised. Any other exception is wrapped below with this phase's own
            ' number. Every phase uses the same pattern.
            FinTrace(Me.GetType.ToString(), "PreInit")
            Throw

        Catch ex As Exception
            Dim pClsBusinessException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            pClsBusinessException.ErrorNumber = enuExceptionNumber.AU4x5425_PreInit_Error
            Trace.TraceError("Error : " & pClsBusinessException.ToString())
            FinTrace(Me.GetType.ToString(), "PreInit")
            Throw pClsBusinessException
        End Try
        FinTrace(Me.GetType.ToString(), "PreInit")
        ' The base class's PreInit is reached only when every step above succeeded without an
        ' early return.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim objExcelWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        DebutTrace(Me.GetType.ToString(), "Init")

        Try
            ' The source folder is the exercise's source path, and the destination is the folder
            ' that Paths.Item gives for these resources. PreTest and TestComplete later look for
            ' files in that same destination folder.
            Dim oFolders As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            oFolders.SourceFolder = Me.Paths.SourceFilePath
            oFolders.DestinationFolder = Me.Paths.Item(Me.Resources)

            ' The first resource string names the file to copy and the second names the copy.
            ' PreTest reads File_DestinationName_1 again to find the workbook.
            Dim ofile As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            oFolders.FileInfosList.Add(ofile)
            ' The exercise file is copied before the workbook is opened. The opened workbook is the
            ' copy, in the folder this copy writes to.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolders)

            ' The workbook is opened from the destination folder, so it is the copy made just
            ' above and not the source file.
            objExcelWorkbook = My.Component.Init.OpenExcelWorkBook(Me.Resources, Me.Paths.Item(Me.Resources))

            FinTrace(Me.GetType.ToString(), "Init")
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, Me.Paths.Item(Me.Resources))

        Catch exBase As WindowsApplicationException

            FinTrace(Me.GetType.ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim pClsBusinessException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            pClsBusinessException.ErrorNumber = enuExceptionNumber.AU4x5425_Init_Error
            Trace.TraceError("Error : " & pClsBusinessException.ToString())
            FinTrace(Me.GetType.ToString(), "Init")
            Throw pClsBusinessException
        Finally
            ' Clears only this local reference. The workbook stays open in Excel for the later
            ' phases, which find it again through ActiveWorkbook.
            objExcelWorkbook = Nothing

        End Try

        FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function


    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim objExcelWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim objArrCommentsParameters As Object(,)
        Dim objArrActiveCellParameters As Object(,)

        DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            objExcelWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' A one-row, two-column array holding the number 1 and the address K9. PreTest later
            ' passes the same pair to IsCommentOK, so if one is changed the other must change with
            ' it.
            objArrCommentsParameters = New Object(0, 1) {{1, "K9"}}
            My.Component.InitComplete.CreateComment(Me.Resources, objExcelWorkbook, objArrCommentsParameters)
            ' Uses the same one-row shape, with G2 as the cell to make active.
            objArrActiveCellParameters = New Object(0, 1) {{1, "G2"}}
            My.Component.InitComplete.ActiveCell(Me.Resources, objExcelWorkbook, objArrActiveCellParameters)
            ' Saving keeps the comment and the active cell in the copied file, so the starting
            ' state is on disk before the user edits it.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch exBase As WindowsApplicationException

            FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim pClsBusinessException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            pClsBusinessException.ErrorNumber = enuExceptionNumber.AU4x5425_InitComplete_Error
            Trace.TraceError("Error : " & pClsBusinessException.ToString())
            FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw pClsBusinessException
        Finally
            objExcelWorkbook = Nothing

        End Try

        FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function


    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim objReturnCheck As AssignedUnit.ReadyState
        Dim objExcelWkb As Microsoft.Office.Interop.Excel.Workbook = Nothing

        DebutTrace(Me.GetType.ToString(), "PreTest")

        Try

            ' Each check returns the first state that is not Ok, so the order decides which
            ' problem is reported when several exist. Later checks never run after a failure.
            objReturnCheck = My.Component.PreTest.CommonTasks(Me.Resources)
            If objReturnCheck.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReturnCheck
            End If

            ' Excel is brought to the front before the edit-mode check and the workbook checks
            ' that follow.
            My.Component.ApplicationManager.Activate()
            objReturnCheck = My.Component.PreTest.IsInEditMode(Me.Resources)
            If objReturnCheck.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReturnCheck
            End If

            ' The path is the destination folder joined with the name of the copy made in Init.
            ' The checks after this one use objExcelWkb, which no other line here assigns, so they
            ' depend on GetWorkBook having set it.
            objReturnCheck = My.Component.PreTest.GetWorkBook(Me.Resources, objExcelWkb, IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1")))
            If objReturnCheck.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReturnCheck
            End If

            objReturnCheck = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If objReturnCheck.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReturnCheck
            End If

            objReturnCheck = My.Component.PreTest.IsWorkBookActive(Me.Resources, objExcelWkb)
            If objReturnCheck.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReturnCheck
            End If

            objReturnCheck = My.Component.PreTest.IsSheetNumberOK(Me.Resources, objExcelWkb)
            If objReturnCheck.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReturnCheck
            End If

            objReturnCheck = My.Component.PreTest.IsSheetsNameOK(Me.Resources, objExcelWkb)
            If objReturnCheck.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReturnCheck
            End If

            ' Checks the comment on the same sheet number and cell that InitComplete created it
            ' on.
            objReturnCheck = My.Component.PreTest.IsCommentOK(Me.Resources, objExcelWkb, 1, "K9")
            If objReturnCheck.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReturnCheck
            End If

            objReturnCheck = My.Component.PreTest.IsTextBoxOK(Me.Resources, objExcelWkb, 1)
            If objReturnCheck.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReturnCheck
            End If

            objReturnCheck = My.Component.PreTest.IsPictureOK(Me.Resources, objExcelWkb, 1)
            If objReturnCheck.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReturnCheck
            End If

        Catch exBase As WindowsApplicationException

            FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim pClsBusinessException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            pClsBusinessException.ErrorNumber = enuExceptionNumber.AU4x5425_PreTest_Error
            Trace.TraceError("Error : " & pClsBusinessException.ToString())
            FinTrace(Me.GetType.ToString(), "PreTest")
            Throw pClsBusinessException
        Finally
            ' On every path, including the early returns inside Try, Finally clears the local
            ' workbook reference.
            objExcelWkb = Nothing

        End Try

        FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
        Dim objExcelWBK As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim ExcelWrkShtMap As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim ExcelMapShapes As Microsoft.Office.Interop.Excel.Shape = Nothing
        Dim ExcelArrowShapes As Microsoft.Office.Interop.Excel.Shape = Nothing
        Dim DecimalSeparator As New Tools.Common()

        ' A new Result replaces whatever the caller passed in, so no score from an earlier run can
        ' leak into this one.
        result = New Result()
        objExcelWBK = My.Component.ApplicationManager.Application.ActiveWorkbook

        DebutTrace(Me.GetType.ToString(), "Test")

        Try
            ' Only the first sheet is graded. Both shapes are looked up by names taken from
            ' resources, and a name with no matching shape throws. That error is then wrapped with
            ' the Test error number.
            ExcelWrkShtMap = objExcelWBK.Sheets(1)
            ExcelMapShapes = ExcelWrkShtMap.Shapes.Item(Me.Resources.GetStringValue("Var_PictureName"))
            ExcelArrowShapes = ExcelWrkShtMap.Shapes.Item(Me.Resources.GetStringValue("Var_NameTextBox"))

            ' Each position is rounded to one decimal before it is compared with the expected
            ' value from resources. For example, a Left of 120.04 rounds to 120.0 and matches an
            ' expected 120, while 120.06 rounds to 120.1 and does not. Because the conditions use
            ' Or and not OrElse, all four expected values are converted even when the first
            ' comparison already fails.
            If Math.Round(ExcelMapShapes.Left, 1) <> DecimalSeparator.convertDecimalSeparator(Me.Resources.GetStringValue("Var_MapPosX")) Or _
               Math.Round(ExcelMapShapes.Top, 1) <> DecimalSeparator.convertDecimalSeparator(Me.Resources.GetStringValue("Var_MapPosY")) Or _
               Math.Round(ExcelArrowShapes.Left, 1) <> DecimalSeparator.convertDecimalSeparator(Me.Resources.GetStringValue("Var_ArrowPosX")) Or _
               Math.Round(ExcelArrowShapes.Top, 1) <> DecimalSeparator.convertDecimalSeparator(Me.Resources.GetStringValue("Var_ArrowPosY")) Then

                ' A wrong position gives a score of 0, but the phase still returns Ok. The ready
                ' state only says that grading ran, and the outcome is carried by result.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")

                FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' This runs only when both positions are correct, so a shape that is misplaced and
            ' also in the wrong order is reported with Html_Response_B, not A. In Excel a lower
            ' ZOrderPosition is further back, so this branch is taken when the text box sits
            ' behind the picture.
            If ExcelArrowShapes.ZOrderPosition < ExcelMapShapes.ZOrderPosition Then

                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")

                FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Reached only when all four positions match and the text box is in front of the
            ' picture.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch exBase As WindowsApplicationException

            FinTrace(Me.GetType.ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim pClsBusinessException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            pClsBusinessException.ErrorNumber = enuExceptionNumber.AU4x5425_Test_Error
            Trace.TraceError("Error : " & pClsBusinessException.ToString())
            FinTrace(Me.GetType.ToString(), "Test")
            Throw pClsBusinessException

        Finally
            ' Runs before each Return inside the Try as well, so the Excel references are cleared
            ' whatever the grading outcome.
            objExcelWBK = Nothing
            ExcelWrkShtMap = Nothing
            ExcelMapShapes = Nothing
            ExcelArrowShapes = Nothing
            DecimalSeparator = Nothing

        End Try

        FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            Dim objReturnCheck As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If objReturnCheck.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When the common tasks report None, the unit first tries to close every file in
                ' the destination and template folders. A failed close is returned instead of
                ' None, and a successful one still returns None.
                If objReturnCheck.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim CloseReturnCheck As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If CloseReturnCheck.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return CloseReturnCheck
                    End If
                End If
                FinTrace(Me.GetType.ToString(), "TestComplete")
                Return objReturnCheck
            End If

            ' Reuses PreTest's edit-mode check, since files cannot be closed while a cell is being
            ' edited.
            objReturnCheck = My.Component.PreTest.IsInEditMode(Me.Resources)
            If objReturnCheck.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "TestComplete")
                Return objReturnCheck
            End If

            ' Closes the working file identified by 1, and the returned value is not checked here.
            ' CloseOtherFiles runs next and its state is checked.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            objReturnCheck = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If objReturnCheck.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "TestComplete")
                Return objReturnCheck
            End If

            ' Puts back the parameters that PreInit saved. This runs after the working files are
            ' closed and before the folders are cleared.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)

            ' The same folder cleanup as in the None branch, now run on the normal path as the
            ' last step before the base class is called.
            objReturnCheck = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If objReturnCheck.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "TestComplete")
                Return objReturnCheck
            End If

        Catch exBase As WindowsApplicationException

            FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim pClsBusinessException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            pClsBusinessException.ErrorNumber = enuExceptionNumber.AU4x5425_TestComplete_Error
            Trace.TraceError("Error : " & pClsBusinessException.ToString())
            FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw pClsBusinessException
        End Try

        FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

End Class
